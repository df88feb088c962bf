/*
 * Shows a borderless, always-on-top popup in the lower-right corner of the primary screen's
 * working area and closes it three seconds later. The caller sets Message before showing the form.
 * The Load handler copies it into the body label, fills the heading from the app name resource and
 * starts the timer, whose first tick closes the form.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace CrmSynchAddIn.Forms
{
    public class Notification : TransDialog
    {
        public string Message;

        private Label _lblNotify;
        private System.Windows.Forms.Timer _timer1;
        private Label _lblHead;
        private System.ComponentModel.IContainer components;

        #region Constructor/Dispose

        public Notification() : base(true)
        {
            InitializeComponent();
        }

        protected override void Dispose(bool disposing)
        {    
            if (disposing) {
                if (components != null) {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        #endregion

        void NotificationLoad(object sender, EventArgs e)
        {
            // position the notification window in the lower right corner
            var screenWidth = Screen.PrimaryScreen.WorkingArea.Width;
            var screenHeight = Screen.PrimaryScreen.WorkingArea.Height;
            // With a 1920-pixel-wide working area and this 222-pixel-wide borderless form, Left
            // becomes 1698.
            Left = screenWidth - Width;
            Top = screenHeight - Height;

            _lblHead.Text = Properties.Resources.app_name;
            // Message is read only here, so changing it after Load does not change the label.
            _lblNotify.Text = Message;

            _timer1.Enabled = true;
        }

        void Timer1Tick(object sender, EventArgs e)
        {
            Close();
        }

        #region Designer

        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            _lblNotify = new Label();
            _timer1 = new System.Windows.Forms.Timer(components);
            _lblHead = new Label();
            SuspendLayout();
            // 
            // _lblNotify
            // 
            _lblNotify.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            _lblNotify.AutoEllipsis = true;
            _lblNotify.Location = new Point(12, 24);
            _lblNotify.Name = "_lblNotify";
            _lblNotify.Size = new Size(198, 37);
            _lblNotify.TabIndex = 0;
            _lblNotify.Text = "notification";
            // 
            // _timer1
            // 
            _timer1.Interval = 3000;
            _timer1.Tick += Timer1Tick;
            // 
            // _lblHead
            // 
            _lblHead.Anchor = AnchorStyles.Top | AnchorStyles.Left | AnchorStyles.Right;
            _lblHead.BackColor = SystemColors.GradientActiveCaption;
            _lblHead.Font = new Font("Tahoma", 8.25F, FontStyle.Bold, GraphicsUnit.Point, 0);
            _lblHead.Location = new Point(0, 2);
            _lblHead.Name = "_lblHead";
            _lblHead.Size = new Size(221, 22);
            _lblHead.TabIndex = 1;
            _lblHead.Text = "lblHead";
            // 
            // Notification
            // 
            AutoScaleBaseSize = new Size(5, 14);
            BackColor = SystemColors.GradientInactiveCaption;
            ClientSize = new Size(222, 70);
            Controls.Add(_lblHead);
            Controls.Add(_lblNotify);
            Font = new Font("Tahoma", 8.25F, FontStyle.Regular, GraphicsUnit.Point, 0);
            FormBorderStyle = FormBorderStyle.None;
            Name = "Notification";
            Text = "CRM Sync for Outlook";
            TopMost = true;
            Load += NotificationLoad;
            ResumeLayout(false);
        }

        #endregion

    }
}
