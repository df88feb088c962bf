/*
 * Runs a step-by-step wizard dialog that lets the user split a list of contacts or calendar events
 * into a private group and a group to synchronize with the server. The caller sets ItemType and
 * fills either Contacts or CallBackEvents before the form loads. FormLoad builds one DataTable
 * from that list and two filtered DataViews over it, and these feed two virtual-mode ListViews
 * through their RetrieveVirtualItem handlers. The move buttons and double-clicks flip each row's
 * Selected flag, which shifts the row from one view to the other. _step decides which panel is in
 * front; Next on the selection page calls Utils.SetSensitivity per row, stores SelectedContacts or
 * SelectedEvents, sets DialogResult and hides the form.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.ComponentModel;
using System.Data;
using System.Drawing;
using System.Globalization;
using CrmSynchAddIn.com.ralvonex.outlook;
using CrmSynchAddIn.Properties;
using CrmSynchAddIn.Utilities;

namespace CrmSynchAddIn.Forms
{
    public class InitForm : Form
    {
        private const string Class = "InitForm.";
        /// <summary>
        /// Picks which list is used. FormLoad and LoadTable read CallBackEvents only for Calendar,
        /// while BtnNextClick takes the contact path only for Contacts. The value also appears in
        /// the title and in the cancel prompt.
        /// </summary>
        internal Globals.SynchType ItemType;
        /// <summary>
        /// Input list set by the caller before the form loads. The table's ArrayIndex values point
        /// back into it, so it must keep its order and length while the form is open.
        /// </summary>
        internal List<Contact> Contacts;
        /// <summary>
        /// Output filled on Next from the selection page, in the synch view's name order rather
        /// than the input order.
        /// </summary>
        internal List<Contact> SelectedContacts;
        /// <summary>
        /// Event counterpart of Contacts, read when ItemType is Calendar. Its positions are
        /// referenced by ArrayIndex in the same way.
        /// </summary>
        internal List<CallBackEvent> CallBackEvents;
        /// <summary>
        /// Event counterpart of SelectedContacts, filled on the non-contact path of BtnNextClick.
        /// </summary>
        internal List<CallBackEvent> SelectedEvents;
        internal bool IgnoreCancel;
        /// <summary>
        /// Current wizard page: 0 intro, 1 selection, 2 progress, 3 finished. BtnNextClick and
        /// BtnBackClick change it, and ShowPanel maps it to a panel and button states.
        /// </summary>
        private int _step;
        private readonly Logger _logger = Logger.GetInstance();
        /// <summary>
        /// One row per input item. Both views filter this same table, so changing a row's Selected
        /// value moves it from one view to the other.
        /// </summary>
        private DataTable _dataTable;
        /// <summary>
        /// Rows with Selected false, sorted by name. lvwPrivate reads its items from this view by
        /// position.
        /// </summary>
        private DataView _privateView;
        private TableLayoutPanel _tableLayoutPanel1;
        /// <summary>
        /// Rows with Selected true, sorted by name. lvwSynch reads its items from this view by
        /// position.
        /// </summary>
        private DataView _selectedView;
        private IContainer components;
        internal ToolTip ToolTip1;
        internal Button btnCancel;
        internal Button btnRemoveAll;
        internal Button btnRemove;
        internal Button btnAdd;
        internal Button btnAddAll;
        internal ListView lvwSynch;
        internal ListView lvwPrivate;
        internal Timer Timer1;
        internal ProgressBar pbFront;
        internal ProgressBar pbBack;
        internal Label lblProgress2;
        internal Label lblProgress;
        internal Button btnBack;
        internal Panel pnl1;
        internal Panel pnl2;
        internal Panel pnlProgress;
        internal Panel pnl0;
        internal Button btnNext;
        internal Panel pnl3;
        internal Label lblSynch;
        internal Label lblPrivate;
        internal Label lblIntro2;
        internal Label lblIntro1;
        internal GroupBox grpLine1;
        internal Button btnFinish;
        internal Label Label2;
        internal ColumnHeader ColumnHeader1;
        internal ColumnHeader ColumnHeader2;
        internal ColumnHeader ColumnHeader3;
        internal ColumnHeader ColumnHeader4;
        internal Label lblIntro3;
        internal Label lblIntro0;
#region FORM AND CONTROL DEFINITIONS

        public InitForm()
        {
            // Exceptions from building the controls are logged rather than rethrown, so the
            // constructor still returns.
            try
            {
                InitializeComponent();
            }catch (Exception ex)
            {
                Logger.GetInstance().Error("InitForm", ex.ToString());
            }
            //do this make sure virtual mode really happens
            lvwPrivate.VirtualMode = true;
            lvwSynch.VirtualMode = true;
        }

        /// <summary>
        /// Disposes the component container, which owns ToolTip1 and Timer1, before the base form
        /// disposes its child controls.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Creates every control and wires all event handlers at the end. The four page panels pnl0
        /// to pnl3 share the same location and size, so which page shows depends only on z-order,
        /// which is later set with BringToFront.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough]
        private void InitializeComponent()
        {
            components = new Container();
            ToolTip1 = new ToolTip(components);
            btnRemoveAll = new Button();
            btnRemove = new Button();
            btnAdd = new Button();
            btnAddAll = new Button();
            lvwSynch = new ListView();
            ColumnHeader2 = new ColumnHeader();
            ColumnHeader3 = new ColumnHeader();
            lvwPrivate = new ListView();
            ColumnHeader1 = new ColumnHeader();
            ColumnHeader4 = new ColumnHeader();
            btnCancel = new Button();
            btnNext = new Button();
            pnl1 = new Panel();
            lblSynch = new Label();
            lblPrivate = new Label();
            pnl2 = new Panel();
            pnlProgress = new Panel();
            pbFront = new ProgressBar();
            pbBack = new ProgressBar();
            lblProgress2 = new Label();
            lblProgress = new Label();
            pnl0 = new Panel();
            _tableLayoutPanel1 = new TableLayoutPanel();
            lblIntro0 = new Label();
            lblIntro3 = new Label();
            lblIntro1 = new Label();
            lblIntro2 = new Label();
            btnBack = new Button();
            pnl3 = new Panel();
            Label2 = new Label();
            grpLine1 = new GroupBox();
            btnFinish = new Button();
            Timer1 = new Timer(components);
            pnl1.SuspendLayout();
            pnl2.SuspendLayout();
            pnlProgress.SuspendLayout();
            pnl0.SuspendLayout();
            _tableLayoutPanel1.SuspendLayout();
            pnl3.SuspendLayout();
            SuspendLayout();
            // btnRemoveAll
            btnRemoveAll.Location = new Point(208, 172);
            btnRemoveAll.Name = "btnRemoveAll";
            btnRemoveAll.Size = new Size(32, 23);
            btnRemoveAll.TabIndex = 14;
            btnRemoveAll.Text = "<<";
            ToolTip1.SetToolTip(btnRemoveAll, "Remove All");
            // btnRemove
            btnRemove.Location = new Point(208, 140);
            btnRemove.Name = "btnRemove";
            btnRemove.Size = new Size(32, 23);
            btnRemove.TabIndex = 13;
            btnRemove.Text = "< ";
            ToolTip1.SetToolTip(btnRemove, "Remove");
            // btnAdd
            btnAdd.Location = new Point(208, 52);
            btnAdd.Name = "btnAdd";
            btnAdd.Size = new Size(32, 23);
            btnAdd.TabIndex = 12;
            btnAdd.Text = "> ";
            ToolTip1.SetToolTip(btnAdd, "Add");
            // btnAddAll
            btnAddAll.Location = new Point(208, 84);
            btnAddAll.Name = "btnAddAll";
            btnAddAll.Size = new Size(32, 23);
            btnAddAll.TabIndex = 11;
            btnAddAll.Text = ">>";
            ToolTip1.SetToolTip(btnAddAll, "Add All");
            // lvwSynch
            lvwSynch.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left;
            lvwSynch.Columns.AddRange(new[] {ColumnHeader2, ColumnHeader3});
            lvwSynch.HeaderStyle = ColumnHeaderStyle.None;
            lvwSynch.Location = new Point(256, 20);
            lvwSynch.Name = "lvwSynch";
            lvwSynch.Size = new Size(176, 222);
            lvwSynch.TabIndex = 10;
            ToolTip1.SetToolTip(lvwSynch, "Changes to these Contacts will be synchronized by CRM Tools");
            lvwSynch.UseCompatibleStateImageBehavior = false;
            lvwSynch.View = View.Details;
            ColumnHeader2.Text = "";
            ColumnHeader3.Text = "";
            ColumnHeader3.Width = 0;
            // lvwPrivate
            lvwPrivate.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left;
            lvwPrivate.Columns.AddRange(new[] {ColumnHeader1, ColumnHeader4});
            lvwPrivate.HeaderStyle = ColumnHeaderStyle.None;
            lvwPrivate.Location = new Point(16, 20);
            lvwPrivate.Name = "lvwPrivate";
            lvwPrivate.Size = new Size(176, 222);
            lvwPrivate.Sorting = SortOrder.Ascending;
            lvwPrivate.TabIndex = 9;
            ToolTip1.SetToolTip(lvwPrivate, "Contacts marked 'Private' will not be synchronized");
            lvwPrivate.UseCompatibleStateImageBehavior = false;
            lvwPrivate.View = View.Details;
            ColumnHeader1.Text = "";
            ColumnHeader4.Text = "";
            ColumnHeader4.Width = 0;
            // btnCancel
            btnCancel.Anchor = AnchorStyles.Bottom;
            btnCancel.Font = new Font("Tahoma", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
            btnCancel.Location = new Point(320, 278);
            btnCancel.Name = "btnCancel";
            btnCancel.Size = new Size(75, 23);
            btnCancel.TabIndex = 12;
            btnCancel.Text = "Cancel";
            // btnNext
            btnNext.Anchor = AnchorStyles.Bottom;
            btnNext.Font = new Font("Tahoma", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
            btnNext.Location = new Point(224, 278);
            btnNext.Name = "btnNext";
            btnNext.Size = new Size(75, 23);
            btnNext.TabIndex = 11;
            btnNext.Text = "Next >";
            // pnl1
            pnl1.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            pnl1.Controls.Add(lblSynch);
            pnl1.Controls.Add(lblPrivate);
            pnl1.Controls.Add(btnRemoveAll);
            pnl1.Controls.Add(btnRemove);
            pnl1.Controls.Add(btnAdd);
            pnl1.Controls.Add(btnAddAll);
            pnl1.Controls.Add(lvwSynch);
            pnl1.Controls.Add(lvwPrivate);
            pnl1.Location = new Point(0, 0);
            pnl1.Name = "pnl1";
            pnl1.Size = new Size(448, 254);
            pnl1.TabIndex = 13;
            // lblSynch
            lblSynch.Location = new Point(256, 4);
            lblSynch.Name = "lblSynch";
            lblSynch.Size = new Size(176, 16);
            lblSynch.TabIndex = 16;
            lblSynch.Text = "Synchronize to server";
            // lblPrivate
            lblPrivate.Location = new Point(16, 4);
            lblPrivate.Name = "lblPrivate";
            lblPrivate.Size = new Size(176, 16);
            lblPrivate.TabIndex = 15;
            lblPrivate.Text = "Private - do not synchronize";
            // pnl2
            pnl2.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            pnl2.Controls.Add(pnlProgress);
            pnl2.Controls.Add(lblProgress2);
            pnl2.Controls.Add(lblProgress);
            pnl2.Location = new Point(0, 0);
            pnl2.Name = "pnl2";
            pnl2.Size = new Size(448, 254);
            pnl2.TabIndex = 20;
            // pnlProgress
            pnlProgress.Controls.Add(pbFront);
            pnlProgress.Controls.Add(pbBack);
            pnlProgress.Location = new Point(64, 64);
            pnlProgress.Name = "pnlProgress";
            pnlProgress.Size = new Size(312, 24);
            pnlProgress.TabIndex = 6;
            // pbFront
            pbFront.Location = new Point(0, 0);
            pbFront.Name = "pbFront";
            pbFront.Size = new Size(312, 16);
            pbFront.TabIndex = 8;
            pbFront.Visible = false;
            // pbBack
            pbBack.Location = new Point(0, 0);
            pbBack.Name = "pbBack";
            pbBack.Size = new Size(312, 16);
            pbBack.TabIndex = 6;
            // lblProgress2
            lblProgress2.Font = new Font("Tahoma", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
            lblProgress2.Location = new Point(64, 96);
            lblProgress2.Name = "lblProgress2";
            lblProgress2.Size = new Size(312, 40);
            lblProgress2.TabIndex = 2;
            lblProgress2.Text = "Assembling Outlook Contacts";
            // lblProgress
            lblProgress.Font = new Font("Tahoma", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
            lblProgress.Location = new Point(64, 40);
            lblProgress.Name = "lblProgress";
            lblProgress.Size = new Size(312, 24);
            lblProgress.TabIndex = 1;
            lblProgress.Text = "Synchronizing Contacts...";
            // pnl0
            pnl0.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            pnl0.Controls.Add(_tableLayoutPanel1);
            pnl0.Location = new Point(0, 0);
            pnl0.Name = "pnl0";
            pnl0.Size = new Size(448, 254);
            pnl0.TabIndex = 21;
            // _tableLayoutPanel1
            _tableLayoutPanel1.ColumnCount = 1;
            _tableLayoutPanel1.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100f));
            _tableLayoutPanel1.Controls.Add(lblIntro0, 0, 0);
            _tableLayoutPanel1.Controls.Add(lblIntro3, 0, 6);
            _tableLayoutPanel1.Controls.Add(lblIntro1, 0, 2);
            _tableLayoutPanel1.Controls.Add(lblIntro2, 0, 4);
            _tableLayoutPanel1.Location = new Point(44, 24);
            _tableLayoutPanel1.Name = "_tableLayoutPanel1";
            _tableLayoutPanel1.RowCount = 7;
            _tableLayoutPanel1.RowStyles.Add(new RowStyle());
            _tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 12f));
            _tableLayoutPanel1.RowStyles.Add(new RowStyle());
            _tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
            _tableLayoutPanel1.RowStyles.Add(new RowStyle());
            _tableLayoutPanel1.RowStyles.Add(new RowStyle(SizeType.Absolute, 10f));
            _tableLayoutPanel1.RowStyles.Add(new RowStyle());
            _tableLayoutPanel1.Size = new Size(361, 226);
            _tableLayoutPanel1.TabIndex = 4;
            // lblIntro0
            lblIntro0.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            lblIntro0.AutoSize = true;
            lblIntro0.Font = new Font("Tahoma", 9.75f, FontStyle.Bold, GraphicsUnit.Point, 0);
            lblIntro0.Location = new Point(3, 0);
            lblIntro0.Name = "lblIntro0";
            lblIntro0.Size = new Size(355, 16);
            lblIntro0.TabIndex = 2;
            lblIntro0.Text = "Initializing Contact Synchronization";
            lblIntro0.TextAlign = ContentAlignment.MiddleCenter;
            // lblIntro3
            lblIntro3.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            lblIntro3.AutoSize = true;
            lblIntro3.Font = new Font("Tahoma", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
            lblIntro3.Location = new Point(3, 87);
            lblIntro3.Name = "lblIntro3";
            lblIntro3.Size = new Size(355, 26);
            lblIntro3.TabIndex = 3;
            lblIntro3.Text = "To enable synchronization for a Contact that was originally skipped just clear the 'Private' checkbox.";
            // lblIntro1
            lblIntro1.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            lblIntro1.AutoSize = true;
            lblIntro1.Font = new Font("Tahoma", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
            lblIntro1.Location = new Point(3, 28);
            lblIntro1.Name = "lblIntro1";
            lblIntro1.Size = new Size(355, 26);
            lblIntro1.TabIndex = 0;
            lblIntro1.Text = "This wizard will help you prepare your existing Contacts to synchronize with the server";
            // lblIntro2
            lblIntro2.Anchor = AnchorStyles.Left | AnchorStyles.Right;
            lblIntro2.AutoSize = true;
            lblIntro2.Font = new Font("Tahoma", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
            lblIntro2.Location = new Point(3, 64);
            lblIntro2.Name = "lblIntro2";
            lblIntro2.Size = new Size(355, 13);
            lblIntro2.TabIndex = 1;
            lblIntro2.Text = "Contacts that you don't want to sync will be marked 'Private'.";
            // btnBack
            btnBack.Anchor = AnchorStyles.Bottom;
            btnBack.Enabled = false;
            btnBack.Font = new Font("Tahoma", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
            btnBack.Location = new Point(143, 278);
            btnBack.Name = "btnBack";
            btnBack.Size = new Size(75, 23);
            btnBack.TabIndex = 22;
            btnBack.Text = "< Back";
            // pnl3
            pnl3.Anchor = AnchorStyles.Top | AnchorStyles.Bottom | AnchorStyles.Left | AnchorStyles.Right;
            pnl3.Controls.Add(Label2);
            pnl3.Location = new Point(0, 0);
            pnl3.Name = "pnl3";
            pnl3.Size = new Size(448, 254);
            pnl3.TabIndex = 24;
            // Label2
            Label2.Location = new Point(176, 64);
            Label2.Name = "Label2";
            Label2.Size = new Size(120, 56);
            Label2.TabIndex = 0;
            Label2.Text = "Initial Synch Finished!";
            // grpLine1
            grpLine1.Anchor = AnchorStyles.Bottom | AnchorStyles.Left;
            grpLine1.Location = new Point(0, 256);
            grpLine1.Name = "grpLine1";
            grpLine1.Size = new Size(448, 8);
            grpLine1.TabIndex = 25;
            grpLine1.TabStop = false;
            // btnFinish
            btnFinish.Location = new Point(320, 280);
            btnFinish.Name = "btnFinish";
            btnFinish.Size = new Size(75, 23);
            btnFinish.TabIndex = 26;
            btnFinish.TabStop = false;
            btnFinish.Text = "Finish";
            btnFinish.Visible = false;
            // InitForm
            AutoScaleBaseSize = new Size(5, 14);
            ClientSize = new Size(450, 322);
            Controls.Add(pnl0);
            Controls.Add(pnl2);
            Controls.Add(pnl3);
            Controls.Add(pnl1);
            Controls.Add(grpLine1);
            Controls.Add(btnBack);
            Controls.Add(btnCancel);
            Controls.Add(btnNext);
            Controls.Add(btnFinish);
            Font = new Font("Tahoma", 8.25f, FontStyle.Regular, GraphicsUnit.Point, 0);
            FormBorderStyle = FormBorderStyle.FixedSingle;
            MaximumSize = new Size(456, 1000);
            MinimumSize = new Size(456, 350);
            Name = "InitForm";
            StartPosition = FormStartPosition.CenterParent;
            Text = "Initialize Synch - Contacts";
            pnl1.ResumeLayout(false);
            pnl2.ResumeLayout(false);
            pnlProgress.ResumeLayout(false);
            pnl0.ResumeLayout(false);
            _tableLayoutPanel1.ResumeLayout(false);
            _tableLayoutPanel1.PerformLayout();
            pnl3.ResumeLayout(false);
            ResumeLayout(false);
            btnCancel.Click += BtnCancelClick;
            Load += FormLoad;
            btnAdd.Click += BtnAddClick;
            btnAddAll.Click += BtnAddAllClick;
            btnRemove.Click += BtnRemoveClick;
            btnRemoveAll.Click += BtnRemoveAllClick;
            Timer1.Tick += Timer1Tick;
            btnBack.Click += BtnBackClick;
            btnNext.Click += BtnNextClick;
            btnFinish.Click += BtnFinishClick;
            lvwPrivate.DoubleClick += LvwPrivateDoubleClick;
            lvwPrivate.RetrieveVirtualItem += LvwPrivateRetrieveVirtualItem;
            lvwSynch.DoubleClick += LvwSynchDoubleClick;
            lvwSynch.RetrieveVirtualItem += LvwSynchRetrieveVirtualItem;
        }
        /// <summary>
        /// Asks for confirmation first; any answer other than Yes leaves the wizard open as it was.
        /// </summary>
        private void BtnCancelClick(object sender, EventArgs e)
        {
            _logger.Info("btnCancel_Click", "");
            // The prompt format receives ItemType as argument 0 and a newline as argument 1.
            if (MessageBox.Show(string.Format(Resources.cancel_prompt, ItemType, System.Environment.NewLine),
                                Resources.app_name, MessageBoxButtons.YesNo, MessageBoxIcon.Question) !=
                DialogResult.Yes) return;
            //some code in ribbon needed to fully cancel the synch
            Globals.Connect.InitCancel(sender, e);
            // DialogResult is not set here, so a modal form closed this way reports Cancel.
            Close();
        }
        /// <summary>
        /// With no contacts (or events), the selection steps are skipped. _step is set to 3 so the
        /// relabelled OK button goes straight to the finished case in BtnNextClick.
        /// </summary>
        private void FormLoad(object sender, EventArgs e)
        {
            //show intro panel
            try
            {
                // All pages share the same bounds, so bringing pnl0 forward is what shows the
                // intro.
                pnl0.BringToFront();
                Text = string.Format("{0} - {1}", Resources.initial_synch, ItemType);
                // The list checked is the one for ItemType.
                if (ItemType == Globals.SynchType.Calendar ? CallBackEvents == null || CallBackEvents.Count == 0 : Contacts == null || Contacts.Count == 0)
                {
                    // LoadTable is skipped on this path, so both views stay null and both
                    // VirtualListSize values stay at their default of 0. The list views therefore
                    // never request items.
                    lblIntro0.Text = Resources.contacts_intro_0a;
                    lblIntro1.Text = Resources.contacts_intro_1a;
                    lblIntro2.Text = Resources.contacts_intro_2a;
                    lblIntro3.Text = Resources.contacts_intro_3a;
                    btnBack.Visible = false;
                    btnNext.Text = "&OK";
                    // ShowPanel is not called, so the intro panel stays visible until the
                    // relabelled button is clicked.
                    _step = 3;
                }
                else
                {
                    lblIntro0.Text = Resources.contacts_intro_0;
                    lblIntro1.Text = Resources.contacts_intro_1;
                    lblIntro2.Text = Resources.contacts_intro_2;
                    lblIntro3.Text = Resources.contacts_intro_3;
                    // Builds the table and views and sizes both virtual lists; both lists start
                    // with every item on the private side.
                    LoadTable();
                }
                // The first column takes the list width less 40 pixels, while the second column
                // keeps the zero width set in InitializeComponent. For example, a list 176 wide
                // gets a 136-pixel name column.
                lvwPrivate.View = View.Details;
                lvwPrivate.Columns[0].Width = lvwPrivate.Width - 40;
                lvwSynch.View = View.Details;
                lvwSynch.Columns[0].Width = lvwSynch.Width - 40;
            }
            catch (Exception ex)
            {
                _logger.Error("InitForm.InitFormLoad", ex.ToString());
            }
        }
#endregion
#region LOAD DATA
        /// <summary>
        /// Fills the table from the list that ItemType picks, one row per item in input order.
        /// Every row starts with Selected false, so all items begin on the private side.
        /// </summary>
        private void LoadTable()
        {
            try
            {
                _dataTable = new DataTable {TableName = "List"};
                _dataTable.Columns.Add("Name", typeof (string));
                _dataTable.Columns.Add("SynchID", typeof (string));
                // Holds CallBackID or ContactID. UpdatePrivateFlag sorts by this column.
                _dataTable.Columns.Add("ServerID", typeof (int));
                _dataTable.Columns.Add("Selected", typeof (bool));
                //the ArrayIndex is needed because of sorting
                _dataTable.Columns.Add("ArrayIndex", typeof (int));

                if (ItemType == Globals.SynchType.Calendar)
                {
                    // ReSharper disable LoopCanBeConvertedToQuery
                    for (int i = 0; i < CallBackEvents.Count; i++)
                    {
                        CallBackEvent thisEvent = CallBackEvents[i];
                        DataRow thisRow = _dataTable.NewRow();
                        // The display name combines the event name and its start, formatted by
                        // GetEventName.
                        thisRow[0] = GetEventName(thisEvent);
                        thisRow[1] = thisEvent.SynchID;
                        thisRow[2] = thisEvent.CallBackID;
                        thisRow[3] = false;
                        // For example, the third input item gets ArrayIndex 2. GetSelectedContacts
                        // or GetSelectedEvents later use it to fetch Contacts[2] or
                        // CallBackEvents[2], whatever that item's place in name order.
                        thisRow[4] = i;
                        _dataTable.Rows.Add(thisRow);
                    }
                }
                else
                {
                    for (int i = 0; i < Contacts.Count; i++)
                    {
                        Contact thisContact = Contacts[i];
                        DataRow thisRow = _dataTable.NewRow();
                        thisRow[0] = GetName(thisContact);
                        thisRow[1] = thisContact.SynchID;
                        thisRow[2] = thisContact.ContactID;
                        thisRow[3] = false;
                        thisRow[4] = i;
                        _dataTable.Rows.Add(thisRow);
                    }
                    // ReSharper restore LoopCanBeConvertedToQuery
                }
                // The views are live filters on one table, so flipping Selected moves a row
                // without rebuilding anything. Each VirtualListSize must equal its view's Count,
                // because the list views ask for items by index.
                _privateView = new DataView(_dataTable) { RowFilter = "[Selected]=False", Sort = "[Name] ASC" };
                lvwPrivate.VirtualListSize = _privateView.Count;
                _selectedView = new DataView(_dataTable) { RowFilter = "[Selected]=True", Sort = "[Name] ASC" };
                lvwSynch.VirtualListSize = _selectedView.Count;

            }catch (Exception ex)
            {
                // On failure the views may be null or only partly built. Only the exception
                // message is logged, and the form stays open.
                _logger.Error("frmInit.LoadTable", ex.Message);
            }
        }
        #endregion
#region MOVE DATA BETWEEN LISTVIEWS
        private void BtnAddClick(object sender, EventArgs e)
        {
            //move the selection from private to synch
           MoveSelected(lvwPrivate, lvwSynch);
        }
        private void BtnAddAllClick(object sender, EventArgs e)
        {
            //move everything from private to synch
           MoveAll(lvwPrivate, lvwSynch);
        }
        /// <summary>
        /// Remove reverses Add by passing the lists the other way round. MoveSelected and MoveAll
        /// work out which view to edit from the source list's Name.
        /// </summary>
        private void BtnRemoveClick(object sender, EventArgs e)
        {
            MoveSelected(lvwSynch, lvwPrivate);
        }
        private void BtnRemoveAllClick(object sender, EventArgs e)
        {
            MoveAll(lvwSynch, lvwPrivate);
        }
        //move selected contacts
        private void MoveSelected(ListView lvSource, ListView lvTarget)
        {
            try
            {
                // With nothing selected in the source list, a warning box is shown and no row
                // changes.
                if (lvSource.SelectedIndices.Count == 0)
                {
                    MessageBox.Show(Resources.Nothing_selected, Resources.app_name, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    return;
                }
                // Walks the selected indices from the end. Each flip drops a row from the source
                // view and shifts later rows down by one, so working backwards keeps earlier
                // indices valid. For example, with 2 and 5 selected, row 5 moves first and row 2
                // is still at position 2.
                for (int i = lvSource.SelectedIndices.Count-1;  i >=0; i--)
                {
                    int recNum = lvSource.SelectedIndices[i];
                    // The view is chosen by comparing against the Name given in
                    // InitializeComponent, so that name and this string must stay in step.
                    DataRowView thisRow = lvSource.Name == "lvwPrivate" ? _privateView[recNum] : _selectedView[recNum];
                    // Toggling flips false to true when moving out of the private list and true to
                    // false when moving out of the synch list.
                    thisRow["Selected"] = !Convert.ToBoolean(thisRow["Selected"]);
                    // The sizes change by one per row so that each list's VirtualListSize keeps
                    // matching its view's Count.
                    lvSource.VirtualListSize -= 1;
                    lvTarget.VirtualListSize += 1;
                }
                // Repainting makes both virtual lists fetch their items again from the changed
                // views.
                lvSource.Invalidate();
                lvTarget.Invalidate();

            }catch(Exception ex)
               {
                _logger.Error("InitForm.MoveSelected",ex.ToString());
            }
        }
        //move all contacts
        private void MoveAll(ListView lvSource, ListView lvTarget)
        {
            try
            {
                // Stays false for the synch-to-private direction; only a private source sets it to
                // true.
                bool selected= false;
                DataView dv;
                //convert private to synch, selected = true
                if (lvSource.Name.Equals("lvwPrivate"))
                {
                    dv = _privateView;
                    selected = true;
                }
                else
                {
                    dv = _selectedView;
                }
                // Counts down because each assignment removes the row from the filtered view dv.
                // For example, with 3 rows, i runs 2, 1, 0, and each row leaves dv as it is
                // changed.
                for (int i = dv.Count-1; i >=0; i--)
                     {
                    dv[i]["Selected"] = selected;
                }
                // After the loop every row shares the same Selected value, so the source list is
                // empty and the target holds every table row.
                lvSource.VirtualListSize = 0;
                lvTarget.VirtualListSize = _dataTable.Rows.Count;
                lvSource.Invalidate();
                lvTarget.Invalidate();

            }
            catch (Exception ex)
            {
                _logger.Error("InitForm.MoveSelected", ex.ToString());
            }}
#endregion
#region  Progress Bar
        /// <summary>
        /// Animates a bar made of two stacked progress bars: pbFront is reset to zero at full
        /// width, laid over pbBack and driven by Timer1. Returns at once if the timer is already
        /// running, so repeated calls do not restart the animation.
        /// </summary>
        private void StartProgress()
        {
            if (Timer1.Enabled) return;
            pbFront.Left = 0;
            pbFront.Value = 0;
            pbFront.Width = pbBack.Width;
            pbFront.BringToFront();
            pbFront.Visible = true;
            Timer1.Enabled = true;

        }
        /// <summary>
        /// Each tick runs one of three phases. pbFront fills by PerformStep up to Maximum, which
        /// takes 10 ticks with the default Maximum 100 and Step 10. It then slides 20 pixels right
        /// per tick; with pbBack 312 wide, Left goes from 0 to 320 in 16 ticks. Finally it resets
        /// to empty at full width.
        /// </summary>
        private void Timer1Tick(object sender, EventArgs e)
        {
            if (pbFront.Value < pbFront.Maximum)  
                {
                pbFront.PerformStep();
                pbFront.Refresh();
            }
            else if (pbFront.Left < pbBack.Width)
            {
                pbFront.Left = pbFront.Left + 20;
                pbFront.Width = pbFront.Width - 20;
            }
            else {
                pbFront.Value = 0;
                pbFront.Left = 0;
                pbFront.Width = pbBack.Width;
            }
        }
        #endregion
#region FORMATTING
        /// <summary>
        /// Steps back one page but never below 0. BtnNextClick also calls this when the user
        /// declines an empty selection, which takes _step from 2 back to 1.
        /// </summary>
        private void BtnBackClick(object sender, EventArgs e)
        {
            if (_step>0) _step--;
            ShowPanel();            
        }
        /// <summary>
        /// Maps _step to the front panel and the button states. A value outside 0 to 3 changes
        /// nothing.
        /// </summary>
        void ShowPanel()
        {
           switch (_step)
            {
                case 0: //intro
                    {
                        pnl0.BringToFront();
                        btnBack.Enabled = false;
                        btnNext.Enabled = true;
                        break;
                    }
                case 1: //select which contacts to sync
                    {
                        pnl1.BringToFront();
                        btnBack.Enabled = true;
                        btnNext.Enabled = true;
                        break;
                    }              
                case 2: //sync them
                    {
                        // Only Calendar gets the appointment texts; any other ItemType shows the
                        // contact texts.
                        if (ItemType == Globals.SynchType.Calendar)
                        {
                            lblProgress.Text = Resources.Synchronizing_Appointments;
                            lblProgress2.Text = Resources.Assembling_Outlook_Appointments;
                        } else
                        {
                            lblProgress.Text = Resources.synchronizing_contacts;
                            lblProgress2.Text = Resources.Assembling_Outlook_Contacts;
                        }
                        pnl2.BringToFront();
                        btnBack.Enabled = false;
                        btnNext.Enabled = false;
                        break;
                    }
                case 3: //finished
                    {
                        // The finished page swaps Cancel for Finish in the same place, so Finish
                        // is moved onto btnCancel's position rather than staying at its designer
                        // location.
                        pnl3.BringToFront();
                        btnBack.Visible = false;
                        btnNext.Visible = false;
                        btnCancel.Visible = false;
                        btnFinish.Top = btnCancel.Top;
                        btnFinish.Left = btnCancel.Left;
                        btnFinish.Enabled = true;
                        btnFinish.Visible = true;
                        btnFinish.Refresh();
                        break;
                     }
            }
        }
        /// <summary>
        /// From step 0 it shows the selection page. From step 1 it shows the progress page, saves
        /// the selections, builds the selected list, sets DialogResult and hides the form so the
        /// caller can read SelectedContacts or SelectedEvents. At step 3 it only sets DialogResult
        /// to OK.
        /// </summary>
        private void BtnNextClick(object sender, EventArgs e)
        {
            try
            {
                switch (_step)
                {
                    case 0: //we are looking at the dialog box BEFORE select
                        {
                            _step++;
                            ShowPanel();
                            break;
                        }
                    case 1:
                        {
                            //need to de-select the private, unselect the synched
                            _step++;
                            ShowPanel();
                            StartProgress();
                            // Overrides the progress text that ShowPanel just set, while the flags
                            // are written.
                            lblProgress.Text = Resources.Saving_selections;
                            UpdatePrivateFlag();
                            // Processes pending messages so the progress page and the timer-driven
                            // bar get painted at this point.
                            Application.DoEvents();
                            // Only Contacts takes the contact path; every other ItemType, Calendar
                            // included, reads the event list.
                            if (ItemType == Globals.SynchType.Contacts)
                            {
                                SelectedContacts = GetSelectedContacts();
                                // An empty selection asks whether to continue. OK accepts it as a
                                // finished initialization, while Cancel stops the progress timer
                                // and returns to the selection page.
                                if (SelectedContacts == null)
                                {
                                    DialogResult res = MessageBox.Show(Resources.no_Contacts_to_sync + Environment.NewLine + Resources.Continue_anyway, Resources.app_name, MessageBoxButtons.OKCancel, MessageBoxIcon.Question);
                                    if (res == DialogResult.OK)
                                    {
                                        DialogResult = DialogResult.OK; //the fact you got here means we're initializing
                                    }
                                    else
                                    {
                                        //go back to the form so they can do it again
                                        Timer1.Enabled = false;
                                        // BtnBackClick takes _step from 2 to 1 and shows the
                                        // selection page again. The return skips Hide so the
                                        // dialog stays open.
                                        BtnBackClick(sender, e);
                                        return;
                                    }
                                }
                                else if (SelectedContacts.Count < 1)
                                {
                                    DialogResult res = MessageBox.Show(Resources.no_Contacts_to_sync + Environment.NewLine + Resources.Continue_anyway, Resources.app_name, MessageBoxButtons.OKCancel, MessageBoxIcon.Question);
                                    if (res == DialogResult.OK)
                                    {
                                        DialogResult = DialogResult.OK; //the fact you got here means we're initializing
                                    }
                                    else
                                    {
                                        //go back to the form so they can do it again
                                        Timer1.Enabled = false;
                                        BtnBackClick(sender, e);
                                        return;
                                    }
                                }
                                else if (SelectedContacts.Count > 0)
                                {
                                    DialogResult = DialogResult.OK;
                                }
                                else
                                {
                                    DialogResult = DialogResult.Cancel;
                                }
                            }
                            else
                            {
                                SelectedEvents = GetSelectedEvents();
                                // Same handling as the contact path, with the appointment wording
                                // in the prompt.
                                if (SelectedEvents == null)
                                {
                                    DialogResult res = MessageBox.Show(Resources.no_Appointments_to_sync + Environment.NewLine + Resources.Continue_anyway, Resources.app_name, MessageBoxButtons.OKCancel, MessageBoxIcon.Question);
                                    if (res == DialogResult.OK)
                                    {
                                        DialogResult = DialogResult.OK; //the fact you got here means we're initializing
                                    }
                                    else
                                    {
                                        //go back to the form so they can do it again
                                        Timer1.Enabled = false;
                                        BtnBackClick(sender, e);
                                        return;
                                    }
                                }
                                else if (SelectedEvents.Count < 1)
                                {
                                    DialogResult res = MessageBox.Show(Resources.no_Appointments_to_sync + Environment.NewLine + Resources.Continue_anyway, Resources.app_name, MessageBoxButtons.OKCancel, MessageBoxIcon.Question);
                                    if (res == DialogResult.OK)
                                    {
                                        DialogResult = DialogResult.OK; //the fact you got here means we're initializing
                                    }
                                    else
                                    {
                                        //go back to the form so they can do it again
                                        Timer1.Enabled = false;
                                        BtnBackClick(sender, e);
                                        return;
                                    }
                                }
                                else if (SelectedEvents.Count > 0)
                                {
                                    DialogResult = DialogResult.OK;
                                }
                                else
                                {
                                    DialogResult = DialogResult.Cancel;
                                }

                            }
                            //the calling procedure will save to the report object
                            Hide();
                            break;
                        }
                    case 3: //finished
                        {
                            // Setting DialogResult on a form shown as a modal dialog ends the
                            // dialog with that value.
                            DialogResult = DialogResult.OK;
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                _logger.Error("frmInit.Next", ex.ToString());
            }
        }
        #endregion
#region UTILITIES
        /// <summary>
        /// Writes each item's sensitivity by SynchID: rows on the private side get Private and rows
        /// on the synch side get Normal. Each view is sorted by ServerID for the pass and then put
        /// back to name order, because the list views read these views by position.
        /// </summary>
        private void UpdatePrivateFlag()
        {
            try
            {
                // Sorted by ServerID ascending. The loop stops at the first row that has crossed
                // over to the synch side, so every row on the private side is marked Private.
                _privateView.Sort = "[ServerID] ASC";
                for (int i = 0; i < _privateView.Count; i++)
                {
                    DataRowView thisContact = _privateView[i];
                    if ((bool)thisContact["Selected"])
                    {
                        break;
                    }
                    Utils.SetSensitivity(Globals.Sensitivity.Private, thisContact["SynchID"].ToString());
                }
                // Restores the name order that lvwPrivate indexes by.
                _privateView.Sort = "Name ASC";
                // Descending order only affects the order of the Normal updates; every row in the
                // view is visited.
                _selectedView.Sort = "[ServerID] DESC";
                for (int i = 0; i < _selectedView.Count; i++)
                {
                    DataRowView thisContact = _selectedView[i];
                    Utils.SetSensitivity(Globals.Sensitivity.Normal, thisContact["SynchID"].ToString());
                }
                _selectedView.Sort = "[Name] ASC";

            }
            catch (Exception ex)
            {
                _logger.Error("InitForm.UpdatePrivateFlag", ex.ToString());
            }
        }
        /// <summary>
        /// Maps each synch-view row back to the input list through ArrayIndex. The result is an
        /// empty list, not null, when nothing is selected. If an index fails, the error is logged
        /// and the items gathered so far are returned.
        /// </summary>
        private List<Contact> GetSelectedContacts()
        {
            List<Contact> returnList = new List<Contact>();
            try
            {

                for (int i = 0; i < _selectedView.Count; i++)
                {
                    int arrayIndex = Convert.ToInt32(_selectedView[i]["ArrayIndex"]);
                    returnList.Add(Contacts[arrayIndex]);
                }
            }catch (Exception ex)
            {
                _logger.Error("InitForm.GetSelectedContacts",ex.ToString());
            }
            return returnList;
        }
        /// <summary>
        /// Works like GetSelectedContacts but indexes into CallBackEvents, with the same name order
        /// and the same partial result on error.
        /// </summary>
        private List<CallBackEvent> GetSelectedEvents()
        {
            List<CallBackEvent> returnList = new List<CallBackEvent>();
            try
            {

                for (int i = 0; i < _selectedView.Count; i++)
                {
                    int arrayIndex = Convert.ToInt32(_selectedView[i]["ArrayIndex"]);
                    returnList.Add(CallBackEvents[arrayIndex]);
                }
            }
            catch (Exception ex)
            {
                _logger.Error("InitForm.GetSelectedEvents", ex.ToString());
            }
            return returnList;
        }
        /// <summary>
        /// Builds "Last, First" and strips the comma left by a missing part. "Smith" with no first
        /// name gives "Smith, ", trimmed to "Smith," and then "Smith". No last name with "Ann"
        /// gives ", Ann" and then "Ann". Both empty give ",", which becomes empty and falls back to
        /// Company.
        /// </summary>
        private string GetName(Contact thisContact)
        {
            try
            {
                string returnValue = (thisContact.LastName + ", " + thisContact.FirstName).Trim();
                if (returnValue.EndsWith(","))
                {
                    returnValue = returnValue.Substring(0, returnValue.Length - 1);
                }
                else if (returnValue.StartsWith(","))
                {
                    returnValue = returnValue.Substring(1).Trim(' ');
                }
                if (returnValue.Length == 0)
                {
                    returnValue = thisContact.Company;
                }
                return returnValue;
            }
            catch (Exception ex)
            {
                _logger.Error("InitForm.GetName", ex.ToString());
            }
                // Reached only after a logged exception, so the row gets an empty name.
                return "";
        }
        /// <summary>
        /// An IsAllDay value of 0 appends the start date and time in the current culture; any other
        /// value appends only the short date.
        /// </summary>
        private string GetEventName(CallBackEvent thisEvent)
        {
            string returnValue;
            if (thisEvent.IsAllDay == 0)
            {
                returnValue = thisEvent.EventName + " " + thisEvent.CallBackStart.ToString(CultureInfo.CurrentCulture);
            }
            else
            {
                returnValue = thisEvent.EventName + " " + thisEvent.CallBackStart.ToShortDateString();
            }
            return returnValue;
        }
        #endregion

        /// <summary>
        /// Sets OK before closing so the caller sees success rather than the Cancel that a plain
        /// Close gives.
        /// </summary>
        private void BtnFinishClick(object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
            Close();
        }

        /// <summary>
        /// Moves the selection like Add, but the guard avoids the warning box that MoveSelected
        /// shows when nothing is selected.
        /// </summary>
        private void LvwPrivateDoubleClick(object sender, EventArgs e)
        {
            if (lvwPrivate.SelectedIndices.Count > 0)
            {
                MoveSelected(lvwPrivate, lvwSynch);
            }
        }

        /// <summary>
        /// Supplies the row at e.ItemIndex from _privateView, putting the name in the first column
        /// and an empty subitem in the hidden second column. Any exception is caught and ignored.
        /// </summary>
        private void LvwPrivateRetrieveVirtualItem(object sender, RetrieveVirtualItemEventArgs e)
        {
            try
            {
                if (_privateView.Count.Equals(0) | (_privateView.Count < e.ItemIndex))
                {
                    return;
                }
                DataRowView recordSet = _privateView[e.ItemIndex];
                var item = new ListViewItem(recordSet[0].ToString());
                item.SubItems.Add("");
                e.Item = item;
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Moves the selection like Remove, but only when something is selected, so no warning box
        /// appears.
        /// </summary>
        private void LvwSynchDoubleClick(object sender, EventArgs e)
        {
            if (lvwSynch.SelectedIndices.Count > 0)
            {
                MoveSelected(lvwSynch, lvwPrivate);
            }
        }

        /// <summary>
        /// Works the same as the private handler but reads _selectedView, which backs lvwSynch.
        /// </summary>
        private void LvwSynchRetrieveVirtualItem(object sender, RetrieveVirtualItemEventArgs e)
        {
            try
            {
                if (_selectedView.Count.Equals(0) | (_selectedView.Count < e.ItemIndex))
                {
                    return;
                }
                DataRowView recordSet = _selectedView[e.ItemIndex];
                var item = new ListViewItem(recordSet[0].ToString());
                item.SubItems.Add("");
                e.Item = item;
            }
            catch (Exception)
            {
            }
        }
    }
}
