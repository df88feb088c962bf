using System;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Extensibility;
using Microsoft.Office.Interop.Outlook;
using Redemption;
using MAPIFolder = Microsoft.Office.Interop.Outlook.MAPIFolder;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace System.Runtime.CompilerServices
{
    [AttributeUsage(AttributeTargets.Method)]
    internal sealed class ModuleInitializerAttribute : Attribute { }
}

namespace CrmSynchAddIn.Tests
{
    /// <summary>A ribbon control as the host hands it to the add-in's callbacks.</summary>
    internal sealed class RibbonControl : Microsoft.Office.Core.IRibbonControl
    {
        public RibbonControl(string id, object context = null) { Id = id; Context = context; }
        public string Id { get; private set; }
        public object Context { get; private set; }
        public string Tag { get { return ""; } }
    }

    /// <summary>
    /// Drives the add-in as the Outlook stand-in does: one UI thread with a message loop for the
    /// whole run (the add-in keeps the synchronization context it captures first), a copy of a
    /// mailbox file, OnConnection and OnStartupComplete on that thread, Quit and shutdown on close.
    /// </summary>
    internal sealed class AddInHost : IDisposable
    {
        public static readonly string WorkDir = Path.Combine(Path.GetTempPath(), "crmsynch-tests-" + Guid.NewGuid().ToString("N"));
        public static readonly string StandInLog = Path.Combine(WorkDir, "standins.log");
        private static Control _ui;

        [System.Runtime.CompilerServices.ModuleInitializer]
        internal static void Init()
        {
            // The add-in's logs go under %AppData%, read once by the Logger.
            Directory.CreateDirectory(WorkDir);
            Environment.SetEnvironmentVariable("AppData", WorkDir);
            // The programs the add-in starts (notepad.exe, msiexec.exe, xdg-open) are the stand-ins
            // in stubs/bin; they write what they were asked to open to StandInLog.
            var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
            while (!Directory.Exists(Path.Combine(dir.FullName, "stubs", "bin")))
                dir = dir.Parent;
            Environment.SetEnvironmentVariable("PATH", Path.Combine(dir.FullName, "stubs", "bin") + ":" + Environment.GetEnvironmentVariable("PATH"));
            Environment.SetEnvironmentVariable("CRM_STANDIN_LOG", StandInLog);
            // Mono's settings provider reads the runner's .exe.config, not this assembly's
            // App.config, so its values are set here too.
            var settings = System.Configuration.ConfigurationManager.GetSection("applicationSettings/CrmSynchAddIn.Properties.Settings") as System.Configuration.ClientSettingsSection;
            foreach (System.Configuration.SettingElement setting in settings.Settings)
                Properties.Settings.Default[setting.Name] = Convert.ChangeType(setting.Value.ValueXml.InnerText, Properties.Settings.Default.Properties[setting.Name].PropertyType);
            var ready = new ManualResetEvent(false);
            var thread = new Thread(() =>
            {
                _ui = new Control();
                _ui.CreateControl();
                ready.Set();
                System.Windows.Forms.Application.Run();
            }) { IsBackground = true };
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            ready.WaitOne();
        }

        public static void OnUi(Action action) { _ui.Invoke(action); }

        public readonly string StorePath;
        public readonly Microsoft.Office.Interop.Outlook.Application App;
        public Connect Connect;
        private Array _custom = new object[0];

        public AddInHost(string version = "14", string mailbox = "sample-store.xml")
        {
            Globals.UserName = Globals.Password = "";
            Globals.SyncContacts = Globals.CreateContacts = Globals.SyncCalendar = Globals.SyncRecurring = Globals.AutoSync = false;
            Globals.AutoSyncInterval = 0;
            Globals.NextSyncDate = DateTime.MinValue;
            StorePath = Path.Combine(WorkDir, Guid.NewGuid().ToString("N") + ".xml");
            File.Copy(mailbox, StorePath);
            App = new Microsoft.Office.Interop.Outlook.Application(StorePath, version + ".0.0.0");
            App.Explorers.Add(Folder(OlDefaultFolders.olFolderInbox), OlFolderDisplayMode.olFolderDisplayNormal);
            OnUi(() =>
            {
                Connect = new Connect();
                Connect.OnConnection(App, ext_ConnectMode.ext_cm_Startup, null, ref _custom);
                Connect.OnStartupComplete(ref _custom);
            });
        }

        public MAPIFolder Folder(OlDefaultFolders folder) { return App.Session.GetDefaultFolder(folder); }

        /// <summary>The hidden items of a folder, as the add-in reaches them through Redemption.</summary>
        public SafeItems HiddenItems(OlDefaultFolders folder)
        {
            var safeFolder = RedemptionLoader.new_MAPIFolder();
            safeFolder.Item = Folder(folder);
            return safeFolder.HiddenItems;
        }

        public static string TraceLog()
        {
            return string.Join("\n", Directory.GetFiles(Logger.LogPath, "CrmSynch.log", SearchOption.AllDirectories).Select(File.ReadAllText));
        }

        /// <summary>Calls a member of the add-in that only its own callbacks reach.</summary>
        public static object Call(object target, string name, params object[] args)
        {
            var method = target.GetType().GetMethods(BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance | BindingFlags.Static)
                .First(m => m.Name == name && m.GetParameters().Length == args.Length);
            return method.Invoke(target, args);
        }

        public static object Get(object target, string name)
        {
            const BindingFlags flags = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Instance;
            var property = target.GetType().GetProperty(name, flags);
            return property != null ? property.GetValue(target) : target.GetType().GetField(name, flags).GetValue(target);
        }

        public void Dispose()
        {
            OnUi(() =>
            {
                App.OnQuit();
                Connect.OnBeginShutdown(ref _custom);
                Connect.OnDisconnection(ext_DisconnectMode.ext_dm_HostShutdown, ref _custom);
            });
            App.SaveStore();
        }
    }
}
