using System;
using System.Collections.Generic;
using System.IO;
using CrmSynchAddIn.Utilities;
using CrmSynchAddIn.Wrappers;
using Extensibility;
using Microsoft.Office.Interop.Outlook;

namespace CrmSynchAddIn
{
    /// <summary>
    /// The part of the add-in that Outlook connects first: it keeps the host's objects and sets up
    /// everything the rest of Connect reads, and releases it again on shutdown.
    /// </summary>
    public partial class Connect
    {
        /// <summary>
        /// handles method invocation when Outlook loads the add-in
        /// </summary>
        public void OnConnection(object application, ext_ConnectMode connectMode, object addInInst, ref Array custom)
        {
            _logger = Logger.GetInstance();
            SetLogLevel();
            _outlookApp = (Microsoft.Office.Interop.Outlook.Application)application;
            // GetCustomUI can be called before OnStartupComplete, so the version is kept here.
            _outlookVersion = Convert.ToInt32(_outlookApp.Version.Split('.')[0]);
            _logger.Info(Class + "OnConnection", "Outlook version {0}", _outlookApp.Version);

            ExplorerWrappers = new List<ExplorerWrapper>();
            _explorers = _outlookApp.Explorers;
            _explorers.NewExplorer += ExplorersNewExplorer;
            ((ApplicationEvents_11_Event)_outlookApp).Quit += ApplicationQuit;
        }

        /// <summary>
        /// Opens the session and reads the profile; UnInitHandler undoes what is set up here.
        /// </summary>
        private void InitHandler()
        {
            _outlookSession = _outlookApp.GetNamespace("MAPI");
            _rdoSession = Utils.GetRdoSession();

            _logDirectory = Logger.LogPath;
            _logger.HistoryLogPath = Path.Combine(_logDirectory, "CrmSynchHistory.log");
            _deleteXmlPath = Path.Combine(_logDirectory, "DeleteCache.xml");

            // The credentials in the profile message are decrypted with these.
            Globals.Key = GetLocalKey();
            Globals.IV = GetLocalIV();
            GetSynchProfile();

            SynchAction = new SynchAction();

            _deletedItems = _outlookSession.GetDefaultFolder(OlDefaultFolders.olFolderDeletedItems).Items;
            _deletedItems.ItemAdd += DeletedItemsItemAdd;

            // Every tick checks the first-run login, the daily update check and the next sync.
            _timerMain = new System.Timers.Timer(60000);
            _timerMain.Elapsed += TimerFired;
            if (Globals.AutoSync || FirstRun)
                _timerMain.Start();

            Initialized = true;
            Connected = true;
        }

        /// <summary>
        /// Reached from OnBeginShutdown and OnDisconnection; the second call does nothing.
        /// </summary>
        private void TearDown()
        {
            if (_tearDown)
                return;
            _tearDown = true;

            UnInitHandler();

            if (_explorers != null)
                _explorers.NewExplorer -= ExplorersNewExplorer;
            ((ApplicationEvents_11_Event)_outlookApp).Quit -= ApplicationQuit;
            ExplorerWrappers.Clear();
            _explorers = null;
            _ribbon = null;
            _rdoSession = null;
            _logger.Info(Class + "TearDown", "add-in disconnected");
        }
    }
}
