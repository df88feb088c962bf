/*
 * Writes diagnostic messages to a daily log file and short activity entries to a separate history
 * file meant for users. The single shared instance from GetInstance sets the log root to a Logs
 * folder under AppData\CRMtool. Each Log call resolves its file through GetCurrentLogPath, which
 * picks a weekday subfolder, deletes a file left from an earlier day and otherwise trims it to
 * Globals.LOG_MAX. Error is not filtered, while Warning, Info and Verbose depend on
 * Globals.LogLevel. Action writes to HistoryLogPath, which callers must set before calling it.
 */
using System;
using System.IO;
using System.Text;

namespace CrmSynchAddIn
{
    class Logger
    {
        private static Logger _instance;
        private const string Class = "Logger.";
        /// <summary>
        /// Serializes Init, Log writes and the delete-or-truncate step; Monitor locks are
        /// reentrant, so Init's nested lock through GetCurrentLogPath does not deadlock.
        /// </summary>
        private static readonly object _lock = new object ();
        /// <summary>
        /// Static and set only by the private constructor, so it stays empty until GetInstance
        /// runs, and until then Log silently writes nothing.
        /// </summary>
        public static string LogPath { get; private set; }
        public string HistoryLogPath { get; set; }

        /// <summary>
        /// Appends a blank line and 15 '=' characters to mark the start of a session in the current
        /// log file.
        /// </summary>
        public void Init ()
        {
            lock (_lock)
            {
                var logPath = GetCurrentLogPath ();
                if (string.IsNullOrEmpty (logPath))
                    return;
                using (var writer = new StreamWriter (logPath, append : true))
                    writer.WriteLine (Environment.NewLine + new string ('=', 15));
            }
        }

        public void Error (string source, string format, params object[] args)
        {
            // With no arguments the text is logged as given, so braces in a plain message are
            // never parsed by string.Format.
            Log (source, args == null || args.Length == 0 ? format : string.Format (format, args));
        }
        public void Warning (string source, string format, params object[] args)
        {
            if (Globals.LogLevel >= Globals.eLogLevel.Warning)
            Log (source, args == null || args.Length == 0 ? format : string.Format (format, args));
        }
        public void Info (string source, string format, params object[] args)
        {
            if (Globals.LogLevel >= Globals.eLogLevel.Info)
            Log (source, args == null || args.Length == 0 ? format : string.Format (format, args));
        }
        public void Verbose (string source, string format, params object[] args)
        {
            // Uses strictly greater than Info, so only a level above Info enables verbose output.
            if (Globals.LogLevel > Globals.eLogLevel.Info)
            Log (source, args == null || args.Length == 0 ? format : string.Format (format, args));
        }

        /// <summary>
        /// log an action into the activity history file (this is to provide some basic information to the users when something has changed).
        /// Empty content: uesed for formating purposes
        /// </summary>
        /// <param name="msg"></param>
        /// <param name="header"></param>
        public void Action (string msg = "", bool header = false, bool separator = false)
        {
            // A dated heading goes in before the entry when the history file was not yet written
            // today.
            CheckDateHeader ();
            using (var writer = File.AppendText (HistoryLogPath))
            {
                // header takes precedence over separator, and msg is ignored in both of those
                // cases.
                if (header)
                    writer.WriteLine (new string (' ', 3) + DateTime.Now.ToShortTimeString ());
                else if (separator)
                    writer.WriteLine (new string (' ', 3) + new string ('=', 15) + Environment.NewLine);
                else writer.WriteLine (new string (' ', 3) + "--- " + msg);
            }
        }
        public void ListAssemblies (string source)
        {
            try
            {
                var appDomain = AppDomain.CurrentDomain;
                var assemblies = appDomain.GetAssemblies ();
                var sb = new StringBuilder ();
                sb.Append ("Loaded assemblies in " + appDomain.FriendlyName + ":" + Environment.NewLine);
                foreach (var assembly in assemblies)
                    sb.Append (new string (' ', 4) + assembly + Environment.NewLine);
                Info (source, sb.ToString ());
            }
            catch (Exception ex)
            {
                Error ("ListAssemblies", ex.ToString ());
            }
        }

        private void CheckDateHeader ()
        {
            var lastModified = DateTime.MinValue;
            if (File.Exists (HistoryLogPath))
                lastModified = File.GetLastWriteTime (HistoryLogPath);
            // A missing file leaves MinValue, which never matches today, so the first write
            // creates the heading.
            if (lastModified.Month == DateTime.Now.Month && lastModified.Year == DateTime.Now.Year && lastModified.Day == DateTime.Now.Day)
                return;
            using (var writer = File.AppendText (HistoryLogPath))
            {
                writer.WriteLine ("");
                writer.WriteLine (DateTime.Now.ToLongDateString ());
                writer.Flush ();
            }
        }

        private static void Log (string source, string msg)
        {
            var logPath = GetCurrentLogPath ();
            if (string.IsNullOrEmpty (logPath))
                return;
            lock (_lock)
                using (var writer = new StreamWriter (logPath, append : true))
                {
                    // Timestamp in the sortable "s" format, then source and message in
                    // parentheses.
                    writer.WriteLine ("{0}:{1} ({2})", DateTime.Now.ToString ("s"), source, msg);
                    writer.Flush ();
                }
        }

        private static string GetCurrentLogPath ()
        {
            // if the log path is not defined the well just can't log it :(
            if (string.IsNullOrEmpty (LogPath))
                return "";

            // The folder is named with the culture's short weekday name, so at most seven folders
            // are reused week after week.
            var dateDir = LogPath + @"\" + DateTime.Today.ToString ("ddd");
            var dateDirId = new DirectoryInfo (dateDir);
            if (!dateDirId.Exists)
            {
                dateDirId.Create ();
            }

            var logPath = Path.Combine (dateDir, "CrmSynch.log");
            // delete the file if its too old or if it's too big 
            lock (_lock)
            {
                // A file in the "Mon" folder last written on the 3rd, checked on the 10th, has a
                // different Day and is deleted; a same-day file is trimmed instead.
                if (File.Exists (logPath))
                    if (File.GetLastWriteTime (logPath).Day != DateTime.Today.Day)
                        File.Delete (logPath);
                    else TruncateFile (logPath);
            }

            return logPath;
        }

        private static void TruncateFile (string path)
        {
            const long maxFileSize = Globals.LOG_MAX; //1 mega
            // Bytes over the limit, used as a character count: a 1,200,000-byte file with a
            // 1,000,000 limit drops leading lines until at least 200,000 characters are read,
            // excluding line breaks.
            var charsToTrim = new FileInfo (path).Length - maxFileSize;
            if (charsToTrim <= 0)
                return;
            var tmpPath = Path.GetTempFileName ();
            var head = new StringBuilder ();
            using (var reader = new StreamReader (path))
            using (var writer = new StreamWriter (tmpPath))
            {
                while (head.Length < charsToTrim)
                    head.Append (reader.ReadLine ());
                // The rest is copied line by line, so the kept part always starts at a line
                // boundary.
                while (reader.Peek () != -1)
                    writer.WriteLine (reader.ReadLine ());
            }
            // The trimmed temp copy replaces the original under the same name.
            File.Delete (path);
            File.Move (tmpPath, path);
        }

        public static Logger GetInstance () {
            return _instance ?? (_instance = new Logger ());
        }

        private Logger ()
        {
            // CreateSubdirectory below returns the existing Logs folder when it is already there.
            var appDataDir = Environment.GetEnvironmentVariable ("AppData") + @"\CRMtool";
            var appDataDirId = new DirectoryInfo (appDataDir);
            if (!appDataDirId.Exists)
            {
                appDataDirId.Create ();
            }
            var logsDirId = appDataDirId.CreateSubdirectory ("Logs");
            LogPath = logsDirId.FullName;
        }
    }

}
