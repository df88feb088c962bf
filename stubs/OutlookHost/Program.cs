// Stands in for Outlook.exe: opens a store file, loads the CrmSynchAddIn COM add-in (the class carrying
// [ProgId("CrmSynchAddIn.Connect")]) and does the host's part and no more: the IDTExtensibility2 start-up and
// shutdown calls, the add-in's explorer ribbon (Outlook 14) or CommandBar menu (Outlook 12), a folder's items
// with delete and open-in-inspector (with the inspector ribbon).
// Usage: OutlookHost.exe <store.xml> [--version 14|12] [--addin CrmSynchAddIn.dll]
//                        [--click controlId|tag]... [--wait seconds] [--close]
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Extensibility;
using Microsoft.Office.Core;
using Outlook = Microsoft.Office.Interop.Outlook;

namespace OutlookHost
{
    static class Program
    {
        public static bool Failed;

        public static void Print(string line)
        {
            Console.WriteLine(line);
        }

        /// <summary>Office swallows an add-in's exceptions; the stand-in prints them and exits with 1.</summary>
        public static void Error(string what, Exception ex)
        {
            if (ex is TargetInvocationException && ex.InnerException != null) ex = ex.InnerException;
            Failed = true;
            Print("error in " + what + ": " + ex);
        }

        public static void Run(string what, Action action)
        {
            try { action(); }
            catch (Exception ex) { Error(what, ex); }
        }

        [STAThread]
        static void Main(string[] args)
        {
            string store = null, version = "14";
            string addin = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CrmSynchAddIn.dll");
            var clicks = new List<string>();
            double wait = -1;
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--version": version = args[++i]; break;
                    case "--addin": addin = args[++i]; break;
                    case "--click": clicks.Add(args[++i]); break;
                    case "--wait": wait = double.Parse(args[++i], CultureInfo.InvariantCulture); break;
                    case "--close": if (wait < 0) wait = 0; break;
                    default: store = args[i]; break;
                }
            }
            if (store == null)
            {
                Console.Error.WriteLine("usage: OutlookHost.exe <store.xml> [--version 14|12] [--addin CrmSynchAddIn.dll] [--click id]... [--wait seconds] [--close]");
                Environment.Exit(2);
            }
            Application.EnableVisualStyles();
            Application.ThreadException += (s, e) => Error("UI thread", e.Exception);
            Application.Run(new HostForm(Path.GetFullPath(store), int.Parse(version), Path.GetFullPath(addin), clicks, wait));
            // Outlook's process ends here, whatever threads the add-in left running.
            Environment.Exit(Failed ? 1 : 0);
        }
    }

    /// <summary>The explorer window.</summary>
    class HostForm : Form
    {
        /// <summary>
        /// Only these six default folders can be shown, with no subfolders or other folders of the
        /// store, where Outlook shows the whole folder tree.
        /// </summary>
        static readonly string[] FolderNames = { "Inbox", "Contacts", "Calendar", "Deleted Items", "Drafts", "Sent Items" };
        static readonly Outlook.OlDefaultFolders[] FolderIds =
        {
            Outlook.OlDefaultFolders.olFolderInbox, Outlook.OlDefaultFolders.olFolderContacts,
            Outlook.OlDefaultFolders.olFolderCalendar, Outlook.OlDefaultFolders.olFolderDeletedItems,
            Outlook.OlDefaultFolders.olFolderDrafts, Outlook.OlDefaultFolders.olFolderSentMail
        };

        public readonly int Version;
        readonly Outlook.Application _app;
        readonly Outlook.Explorer _explorer;
        readonly IDTExtensibility2 _addin;
        Array _custom = new object[0];
        readonly Dictionary<string, RibbonUI> _ribbons = new Dictionary<string, RibbonUI>();
        readonly MenuStrip _menu = new MenuStrip();
        readonly RibbonBar _ribbonBar;
        readonly ToolStripComboBox _folders = new ToolStripComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
        readonly ListView _list = new ListView { View = View.Details, FullRowSelect = true, MultiSelect = false, HideSelection = false, Dock = DockStyle.Fill };
        readonly List<string> _clicks;
        readonly double _wait;

        public HostForm(string storePath, int version, string addinPath, List<string> clicks, double wait)
        {
            Version = version;
            _clicks = clicks;
            _wait = wait;
            _app = new Outlook.Application(storePath, version + ".0.0.0");
            var inbox = _app.Session.GetDefaultFolder(Outlook.OlDefaultFolders.olFolderInbox);
            _explorer = _app.Explorers.Add(inbox, Outlook.OlFolderDisplayMode.olFolderDisplayNormal);
            Text = _explorer.Caption + " - Outlook " + version + " stand-in - " + storePath;
            Size = new Size(1000, 600);

            var type = Assembly.LoadFrom(addinPath).GetTypes().First(t =>
                t.GetCustomAttributes(typeof(ProgIdAttribute), false).Cast<ProgIdAttribute>().Any(a => a.Value == "CrmSynchAddIn.Connect"));
            _addin = (IDTExtensibility2)Activator.CreateInstance(type);
            Program.Run("OnConnection", () =>
            {
                _addin.OnConnection(_app, ext_ConnectMode.ext_cm_Startup, null, ref _custom);
                Program.Print("connected " + type.FullName + " (Outlook " + _app.Version + ")");
            });
            if (version >= 14)
                _ribbonBar = LoadRibbon("Microsoft.Outlook.Explorer", _explorer);

            _list.Columns.Add("Subject", 350);
            _list.Columns.Add("MessageClass", 160);
            _list.Columns.Add("EntryID", 420);
            _list.DoubleClick += (s, e) => OpenSelected();
            // A mail the add-in displays (MailItem.Display) opens in an inspector, as in Outlook.
            _app.ItemDisplayed += item => BeginInvoke((Action)(() => new InspectorForm(this, (Outlook.MailItem)item).Show(this)));
            _folders.Items.AddRange(FolderNames);
            _folders.SelectedIndexChanged += (s, e) => LoadItems();
            var bar = new ToolStrip { GripStyle = ToolStripGripStyle.Hidden, Dock = DockStyle.Top };
            bar.Items.Add(new ToolStripLabel("Folder:"));
            bar.Items.Add(_folders);
            bar.Items.Add("Open", null, (s, e) => OpenSelected());
            bar.Items.Add("Delete", null, (s, e) => DeleteSelected());
            bar.Items.Add("Refresh", null, (s, e) => RefreshView());
            // Docking runs from the last added control: menu or ribbon on top, then the host bar, then the list.
            Controls.Add(_list);
            Controls.Add(bar);
            if (_ribbonBar != null) Controls.Add(_ribbonBar);
            if (version < 14) Controls.Add(_menu);
            _folders.SelectedIndex = 0;

            Shown += (s, e) => StartupComplete();
            FormClosed += (s, e) => Shutdown();
        }

        /// <summary>Runs once the message loop runs, so the add-in finds the WinForms synchronization context.</summary>
        void StartupComplete()
        {
            Program.Run("OnStartupComplete", () =>
            {
                _addin.OnStartupComplete(ref _custom);
                Program.Print("startup complete");
            });
            RefreshView();
            BeginInvoke((Action)RunScript);
        }

        void RunScript()
        {
            foreach (var key in _clicks)
            {
                var item = AllItems(_ribbonBar == null ? null : _ribbonBar.Items).Concat(AllItems(_menu.Items))
                    .FirstOrDefault(i => i.Name == key || (i.Tag as string) == key);
                if (item != null && item.Enabled && item.Available)
                    item.PerformClick();
                else
                {
                    Program.Failed = true;
                    Program.Print("cannot click " + key + (item == null ? ": no such control" : ": hidden or disabled"));
                }
            }
            if (_wait < 0) return;
            var timer = new Timer { Interval = Math.Max(1, (int)(_wait * 1000)) };
            timer.Tick += (s, e) => { timer.Stop(); Close(); };
            timer.Start();
        }

        static IEnumerable<ToolStripItem> AllItems(ToolStripItemCollection items)
        {
            if (items == null) yield break;
            foreach (ToolStripItem item in items)
            {
                yield return item;
                var dropDown = item as ToolStripDropDownItem;
                if (dropDown != null)
                    foreach (var child in AllItems(dropDown.DropDownItems)) yield return child;
            }
        }

        void Shutdown()
        {
            Program.Run("Explorer.Close", () => _explorer.Close());
            Program.Run("Quit", () => _app.OnQuit());
            Program.Run("OnBeginShutdown", () => _addin.OnBeginShutdown(ref _custom));
            Program.Run("OnDisconnection", () => _addin.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref _custom));
            _app.SaveStore();
            Program.Print("closed");
        }

        /// <summary>Office asks for a ribbon id's XML and calls its onLoad once; every window of that id shares the IRibbonUI.</summary>
        public RibbonBar LoadRibbon(string ribbonId, object context)
        {
            RibbonUI ui;
            if (!_ribbons.TryGetValue(ribbonId, out ui))
            {
                string xml = null;
                var extensibility = _addin as IRibbonExtensibility;
                if (extensibility != null)
                    Program.Run("GetCustomUI", () => xml = extensibility.GetCustomUI(ribbonId));
                _ribbons[ribbonId] = ui = string.IsNullOrEmpty(xml) ? null : new RibbonUI(_addin, ribbonId, xml);
            }
            return ui == null ? null : ui.CreateBar(context);
        }

        /// <summary>
        /// The Outlook 12 menu is rebuilt from the CommandBars only here, at start-up and on
        /// Refresh, so controls the add-in adds, hides or disables later show no change until then,
        /// where Outlook shows such changes at once.
        /// </summary>
        public void RefreshView()
        {
            LoadItems();
            if (Version >= 14) return;
            // Outlook 12: the CommandBar controls the add-in put on this explorer.
            _menu.Items.Clear();
            foreach (CommandBar bar in _explorer.CommandBars)
                if (bar.Visible) AddControls(_menu.Items, bar.Controls);
        }

        void AddControls(ToolStripItemCollection items, CommandBarControls controls)
        {
            foreach (CommandBarControl control in controls)
            {
                if (control.BeginGroup && items.Count > 0) items.Add(new ToolStripSeparator());
                // A control that is neither a popup nor a button, such as a combo box, still
                // becomes a plain menu item that does nothing when clicked, where Outlook would
                // show the real control.
                var item = new ToolStripMenuItem(control.Caption) { Tag = control.Tag, ToolTipText = control.TooltipText, Enabled = control.Enabled, Available = control.Visible };
                var popup = control as CommandBarPopup;
                if (popup != null) AddControls(item.DropDownItems, popup.Controls);
                var button = control as CommandBarButton;
                if (button != null)
                    item.Click += (s, e) =>
                    {
                        Program.Print("clicked " + (button.Tag ?? button.Caption));
                        Program.Run("CommandBarButton.Click", button.Execute);
                    };
                items.Add(item);
            }
        }

        void LoadItems()
        {
            _list.Items.Clear();
            var folder = _app.Session.GetDefaultFolder(FolderIds[_folders.SelectedIndex]);
            foreach (object item in folder.Items)
                _list.Items.Add(new ListViewItem(new[] { Prop(item, "Subject"), Prop(item, "MessageClass"), Prop(item, "EntryID") }) { Tag = item });
        }

        static string Prop(object item, string name)
        {
            var property = item.GetType().GetProperty(name);
            return property == null ? "" : Convert.ToString(property.GetValue(item, null));
        }

        object Selected
        {
            get { return _list.SelectedItems.Count == 0 ? null : _list.SelectedItems[0].Tag; }
        }

        /// <summary>The item's own Delete moves it into Deleted Items, as Outlook does.</summary>
        void DeleteSelected()
        {
            var item = Selected;
            if (item == null) return;
            Program.Run("Delete", () =>
            {
                item.GetType().GetMethod("Delete", Type.EmptyTypes).Invoke(item, null);
                Program.Print("deleted " + Prop(item, "Subject"));
            });
            LoadItems();
        }

        void OpenSelected()
        {
            var mail = Selected as Outlook.MailItem;
            // Only mail items open; opening a contact or appointment does nothing, where Outlook
            // opens an inspector for any item.
            if (mail != null) new InspectorForm(this, mail).Show(this);
        }
    }

    /// <summary>An inspector: the mail's subject and body under the add-in's read or compose ribbon.</summary>
    class InspectorForm : Form
    {
        public InspectorForm(HostForm host, Outlook.MailItem mail)
        {
            var inspector = mail.GetInspector;
            Text = mail.Subject + " - Message";
            Size = new Size(700, 450);
            // The body is read-only even under the compose ribbon, and To and Subject are plain
            // text, where Outlook's compose inspector lets them be edited.
            Controls.Add(new TextBox { Multiline = true, ReadOnly = true, ScrollBars = ScrollBars.Both, Dock = DockStyle.Fill, Text = mail.Body });
            Controls.Add(new Label { Dock = DockStyle.Top, Height = 40, Text = "To: " + mail.To + "\nSubject: " + mail.Subject });
            // Outlook 12 already has ribbons in inspectors.
            var ribbon = host.LoadRibbon(mail.Sent ? "Microsoft.Outlook.Mail.Read" : "Microsoft.Outlook.Mail.Compose", inspector);
            if (ribbon != null) Controls.Add(ribbon);
            Program.Print("opened inspector " + mail.Subject);
        }
    }
}
