/*
 * Runs an Outlook COM add-in that keeps the default Contacts and Calendar folders in step with a
 * remote server through SynchAction, and logs chosen mail to that server. A ribbon or command-bar
 * click, or the auto-sync timer, calls RunSynch. Holding the lock on SynchAction, RunSynch runs
 * SynchContacts and then SynchCalendar. Each of these pushes local changes and queued deletes one
 * item at a time on a worker thread, then pulls server changes and applies them through OutContact
 * or OutEvent. Settings, encrypted credentials, the next sync time and a saved copy of the delete
 * queue live in a hidden Inbox message, while each folder keeps its last-sync time in a hidden
 * message of its own. State is shared through Globals, and dialogs and notifications reach the UI
 * thread through Globals.SyncContext.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.IO;
using System.Net.Sockets;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using CrmSynchAddIn.com.ralvonex.outlook;
using CrmSynchAddIn.Forms;
using CrmSynchAddIn.Properties;
using CrmSynchAddIn.Utilities;
using CrmSynchAddIn.Utilities.RijndaelManaged_Encryption;
using CrmSynchAddIn.Wrappers;
using Extensibility;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Outlook;
using Exception = System.Exception;
using Application = System.Windows.Forms.Application;
using MAPIFolder = Microsoft.Office.Interop.Outlook.MAPIFolder;
using Redemption;
using System.Diagnostics;
using System.Threading;

namespace CrmSynchAddIn
{
    [GuidAttribute("318D0D29-3C44-4FFA-B635-A1E414C506D2"), ProgId("CrmSynchAddIn.Connect")]
    public partial class Connect : IDTExtensibility2, IRibbonExtensibility
    {
        private Logger _logger;
        private bool _tearDown;
        private Microsoft.Office.Interop.Outlook.Application _outlookApp;
        private NameSpace _outlookSession;
        private Explorers _explorers;
        /// <summary>
        /// Set when Startup or the runtime path in ExplorersNewExplorer has finished; together with
        /// Initialized it makes a later Startup call return at once.
        /// </summary>
        private bool _startupComplete;
        /// <summary>
        /// Convenient object for logging
        /// </summary>
        private const string Class = "Connect.";
        /// <summary>
        /// Outlook Items collection kept by this instance; UnInitHandler releases it with
        /// Utils.DisposeObject before clearing the field.
        /// </summary>
        private Microsoft.Office.Interop.Outlook.Items _deletedItems;
        private RDOSession _rdoSession;
        /// <summary>
        /// Timer that drives TimerFired; ShowConfig starts or stops it when auto-sync is switched,
        /// and UnInitHandler stops, unhooks and disposes it.
        /// </summary>
        private System.Timers.Timer _timerMain;
        /// <summary>
        /// The one worker thread for a SynchAction call (SendContacts, GetContacts, SendEvents,
        /// GetEvents). Each sync step aborts whatever thread is still in this field before starting
        /// its own, and UnInitHandler aborts it on shutdown.
        /// </summary>
        private Thread _syncActionThread;
        private DateTime _lastContactUpdate;
        private DateTime _lastCalendarUpdate;
        private string _logDirectory;
        /// <summary>
        /// Path of the XML delete queue: a root holding msg elements with ID and Type attributes,
        /// while older entries use ContactID or MessageType. AddToDeleteCache appends to it, and
        /// GetDeletedContacts and GetDeletedEvents drain it.
        /// </summary>
        private string _deleteXmlPath;
        /// <summary>
        /// True once MergeQueues has handled the copy of the queue kept in the profile message, so
        /// that later calls return at once.
        /// </summary>
        private bool _merged;
        private int _outlookVersion;
        /// <summary>
        /// Local time of the last successful update check, loaded from the profile message;
        /// TimerFired compares only its date with today.
        /// </summary>
        private DateTime _lastUpdateCheck;
        /// <summary>
        /// Raised around the update check in TimerFired so that overlapping timer ticks do not run
        /// it at the same time.
        /// </summary>
        private bool _updateCheckInProgress;
        /// <summary>
        /// XML text of the delete queue read from the profile message by GetSynchProfile;
        /// MergeQueues consumes it and sets it back to empty.
        /// </summary>
        private string _profileQ = "";
        /// <summary>
        /// One wrapper per Outlook Explorer window: Startup adds windows that are already open and
        /// ExplorersNewExplorer adds windows opened later.
        /// </summary>
        internal List<ExplorerWrapper> ExplorerWrappers { get; private set; }

        /// <summary>
        /// creates a new Outlook add in
        /// </summary>
        public Connect()
        {
            // trap unhandled exceptions
            AppDomain.CurrentDomain.UnhandledException += CurrentDomainUnhandledException;

            // Visual styles only affect controls created after this call, so it runs before any
            // form of the add-in exists.
            Application.EnableVisualStyles();
          
            // make this instance available globally
            Globals.Connect = this;
        }

        /// <summary>
        /// handles method invocation when Outlook is shutting down
        /// </summary>
        public void OnBeginShutdown(ref Array custom)
        {
            // TearDown is reached from both OnBeginShutdown and OnDisconnection, so it can run
            // twice in one session.
            TearDown();
        }

        public void OnAddInsUpdate(ref Array custom)
        {
        }

        /// <summary>
        /// handles method invocation when Outlook is fully loaded
        /// </summary>
        public void OnStartupComplete(ref Array custom)
        {
            // Startup runs first; InitSyncContext then captures the UI thread's context, which
            // later background work uses to show dialogs and notifications.
            Startup();
            InitSyncContext();
        }

        /// <summary>
        /// handles method invocation when Outlook closes
        /// </summary>
        [CLSCompliant(false)]
        public void OnDisconnection(Extensibility.ext_DisconnectMode removeMode, ref Array custom)
        {
            TearDown();
        }

        /// <summary>
        /// Runs when OnStartupComplete has been invoked
        /// </summary>
        private void Startup()
        {            
            // Returns at once when an earlier call or the new-Explorer path has already completed
            // initialization.
            if (_startupComplete && Initialized)
                return;

            // Optionally disable this
            DisableEmailHistory();

            // When not yet initialized, InitHandler does the setup and each Explorer window
            // already open then gets a wrapper; windows opened later are wrapped by
            // ExplorersNewExplorer.
            if (!Initialized)
            {
                _logger.Info( Class + "Startup", "calling InitHandler");
                InitHandler();

                foreach (Explorer explorer in _explorers)
                {
                    ExplorerWrappers.Add(new ExplorerWrapper(explorer));
                }
                _logger.Info(Class + "Startup", "initialization complete");
            }
            else
            {
                _logger.Info(Class + "Startup", "setting Connected = True");
                // Already initialized but not flagged complete, for example after
                // ExplorersNewExplorer ran InitHandler: only the Connected flag is raised.
                Connected = true;
            }

            // Checked again because InitHandler may leave Initialized false; the delete-queue
            // merge only runs after a successful initialization.
            if (Initialized)
            {
                MergeQueues();
            }

            _startupComplete = true;
        }

        /// <summary>
        /// Handles creation of a new Outlook Explorer window
        /// </summary>
        void ExplorersNewExplorer(Explorer explorer)
        {
            // Every new window is wrapped, even after initialization. A window that arrives while
            // the add-in is not initialized and an active Explorer exists triggers the runtime
            // initialization path.
            try
            {
                ExplorerWrappers.Add(new ExplorerWrapper(explorer));
                if (Initialized)
                    return;

                // With no active Explorer yet the runtime setup is postponed; the next new
                // Explorer tries again.
                if (_outlookApp.ActiveExplorer() == null)
                    return;

                _logger.Info(Class + "ExplorersNewExplorer", "found ActiveExplorer, calling InitHandler");
                // this is a RunTime initialization, perform lightweight logon
                InitHandler();
                // Unlike Startup, MergeQueues is called here without checking Initialized
                // afterwards; _startupComplete is then raised so that Startup returns early.
                MergeQueues();
                _startupComplete = true;
            }
            catch (System.Exception ex)
            {
                // Errors are logged here instead of propagating back to Outlook's event source.
                _logger.Error(Class + "ExplorersNewExplorer", ex.ToString());
            }
        }

        /// <summary>
        /// Set the log threshold as specified in config file
        /// </summary>
        private void SetLogLevel()
        {
            string level = Properties.Settings.Default.LogLevel;
            // Matched case-insensitively through ToLower, with several spellings per level. For
            // example "MAX" becomes "max" and selects SuccessAudit, and any unrecognised value
            // falls to Information.
            switch (level.ToLower())
            {
                case "error":
                case "minimum":
                case "min":
                {
                    Globals.LogLevel = EventLogEntryType.Error;
                    break;
                }
                case "warn":
                case "warning":
                {
                    Globals.LogLevel = EventLogEntryType.Warning;
                    break;
                }
                case "verbose":
                case "max":
                case "maximum":
                {
                    Globals.LogLevel = EventLogEntryType.SuccessAudit;
                    break;
                }
                default:
                {
                    Globals.LogLevel = EventLogEntryType.Information;
                    break;
                }
            }
        }
        /// <summary>
        /// Disables any connected 'CRMEmail' com addins and uninstalls disconnected ones
        /// </summary>
        private void DisableEmailHistory()
        {
            // Walks the COM add-ins registered with Outlook and acts only on the one whose ProgId
            // matches. A connected instance is disconnected, and a disconnected one is removed by
            // a silent msiexec uninstall of the given product code.
            foreach (Microsoft.Office.Core.COMAddIn addin in _outlookApp.COMAddIns)
            {
                if (addin.ProgId != "CRMEmail.Connect") continue;
                
                // Disable CRM Email
                if (addin.Connect)
                {
                    // Disconnecting only affects the loaded instance, so a later Startup that
                    // still finds it disconnected takes the uninstall branch.
                    addin.Connect = false;
                }
                else
                {
                    // Uninstall CRM Email
                    var startInfo = new ProcessStartInfo()
                                        {
                                            FileName = "msiexec.exe",
                                            Arguments = "/qn /x{483B382F-033F-4801-A627-B1C205E48B02}",
                                            CreateNoWindow = true
                                        };
                    // Process.Start returns without waiting; "/qn" runs msiexec with no user
                    // interface and "/x" uninstalls, so removal continues in the background while
                    // Outlook starts.
                    Process.Start(startInfo);
                }
            }
        }

        internal Microsoft.Office.Interop.Outlook.Application OutlookApplication
        {
            get { return _outlookApp; }
        }

        internal NameSpace OutlookSession
        {
            get { return _outlookSession; }
        }

        /// <summary>
        /// Read by GetCustomUI to choose between the two read-inspector ribbon definitions.
        /// </summary>
        private int OutlookVersion
        {
            get { return _outlookVersion; }
        }

        /// <summary>
        /// Cleans up before closing
        /// </summary>
        private void ApplicationQuit()
        {
            // Delegates to UnInitHandler, which returns immediately when the add-in was never
            // initialized.
            UnInitHandler();
        }

        private void CurrentDomainUnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            // Runs for any unhandled exception in this AppDomain, not only for ones thrown by this
            // class; ToString keeps the stack trace in the log.
            _logger.Error("UnhandledException", e.ExceptionObject.ToString());
        }

        #region UnInitHandler

        /// <summary>
        /// Shared object that every server call goes through. RunSynch and the message-log thread
        /// also lock on it, so the two never use its state at the same time.
        /// </summary>
        internal SynchAction SynchAction { get; private set; }
        /// <summary>
        /// True from the start to the end of a RunSynch run; TimerFired skips its tick entirely
        /// while it is set.
        /// </summary>
        private bool SyncInProgress { get; set; }

        /// <summary>
        /// unloads objects programmatically created
        /// </summary>
        private void UnInitHandler()
        {
            // The first call clears Initialized, so any later call returns here and the release
            // steps are not repeated.
            if (!Initialized)
                return;

            Initialized = false;

            // Stopping and unhooking the timer before Dispose keeps further Elapsed events from
            // reaching TimerFired while the rest of the state is released.
            _timerMain.Stop();
            _timerMain.Elapsed -= TimerFired;
            _timerMain.Dispose();
            _timerMain = null;

            #region SaveLoginData

            _logger.Verbose(Class + "UnInitHandler", "saving login data");
            // Credentials and the on-disk delete queue are written to the profile message here,
            // before SynchAction and the session reference are dropped further down.
            SetSynchProfile();

            #endregion

            #region FreeSynchAction

            _logger.Verbose(Class + "UnInitHandler", "releasing SynchAction");
            if (SynchAction != null)
            {
                // The progress handler is cleared before the reference is dropped.
                SynchAction.ClearProgressHandler();
                SynchAction = null;
            }
            
            
            #endregion

            #region ReleaseFrmWait

            _logger.Verbose(Class + "UnInitHandler", "releasing frmWait");

            #endregion

            #region AbortInitThread

            _logger.Verbose( Class + "UnInitHandler", "releasing background thread");
            if (_syncActionThread != null)
            {
                if (_syncActionThread.IsAlive)
                {
                    // Abort raises ThreadAbortException in the worker, so a server call it is
                    // running is cut off part-way.
                    _syncActionThread.Abort();
                }
                
                _syncActionThread = null;
            }

            #endregion

            #region ReleaseMAPIUtils

            _logger.Verbose( Class + "UnInitHandler", "releasing MAPIUtils object");

            // The Items collection is released explicitly, while the session is only dereferenced.
            if (_deletedItems != null)
            {
                Utils.DisposeObject(_deletedItems);
                _deletedItems = null;
            }
            _outlookSession = null;

            #endregion

            #region FreeGC

            // Collect, wait for finalizers, then collect again: objects freed only once their
            // finalizers have run are reclaimed in the second pass, which releases COM wrappers
            // that still hold Outlook objects.
            GC.Collect();
            GC.WaitForPendingFinalizers();
            GC.Collect();

            #endregion

            _logger.Verbose(Class + "UnInitHandler", "exiting UninitHandler");

            // Both flags end false, so the next Startup takes the full InitHandler path again.
            Initialized = false;
            Connected = false;
        }
        #endregion

        private Logger Logger
        {
            get
            {
                return _logger;
            }
        }

        #region Properties

        internal RDOSession RDOSession { get { return _rdoSession; } }
        private bool Initialized { get; set; }
        private bool Connected { get; set; }
        /// <summary>
        /// Cleared at the start of each RunSynch and raised by GetContactSelections when its dialog
        /// is not confirmed. Both sync methods check it between steps and return false when it is
        /// set.
        /// </summary>
        private bool UserCancelled { get; set; }
        /// <summary>
        /// Raised by InitCancel together with its abort request to SynchAction.
        /// </summary>
        private bool InitCancelled { get; set; }
        /// <summary>
        /// Raised by GetProfileMessage when it has to create the profile message; TimerFired then
        /// runs DoFirstRun on its next tick.
        /// </summary>
        private bool FirstRun { get; set; }
        #endregion

        /// <summary>
        /// Filled on the UI thread by GetContactSelections and read by SynchContacts after the
        /// blocking Send returns. It stays null when the dialog is cancelled or gets no list.
        /// </summary>
        private List<com.ralvonex.outlook.Contact> ContactSelections { get; set; }

        #region DeletedItemsItemAdd
        private void DeletedItemsItemAdd(object item)
        {
            try
            {
                // Only contacts and appointments that carry a nonzero server ID are queued. The
                // contact test returns when it matches, so the appointment test only sees items
                // that are not contacts.
                var contactItem = item as ContactItem;
                if (contactItem != null)
                {
                    int id = contactItem.ContactID();
                    if (id != 0)
                    {
                        AddToDeleteCache(id, "Contact");
                    }
                    return;
                }
                
                if (item is AppointmentItem)
                {
                    // The appointment's server ID comes from CallBackId(); zero is skipped here
                    // and again in AddToDeleteCache.
                    int id = ((AppointmentItem) item).CallBackId();
                    if (id != 0)
                    {
                        AddToDeleteCache(id, "Appointment");
                    }
                }
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "DeletedItems_Add", ex.ToString());
            }
        }
        #endregion

        #region GetAssemblyVersion
        private string GetAssemblyVersion()
        {
            return Assembly.GetExecutingAssembly().GetName().Version.ToString();
        }
        #endregion
        #region GetLocalKey
        private byte[] GetLocalKey()
        {
            // Builds 16 bytes from the Inbox EntryID hex string: leading "00" pairs are stripped
            // while more than 32 characters remain, then the first 32 characters are read two at a
            // time. Example: a 40-character ID starting "0000" loses those four characters,
            // leaving 36, and characters 0 to 31 of the rest give bytes 0 to 15.
            var localkey = new byte[16];
            
            MAPIFolder fldInbox = _outlookSession.GetDefaultFolder(OlDefaultFolders.olFolderInbox);
            string entryId = fldInbox.EntryID;
            // The loop stops at the first pair that is not "00", or once 32 characters are left.
            // An EntryID shorter than 32 characters makes the Substring below throw.
            while (entryId.Length > 32)
            {
                if (entryId.Substring(0, 2) == "00")
                    entryId = entryId.Substring(2);
                else
                    break;
            }
            entryId = entryId.Substring(0, 32);
            for (int i = 0; i <= 15; i++)
            {
                // Convert.ToByte with base 16 accepts the "0x" prefix, so a pair such as "A7"
                // becomes 0xA7.
                localkey[i] = Convert.ToByte("0x" + entryId.Substring(i * 2, 2), 16);
            }

            return localkey;
        }
        #endregion
        #region GetLocalIV
        private byte[] GetLocalIV()
        {
            // Works like GetLocalKey but from the other end: trailing "00" pairs are stripped
            // while more than 32 characters remain, and the last 32 characters become the bytes.
            // For a 64-character ID the two results come from separate halves; for a 40-character
            // ID they share characters 8 to 31.
            var localiv = new byte[16];

            MAPIFolder fldInbox = _outlookSession.GetDefaultFolder(OlDefaultFolders.olFolderInbox);
            string entryId = fldInbox.EntryID;
            while (entryId.Length > 32)
            {
                if (entryId.Substring(entryId.Length - 2) == "00")
                    entryId = entryId.Substring(0, entryId.Length - 2);
                else
                    break;
            }
            entryId = entryId.Substring(entryId.Length - 32);
            for (int i = 0; i <= 15; i++)
            {
                localiv[i] = Convert.ToByte("0x" + entryId.Substring(i * 2, 2), 16);
            }

            return localiv;
        }
        #endregion

        #region ShowTechSupport
        private void ShowTechSupport()
        {
            // Builds an unsent support mail and only displays it; the user decides whether to send
            // it.
            var newItem = (MailItem)_outlookApp.CreateItem(OlItemType.olMailItem);

            var sb = new StringBuilder();

            var assyInfo = new CAssemblyInfo();
            string title = assyInfo.Title;

            newItem.Subject = title + " Technical Support Request";
            newItem.To = "support@crmtools.example";

            // Eight line breaks leave space after the prompt for the user's description.
            sb.AppendFormat("Description and Steps to Reproduce Problem: {0}{0}{0}{0}{0}{0}{0}{0}", Environment.NewLine);
            sb.AppendFormat("{0} v.{1}{2}", title, GetAssemblyVersion(), Environment.NewLine);
            // SynchAction must already exist, because its ServiceUrl goes into the endpoint line.
            sb.AppendFormat("EndPointURL: {0}{1}", SynchAction.ServiceUrl, Environment.NewLine);

            sb.Append(Utils.GetOutlookInfo() + Environment.NewLine);

            newItem.Body = sb.ToString();

            var zipPath = Path.Combine(Path.GetTempPath(), "Logs.zip");
            // The log directory is zipped into Logs.zip in the temp folder. Attachments.Add copies
            // the file into the mail, so the zip can be deleted straight away; if no zip appears,
            // the mail has no attachment.
            ZipLib.ZipDirectory(_logDirectory, zipPath, 9, true);
            if (File.Exists(zipPath))
            {
                newItem.Attachments.Add(zipPath);
                File.Delete(zipPath);
            }

            newItem.Display();
        }
        #endregion

        #region GetSynchProfile
        /// <summary>
        /// Gets synchronization profile from the hidden profile message in the Inbox
        /// </summary>
        private void GetSynchProfile()
        {
            _logger.Verbose(Class + "GetSynchProfile", "");
            try
            {
                // GetProfileMessage finds or creates the hidden message; when it fails, every
                // Globals value keeps what it had before.
                MessageItem profileMsg = GetProfileMessage();

                if (profileMsg == null)
                {
                    _logger.Info(Class + "GetSynchProfile", "failed to get profile message");
                    return;
                }

                _logger.Verbose(Class+ "GetSynchProfile", "retrieved profile message");

                // Each tag is the named-property ID from GetIDsFromNames OR-ed with its MAPI type.
                // A value only round-trips when the reader and the writers use the same set, name
                // and type, as SetSynchProfile, SaveConfigSettings and SetNextSynch do.
                int pidUserName = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_EMAIL) |
                              (int)MAPITags.PT_BINARY;
                int pidPassword = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_PWD) |
                              (int)MAPITags.PT_BINARY;
                int pidDeleteQueue = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_DELETE_CACHE) |
                              (int)MAPITags.PT_STRING8;
                var enc = new Encrypter();
                _logger.Verbose(Class + "GetSynchProfile", "retrieved encrypter");

                // An empty or missing credential leaves Globals.UserName or Globals.Password
                // unchanged rather than clearing it.
                byte[] blob = Utils.GetBinaryProp(profileMsg.Fields[pidUserName]);
                if (blob == null || blob.Length == 0)
                {
                    _logger.Verbose(Class + "GetSynchProfile", "no value for email");
                }
                else
                {
                    _logger.Verbose(Class + "GetSynchProfile", "email prop = {0} bytes", blob.Length); 
                    // Decrypted with Globals.Key and Globals.IV, the same pair SetSynchProfile
                    // encrypts with.
                    Globals.UserName = enc.DecryptB(blob, Globals.Key, Globals.IV);
                }
              
                blob = Utils.GetBinaryProp(profileMsg.Fields[pidPassword]);
                if (blob == null || blob.Length == 0)
                {
                    _logger.Verbose(Class + "GetSynchProfile", "no value for pwd");
                }
                else
                {
                    _logger.Verbose(Class + "GetSynchProfile", "pwd prop = {0} bytes", blob.Length); 
                    Globals.Password = enc.DecryptB(blob, Globals.Key, Globals.IV);
                }
                
                try
                {
                    // A queue property that cannot be read counts as an empty queue, which makes
                    // MergeQueues return without work.
                    _profileQ = Convert.ToString(profileMsg.Fields[pidDeleteQueue]);
                }
                catch
                {
                    _profileQ = "";
                }

                _logger.Verbose(Class + "GetSynchProfile", "attempting to read config");

                int pidSyncContacts = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_CONTACT_SYNCH) |
                              (int)MAPITags.PT_BOOLEAN;
                int pidCreateContacts = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_CONTACT_CREATE) |
                              (int)MAPITags.PT_BOOLEAN;
                int pidSyncCalendar = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_CALENDAR_SYNCH) |
                              (int)MAPITags.PT_BOOLEAN;
                int pidSyncRecurring = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_CALENDAR_RECUR) |
                              (int)MAPITags.PT_BOOLEAN;
                int pidAutoSync = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_AUTO_SYNCH) |
                              (int)MAPITags.PT_BOOLEAN;
                int pidAutoSyncInterval = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_SYNCH_INTERVAL) |
                              (int)MAPITags.PT_I2;
                int pidNext = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_NEXT_SYNCH) |
                              (int)MAPITags.PT_SYSTIME;

                int pidLastUpdateCheck = profileMsg.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}",
                                                              "CRMTools.LastUpdateCheck") |
                                   (int)MAPITags.PT_SYSTIME;
                
                // A null field value converts to false, so options that were never saved read as
                // off.
                Globals.SyncContacts = Convert.ToBoolean(profileMsg.Fields[pidSyncContacts]);
                Globals.CreateContacts = Convert.ToBoolean(profileMsg.Fields[pidCreateContacts]);
                Globals.SyncCalendar = Convert.ToBoolean(profileMsg.Fields[pidSyncCalendar]);
                Globals.SyncRecurring = Convert.ToBoolean(profileMsg.Fields[pidSyncRecurring]);
                Globals.AutoSync = Convert.ToBoolean(profileMsg.Fields[pidAutoSync]);
                // Interval and next-sync time are read only while auto-sync is on; with it off,
                // both Globals keep their earlier values. Times are stored in UTC and turned into
                // local time here, so 13:00 UTC reads as 15:00 in a UTC+2 zone.
                if (Globals.AutoSync)
                {
                    Globals.AutoSyncInterval = Convert.ToInt32(profileMsg.Fields[pidAutoSyncInterval]);
                    Globals.NextSyncDate = (profileMsg.Fields[pidNext] == null)
                                               ? DateTime.MinValue
                                               : Convert.ToDateTime(profileMsg.Fields[pidNext]).ToLocalTime();
                }

                // The update-check time uses another property set and is read whatever auto-sync
                // is set to. A null value gives MinValue, whose date is never today, so TimerFired
                // checks on its first tick.
                _lastUpdateCheck = (profileMsg.Fields[pidLastUpdateCheck] == null)
                                               ? DateTime.MinValue
                                               : Convert.ToDateTime(profileMsg.Fields[pidLastUpdateCheck]).ToLocalTime();

                // Only the lengths of the decrypted credentials go to the log, not their values.
                _logger.Verbose(Class+ "GetSynchProfile",
                                "successfully retrieved profile data; Len(0):{0}; Len(1):{1}; ContactSynch:{2}; ContactCreate:{3}; CalendarSynch:{4}; CalendarRecur:{5}; AutoSynch:{6}; Interval:{7}; NextScheduledSync:{8}",
                                String.IsNullOrEmpty(Globals.UserName) ? 0 : Globals.UserName.Length,
                                String.IsNullOrEmpty(Globals.Password) ? 0 : Globals.Password.Length,
                                Globals.SyncContacts, 
                                Globals.CreateContacts,
                                Globals.SyncCalendar,
                                Globals.SyncRecurring,
                                Globals.AutoSync,
                                Globals.AutoSyncInterval,
                                Globals.NextSyncDate
                    );
            }
            catch(Exception ex)
            {
                _logger.Error( Class + "GetSynchProfile", ex.ToString());
            }
        }
        #endregion

        #region EncryptUserCredentials

        /// <summary>
        /// Encrypt login data and save it to the hidden profile message
        /// </summary>
        private void SetSynchProfile()
        {
            _logger.Verbose(Class + "SetSynchProfile", "");
            try
            {
                MessageItem profileMsg = GetProfileMessage();

                if (profileMsg == null)
                {
                    Logger.Warning(Class + "SetSynchProfile", "failed to get or set profile message");
                    return;
                }

                int pidUserName = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_EMAIL) |
                              (int)MAPITags.PT_BINARY;
                int pidPassword = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_PWD) |
                              (int)MAPITags.PT_BINARY;
                int pidDeleteQueue = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_DELETE_CACHE) |
                              (int)MAPITags.PT_STRING8;
                var enc = new Encrypter();

                // Both credentials are rewritten on every call, encrypted with the same key and IV
                // that GetSynchProfile decrypts with.
                profileMsg.Fields[pidUserName] = enc.EncryptB(Globals.UserName, Globals.Key, Globals.IV);
                profileMsg.Fields[pidPassword] = enc.EncryptB(Globals.Password, Globals.Key, Globals.IV);

                // The disk queue is copied into the profile message as XML text. The next
                // session's GetSynchProfile reads it into _profileQ and MergeQueues folds it back
                // into the disk file.
                if (File.Exists(_deleteXmlPath))
                {
                    var doc = new XmlDocument { XmlResolver = null };
                    var fileError = false;
                    try
                    {
                        doc.Load(_deleteXmlPath);
                        profileMsg.Fields[pidDeleteQueue] = doc.OuterXml;
                    }
                    catch (Exception ex)
                    {
                        _logger.Warning(Class + "SetSynchProfile", "error saving DeleteXML: " + ex.Message);
                        fileError = true;
                    }
                    // A queue file that fails to load is deleted, losing its entries, and the
                    // profile keeps whatever queue text it already held.
                    if (fileError)
                    {
                        File.Delete(_deleteXmlPath);
                    }
                }

                // A single Save commits the credentials and the queue together.
                profileMsg.Save();
                _logger.Verbose(Class + "SetSynchProfile", "successfully wrote data to profile message; Len(0):{0}; Len(1):{1}",
                                String.IsNullOrEmpty(Globals.UserName) ? 0 : Globals.UserName.Length,
                                String.IsNullOrEmpty(Globals.Password) ? 0 : Globals.Password.Length
                    );
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "SetSynchProfile", ex.ToString());
            }
        }
        #endregion
        #region SaveConfigSettings
        /// <summary>
        /// Persists the sync options. The interval is written only when auto-sync is on, which
        /// matches the reader.
        /// </summary>
        private void SaveConfigSettings()
        {
            _logger.Verbose(Class + "SaveConfigSettings", "");
            try
            {
                MessageItem profileMsg = GetProfileMessage();
                if (profileMsg == null)
                {
                    Logger.Warning(Class + "SaveConfigSettings", "failed to get or create profile message");
                    return;
                }
                
                int pidSyncContacts = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_CONTACT_SYNCH) |
                              (int)MAPITags.PT_BOOLEAN;
                int pidSyncCalendar = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_CALENDAR_SYNCH) |
                              (int)MAPITags.PT_BOOLEAN;
                int pidAutoSync = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_AUTO_SYNCH) |
                              (int)MAPITags.PT_BOOLEAN;
                int pidAutoSyncInterval = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_SYNCH_INTERVAL) |
                              (int)MAPITags.PT_I2;
                int pidCreateContacts = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_CONTACT_CREATE) |
                              (int)MAPITags.PT_BOOLEAN;
                int pidSyncRecurring = profileMsg.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_CALENDAR_RECUR) |
                              (int)MAPITags.PT_BOOLEAN;

                // Only the option flags, and the interval when auto-sync is on, are written here.
                // Credentials and the queue are saved by SetSynchProfile and the next-sync time by
                // SetNextSynch.
                profileMsg.Fields[pidSyncContacts] = Globals.SyncContacts;
                profileMsg.Fields[pidCreateContacts] = Globals.CreateContacts;
                profileMsg.Fields[pidSyncCalendar] = Globals.SyncCalendar;
                profileMsg.Fields[pidSyncRecurring] = Globals.SyncRecurring;
                profileMsg.Fields[pidAutoSync] = Globals.AutoSync;
                if (Globals.AutoSync)
                {
                    profileMsg.Fields[pidAutoSyncInterval] = Globals.AutoSyncInterval;
                }

                profileMsg.Save();
                _logger.Verbose( Class + "SaveConfigSettings",
                                "successfully saved config settings to profile message;ContactSynch:{0}; ContactCreate:{1}; CalendarSynch:{2}; CalendarRecur:{3}; AutoSynch:{4}; Interval:{5}",
                                Globals.SyncContacts, 
                                Globals.CreateContacts,
                                Globals.SyncCalendar,
                                Globals.SyncRecurring,
                                Globals.AutoSync,
                                Globals.AutoSyncInterval
                                );
                
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "SaveConfigSettings", ex.ToString());
            }
        }
        #endregion
        #region GetProfileMessage

        /// <summary>
        /// returns the hidden Inbox message used to store config data
        /// </summary>
        private MessageItem GetProfileMessage()
        {
            MAPIFolder inbox;

            try
            {
                inbox = _outlookSession.GetDefaultFolder(OlDefaultFolders.olFolderInbox);
            }
            catch (System.Exception ex)
            {
                _logger.Error(Class + "GetProfileMessage", "error retrieving Inbox: " + ex);
                return null;
            }

            // The Inbox is wrapped in a Redemption MAPIFolder to reach its HiddenItems collection.
            var safeInbox = RedemptionLoader.new_MAPIFolder();
            if (safeInbox == null)
            {
                _logger.Error(Class + "GetProfileMessage", "error instantiating MAPIFolder object");
                return null;
            }

            safeInbox.Item = inbox;
            SafeItems safeItems = safeInbox.HiddenItems;
            if (safeItems == null)
            {
                _logger.Error(Class + "GetProfileMessage", "error retrieving HiddenItems collection");
                return null;
            }

            // The hidden message is looked up by the string "CRM Tools", which is also the Subject
            // a newly created one gets below.
            MessageItem profileMsg = safeItems.Item("CRM Tools");
            if (profileMsg == null)
            {
                _logger.Error(Class + "GetProfileMessage", "no existing hidden message; creating new one");
                // FirstRun is raised whenever the message was missing, even if creating it then
                // fails.
                FirstRun = true;
                try
                {
                    // A failed create is logged and null is returned; every caller of this method
                    // checks for null and skips its read or write.
                    profileMsg = safeItems.Add("IPM.Note");
                    profileMsg.Subject = "CRM Tools";
                    profileMsg.Save();
                }
                catch (System.Exception ex)
                {
                    _logger.Error(Class + "GetProfileMessage", "error creating new profile message: " + ex);
                }
            }

            if (profileMsg == null)
            {
                _logger.Warning(Class + "GetProfileMessage", "unable to find or create profile message");
            }

            return profileMsg;
        }
        #endregion

        #region ShowConfig
        private void ShowConfig()
        {
            try
            {
                // The form starts from the current Globals; in cboContactSync, index 1 stands for
                // creating contacts from the server and index 0 for not.
                var frmConfig = new ConfigForm()
                                    {
                                        chkAuto = { Checked = Globals.AutoSync },
                                        cboInterval = { SelectedIndex = Utils.GetIndexFromAutoSyncInterval(Globals.AutoSyncInterval) },
                                        chkCalendar = { Checked = Globals.SyncCalendar },
                                        chkContacts = { Checked = Globals.SyncContacts },
                                        cboContactSync = { SelectedIndex = Globals.CreateContacts ? 1 : 0 },
                                        chkRecur = { Checked = Globals.SyncRecurring }
                                    };
                // The form and its login dialog work on the VB globals.
                modGlobals.gstrUserName = Globals.UserName;
                modGlobals.gstrPassword = Globals.Password;
                // On any result other than OK the method returns, and Globals, the schedule and
                // the timer stay as they were.
                if (frmConfig.ShowDialog() != DialogResult.OK)
                    return;
                Globals.UserName = modGlobals.gstrUserName;
                Globals.Password = modGlobals.gstrPassword;

                // The old Globals.AutoSync is compared with the checkbox before it is overwritten:
                // off to on starts the timer, on to off stops it, and no change leaves it alone.
                if (!Globals.AutoSync && frmConfig.chkAuto.Checked)
                {
                    _timerMain.Start();
                }
                else if (Globals.AutoSync && !frmConfig.chkAuto.Checked)
                {
                    _timerMain.Stop();
                }
                Globals.AutoSync = frmConfig.chkAuto.Checked;

                // Runs only when the interval changed. The scheduled time is stepped back by the
                // old interval (AutoSyncInterval still holds it here) and then forward by the new
                // one, so the last-run point is kept. Example: hourly with the next sync at 14:00
                // gives 13:00; switching to daily sets tomorrow 13:00, and if that is not in the
                // future it becomes now plus one day.
                if (Utils.GetIndexFromAutoSyncInterval(Globals.AutoSyncInterval) != frmConfig.cboInterval.SelectedIndex)
                {
                    //Reset NextSynch to reflect new setting
                    DateTime last = DateTime.MinValue;
                    // With no scheduled time, now counts as the last run, so the next sync becomes
                    // now plus the new interval.
                    if (Globals.NextSyncDate == DateTime.MinValue)
                    {
                        last = DateTime.Now;
                    }
                    else
                    {
                        // An old interval matching no case leaves last at MinValue; the step below
                        // then lands in the past and is replaced by now plus the new interval.
                        switch (Globals.AutoSyncInterval)
                        {
                            case ((int)Globals.Interval.Hourly):
                                last = Globals.NextSyncDate.AddHours(-1);
                                break;
                            case ((int) Globals.Interval.Daily):
                                last = Globals.NextSyncDate.AddDays(-1);
                                break;
                            case ((int) Globals.Interval.Weekly):
                                last = Globals.NextSyncDate.AddDays(-7);
                                break;
                            case ((int) Globals.Interval.Monthly):
                                last = Globals.NextSyncDate.AddMonths(-1);
                                break;
                            case ((int) Globals.Interval.FiveMin):
                                last = Globals.NextSyncDate.AddMinutes(-5);
                                break;
                            case ((int) Globals.Interval.FifteenMin):
                                last = Globals.NextSyncDate.AddMinutes(-15);
                                break;
                            case ((int) Globals.Interval.ThirtyMin):
                                last = Globals.NextSyncDate.AddMinutes(-30);
                                break;
                        }
                    }
                    switch (Utils.GetAutoSyncInterval(frmConfig.cboInterval.SelectedItem))
                    {
                        case ((int)Globals.Interval.Hourly):
                            Globals.NextSyncDate = last.AddHours(1);
                            if (Globals.NextSyncDate.CompareTo(DateTime.Now) <= 0)
                            {
                                Globals.NextSyncDate = DateTime.Now.AddHours(1);
                            }
                            break;
                        case ((int) Globals.Interval.Daily):
                            Globals.NextSyncDate = last.AddDays(1);
                            if (Globals.NextSyncDate.CompareTo(DateTime.Now) <= 0)
                            {
                                Globals.NextSyncDate = DateTime.Now.AddDays(1);
                            }
                            break;
                        case ((int) Globals.Interval.Weekly):
                            Globals.NextSyncDate = last.AddDays(7);
                            if (Globals.NextSyncDate.CompareTo(DateTime.Now) <= 0)
                            {
                                Globals.NextSyncDate = DateTime.Now.AddDays(7);
                            }
                            break;
                        case ((int) Globals.Interval.Monthly):
                            Globals.NextSyncDate = last.AddMonths(1);
                            if (Globals.NextSyncDate.CompareTo(DateTime.Now) <= 0)
                            {
                                Globals.NextSyncDate = DateTime.Now.AddMonths(1);
                            }
                            break;
                        case ((int) Globals.Interval.FiveMin):
                            Globals.NextSyncDate = last.AddMinutes(5);
                            if (Globals.NextSyncDate.CompareTo(DateTime.Now) <= 0)
                            {
                                Globals.NextSyncDate = DateTime.Now.AddMinutes(5);
                            }
                            break;
                        case ((int) Globals.Interval.FifteenMin):
                            Globals.NextSyncDate = last.AddMinutes(15);
                            if (Globals.NextSyncDate.CompareTo(DateTime.Now) <= 0)
                            {
                                Globals.NextSyncDate = DateTime.Now.AddMinutes(15);
                            }
                            break;
                        case ((int) Globals.Interval.ThirtyMin):
                            Globals.NextSyncDate = last.AddMinutes(30);
                            if (Globals.NextSyncDate.CompareTo(DateTime.Now) <= 0)
                            {
                                Globals.NextSyncDate = DateTime.Now.AddMinutes(30);
                            }
                            break;
                    }
                    // The new time is written to the profile message at once, separately from the
                    // option save below.
                    SetNextSynch(Globals.NextSyncDate);
                }
                // The new interval is stored only now, after the rescheduling above has used the
                // old one.
                Globals.AutoSyncInterval = Utils.GetAutoSyncInterval(frmConfig.cboInterval.SelectedItem);
                Globals.SyncCalendar = frmConfig.chkCalendar.Checked;
                Globals.SyncRecurring = frmConfig.chkRecur.Checked;
                Globals.SyncContacts = frmConfig.chkContacts.Checked;
                Globals.CreateContacts = frmConfig.cboContactSync.SelectedIndex == 1;
                // A resync resets the anchors only when the account is not changing, because
                // ResetAccount resets them anyway along with the stored IDs.
                if (frmConfig.chkResync.Checked && !frmConfig.ChangeAcct)
                {
                    ResetAnchors();
                }
                // Saved before the account change, so an exception from ChangeUser does not lose
                // the new options.
                SaveConfigSettings();
                
                if (frmConfig.ChangeAcct)
                {
                    // SynchAction is told about the change first. ResetAccount then clears both
                    // anchors, the contact and callback IDs and the delete queue, and refreshes
                    // the ribbon group.
                    SynchAction.ChangeUser();
                    ResetAccount();
                }
            }
            catch (System.Exception ex)
            {
                _logger.Error(Class + "ShowConfig", ex.ToString());
            }
        }
        #endregion
        #region ShowAbout
        private void ShowAbout()
        {
            var asy = new CAssemblyInfo();
            var frmAbout = new AboutForm()
                               {
                                   lblOutlookVersion = {Text = _outlookApp.Version},
                                   lblVersion = {Text = GetAssemblyVersion()},
                                   lblCopyright = {Text = asy.Copyright}
                               };
            frmAbout.ShowDialog();
        }
        #endregion
        #region ShowSynch
        private void ShowSynch()
        {
            // Refuses when neither folder is enabled or when SynchAction reports work in process.
            // Otherwise RunSynch is queued to the thread pool, so the click returns at once.
            if (!(Globals.SyncCalendar || Globals.SyncContacts))
            {
                
                                     Utils.ShowAlert("No folders are configured for synchronization.",
                                                     MessageBoxIcon.Asterisk);
                return;
            }
            if (SynchAction.InProcess)
            {
                
                                     Utils.ShowAlert(
                                                     "A synch action is currently in process. Please try again later.",
                                                     MessageBoxIcon.Asterisk);
                return;
            }

            ThreadPool.QueueUserWorkItem(RunSynch);
        }
        #endregion
        #region ShowLog
        private void ShowLog()
        {
            // The history log opens in Notepad as a separate process; when there is no file, an
            // alert is shown instead.
            if (File.Exists(_logger.HistoryLogPath))
            {
                
                var startInfo = new ProcessStartInfo
                                    {
                                        Arguments = _logger.HistoryLogPath,
                                        FileName = "notepad.exe",
                                        WindowStyle = ProcessWindowStyle.Normal
                                    };
                Process.Start(startInfo);
                
            }
            else
            {
                
                                     Utils.ShowAlert("The log is empty", MessageBoxIcon.Asterisk);

            }
        }
        #endregion

        #region CreateMessageAndLog
        private void LogMessage(MailItem item)
        {
            // The mail is wrapped in a Redemption SafeMailItem, which supplies the sender,
            // recipients, bodies, attachments and the message-ID property.
            var redItem = RedemptionLoader.new_SafeMailItem();
            if (redItem == null)
            {
                _logger.Warning("LogMessage", "failed to instantiate SafeMail item for '{0}'", item.Subject);
                return;
            }
            // The item is saved before it is bound to the wrapper, so that an unsent draft is
            // stored with its current contents.
            item.Save();
            redItem.Item = item;
            RDOAddressEntry currentUser = _rdoSession.CurrentUser;
            // Mail already sent or received takes its sender from the message; unsent mail is
            // about to leave from the current user, so that user's SMTP address is used.
            string sender = item.Sent ? redItem.Sender.SMTPAddress : currentUser.SMTPAddress;
            SafeRecipients recips = redItem.Recipients;
            // Recipients are 1-based. ButtonClick refuses unsent mail with no recipients before it
            // gets here; received mail has none when the user was only a blind-copy recipient,
            // and then its sender is the SyncAddress.
            SafeRecipient recip1 = recips.Count > 0 ? recips.Item(1) : null;
            Redemption.AddressEntry recip1Address = recip1 != null ? recip1.AddressEntry : null;
            // SpecifyKind only labels SentOn as local time and does not convert it; unsent mail
            // uses the current time.
            DateTime dateSent = item.Sent ? DateTime.SpecifyKind(item.SentOn, DateTimeKind.Local) : DateTime.Now;
            // When this property is empty, sent mail falls back to its EntryID as Id, while unsent
            // mail always gets a fresh GUID.
            string messageId = Convert.ToString(redItem.Fields[0x1035001F]);

            // SyncAddress is the other party. For sent-state mail whose sender is not the current
            // user it is the sender, otherwise the first recipient: mail from a colleague gives
            // the colleague's address, and mail the user sends to a customer gives the customer's.
            // Plain-text mail sends Body and any other format sends HTMLBody.
            var redMsg =
                new com.ralvonex.outlook.Message
                    {
                        Subject = item.Subject,
                        Id = item.Sent ? (string.IsNullOrEmpty(messageId) ? item.EntryID : messageId) : Guid.NewGuid().ToString(),
                        Body = item.BodyFormat == OlBodyFormat.olFormatPlain ? redItem.Body : redItem.HTMLBody,
                        SentTo = redItem.To,
                        Cc = redItem.CC,
                        From = sender,
                        DateSent = dateSent,
                        SyncAddress = item.Sent ? currentUser.SMTPAddress != sender ? sender : recip1Address.SMTPAddress : recip1Address.SMTPAddress
                    };

            var attList = new List<com.ralvonex.outlook.Attachment>();
            Redemption.Attachments atList = redItem.Attachments;
            if (atList.Count > 0)
            {
                // Attachments are numbered from 1, and only by-value attachments are kept, so
                // other attachment types are skipped.
                for (int i = 1; i <= atList.Count; i++)
                {
                    Redemption.Attachment att = atList.Item(i);
                    if (att.Type != (int)OlAttachmentType.olByValue)
                        continue;

                    // An attachment of 5242880 bytes or more keeps its file name but is sent with
                    // null Content.
                    attList.Add(new com.ralvonex.outlook.Attachment
                                    {
                                        MessageId = redMsg.Id,
                                        FileName = att.FileName,
                                        Content = att.Size < 5242880 ? att.AsArray as byte[] : null
                                    });
                }
            }

            redMsg.Attachments = attList.ToArray();

            _logger.Info("LogMessage", "logging '{0}' from {1} to {2}", redMsg.Subject,  redMsg.From, redMsg.SentTo);

            // The notification is posted rather than sent, so this call does not wait for the UI
            // thread to show it.
            Globals.SyncContext.Post(ShowNotification, string.Format("Logging message{0}   {1}", Environment.NewLine, redMsg.Subject));
            // The log has a thread of its own, out of the sync steps' _syncActionThread. It waits
            // while a sync holds SynchAction (RunSynch locks it), since both use its state.
            new Thread(arg => { lock (SynchAction) SynchAction.LogMessage(arg); }) { IsBackground = true }.Start(redMsg);
        }
        #endregion

        /// <summary>
        /// Runs on a thread-pool thread from ShowSynch or on the timer thread.
        /// SynchAction.InProcess covers work already running inside SynchAction, and SyncInProgress
        /// covers this method. SyncInProgress is cleared on both the login-failure path and the
        /// normal path. The lock on SynchAction is taken without waiting, so two threads cannot
        /// both start a sync, and held until SyncInProgress is cleared; a message being logged
        /// holds it too.
        /// </summary>
        private void RunSynch(object arg)
        {
            if (SynchAction.InProcess)
            {
                _logger.Verbose( Class + "RunSynch", "skipping synch: action is in process");
                return;
            }
            
            // When SyncInProgress is already true, TryEnter is not evaluated, so no lock is taken
            // and none has to be released.
            if (SyncInProgress || !Monitor.TryEnter(SynchAction))
            {
                _logger.Info(Class + "RunSynch", "skipping synch: SyncInProgress == true");
                return;
            }

            SyncInProgress = true;
            UserCancelled = false;
            _logger.Action("", true);

            // A failed or cancelled login ends the run without touching sync dates or the
            // schedule.
            if (!CheckLogin())
            {
                _logger.Action("Login failed; unable to synch");
                _logger.Action("",false, true);
                SyncInProgress = false;
                Monitor.Exit(SynchAction);
            }
            else
            {
                // Calendar sync runs only after contact sync returns true, and the schedule moves
                // only when both succeed. After a timer start, TimerFired has already moved
                // NextSyncDate before calling, so a failed run does not bring it back.
                if (SynchContacts())
                {
                    if (SynchCalendar())
                    {
                        // Example: with FifteenMin, a run ending at 10:07 schedules the next one
                        // for 10:22; an unknown interval value falls back to one hour.
                        switch (Globals.AutoSyncInterval)
                        {
                            case ((int)Globals.Interval.Hourly):
                                Globals.NextSyncDate = DateTime.Now.AddHours(1);
                                break;
                            case ((int)Globals.Interval.Daily):
                                Globals.NextSyncDate = DateTime.Now.AddDays(1);
                                break;
                            case ((int)Globals.Interval.Weekly):
                                Globals.NextSyncDate = DateTime.Now.AddDays(7);
                                break;
                            case ((int)Globals.Interval.Monthly):
                                Globals.NextSyncDate = DateTime.Now.AddMonths(1);
                                break;
                            case ((int)Globals.Interval.FiveMin):
                                Globals.NextSyncDate = DateTime.Now.AddMinutes(5);
                                break;
                            case ((int)Globals.Interval.FifteenMin):
                                Globals.NextSyncDate = DateTime.Now.AddMinutes(15);
                                break;
                            case ((int)Globals.Interval.ThirtyMin):
                                Globals.NextSyncDate = DateTime.Now.AddMinutes(30);
                                break;
                            default:
                                Globals.NextSyncDate = DateTime.Now.AddHours(1);
                                break;
                        }
                        SetNextSynch(Globals.NextSyncDate);
                    }
                }
                _logger.Action("", false, true);
                SyncInProgress = false;
                Monitor.Exit(SynchAction);
            }
        }

        private bool SynchContacts()
        {

            bool isInitialSynch;

            // Two switches gate contact sync, the application setting and the user option. Either
            // one off counts as success, so calendar sync still runs.
            if (!Settings.Default.SyncContacts)
                return true;

            isInitialSynch = false;

            if (!Globals.SyncContacts)
            {
                _logger.Action("Contact synch not enabled");
                return true;
            }
            try
            {
                // The anchor comes from the hidden message in the Contacts folder. The new anchor
                // time is taken here, before the local scan, so edits made during the run fall
                // after it and are sent next time.
                DateTime lastSync = GetFolderSyncDate(false);
                DateTime synchUpdated = DateTime.UtcNow;
                List<com.ralvonex.outlook.Contact> contactList;
                var outCnt = new OutContact();


                // An anchor outside 2000 to 4500, including the MinValue returned when none
                // exists, starts an initial sync: all Outlook contacts are offered in a selection
                // dialog instead of only the changed ones being sent.
                if (lastSync < DateTime.Parse("1/1/2000") || lastSync > DateTime.Parse("1/1/4500"))
                {
                    _logger.Info(Class + "SynchContacts", "no record of previous Contact synch; beginning initial synch");
                    isInitialSynch = true;
                    List<com.ralvonex.outlook.Contact> allContacts = outCnt.GetOLContacts(DateTime.MinValue, true);

                    ContactSelections = null;
                    // Send blocks this thread until GetContactSelections has finished on the UI
                    // thread, so ContactSelections and UserCancelled are final once it returns.
                    Globals.SyncContext.Send(GetContactSelections, allContacts);

                    if (UserCancelled)
                        return false;

                    contactList = ContactSelections;

                    // With contact creation off and nothing selected there is nothing to send or
                    // fetch, so the anchor is written and the run counts as done.
                    if (!Globals.CreateContacts
                        && (contactList == null || contactList.Count == 0))
                    {
                        
                        SetFolderSyncDate(synchUpdated, false);
                        return true;
                    }
                }
                else
                {
                    Globals.SyncContext.Post(ShowNotification, Resources.synchronizing_contacts);
                    _logger.Info(Class + "SynchContacts", "Last Contact synch: " + lastSync.ToLocalTime());

                    // Incremental run: contacts changed since the anchor, plus queued deletes.
                    // GetDeletedContacts removes those entries from the queue file as it reads
                    // them, and returns null when there is no file.
                    contactList = outCnt.GetOLContacts(lastSync, false);
                    List<com.ralvonex.outlook.Contact> deleteList = GetDeletedContacts();
                    if (deleteList != null && deleteList.Count > 0)
                        contactList.AddRange(deleteList);
                }

                if (UserCancelled)
                    return false;

                if (contactList == null || contactList.Count == 0)
                {
                    if (isInitialSynch)
                    {
                        _logger.Info(Class + "SynchContacts", "no selected contacts for initial synch");
                        _logger.Action("No selected Contacts for initial synch");
                    }
                    else
                    {
                        _logger.Info(Class + "SynchContacts", "found no local changes since last synch");
                        _logger.Action("Found 0 changed Outlook Contacts");
                    }
                }
                else
                {
                    if (isInitialSynch)
                    {
                        _logger.Info(Class + "SynchContacts",
                                     "pushing {0} contacts to server", contactList.Count);
                        _logger.Action("Found " + contactList.Count +
                                       " selected Outlook contacts for initial synch");
                    }
                    else
                    {
                        _logger.Info(Class + "SynchContacts",
                                     "pushing {0} changes to server", contactList.Count);
                        _logger.Action("Found " + contactList.Count + " changed Outlook contacts");
                    }

                    // The field holds only one thread. Whatever is still running in it is aborted
                    // before the sync starts its own.
                    if (_syncActionThread != null)
                    {
                        if (_syncActionThread.IsAlive)
                        {
                            _syncActionThread.Abort();
                        }
                        _syncActionThread = null;
                    }
                    // Contacts go to the server one at a time. The one-element buffer is handed to
                    // SynchAction, SendContacts runs on its own thread, and this thread pumps
                    // messages with DoEvents until that thread ends.
                    var changeListBuffer = new com.ralvonex.outlook.Contact[1];
                    for (int i = 0; i < contactList.Count; i++)
                    {
                        _syncActionThread = new Thread(SynchAction.SendContacts);
                        changeListBuffer[0] = contactList[i];
                        SynchAction.Contacts = changeListBuffer;

                        _syncActionThread.Start();
                        while (_syncActionThread.IsAlive)
                        {
                            Application.DoEvents();
                        }
                        _syncActionThread = null;

                        if (UserCancelled)
                        {
                            _logger.Info(Class + "SynchContacts",
                                         "aborting after SendContacts due to user cancel");
                            return false;
                        }

                        // SendContacts leaves the server's answer for this contact in
                        // SynchAction.Contacts; its Status.Action decides what happens locally.
                        changeListBuffer = SynchAction.Contacts;
                        string contactName = outCnt.GetContactFullName(changeListBuffer[0]);

                        if (UserCancelled)
                        {
                            _logger.Action("User cancelled Contact Synch");
                            return false;
                        }

                        _logger.Verbose(Class + "SynchContacts",
                                        "Server action on #{0} {1}: {2}", i + 1, contactName,
                                        changeListBuffer[0].Status.Action);

                        // None and Delete need no local change; Insert and every other action go
                        // through SynchContact with the loop index.
                        switch (changeListBuffer[0].Status.Action)
                        {
                            case (ServerAction.None):
                            case (ServerAction.Delete):
                                // nothing to do                               
                                break;
                            case (ServerAction.Insert):
                                _logger.Info(Class + "SynchContacts",
                                             "processing #{0} {1}: {2}", i + 1, contactName,
                                             changeListBuffer[0].Status.Action);
                                outCnt.SynchContact(changeListBuffer[0], i);
                                break;
                            default:
                                _logger.Info(Class + "SynchContacts",
                                             "processing #{0} {1}: {2}", i + 1, contactName,
                                             changeListBuffer[0].Status.Action);
                                outCnt.SynchContact(changeListBuffer[0], i);
                                break;
                        }
                    }
                }

                // On an initial sync a late cancel still writes an anchor: the upload time, or a
                // fixed date in 2001 when contact creation is on, so the next run is incremental.
                // The run itself goes on after this block.
                if (UserCancelled)
                {
                    _logger.Action("User cancelled Contact Synch after upload");
                    if (isInitialSynch)
                    {
                        DateTime lastCntUpdate = DateTime.SpecifyKind(synchUpdated, DateTimeKind.Utc);
                        if (Globals.CreateContacts)
                        {
                            lastCntUpdate = DateTime.Parse("1/1/2001");
                        }
                        SetFolderSyncDate(lastCntUpdate, false);
                    }
                }

                com.ralvonex.outlook.Contact[] contacts = null;

                if (_syncActionThread != null)
                {
                    if (_syncActionThread.IsAlive)
                    {
                        _syncActionThread.Abort();
                    }

                    _syncActionThread = null;

                }
                // With contact creation on, GetContacts runs once with an empty ID list and the
                // anchor time; otherwise it runs once per chunk of the IDs from GetContactIdList.
                if (Globals.CreateContacts) //synch everything
                {
                    _syncActionThread = new Thread(SynchAction.GetContacts);
                    SynchAction.LastUpdate = lastSync.ToLocalTime();
                    SynchAction.ContactIdList = "";

                    _syncActionThread.Start();
                    while (_syncActionThread.IsAlive)
                    {
                        Application.DoEvents();
                    }
                    _syncActionThread = null;
                    contacts = SynchAction.Contacts;
                }
                else   //synch only contacts in idlist
                {
                    List<string> idList = outCnt.GetContactIdList();

                    // section up the idlist into chuncks of 100
                    for (int i = 0; i < idList.Count; i += 100)
                    {
                        // IDs go out in chunks of at most 100. Example: 250 IDs give chunks of 100
                        // and 100, and then at i = 200 a chunk of (250 - 1) - 200 + 1 = 50.
                        var chunk = (idList.Count - i >= 100) ? new string[100] : new string[(idList.Count - 1) - i + 1];
                        idList.CopyTo(i, chunk, 0, chunk.Length);

                        _syncActionThread = new Thread(SynchAction.GetContacts);

                        SynchAction.ContactIdList = String.Join(",", chunk);
                        SynchAction.LastUpdate = lastSync.ToLocalTime();

                        _syncActionThread.Start();
                        while (_syncActionThread.IsAlive)
                        {
                            Application.DoEvents();
                        }
                        _syncActionThread = null;
                        com.ralvonex.outlook.Contact[] curCtSet = SynchAction.Contacts;

                        if (UserCancelled)
                        {
                            _logger.Action("User cancelled Contact Synch after upload");
                            if (isInitialSynch)
                            {
                                DateTime lastCntUpdate = DateTime.SpecifyKind(synchUpdated, DateTimeKind.Utc);
                                if (Globals.CreateContacts)
                                {
                                    lastCntUpdate = DateTime.Parse("1/1/2001");
                                }
                                SetFolderSyncDate(lastCntUpdate, false);
                            }
                        }

                        // An empty answer for one chunk ends the loop, so the chunks after it are
                        // not requested.
                        if (curCtSet == null || curCtSet.Length == 0)
                            break;

                        // get contacts for this section
                        int cntCount;
                        // Results are appended: the array grows by the chunk's length (the - 1 + 1
                        // cancels out) and the chunk is copied in at the old end.
                        if (contacts == null)
                        {
                            cntCount = 0;
                            contacts = new com.ralvonex.outlook.Contact[curCtSet.Length];
                        }
                        else
                        {
                            cntCount = contacts.Length;
                            Array.Resize(ref contacts, cntCount + (curCtSet.Length) - 1 + 1);
                        }
                        curCtSet.CopyTo(contacts, cntCount);
                    }
                }

                if (contacts == null || contacts.Length == 0)
                {
                    _logger.Action("No Contacts returned from server");
                    _logger.Info(Class + "SynchContacts", "GetContacts returned nothing");
                }
                else
                {
                    _logger.Action(contacts.Length + " Contacts returned from server");
                    int synched = 0;

                    for (int i = 0; i < contacts.Length; i++)
                    {
                        if (UserCancelled)
                        {
                            _logger.Action("User cancelled Contact synch");
                            return false;
                        }
                        // None and Delete are skipped; synched counts only the contacts applied
                        // and is passed to SynchContact as a position starting at 1.
                        switch (contacts[i].Status.Action)
                        {
                            case (ServerAction.None):
                            case (ServerAction.Delete):
                                // nothing to do 
                                break;
                            default:
                                _logger.Verbose(Class + "SynchContacts", "Processing #{0} {1} from server as {2}", i + 1,
                                                outCnt.GetContactFullName(contacts[i]),
                                                contacts[i].Status.Action);
                                synched++;
                                outCnt.SynchContact(contacts[i], synched);
                                break;
                        }
                    }
                    _logger.Action("Synched " + synched + " Contacts from server");
                }

                _logger.Action("Contact Synch complete");

                // The anchor is the UTC time taken before the upload, and it is written only after
                // both directions have finished.
                SetFolderSyncDate(synchUpdated, false);
                return true;
            }
            catch (Exception ex)
            {
                // An exception makes the run count as failed and skips this final anchor write, so
                // the same range is processed again next time.
                _logger.Action(ex.ToString());
                _logger.Error(Class + "SynchContacts", ex.ToString());
            }
            return false;
        }

        private void GetContactSelections(object arg)
        {
            // Runs on the UI thread through SyncContext.Send; an argument that is not a contact
            // list returns without changing anything.
            var result = arg as List<com.ralvonex.outlook.Contact>;
            if (result == null)
                return;

            var frmInit = new InitForm
                              {
                                  ItemType = Globals.SynchType.Contacts,
                                  Contacts = result
                              };
            DialogResult response = frmInit.ShowDialog();

            // Any result other than OK cancels the whole run through UserCancelled, and
            // ContactSelections stays null.
            if (response != DialogResult.OK)
            {
                UserCancelled = true;
                return;
            }
            ContactSelections = frmInit.SelectedContacts;
        }

        private bool SynchCalendar()
        {
            if (!Globals.SyncCalendar)
            {
                _logger.Action("Calendar synch not enabled");
                return true;
            }
            try
            {
                // MinValue, meaning no anchor, asks for every local event from the start; unlike
                // contacts there is no selection dialog.
                DateTime lastSync = GetFolderSyncDate(true);

                Globals.SyncContext.Post(ShowNotification, Resources.synchronizing_calendar);

                var outApp = new OutEvent();
                // CleanDupes runs before the new anchor time is taken and before local changes are
                // gathered.
                outApp.CleanDupes();
                DateTime synchUpdated = DateTime.UtcNow;

                _logger.Info(Class + "SynchCalendar", "Last Calendar sync: " + lastSync.ToLocalTime());
                List<com.ralvonex.outlook.CallBackEvent> eventList = outApp.GetOLEvents(lastSync.ToLocalTime(), false);
                // GetDeletedEvents returns a list on every path, so Count can be read directly. It
                // removes the appointment entries from the queue file.
                List<com.ralvonex.outlook.CallBackEvent> deleteList = GetDeletedEvents();
                if (deleteList.Count > 0)
                    eventList.AddRange(deleteList);

                if (UserCancelled)
                    return false;

                if (eventList.Count == 0)
                {
                    _logger.Info(Class + "SynchCalendar", "found no local changes since last synch");
                    _logger.Action("Found 0 changed Outlook Appointments");
                }
                else
                {
                    _logger.Info(Class + "SynchCalendar", "pushing {0} changes to server", eventList.Count);
                    _logger.Action(string.Format("Found {0} new or changed Outlook Appointments", eventList.Count));
                    if (_syncActionThread != null)
                    {
                        if (_syncActionThread.IsAlive)
                        {
                            _syncActionThread.Abort();
                        }
                        _syncActionThread = null;
                    }

                    // The same one-at-a-time upload as for contacts, using SendEvents and
                    // SynchAction.Events.
                    var eventBuffer = new com.ralvonex.outlook.CallBackEvent[1];
                    for (int i = 0; i < eventList.Count; i++)
                    {
                        com.ralvonex.outlook.CallBackEvent eventChg = eventList[i];

                        string eventName = eventChg.EventName;
                        _syncActionThread = new Thread(SynchAction.SendEvents);
                        eventBuffer[0] = eventChg;
                        SynchAction.Events = eventBuffer;

                        _syncActionThread.Start();
                        while (_syncActionThread.IsAlive)
                        {
                            Application.DoEvents();
                        }
                        _syncActionThread = null;

                        if (UserCancelled)
                        {
                            _logger.Info(Class + "SynchCalendar",
                                         "aborting after SendEvents due to user cancel");
                            return false;
                        }

                        eventBuffer = SynchAction.Events;

                        if (UserCancelled)
                        {
                            _logger.Action("User cancelled Calendar Synch");
                            return false;
                        }
                        _logger.Verbose(Class + "SynchCalendar",
                                        "Server action on #{0} {1}: {2}", i + 1, eventName,
                                        eventBuffer[0].Status.Action);

                        // Unlike the contact upload, only None is skipped here; Delete and every
                        // other answer go to SynchEvent.
                        switch (eventBuffer[0].Status.Action)
                        {
                            case (ServerAction.None):
                                // nothing to do
                                break;
                            default:
                                _logger.Info(Class + "SynchCalendar",
                                             "processing #{0} {1}: {2}", i + 1, eventName,
                                             eventBuffer[0].Status.Action);
                                outApp.SynchEvent(eventBuffer[0], i);
                                break;
                        }
                    }
                }

                if (UserCancelled)
                {
                    _logger.Action("User cancelled Calendar synch after upload");
                    return false;
                }

                if (_syncActionThread != null)
                {
                    if (_syncActionThread.IsAlive)
                    {
                        _syncActionThread.Abort();
                    }

                    _syncActionThread = null;
                }
                // Server changes since the anchor are fetched in a single GetEvents call, with no
                // ID chunking.
                _syncActionThread = new Thread(SynchAction.GetEvents);
                SynchAction.LastUpdate = lastSync.ToLocalTime();

                _syncActionThread.Start();
                while (_syncActionThread.IsAlive)
                {
                    Application.DoEvents();
                }
                _syncActionThread = null;

                com.ralvonex.outlook.CallBackEvent[] events = SynchAction.Events;

                if (events == null || events.Length == 0)
                {
                    _logger.Action("No Events returned from server");
                    _logger.Info(Class + "SynchCalendar", "GetEvents returned nothing");
                }

                else
                {
                    _logger.Action(events.Length + " Events returned from server");
                    int synched = 0;
                    for (int i = 0; i < events.Length; i++)
                    {
                        if (UserCancelled)
                        {
                            _logger.Action("User cancelled Calendar sync");
                            return false;
                        }
                        // As with contacts, None and Delete are skipped and synched is the count,
                        // starting at 1, that is passed to SynchEvent.
                        switch (events[i].Status.Action)
                        {
                            case (ServerAction.None):
                            case (ServerAction.Delete):
                                // nothing to do 
                                break;
                            default:
                                _logger.Verbose(Class + "SynchCalendar", "Processing #{0} {1} ({2}) from server as {3}",
                                                i + 1, events[i].EventName, events[i].CallBackID,
                                                events[i].Status.Action);
                                synched++;
                                outApp.SynchEvent(events[i], synched);
                                break;
                        }
                    }
                    _logger.Action("Synched " + synched + " Events from server");
                }

                _logger.Action("Calendar Sync complete");
                // Written only on this success path; any early return or exception keeps the old
                // calendar anchor, so the same range is fetched again.
                SetFolderSyncDate(synchUpdated, true);
                return true;
            }
            catch (System.Exception ex)
            {
                _logger.Action("Calendar Synch error: " + ex.Message);
                _logger.Error(Class + "SynchCalendar", ex.ToString());
            }
            return false;
        }

        #region CheckLogin
        private bool CheckLogin()
        {
            // Stored credentials are accepted without contacting the server. Only when either one
            // is empty does the login dialog appear, and its two text boxes become the new
            // credentials.
            if (!String.IsNullOrEmpty(Globals.UserName) && !String.IsNullOrEmpty(Globals.Password))
                return true;

            var frmLogin = new LoginForm();
            if (frmLogin.ShowDialog() != DialogResult.OK)
                return false;
            Globals.UserName = frmLogin.txtUserName.Text;
            Globals.Password = frmLogin.txtPassword.Text;

            return true;
        }
        #endregion

        internal void InitCancel(object sender, EventArgs e)
        {
            _logger.Info(Class + "InitCancel", "cancelling");
            
            // SynchAction is asked to abort its current request before the flag is raised.
            SynchAction.AbortRequest();
            InitCancelled = true;
        }

        #region GetFolderSyncDate
        private DateTime GetFolderSyncDate(bool calendar)
        {

            try
            {
                // Reads the anchor from the hidden synch message in the default Calendar or
                // Contacts folder. A missing folder, message or property, or any error, gives
                // MinValue, which both sync methods treat as no earlier sync.
                RDOSession rdoSession = Utils.GetRdoSession();
                RDOFolder rdoFolder = calendar
                                          ?
                                              rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderCalendar)
                                          :
                                              rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderContacts);

                if (rdoFolder == null)
                {
                    _logger.Warning(Class + "GetFolderSyncDate", "unable to retrieve {0} folder", calendar ? "Calendar" : "Contacts");
                    return DateTime.MinValue;
                }
                RDOMail hiddenSyncMsg = GetFolderSyncMsg(rdoFolder);

                if (hiddenSyncMsg != null)
                {
                    // The property is addressed by its full string name, and SetFolderSyncDate
                    // writes the same name.
                    object obj = hiddenSyncMsg.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastSynchDate"];
                    if (obj != null)
                        return Convert.ToDateTime(obj);
                }
            }

            catch (Exception ex)
            {
                _logger.Error(Class + "GetFolderSyncDate", "{0}", ex);
            }
            return DateTime.MinValue;
        }
        #endregion
        #region SetFolderSyncDate
        private void SetFolderSyncDate(DateTime syncDate, bool calendar)
        {
            try
            {
                RDOSession rdoSession = Utils.GetRdoSession();
                // Without a logged-on session the anchor is not saved, so the next run covers the
                // same range again.
                if (!rdoSession.LoggedOn)
                {
                    _logger.Warning(Class + "SetFolderSyncDate", "session not logged on");
                    return;
                }

                RDOFolder rdoFolder = calendar
                                          ?
                                              rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderCalendar)
                                          :
                                              rdoSession.GetDefaultFolder(rdoDefaultFolders.olFolderContacts);

                if (rdoFolder == null)
                {
                    _logger.Warning(Class + "SetFolderSyncDate", "unable to retrieve {0} folder", calendar ? "Calendar" : "Contacts");
                    return;
                }
                // The true argument makes GetFolderSyncMsg add a missing message before the date
                // is written.
                RDOMail hiddenSyncMsg = GetFolderSyncMsg(rdoFolder, true);
                if (hiddenSyncMsg == null)
                {
                    _logger.Warning(Class + "SetFolderSyncDate",
                                    "failed to get or create hidden sync message for {0} folder", rdoFolder.Name);
                    return;
                }

                hiddenSyncMsg.Fields["http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.LastSynchDate"] = syncDate;
                hiddenSyncMsg.Save();
                _logger.Verbose(Class + "SetFolderSyncDate", "wrote {0} last sync as {1}", rdoFolder.Name, syncDate);
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "SetFolderSyncDate", ex.ToString());
            }
        }

        private RDOMail GetFolderSyncMsg(RDOFolder folder, bool create = false)
        {
            try
            {
                RDOItems msgs = folder.HiddenItems;
                // Sorted newest first by modification time, so when several synch messages exist,
                // Find returns the one changed most recently.
                msgs.Sort("LastModificationTime", true);

                RDOMail item = msgs.Find(String.Format("MessageClass = '{0}'", "IPM.Note.CRMTools.FolderSynch"));
                if (item != null) return item;
                
                if (create)
                {
                    _logger.Info(Class + "GetFolderSyncMsg", "creating hidden folder synch message in {0} folder", folder.Name);
                    // Find matches on this message class, so the class is what makes the new
                    // message found next time; the Subject is not used for the match.
                    item = msgs.Add("IPM.Note.CRMTools.FolderSynch");
                    if (item != null)
                    {
                        item.Subject = "CRMTools.FolderSynch";
                        item.Save();
                        return item;
                    }
                }
                _logger.Info(Class + "GetFolderSyncMsg", (create) ? "unable to find or create hidden folder synch message in {0} folder" : "no hidden folder sync message in {0} folder", folder.Name);
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "GetFolderSyncMsg", ex.ToString());
            }
            return null;
        }
        #endregion
        #region GetHiddenSyncMsg
        private RDOMail GetHiddenSyncMsg(MAPIFolder folThis, bool create = false)
        {
            RDOMail item = null;
            var cols = new int[1];
            try
            {
                var safeFolder = RedemptionLoader.new_MAPIFolder();
                safeFolder.Item = folThis;
                SafeItems hiddenItems = safeFolder.HiddenItems;

                // Reads the raw MAPI table of hidden items, restricted to the synch message class
                // and sorted newest first. The first row becomes the result and every later row is
                // deleted, so one message per folder remains.
                var mapiItems = hiddenItems.MAPITable;
                cols[0] = (int)MAPITags.PR_ENTRYID;
                mapiItems.Columns = cols;
                TableFilter filter = mapiItems.Filter;
                var prop =
                    (RestrictionProperty)filter.SetKind(RestrictionKind.RES_PROPERTY);
                prop.ulPropTag = Utils.PR_MESSAGE_CLASS;
                prop.relop = PropsRelop.RELOP_EQ;
                prop.lpProp = "IPM.Note.CRMTools.FolderSynch";

                mapiItems.Sort(Utils.PR_LAST_MODIFICATION_TIME, true);
                if (filter.FindFirst(true))
                {
                    do
                    {
                        var row = (Array)mapiItems.GetRow();
                        // PR_ENTRYID is the only requested column, so column 0 of each row holds
                        // the entry ID used to open the message in the folder's store.
                        string entryId = Convert.ToString(Utils.GetRowValue(row.GetValue(0), cols[0]));
                        if (item == null)
                        {
                            item = _rdoSession.GetMessageFromID(entryId,folThis.StoreID);
                        }
                        else
                        {
                            _logger.Verbose("GetHiddenSyncMsg", "deleting duplicate folder synch message in " + folThis.Name + " folder");
                            RDOMail deleteItem = _rdoSession.GetMessageFromID(entryId,folThis.StoreID);
                            deleteItem.Delete();
                        }
                    } while (filter.FindNext(true));
                }
                // The single & evaluates both operands; with two plain bools the result is the
                // same as with &&.
                if ((item == null) & create)
                {
                    _logger.Info("GetHiddenSyncMsg", "creating hidden folder synch message in " + folThis.Name + " folder");
                    MessageItem newItem = safeFolder.HiddenItems.Add("IPM.Note.CRMTools.FolderSynch");
                    newItem.Subject = "CRMTools.FolderSynch";
                    newItem.Save();
                    // The message is created through the folder wrapper and then reopened by
                    // EntryID, so that an RDOMail is returned.
                    item = _rdoSession.GetMessageFromID(newItem.EntryID, folThis.StoreID);
                }
                if (item == null)
                {
                    _logger.Info("GetHiddenSyncMsg", (create) ? "unable to find or create hidden folder synch message in {0} folder" : "no hidden folder sync message in {0} folder", folThis.Name);
                }
            }
            catch (Exception ex)
            {
                _logger.Error("GetHiddenSyncMsg", ex.ToString());
            }
            return item;
        }

        private void SetFolderSynchDate(MAPIFolder folThis, bool init, DateTime lastSync)
        {
            // MinValue means reset: the folder's hidden synch message is deleted, so
            // GetFolderSyncDate returns MinValue and the next run starts afresh. The init flag is
            // not used on this path.
            if (lastSync == DateTime.MinValue)
            {
                RDOMail synch = GetHiddenSyncMsg(folThis);
                if (synch != null)
                {
                    synch.Delete();
                }
            }
            else
            {
                try
                {
                    _logger.Verbose(Class + "SetFolderSynchDate","attempting to retrieve hidden message");
                    
                    RDOMail hiddenSyncMsg = GetHiddenSyncMsg(folThis, true);

                    //get Property Ids for saving
                    int pidInit = (hiddenSyncMsg.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}",
                                                               "CRMTools.Init") |
                                  (int) MAPITags.PT_BOOLEAN);
                    int pidLastSynch = (hiddenSyncMsg.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}",
                                                               "CRMTools.LastSynchDate") |
                                  (int)MAPITags.PT_SYSTIME);
                    // Init and the last-sync time are written in the same property set and under
                    // the same name that GetFolderSyncDate reads; with init false the time is set
                    // to null.
                    hiddenSyncMsg.Fields[pidInit] = init;
                    if (init)
                    {
                        _logger.Info( Class + "SetFolderSynchDate","setting LastSync for {0} to {1} UTC",
                                                     folThis.Name, lastSync);

                        hiddenSyncMsg.Fields[pidLastSynch] = lastSync;
                    }
                    else
                    {
                        _logger.Info(Class + "SetFolderSynchDate", "clearing LastSync for " + folThis.Name);
                        hiddenSyncMsg.Fields[pidLastSynch] = null;
                    }
                    hiddenSyncMsg.Save();
                }
                catch (Exception ex)
                {
                    _logger.Error( Class + "SetFolderSynchDate",ex.ToString());
                }
            } 
        }

        private void ResetAnchors()
        {
            try
            {
                _logger.Info( Class + "ResetAnchors","resetting sync anchors");
                // Resets both folders' anchors by deleting their hidden synch messages; unlike
                // ResetAccount, the stored contact and callback IDs are kept.
                MAPIFolder fol =
                    _outlookSession.GetDefaultFolder(OlDefaultFolders.olFolderContacts);
                SetFolderSynchDate(fol, false, DateTime.MinValue);

                fol =
                    _outlookSession.GetDefaultFolder(OlDefaultFolders.olFolderCalendar);
                SetFolderSynchDate(fol, false, DateTime.MinValue);
            }
            catch (Exception ex)
            {
                _logger.Error( Class + "ResetAnchors", ex.ToString());
            }
        }

        private void ResetAccount()
        {
            try
            {
                // Clears each folder's anchor and then its stored server IDs, Contacts first and
                // Calendar second, then empties the delete queue. The ribbon group is refreshed
                // last so that its visibility is checked again.
                MAPIFolder fol = _outlookSession.GetDefaultFolder(OlDefaultFolders.olFolderContacts);
                SetFolderSynchDate(fol, false, DateTime.MinValue);

                var outCnt = new OutContact();
                outCnt.ClearAllContactIDs();

                fol = _outlookSession.GetDefaultFolder(OlDefaultFolders.olFolderCalendar);
                SetFolderSynchDate(fol, false, DateTime.MinValue);
                var outApp = new OutEvent();
                outApp.ClearAllCallBackIDs();

                ClearDeleteCache();

                InvalidateGroup();
            }
            catch (System.Exception ex)
            {
                _logger.Error( Class + "ResetAccount", ex.ToString());
            }
        }


        #endregion

        #region ClickHandler
        public void ClickHandler(CommandBarButton ctrl, ref bool cancelDefault)
        {
            // Dispatches command-bar buttons by Tag; an unknown tag does nothing and cancelDefault
            // is left as it is.
            switch (ctrl.Tag)
            {
                case "CRM.Synch":
                    ShowSynch();
                    break;
                case "CRM.Log":
                    ShowLog();
                    break;
                case "CRM.Config":
                    ShowConfig();
                    break;
                case "CRM.Support":
                    ShowTechSupport();
                    break;
                case "CRM.About":
                    ShowAbout();
                    break;
            }
        }
        #endregion

        private void TimerFired(object sender, System.Timers.ElapsedEventArgs e)
        {
            // On the first tick after the profile message had to be created, the login dialog
            // runs. If it is cancelled the tick ends, and because DoFirstRun has already cleared
            // FirstRun, the dialog is not shown again.
            if (FirstRun)
            {
                if (!DoFirstRun())
                    return;
            }

            // A sync still running from a click or an earlier tick makes this tick do nothing at
            // all, not even the update check.
            if (SyncInProgress)
                return;

            //only checks once a day for app updates
            if (_lastUpdateCheck.Date != DateTime.Now.Date && !_updateCheckInProgress)
            {
                _logger.Verbose( Class + "TimerFired", "checking for updates, last check {0}", _lastUpdateCheck);
                // Example: a last check yesterday at 23:50 and a tick today at 00:05 differ by
                // date, so a check runs. A false result from CheckForUpdates leaves
                // _lastUpdateCheck alone, so the next tick tries again.
                _updateCheckInProgress = true;
                if(Utils.CheckForUpdates())
                    SetLastUpdateCheck(DateTime.Now);
                _updateCheckInProgress = false;
            }

            // With auto-sync off, or the next sync still in the future, the tick ends here.
            if (!Globals.AutoSync)
                return;

            if (Globals.NextSyncDate > DateTime.Now)
                return;

            // The next time is set and saved before RunSynch starts, so a tick during the run
            // already sees a future date. Example: Daily at 09:00 gives tomorrow 09:00, whether or
            // not this sync succeeds.
            switch (Globals.AutoSyncInterval)
            {
                case ((int)Globals.Interval.Hourly):
                    Globals.NextSyncDate = DateTime.Now.AddHours(1);
                    break;
                case ((int)Globals.Interval.Daily):
                    Globals.NextSyncDate = DateTime.Now.AddDays(1);
                    break;
                case ((int)Globals.Interval.Weekly):
                    Globals.NextSyncDate = DateTime.Now.AddDays(7);
                    break;
                case ((int)Globals.Interval.Monthly):
                    Globals.NextSyncDate = DateTime.Now.AddMonths(1);
                    break;
                case ((int)Globals.Interval.FiveMin):
                    Globals.NextSyncDate = DateTime.Now.AddMinutes(5);
                    break;
                case ((int)Globals.Interval.FifteenMin):
                    Globals.NextSyncDate = DateTime.Now.AddMinutes(15);
                    break;
                case ((int)Globals.Interval.ThirtyMin):
                    Globals.NextSyncDate = DateTime.Now.AddMinutes(30);
                    break;
                default:
                    Globals.NextSyncDate = DateTime.Now.AddHours(1);
                    break;
            }

            SetNextSynch(Globals.NextSyncDate);
            _logger.Verbose(Class + "TimerFired", "time has expired, launching sync");
            // RunSynch runs on the timer's thread, so this tick lasts as long as the sync.
            RunSynch(null);
        }

        private bool DoFirstRun()
        {
            // Cleared before the dialog opens, so cancelling does not raise it again.
            FirstRun = false;
            var frmLogin = new LoginForm();
            if (frmLogin.ShowDialog() != DialogResult.OK) return false;
            // Defaults for a first run: calendar and recurring sync on, auto-sync hourly, with
            // contact options untouched. They are set in Globals only; nothing in this method
            // saves them to the profile message.
            Globals.SyncCalendar = true;
            Globals.SyncRecurring = true;
            Globals.AutoSync = true;
            Globals.AutoSyncInterval = (int)Globals.Interval.Hourly;
            
            return true;
        }

        /// <summary>
        /// Write the NextSynchDate to the hidden profile message
        /// </summary>
        private void SetNextSynch(DateTime next)
        {
            try
            {
                var item = GetProfileMessage();
                if (item == null) return;
                
                //get Property Ids for saving
                int pidNext = item.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", Globals.CRM_NEXT_SYNCH) | (int)MAPITags.PT_SYSTIME;
                
                // Stored in UTC and turned back into local time by GetSynchProfile, so the same
                // instant is kept across a time-zone change.
                item.Fields[pidNext] = next.ToUniversalTime();
                item.Save();
            }
            catch (Exception ex)
            {
                _logger.Error( Class + "SetNextSynch", ex.ToString());
            }
        }
      /// <summary>
      /// Write the last update check time to profile message
      /// </summary>
        private void SetLastUpdateCheck(DateTime timestamp)
        {
            // The field is updated first, so TimerFired skips further checks today even if writing
            // to the profile message fails.
            _lastUpdateCheck = timestamp;
            try
            {
                var item = GetProfileMessage();
                if (item == null) return;

                //get Property Ids for saving
                int pidUpdate = item.GetIDsFromNames("{00020329-0000-0000-C000-000000000046}", "CRMTools.LastUpdateCheck") | (int)MAPITags.PT_SYSTIME;

                item.Fields[pidUpdate] = timestamp.ToUniversalTime();
                item.Save();
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "SetLastUpdateCheck", ex.ToString());
            }
        }

        #region AddToDeleteQ

        /// <summary>
        ///  Writes the Id of a deleted appointment or contact to the Delete cache
        /// </summary>
        private void AddToDeleteCache(int id, string messageType)
        {
            // Adds an entry to the queue file, keyed by ID and type; a second delete of the same
            // item is ignored. A missing file starts a new document with a msgs root. Id 0 is never
            // queued.
            try
            {
                if (id.Equals(0)) //was never downloaded from server.
                    return;

                // An existing file that fails to load makes the catch log the error, and nothing
                // is queued.
                var xmlProfile = new XmlDocument { XmlResolver = null };
                if (File.Exists(_deleteXmlPath))
                {
                    xmlProfile.Load(_deleteXmlPath);
                }

                XmlElement xmlRoot;
                if (xmlProfile.DocumentElement != null)
                {
                    xmlRoot = xmlProfile.DocumentElement;
                }
                else
                {
                    xmlRoot = xmlProfile.CreateElement("msgs");
                    xmlProfile.AppendChild(xmlRoot);
                }

                // The duplicate test only looks at the ID and Type attributes; older entries
                // written with ContactID or MessageType are matched later by MergeQueues and
                // RemoveDuplicateIDs.
                var xmlMsg = (XmlElement)xmlRoot.SelectSingleNode("//msg[@ID='" + id + "' and @Type='" + messageType + "']");
                if (xmlMsg != null)
                    return;

                xmlMsg = xmlProfile.CreateElement("msg");
                xmlMsg.SetAttribute("ID", Convert.ToString(id));
                xmlMsg.SetAttribute("Type", messageType);
                xmlRoot.AppendChild(xmlMsg);

                // The whole document is written back for every entry added.
                xmlProfile.Save(_deleteXmlPath);
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "AddToDeleteCache", ex.ToString());
            }
        }
        /// <summary>
        /// Clears the Delete cache
        /// </summary>
        private void ClearDeleteCache()
        {
            // Errors from Load or Save are not caught here; in this class the only caller,
            // ResetAccount, catches them.
            if (!File.Exists(_deleteXmlPath)) return;
            var xmlProfile = new XmlDocument { XmlResolver = null };
            xmlProfile.Load(_deleteXmlPath);

            XmlElement xmlRoot = xmlProfile.DocumentElement;
            if (xmlRoot == null)
                return;

            // RemoveAll drops every child and attribute of the root, so an empty msgs element is
            // written back.
            xmlRoot.RemoveAll();
            xmlProfile.Save(_deleteXmlPath);
        }
        #endregion

        #region MergeQueues
        /// <summary>
        /// Merges the cached DeleteQ into the loop specific DeleteQ
        /// </summary>
        private void MergeQueues()
        {
             // Merges the delete queue that was stored in the profile message (_profileQ) into the
             // disk file, once per session. _merged is set when the profile copy has been handled:
             // by the full path, or by becoming the disk file when there is none or it is
             // unreadable. A disk file with no root leaves _merged false and _profileQ as it was.
             var diskChanged = false;

            try
            {
                if (_merged)
                    return;

                // Only GetSynchProfile fills _profileQ with text, so an empty value means there is
                // no stored queue; _merged stays false in that case.
                if (string.IsNullOrEmpty(_profileQ))
                    return;

                var sharedQ = new XmlDocument { XmlResolver = null };
                _logger.Verbose( Class + "MergeQueues", "instantiated sharedQ");
                try
                {
                    sharedQ.LoadXml(_profileQ);
                }
                catch (Exception ex)
                {
                    _logger.Error(Class + "MergeQueues", "error loading cached delete queue from hidden message: {0}", ex.Message);
                    return;
                }
                
                // With no path set, the disk steps are skipped, yet the profile queue is still
                // marked merged and cleared, so its entries are written nowhere.
                if(!String.IsNullOrEmpty(_deleteXmlPath))
                {
                    if(!File.Exists(_deleteXmlPath))
                    {
                        // With no disk file, the profile copy becomes the file unchanged.
                        sharedQ.Save(_deleteXmlPath);
                        _merged = true;
                        _profileQ = "";
                        return;
                    }
                    _logger.Verbose( Class + "MergeQueues", "found file at " + _deleteXmlPath);
                    var diskQ = new XmlDocument { XmlResolver = null };
                    try
                    {
                        diskQ.Load(_deleteXmlPath);
                    }
                    catch(Exception ex)
                    {
                        _logger.Error( Class + "MergeQueues", string.Format("error loading {0}: {1}; replacing disk file", _deleteXmlPath, ex.Message));
                        // An unreadable disk file is replaced by the profile copy after
                        // CleanAndSaveDeleteQ has removed its duplicates.
                        CleanAndSaveDeleteQ(sharedQ);
                        _merged = true;
                        _profileQ = "";
                        return;
                    }
                    _logger.Verbose(Class + "MergeQueues", "loaded diskQ");
                    XmlElement diskRoot = diskQ.DocumentElement;
                    if (diskRoot == null)
                        return;

                    XmlNodeList sharedNodes = sharedQ.SelectNodes("//msg");

                    if (sharedNodes == null)
                    {
                        _logger.Verbose(Class + "MergeQueues", "'//msg' query returned no nodes");
                        return;
                    }
                    _logger.Verbose(Class + "MergeQueues", "found existing node list with {0} nodes", sharedNodes.Count);
                    foreach (XmlElement xmlShare in sharedNodes)
                    {
                        // Each profile entry is normalised. A missing Type becomes "Contact" when
                        // there is a ContactID and MessageType otherwise, and a missing ID takes
                        // the ContactID. Example: <msg ContactID="42"/> becomes ID 42 with Type
                        // Contact.
                        var shareContactId = xmlShare.GetAttribute("ContactID");
                        var shareId = xmlShare.GetAttribute("ID");
                        var shareType = xmlShare.GetAttribute("Type");
                        if (string.IsNullOrEmpty(shareType))
                        {
                            shareType = !string.IsNullOrEmpty(shareContactId) ? "Contact" : xmlShare.GetAttribute("MessageType");
                        }
                        if ((string.IsNullOrEmpty(shareId)) && !string.IsNullOrEmpty(shareContactId)) //legacy node
                        {
                            shareId = shareContactId;
                        }
                        // The query finds the entry on disk in either the new or the old attribute
                        // form.
                        var nodeQ = "//msg[(@ID='" + shareId + "' or @ContactID='" + shareId +
                              "') and (@Type='" + shareType + "' or @MessageType='" + shareType + "')]";

                        XmlNodeList diskNodes = diskRoot.SelectNodes(nodeQ);
                      
                        if (diskNodes == null)
                        {
                            //query failed; shouldn't happen
                        }
                        else if (diskNodes.Count == 0)
                        {
                            //node doesn't exist on disk, add it
                            var diskNode = diskQ.CreateElement("msg");
                            // A missing entry is appended in the new form, with ID and Type set
                            // and the element's text kept.
                            diskNode.InnerText = xmlShare.InnerText;
                            diskNode.SetAttribute("ID", shareId);
                            diskNode.SetAttribute("Type", shareType);
                            diskRoot.AppendChild(diskNode);
                            diskChanged = true;
                        }
                        else if (diskNodes.Count > 1)
                        {
                            //it shouldn't... but if there's more than one pair with the same ID, remove the dupes
                            //if exists on disk multiple times, remove all but one
                            int count = diskNodes.Count;
                             
                            // Removes matches from the end and keeps the first one in document
                            // order. Example: three matches give count 3, so index 2 and then
                            // index 1 are removed and index 0 stays.
                            while (count > 1)
                            {
                                var xmlDisk = diskNodes[count - 1];

                                if (xmlDisk == null)
                                {
                                    count--;
                                    continue;
                                }
                                _logger.Verbose(Class + "MergeQueues", "deleting duplicate node {0} with ID:{1}, Type:{2}", count, shareId, shareType);
                                XmlNode xmlParent = xmlDisk.ParentNode;
                                if (xmlParent != null)
                                {
                                    xmlParent.RemoveChild(xmlDisk);
                                    diskChanged = true;
                                }
                                count--;
                            }
                        }
                    }
                    // The file is rewritten only when an entry was added or removed.
                    if(diskChanged)
                        diskQ.Save(_deleteXmlPath);
                }
                _merged = true;
                _profileQ = "";
                return;
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "MergeQueues", ex.ToString());
            }
        }
        /// <summary>
        /// Writes the Deleted Message Ids to the Delete cache
        /// </summary>
        private void CleanAndSaveDeleteQ(XmlDocument xmlProfile)
        {
            try
            {
                // Normalises each entry's ID and type the same way MergeQueues does, passes them
                // to RemoveDuplicateIDs, and finally saves the document over the disk path.
                XmlElement xmlRoot = xmlProfile.DocumentElement;

                if (xmlRoot == null)
                    return;

                XmlNodeList xmlMsgs = xmlRoot.SelectNodes("//msg");

                if (xmlMsgs == null)
                    return;

                foreach (XmlElement xmlMsg in xmlMsgs)
                {
                    string id = xmlMsg.GetAttribute("ID");

                    string type;

                    if (!String.IsNullOrEmpty(id))
                    {
                        type = xmlMsg.GetAttribute("Type");
                        if (String.IsNullOrEmpty(type))
                            type = xmlMsg.GetAttribute("MessageType");
                    }
                    else
                    {
                        // An entry without an ID is read as an older contact entry keyed by
                        // ContactID.
                        id = xmlMsg.GetAttribute("ContactID");
                        type = "Contact";
                    }

                    RemoveDuplicateIDs(ref xmlRoot, id, type);

                }
                xmlProfile.Save(_deleteXmlPath);
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "CleanAndSaveDeleteQ", ex.ToString());
            }
        }
        /// <summary>
        /// Removes duplicate entries from the Delete Cache
        /// </summary>
        private void RemoveDuplicateIDs(ref XmlElement xmlRoot, string id, string type)
        {
            try
            {
                // Selects by ID in either the ID or the ContactID attribute, then filters by type
                // in code, since the type may sit in Type or in MessageType.
                XmlNodeList xmlMsgs = xmlRoot.SelectNodes("//msg[(@ID='" + id + "' or @ContactID='" + id + "')]");

                if (xmlMsgs == null)
                    return;

                // The first entry of this id and type stays queued; only later copies are removed.
                var kept = false;
                foreach (XmlElement xmlMsg in xmlMsgs)
                {
                    // GetAttribute gives "" for an attribute the entry lacks (older entries).
                    string mailType = xmlMsg.GetAttribute("Type");
                    if (String.IsNullOrEmpty(mailType))
                    {
                        mailType = xmlMsg.GetAttribute("MessageType");
                    }
                    // Entries that share an ID but differ in type, such as a Contact and an
                    // Appointment both with ID 42, are kept apart and never removed as duplicates
                    // of each other.
                    if (!mailType.Equals(type))
                        continue;
                    if (!kept)
                    {
                        kept = true;
                        continue;
                    }

                    _logger.Verbose(Class + "RemoveDuplicateIDs", "deleting duplicate node with ID:{0}, Type:{1}", id, type);
                    XmlNode xmlParent = xmlMsg.ParentNode;
                    if (xmlParent != null) xmlParent.RemoveChild(xmlMsg);
                }
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "RemoveDuplicateIDs", ex.ToString());
            }
        }


        /// <summary>
        /// Converts and returns the Deleted Contact Message Ids cached in the delete Q
        /// </summary>
        private List<com.ralvonex.outlook.Contact> GetDeletedContacts()
        {
            var delContactList = new List<com.ralvonex.outlook.Contact>();
            try
            {
                // Returns null when there is no file or no root element; SynchContacts checks for
                // null before adding the list.
                if (!File.Exists(_deleteXmlPath))
                    return null;

                var xmlDoc = new XmlDocument { XmlResolver = null };
                try
                {
                    xmlDoc.Load(_deleteXmlPath);
                }
                catch (Exception ex)
                {
                    // A load failure is logged and leaves the document empty, so the root check
                    // below returns null.
                    _logger.Error(Class + "GetDeletedContacts", "error loading DeleteCache.xml: " + ex.Message);
                }

                XmlElement xmlRoot = xmlDoc.DocumentElement;

                if (xmlRoot == null)
                    return null;

                // Matches contact entries marked by either Type or the older MessageType
                // attribute.
                XmlNodeList xmlMsgs = xmlRoot.SelectNodes("//msg[@Type='Contact' or @MessageType='Contact']");

                if (xmlMsgs == null)
                    return null;

                // Walks backwards and removes every matched entry from the document, whether or
                // not its ID parses, so reading drains contact deletes from the queue. An ID that
                // is not an int is dropped without being sent, and the file is saved once at the
                // end.
                for (int i = xmlMsgs.Count - 1; i >= 0; i--)
                {
                    var xmlMsg = (XmlElement)xmlMsgs[i];
                    string entry = xmlMsg.GetAttribute("ID");
                    if (string.IsNullOrEmpty(entry))
                    {
                        entry = xmlMsg.GetAttribute("ContactID");
                    }
                    int intEntry;
                    if (int.TryParse(entry, out intEntry))
                    {
                        // Each delete becomes a contact that carries only the server ID and a
                        // Delete action.
                        var delContactID = new com.ralvonex.outlook.Contact
                        {
                            ContactID = intEntry,
                            Status = new SynchStatus
                                         {
                                             Action = ServerAction.Delete
                                         }
                        };
                        _logger.Verbose(Class + "GetDeletedContacts", "synching delete for ContactID {0}", intEntry);
                        delContactList.Add(delContactID);
                    }
                    XmlNode xmlParent = xmlMsg.ParentNode;
                    if (xmlParent != null) xmlParent.RemoveChild(xmlMsg);
                }

                //write the new Delete Q
                xmlDoc.Save(_deleteXmlPath);

            }
            catch (Exception ex)
            {
                _logger.Error(Class + "GetDeletedContacts", ex.ToString());
            }

            return delContactList;

        }
        /// <summary>
        /// Converts and returns Deleted appointment message Ids cached in the delete Q
        /// </summary>
        private List<com.ralvonex.outlook.CallBackEvent> GetDeletedEvents()
        {
            var delCalList = new List<com.ralvonex.outlook.CallBackEvent>();
            try
            {
                // Returns an empty list rather than null when there is no file.
                if (!File.Exists(_deleteXmlPath)) return delCalList;
                var xmlDoc = new XmlDocument { XmlResolver = null };
                try
                {
                    xmlDoc.Load(_deleteXmlPath);
                }
                catch (Exception ex)
                {
                    _logger.Error(Class + "GetDeletedEvents", "error loading delete cache: " + ex.Message);
                }
                XmlElement xmlRoot = xmlDoc.DocumentElement;

                if (xmlRoot != null)
                {
                    // Only entries whose Type attribute is Appointment match; there is no
                    // MessageType fallback here.
                    XmlNodeList xmlMsgs = xmlRoot.SelectNodes("//msg[@Type='Appointment']");
                    if (xmlMsgs == null)
                        return delCalList;

                    // The same drain-while-reading walk as GetDeletedContacts, keyed by
                    // CallBackID.
                    for (int i = xmlMsgs.Count - 1; i >= 0; i--)
                    {
                        var xmlMsg = (XmlElement)xmlMsgs[i];
                        string entry = xmlMsg.GetAttribute("ID");
                        int intEntry;
                        if (int.TryParse(entry, out intEntry))
                        {
                            var delCalID = new com.ralvonex.outlook.CallBackEvent
                                               {
                                                   CallBackID = intEntry,
                                                   Status = new SynchStatus
                                                                {
                                                                    Action = ServerAction.Delete
                                                                }
                                               };

                            _logger.Verbose(Class + "GetDeletedEvents", "synching delete for CallBackID {0}", delCalID.CallBackID);
                            delCalList.Add(delCalID);
                        }

                        XmlNode xmlParent = xmlMsg.ParentNode;
                        if (xmlParent != null) xmlParent.RemoveChild(xmlMsg);
                    }
                }

                //write the new Delete Q
                xmlDoc.Save(_deleteXmlPath);
            }
            catch (Exception ex)
            {
                _logger.Error(Class + "GetDeletedEvents", ex.ToString());
            }

            return delCalList;
        }
        

        #endregion

        #region SynchronizationContext support

        private void InitSyncContext()
        {
            // The context is captured once. If SynchronizationContext.Current is still null,
            // Globals.SyncContext stays null and a later call can try again.
            if (Globals.SyncContext != null)
                return;

            
            // Pending window messages on this thread are processed before the context is read.
            Application.DoEvents();

            if (SynchronizationContext.Current == null) return;
            Globals.SyncContext = SynchronizationContext.Current;
            _logger.Info("InitSyncContext", "initialized synchronization context");
        }

        private void ShowNotification(object arg)
        {
            // Runs on the UI thread through SyncContext.Post; Convert.ToString turns the posted
            // argument into the message text.
            var notification = new Notification
            {
                Message = Convert.ToString(arg)
            };
            notification.Show();
        }
        #endregion

        #region Ribbon support
        private IRibbonUI _ribbon;

        public void RibbonLoad(IRibbonUI ribbonUI)
        {
            // Kept so that InvalidateGroup can ask Office to query the group's callbacks again.
            _ribbon = ribbonUI;
        }

        public void InvalidateGroup()
        {
            try
            {
                // Invalidating makes Office call the group's callbacks again, such as GetVisible.
                // Errors are swallowed, including the one raised when no ribbon has been stored
                // yet.
                _ribbon.InvalidateControl("CRMtoolGroup");
            }
            catch {}
        }

        public string GetCustomUI(string ribbonId)
        {
            // Returns ribbon XML for each ribbon type. The read inspector gets one of two
            // resources depending on whether OutlookVersion is 14 or more, and any other id gets
            // string.Empty.
            switch (ribbonId)
            {
                case "Microsoft.Outlook.Explorer":
                    return Resources.ExplorerRibbon;
                case "Microsoft.Outlook.Mail.Compose":
                    return Resources.InspectorRibbonCompose;
                case "Microsoft.Outlook.Mail.Read":
                    return OutlookVersion >= 14
                               ? Resources.InspectorRibbonRead
                               : Resources.InspectorRibbonRead2007;
            }

            return string.Empty;
        }

        public void Ribbon_OnLoad(IRibbonUI ribbon)
        {
            
        }

        public void ButtonClick(IRibbonControl control)
        {
            // Menu buttons go to the Show methods, and the two logging buttons share one path.
            switch (control.Id)
            {
                case "Synch":
                    ShowSynch();
                    return;
                case "Configuration":
                    ShowConfig();
                    return;
                case "ViewLog":
                    ShowLog();
                    return;
                case "Support":
                    ShowTechSupport();
                    return;
                case "About":
                    ShowAbout();
                    return;
                case "CRMtoolSendAndLog" :
                case "CRMtoolLogMessage" :
                    // Logging works only from an Inspector window holding a mail item; any other
                    // context returns silently.
                    var inspector = control.Context as Inspector;

                    if (inspector == null)
                        return;

                    var newItem = inspector.CurrentItem as MailItem;
                    if (newItem == null)
                        return;

                    // Unsent mail with no recipients is refused, because LogMessage takes the
                    // SyncAddress of unsent mail from the first recipient.
                    if (!newItem.Sent)
                    {
                        var recips = newItem.Recipients;
                        if (recips == null  || recips.Count == 0)
                        {
                            MessageBox.Show(Resources.no_recip_no_send, Resources.app_name, MessageBoxButtons.OK,
                                            MessageBoxIcon.Warning);
                            return;
                        }
                    }

                    // Logging starts before sending, and LogMessage hands the upload to a
                    // background thread, so Send does not wait for it. Both button ids send an
                    // unsent mail once it has been logged.
                    LogMessage(newItem);

                    if (!newItem.Sent)
                        newItem.Send();

                    return;

            }
        }

        #region label callbacks

        public string GetLabel(IRibbonControl control)
        {
            switch (control.Id)
            {
                case "CRMToolTab":
                case "CRMtoolGroup":
                    return "CRMtool";
                case "CRMSynch":
                    return Resources.cbb_main;
                case "Synch":
                    return Resources.cbb_synch;
                case "Configuration":
                    return Resources.cbb_config;
                case "ViewLog":
                    return Resources.cbb_log;
                case "Support":
                    return Resources.cbb_tech_support;
                case "About":
                    return Resources.cbb_about;
                case "CRMtoolSendAndLog":
                    // The doubled ampersand shows as one "&" in a ribbon label instead of marking
                    // an access key; the screentip text uses a single one.
                    return "Send && Log";
                case "CRMtoolLogMessage":
                    return "Log Message";
            }

            return "";
        }

        #endregion

        #region Description callbacks

        public string GetDescription(IRibbonControl control)
        {
            // Mostly the same resource strings as the labels, except that CRMSynch returns its tip
            // text.
            switch (control.Id)
            {
                case "CRMSynch":
                    return Resources.cbb_main_tip;
                case "Synch":
                    return Resources.cbb_synch;
                case "Configuration":
                    return Resources.cbb_config;
                case "ViewLog":
                    return Resources.cbb_log;
                case "Support":
                    return Resources.cbb_tech_support;
                case "About":
                    return Resources.cbb_about;
                case "CRMtoolSendAndLog":
                    return "Send this message and log a copy in your Leads database";
                case "CRMtoolLogMessage":
                    return "Log a copy of this message in your Leads database";
            }

            return "";
        }

        #endregion

        #region Screentip callbacks

        public string GetScreentip(IRibbonControl control)
        {
            // The same texts as GetDescription, except that the two logging buttons show their
            // short names.
            switch (control.Id)
            {
                case "CRMSynch":
                    return Resources.cbb_main_tip;
                case "Synch":
                    return Resources.cbb_synch;
                case "Configuration":
                    return Resources.cbb_config;
                case "ViewLog":
                    return Resources.cbb_log;
                case "Support":
                    return Resources.cbb_tech_support;
                case "About":
                    return Resources.cbb_about;
                case "CRMtoolSendAndLog":
                    return "Send & Log";
                case "CRMtoolLogMessage":
                    return "Log Message";
            }

            return "";
        }

        #endregion


        #region Supertip callbacks

        public string GetSupertip(IRibbonControl control)
        {
            // Only the two logging buttons have a supertip; every other id gets an empty string.
            switch (control.Id)
            {
                case "CRMtoolSendAndLog":
                    return "Send this message and log a copy in your Leads database";
                case "CRMtoolLogMessage":
                    return "Log a copy of this message in your Leads database";
            }

            return "";
        }

        #endregion


        #region Enabled callbacks

        public bool GetEnabled(IRibbonControl control)
        {
            // Any id not listed here, including both logging buttons, returns false, so such a
            // control shows disabled if its ribbon XML binds it to this callback.
            switch (control.Id)
            {
                case "Synch":
                    return true;
                case "Configuration":
                    return true;
                case "ViewLog":
                    return true;
                case "Support":
                    return true;
                case "About":
                    return true;
            }

            return false;
        }

        #endregion



        #region Visible callbacks

        public bool GetVisible(IRibbonControl control)
        {
            switch (control.Id)
            {
                case "CRMToolTab":
                    return true;
                case "CRMSynch":
                    return true;
                case "Synch":
                    return true;
                case "Configuration":
                    return true;
                case "ViewLog":
                    return true;
                case "Support":
                    return true;
                case "About":
                    return true;
                case "CRMtoolGroup":
                     // The group shows only while both credentials are set; after an account
                     // change, InvalidateGroup makes Office ask again.
                     return !String.IsNullOrEmpty(Globals.UserName) &&
                            !String.IsNullOrEmpty(Globals.Password);
                case "CRMtoolLogMessage":
                case "CRMtoolSendAndLog":
                    return true;

            }

            // Ids not listed here are hidden.
            return false;
        }
        #endregion

        #endregion
    }
}
