/*
 * Tests drive the add-in's user commands through an AddInHost and check what each command leaves
 * behind. Each test builds a host, sets the static Globals it relies on, and then triggers a
 * command: a ribbon click, a timer tick on its own thread, or a menu button. A ModalAnswer polls
 * for the modal windows that open and answers them. Results are read from Globals, from private
 * members reached through AddInHost.Get and Call, from the host's displayed items, from the
 * StandInLog entries, from the CRM replacement's data folder, or from the store file that a second
 * AddInHost reopens. Each ModalAnswer lives in a using block around the command, so its polling
 * stops before the assertions run.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using System.Xml.Linq;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Outlook;
using Xunit;
using Exception = System.Exception;

namespace CrmSynchAddIn.Tests
{
    /// <summary>
    /// The commands a user starts from the host: Configuration, About, View Log, Tech Support,
    /// Log Message / Send &amp; Log, the daily update check, the Outlook 2007 menu, and what start-up
    /// and shutdown do for them.
    /// </summary>
    public class CommandTests
    {
        /// <summary>
        /// These are the named MAPI string properties that hold the CRM id on a contact and on an
        /// appointment. The change-of-account test writes them and then expects them to be gone.
        /// </summary>
        private const string ContactIdProp = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.ContactID";
        private const string CallBackIdProp = "http://schemas.microsoft.com/mapi/string/{00020329-0000-0000-C000-000000000046}/CRMTools.CallBackID";

        /// <summary>
        /// Runs ButtonClick on the UI thread with a RibbonControl carrying the id and an optional
        /// context; the mail commands pass an inspector as the context. Callers assert right after
        /// it returns, so they rely on the handler having finished by then.
        /// </summary>
        private static void Click(AddInHost host, string id, object context = null)
        {
            AddInHost.OnUi(() => host.Connect.ButtonClick(new RibbonControl(id, context)));
        }

        /// <summary>
        /// Searching nested controls finds boxes inside group panels, and Single throws when the
        /// name is missing or repeated, so a renamed control fails the test at once.
        /// </summary>
        private static T Find<T>(Form form, string name) where T : System.Windows.Forms.Control
        {
            return (T)form.Controls.Find(name, true).Single();
        }

        /// <summary>
        /// Holds the UI thread, captured on the first Answer call. It is static, so every later
        /// test reuses it.
        /// </summary>
        private static Thread _uiThread;

        /// <summary>
        /// Answers the modal windows that open on <paramref name="thread"/> (the UI thread when
        /// null) and records their captions; windows of other threads (a sync still running from
        /// elsewhere) are left alone.
        /// </summary>
        private static ModalAnswer Answer(List<string> captions, Action<Form> answer, Thread thread = null)
        {
            // The UI thread is found by running a lambda on it once; later calls skip this step.
            if (_uiThread == null)
                AddInHost.OnUi(() => _uiThread = Thread.CurrentThread);
            var on = thread ?? _uiThread;
            return new ModalAnswer(form =>
            {
                // ModalAnswer runs this callback through BeginInvoke on the form's own thread, so
                // the current thread is the form's thread. A form on another thread is skipped
                // here, but ModalAnswer has already marked it seen, so this instance never answers
                // it.
                if (Thread.CurrentThread != on)
                    return;
                // The lock is needed because answers for forms on different threads can run at the
                // same time.
                lock (captions)
                    captions.Add(form.Text);
                answer(form);
            });
        }

        /// <summary>
        /// This overload answers every matching window by pressing the button with the given
        /// caption.
        /// </summary>
        private static ModalAnswer Answer(List<string> captions, string button, Thread thread = null)
        {
            return Answer(captions, form => ModalAnswer.Press(form, button), thread);
        }

        /// <summary>
        /// Polls every 50 ms until the deadline, which by default is about 200 polls in 10 s. It
        /// then asserts once more, so a timeout fails as an assertion and a condition met right at
        /// the deadline still passes.
        /// </summary>
        private static void WaitFor(Func<bool> condition, int seconds = 10)
        {
            var end = DateTime.Now.AddSeconds(seconds);
            while (!condition() && DateTime.Now < end)
                Thread.Sleep(50);
            Assert.True(condition());
        }

        /// <summary>
        /// A missing log counts as no entries, so a count taken before a command starts from zero.
        /// </summary>
        private static string[] StandIns()
        {
            return File.Exists(AddInHost.StandInLog) ? File.ReadAllLines(AddInHost.StandInLog) : new string[0];
        }

        /// <summary>
        /// Reading a property that was never set throws COMException. Mapping that to null lets
        /// tests check for absence with Assert.Null.
        /// </summary>
        private static object Prop(PropertyAccessor accessor, string name)
        {
            try { return accessor.GetProperty(name); }
            catch (System.Runtime.InteropServices.COMException) { return null; }
        }

        /// <summary>
        /// The delete queue sits in the logger's folder. Tests delete it first so it holds only the
        /// entries they add.
        /// </summary>
        private static string DeleteQueue { get { return Path.Combine(Logger.LogPath, "DeleteCache.xml"); } }

        /// <summary>
        /// Answers the configuration dialog: <paramref name="fill"/> sets its boxes, the login
        /// button enters <paramref name="user"/> (when given; a change-of-account question is
        /// answered OK), then OK.
        /// </summary>
        private static ModalAnswer AnswerConfig(Action<Form> fill, string user = null, string password = null)
        {
            // The captions are not checked here, so a throwaway list is passed. Pressing btnLogin
            // opens frmLogin modally and blocks inside the click until the next branch answers it
            // on the same UI thread, so btnOK is pressed only after the login has been entered.
            return Answer(new List<string>(), form =>
            {
                if (form is ConfigForm)
                {
                    fill(form);
                    if (user != null)
                        Find<Button>(form, "btnLogin").PerformClick();
                    Find<Button>(form, "btnOK").PerformClick();
                }
                else if (form is frmLogin)
                {
                    Find<TextBox>(form, "txtUserName").Text = user;
                    Find<TextBox>(form, "txtPassword").Text = password;
                    ModalAnswer.Press(form, "OK");
                }
                else
                {
                    // Any other window, such as the change-of-account question, is accepted with
                    // OK.
                    ModalAnswer.Press(form, "OK");
                }
            });
        }

        [Fact]
        public void ConfigurationOkSavesTheOptionsAndTheLoginForTheNextStart()
        {
            string store;
            using (var host = new AddInHost())
            {
                using (AnswerConfig(form =>
                {
                    Find<CheckBox>(form, "chkContacts").Checked = true;
                    Find<ComboBox>(form, "cboContactSync").SelectedIndex = 1;
                    Find<CheckBox>(form, "chkCalendar").Checked = true;
                    Find<CheckBox>(form, "chkRecur").Checked = true;
                    Find<CheckBox>(form, "chkAuto").Checked = true;
                    Find<ComboBox>(form, "cboInterval").SelectedItem = "15 mins";
                }, "alice", "secret"))
                    Click(host, "Configuration");

                Assert.Equal("alice", Globals.UserName);
                Assert.Equal("secret", Globals.Password);
                // The "15 mins" interval puts the next sync 15 minutes after the dialog closed.
                // The lower bound of 14 allows up to a minute between that moment and this check.
                Assert.InRange(Globals.NextSyncDate, DateTime.Now.AddMinutes(14), DateTime.Now.AddMinutes(15));
                Assert.True(((System.Timers.Timer)AddInHost.Get(host.Connect, "_timerMain")).Enabled);
                // The host's disposal runs shutdown, which writes the settings into the store.
                // Keeping the path lets a second host start from that same mailbox.
                store = host.StorePath;
            }

            using (new AddInHost(mailbox: store))
            {
                // Selecting index 1 in cboContactSync comes back as CreateContacts true, and the
                // interval item "15 mins" comes back as 15.
                Assert.Equal(new object[] { true, true, true, true, true, 15, "alice", "secret" },
                             new object[] { Globals.SyncContacts, Globals.CreateContacts, Globals.SyncCalendar, Globals.SyncRecurring,
                                            Globals.AutoSync, Globals.AutoSyncInterval, Globals.UserName, Globals.Password });
                Assert.InRange(Globals.NextSyncDate, DateTime.Now.AddMinutes(14), DateTime.Now.AddMinutes(15));
            }
        }

        /// <summary>
        /// The configuration dialog starts from the held credentials and options; Cancel changes
        /// nothing, and turning auto-sync off stops the timer.
        /// </summary>
        [Fact]
        public void ConfigurationStartsFromTheCurrentSettingsAndOnlyOkChangesThem()
        {
            using (var host = new AddInHost())
            {
                Globals.UserName = "alice";
                Globals.Password = "secret";
                Globals.AutoSync = Globals.SyncCalendar = true;
                // The Daily value must show in cboInterval as the item "day".
                Globals.AutoSyncInterval = (int)Globals.Interval.Daily;
                var timer = (System.Timers.Timer)AddInHost.Get(host.Connect, "_timerMain");
                timer.Start();
                string seen = null;
                using (Answer(new List<string>(), form =>
                {
                    if (form is frmLogin)
                    {
                        // The login dialog appends ",user/password" to seen, which shows that it
                        // opened with the held credentials. It is then cancelled.
                        seen += "," + Find<TextBox>(form, "txtUserName").Text + "/" + Find<TextBox>(form, "txtPassword").Text;
                        ModalAnswer.Press(form, "Cancel");
                        return;
                    }
                    // This records the dialog's starting state before anything is changed. For the
                    // values set above it gives "True,day,True,False", and the login branch then
                    // extends it to "True,day,True,False,alice/secret".
                    seen = string.Join(",", Find<CheckBox>(form, "chkAuto").Checked, Find<ComboBox>(form, "cboInterval").SelectedItem,
                                       Find<CheckBox>(form, "chkCalendar").Checked, Find<CheckBox>(form, "chkContacts").Checked);
                    // Auto-sync is unticked and the login is opened, but Cancel must discard both,
                    // so AutoSync and the timer stay on.
                    Find<CheckBox>(form, "chkAuto").Checked = false;
                    Find<Button>(form, "btnLogin").PerformClick();
                    ModalAnswer.Press(form, "Cancel");
                }))
                    Click(host, "Configuration");
                Assert.Equal("True,day,True,False,alice/secret", seen);
                Assert.True(Globals.AutoSync);
                Assert.True(timer.Enabled);

                // Without a user, AnswerConfig skips the login, and OK applies only the unticked
                // auto-sync, which also stops the timer.
                using (AnswerConfig(form => Find<CheckBox>(form, "chkAuto").Checked = false))
                    Click(host, "Configuration");
                Assert.False(Globals.AutoSync);
                Assert.False(timer.Enabled);
                Assert.Equal("alice", Globals.UserName);
            }
        }

        [Fact]
        public void ForceFullResyncRemovesTheFolderAnchors()
        {
            using (var host = new AddInHost())
            {
                Globals.UserName = "alice";
                Globals.Password = "secret";
                Globals.SyncContacts = true;
                // The flag selects one of two folder sync dates. Both are set so that the resync
                // has to clear each one back to DateTime.MinValue.
                AddInHost.Call(host.Connect, "SetFolderSyncDate", DateTime.Now, false);
                AddInHost.Call(host.Connect, "SetFolderSyncDate", DateTime.Now, true);
                Assert.NotEqual(DateTime.MinValue, AddInHost.Call(host.Connect, "GetFolderSyncDate", false));

                using (AnswerConfig(form => Find<CheckBox>(form, "chkResync").Checked = true))
                    Click(host, "Configuration");

                Assert.Equal(DateTime.MinValue, AddInHost.Call(host.Connect, "GetFolderSyncDate", false));
                Assert.Equal(DateTime.MinValue, AddInHost.Call(host.Connect, "GetFolderSyncDate", true));
            }
        }

        [Fact]
        public void ChangeOfAccountLogsOutAndUnlinksEveryItem()
        {
            // The CRM replacement must be running because the test logs in for real below.
            CrmServerProcess.EnsureStarted();
            // Starting from an empty queue makes the final check show that the queued entry was
            // removed.
            File.Delete(DeleteQueue);
            using (var host = new AddInHost())
            {
                Globals.UserName = "alice";
                Globals.Password = "secret";
                Globals.SyncContacts = true;
                var contact = (ContactItem)host.Folder(OlDefaultFolders.olFolderContacts).Items[1];
                // Setting the CRM id properties marks the first contact and the first appointment
                // as linked to CRM records.
                contact.PropertyAccessor.SetProperty(ContactIdProp, 12);
                contact.Save();
                var appointment = (AppointmentItem)host.Folder(OlDefaultFolders.olFolderCalendar).Items[1];
                appointment.PropertyAccessor.SetProperty(CallBackIdProp, 7);
                appointment.Save();
                AddInHost.Call(host.Connect, "AddToDeleteCache", 13, "Contact");
                // The login succeeds first, so Authenticated is true before the account changes.
                Assert.Equal("success", host.Connect.SynchAction.Login("alice", "secret"));

                // Entering a different user raises the change-of-account question, which
                // AnswerConfig accepts with OK.
                using (AnswerConfig(form => Find<CheckBox>(form, "chkResync").Checked = true, "carol", "pw"))
                    Click(host, "Configuration");

                Assert.Equal("carol", Globals.UserName);
                Assert.Equal("pw", Globals.Password);
                // After the change the session is logged out, both items lose their CRM ids, and
                // the delete queue is empty.
                Assert.False((bool)AddInHost.Get(host.Connect.SynchAction, "Authenticated"));
                Assert.Null(Prop(((ContactItem)host.Folder(OlDefaultFolders.olFolderContacts).Items[1]).PropertyAccessor, ContactIdProp));
                Assert.Null(Prop(((AppointmentItem)host.Folder(OlDefaultFolders.olFolderCalendar).Items[1]).PropertyAccessor, CallBackIdProp));
                Assert.Empty(XDocument.Load(DeleteQueue).Root.Elements());
            }
        }

        [Fact]
        public void AboutShowsTheOutlookAndAddInVersionsAndCopyright()
        {
            using (var host = new AddInHost())
            {
                string[] labels = null;
                using (Answer(new List<string>(), form =>
                {
                    labels = new[] { "lblOutlookVersion", "lblVersion", "lblCopyright" }.Select(n => Find<Label>(form, n).Text).ToArray();
                    ModalAnswer.Press(form, "OK");
                }))
                    Click(host, "About");
                var addIn = typeof(Connect).Assembly;
                Assert.Equal(new[] { "14.0.0.0", addIn.GetName().Version.ToString(),
                                     addIn.GetCustomAttribute<AssemblyCopyrightAttribute>().Copyright }, labels);
            }
        }

        /// <summary>View Log opens the history log in notepad; without one it says the log is empty.</summary>
        [Fact]
        public void ViewLogOpensTheHistoryLogInNotepadOrSaysItIsEmpty()
        {
            using (var host = new AddInHost())
            {
                // The history log path comes from the private _logger. Deleting the file sets up
                // the empty-log case.
                var log = ((Logger)AddInHost.Get(host.Connect, "_logger")).HistoryLogPath;
                File.Delete(log);
                int before = StandIns().Length;
                var captions = new List<string>();
                using (Answer(captions, "OK"))
                    Click(host, "ViewLog");
                // The empty case shows exactly one message box and adds no new log entry, so
                // nothing was started.
                Assert.Single(captions);
                Assert.Equal(before, StandIns().Length);

                File.WriteAllText(log, "history\r\n");
                // No answer is set up here because no window is expected. The entry is polled for
                // because it may appear after Click returns.
                Click(host, "ViewLog");
                WaitFor(() => StandIns().Contains("notepad.exe " + log));
            }
        }

        [Fact]
        public void TechSupportDisplaysADraftToSupportWithTheZippedLogs()
        {
            using (var host = new AddInHost())
            {
                // An archive left from an earlier run is replaced.
                Utilities.ZipLib.ZipDirectory((string)AddInHost.Get(host.Connect, "_logDirectory"), Path.Combine(Path.GetTempPath(), "Logs.zip"), 9, true);
                Click(host, "Support");
                // Single fails unless the command displayed exactly one item.
                var mail = (MailItem)host.App.DisplayedItems.Single();
                Assert.Equal("CRMtool Sync for Outlook Technical Support Request", mail.Subject);
                Assert.Equal("support@crmtools.example", mail.To);
                Assert.Contains("CRMtool Sync for Outlook v.1.0.0.0", mail.Body);
                Assert.Contains("EndPointURL: http://127.0.0.1:18081/CrmSyncService.asmx", mail.Body);
                Assert.Contains("Outlook Version: 14.0.0.0", mail.Body);
                Assert.Contains("Notes helper", mail.Body);
                // The only attachment is the zipped logs. The draft is displayed but not sent, and
                // the temporary archive is deleted after it is attached.
                Assert.Equal(1, mail.Attachments.Count);
                Assert.False(mail.Sent);
                Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), "Logs.zip")));
            }
        }

        private static string MessageDir(string subject)
        {
            // Returns the first message folder whose message.xml contains the subject as a
            // substring. It returns null when there is none or the folder does not exist yet,
            // which lets tests assert that nothing was logged.
            var dir = Path.Combine(CrmServerProcess.DataDir, "messages");
            return Directory.Exists(dir)
                ? Directory.GetDirectories(dir).FirstOrDefault(d => File.Exists(Path.Combine(d, "message.xml")) &&
                                                                   File.ReadAllText(Path.Combine(d, "message.xml")).Contains(subject))
                : null;
        }

        [Fact]
        public void LogMessageSendsAReceivedMailAndItsAttachmentToTheCrm()
        {
            CrmServerProcess.EnsureStarted();
            using (var host = new AddInHost())
            {
                Globals.UserName = "alice";
                Globals.Password = "secret";
                // The Items indexer looks the mail up by its subject.
                var mail = (MailItem)host.Folder(OlDefaultFolders.olFolderInbox).Items["Quote request"];
                Click(host, "CRMtoolLogMessage", mail.GetInspector);

                // Both checks are needed because the message folder can exist before its
                // attachment has been written.
                WaitFor(() => MessageDir("Quote request") != null &&
                              File.Exists(Path.Combine(MessageDir("Quote request"), "attachments", "quote.txt")));
                Assert.Equal("Quote request: 20 licences, delivery in May.\r\n",
                             File.ReadAllText(Path.Combine(MessageDir("Quote request"), "attachments", "quote.txt")));
            }
        }

        /// <summary>
        /// Send &amp; Log on a draft: without recipients it is refused and stays a draft; with one it
        /// is logged, an attachment larger than one upload chunk arrives whole, and the mail is sent.
        /// </summary>
        [Fact]
        public void SendAndLogRefusesADraftWithoutRecipientsAndSendsOneWithThem()
        {
            CrmServerProcess.EnsureStarted();
            using (var host = new AddInHost())
            {
                Globals.UserName = "alice";
                Globals.Password = "secret";
                var draft = (MailItem)host.Folder(OlDefaultFolders.olFolderDrafts).Items["Follow-up on our call"];
                var captions = new List<string>();
                // With no recipients the command shows one message box, leaves the draft unsent
                // and sends nothing to the CRM.
                using (Answer(captions, "OK"))
                    Click(host, "CRMtoolSendAndLog", draft.GetInspector);
                Assert.Single(captions);
                Assert.False(draft.Sent);
                Assert.Null(MessageDir("Follow-up on our call"));

                var file = Path.Combine(AddInHost.WorkDir, "big.bin");
                // The 700000 bytes repeat with a period of 251. A chunk written at a wrong offset
                // therefore changes the content unless the shift happens to be a multiple of 251.
                var content = Enumerable.Range(0, 700000).Select(i => (byte)(i % 251)).ToArray();
                File.WriteAllBytes(file, content);
                draft.To = "bob@example.test";
                draft.Attachments.Add(file);
                draft.Save();
                Click(host, "CRMtoolSendAndLog", draft.GetInspector);

                Assert.True(draft.Sent);
                // Sending moves the mail into Sent Items, which must then hold exactly one item.
                Assert.Equal(1, host.Folder(OlDefaultFolders.olFolderSentMail).Items.Count);
                // The test waits for the file to reach full length before comparing its bytes.
                WaitFor(() => MessageDir("Follow-up on our call") != null &&
                              File.Exists(Path.Combine(MessageDir("Follow-up on our call"), "attachments", "big.bin")) &&
                              new FileInfo(Path.Combine(MessageDir("Follow-up on our call"), "attachments", "big.bin")).Length == content.Length);
                Assert.Equal(content, File.ReadAllBytes(Path.Combine(MessageDir("Follow-up on our call"), "attachments", "big.bin")));
            }
        }

        /// <summary>
        /// Serves one AutoUpdate.xml at the tests' UpdateURL while a timer tick runs (on a thread of
        /// its own, as System.Timers.Timer raises it, after the first run); prompts get
        /// <paramref name="reply"/>. Returns the prompts' captions.
        /// </summary>
        private static List<string> TickWithUpdateFile(AddInHost host, string xml, string reply)
        {
            var captions = new List<string>();
            using (var listener = new HttpListener())
            {
                // This prefix serves the UpdateURL that the tests' configuration points at.
                listener.Prefixes.Add("http://127.0.0.1:18082/");
                listener.Start();
                // Only one request is accepted, so a tick that fetched the file twice would get no
                // second answer.
                listener.BeginGetContext(ar =>
                {
                    var context = listener.EndGetContext(ar);
                    var bytes = Encoding.UTF8.GetBytes(xml);
                    context.Response.ContentType = "text/xml";
                    context.Response.OutputStream.Write(bytes, 0, bytes.Length);
                    context.Response.Close();
                }, null);
                // FirstRun is set to false through reflection so the tick goes on to the update
                // check.
                typeof(Connect).GetProperty("FirstRun", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(host.Connect, false);
                Exception error = null;
                // An exception on this thread would not fail the test by itself, so it is stored
                // and asserted after Join.
                var tick = new Thread(() =>
                {
                    try { AddInHost.Call(host.Connect, "TimerFired", null, null); }
                    catch (Exception ex) { error = ex; }
                });
                // Passing the tick thread makes Answer reply only to prompts raised on it.
                using (Answer(captions, reply, tick))
                {
                    tick.Start();
                    // Join returns false after 20 s, so a tick stuck on an unanswered prompt fails
                    // the test.
                    Assert.True(tick.Join(20000));
                }
                Assert.Null(error);
            }
            return captions;
        }

        [Fact]
        public void UpdateCheckPromptsForANewerVersionAndOpensTheDownload()
        {
            using (var host = new AddInHost())
            {
                var prompts = TickWithUpdateFile(host, "<update><currentVersion>1.0.1</currentVersion>" +
                                                       "<downloadURL>https://127.0.0.1:18082/CRMtool Sync 1.0.1.exe</downloadURL></update>", "Yes");
                Assert.Single(prompts);
                WaitFor(() => StandIns().Contains("xdg-open https://127.0.0.1:18082/CRMtool%20Sync%201.0.1.exe"));
                // _lastUpdateCheck now holds today's date, which is what keeps a later tick from
                // checking again on the same day.
                Assert.Equal(DateTime.Today, ((DateTime)AddInHost.Get(host.Connect, "_lastUpdateCheck")).Date);

                // A plain http address is not opened; the default https download is.
                SyncTests.Set(host.Connect, "_lastUpdateCheck", DateTime.MinValue);
                TickWithUpdateFile(host, "<update><currentVersion>1.0.1</currentVersion>" +
                                         "<downloadURL>http://127.0.0.1:18082/CRMtool Sync 1.0.1.exe</downloadURL></update>", "Yes");
                WaitFor(() => StandIns().Contains("xdg-open https://www.updates.example/Marketing_Collateral/CRM-Sync/CRMtool%20Sync%20for%20Outlook.exe"));
                Assert.DoesNotContain("xdg-open http://127.0.0.1:18082/CRMtool%20Sync%201.0.1.exe", StandIns());
            }
        }

        /// <summary>
        /// No prompt for the same or an older version, no download on No, and a file without a
        /// version is not counted as today's check.
        /// </summary>
        [Theory]
        [InlineData("<update><currentVersion>1.0.0</currentVersion></update>", 0, true)]
        [InlineData("<update><currentVersion>0.9.9</currentVersion></update>", 0, true)]
        [InlineData("<update><currentVersion>2.0.0</currentVersion></update>", 1, true)]
        [InlineData("<update><version>2.0.0</version></update>", 0, false)]
        public void UpdateCheckPromptsOnlyForANewerVersion(string xml, int prompts, bool recorded)
        {
            using (var host = new AddInHost())
            {
                int before = StandIns().Length;
                // The add-in's own version is 1.0.0.0. File version 1.0.0 is the same and 0.9.9 is
                // older, so neither prompts, while 2.0.0 prompts once and is refused with No. A
                // file with no currentVersion element neither prompts nor counts as today's check.
                Assert.Equal(prompts, TickWithUpdateFile(host, xml, "No").Count);
                // This pause gives any launch time to show up before the entries are counted.
                Thread.Sleep(200);
                Assert.Equal(before, StandIns().Length);
                Assert.Equal(recorded, ((DateTime)AddInHost.Get(host.Connect, "_lastUpdateCheck")).Date == DateTime.Today);
            }
        }

        [Fact]
        public void Outlook2007MenuOfEachExplorerReachesTheCommands()
        {
            // The host reports Outlook 12, which is the version for which this test expects the
            // CRM.Main popup on each explorer's menu bar.
            using (var host = new AddInHost("12"))
            {
                // A second explorer is opened so that each explorer is checked for its own menu.
                host.App.Explorers.Add(host.Folder(OlDefaultFolders.olFolderContacts), OlFolderDisplayMode.olFolderDisplayNormal);
                foreach (Explorer explorer in host.App.Explorers)
                {
                    var menu = explorer.CommandBars.ActiveMenuBar.Controls.Cast<CommandBarControl>().OfType<CommandBarPopup>().Single(c => c.Tag == "CRM.Main");
                    var buttons = menu.Controls.Cast<CommandBarButton>().ToList();
                    Assert.Equal(new[] { "CRM.Synch", "CRM.Log", "CRM.Config", "CRM.Support", "CRM.About" }, buttons.Select(b => b.Tag));

                    var captions = new List<string>();
                    // The configuration dialog is cancelled and every other window gets OK.
                    using (Answer(captions, form => ModalAnswer.Press(form, form is ConfigForm ? "Cancel" : "OK")))
                        foreach (var tag in new[] { "CRM.About", "CRM.Config", "CRM.Synch", "CRM.Support" })
                            AddInHost.OnUi(() => buttons.Single(b => b.Tag == tag).Execute());
                    // Four buttons give three captions because Support displays a mail instead of
                    // a modal window.
                    Assert.Equal(new[] { "About CRM Sync", "CRM Sync Configuration", Properties.Resources.app_name }, captions);
                }
                // Each of the two explorers ran Support once, which accounts for the two displayed
                // items.
                Assert.Equal(2, host.App.DisplayedItems.Count);
            }
        }

        /// <summary>
        /// At start-up the older CRMEmail add-in is disconnected when it is connected, and handed to
        /// msiexec to uninstall when it is not.
        /// </summary>
        [Theory]
        [InlineData(true)]
        [InlineData(false)]
        public void StartupRetiresTheOlderCrmEmailAddIn(bool connected)
        {
            var store = Path.Combine(AddInHost.WorkDir, Guid.NewGuid().ToString("N") + ".xml");
            // The sample store is copied with the older add-in's connect flag set to the case
            // under test.
            File.WriteAllText(store, File.ReadAllText("sample-store.xml").Replace(
                "progId=\"CRMEmail.Connect\" description=\"CRM Email History\" connect=\"true\"",
                "progId=\"CRMEmail.Connect\" description=\"CRM Email History\" connect=\"" + (connected ? "true" : "false") + "\""));
            int before = StandIns().Length;
            using (var host = new AddInHost(mailbox: store))
            {
                // In both cases the older add-in ends up disconnected, while the other add-in
                // stays connected.
                Assert.False(host.App.COMAddIns.Item("CRMEmail.Connect").Connect);
                Assert.True(host.App.COMAddIns.Item("OutlookNotes.Connect").Connect);
                const string uninstall = "msiexec.exe /qn /x{483B382F-033F-4801-A627-B1C205E48B02}";
                if (connected)
                {
                    // For the negative check the test waits a short time before confirming that no
                    // uninstall entry appeared.
                    Thread.Sleep(300);
                    Assert.DoesNotContain(uninstall, StandIns().Skip(before));
                }
                else
                    WaitFor(() => StandIns().Skip(before).Contains(uninstall));
            }
        }

        /// <summary>
        /// Shutdown keeps the credentials (encrypted) and the delete queue in the profile message;
        /// the next start reads both back.
        /// </summary>
        [Fact]
        public void ShutdownSavesCredentialsAndDeleteQueueForTheNextStart()
        {
            File.Delete(DeleteQueue);
            string store;
            using (var host = new AddInHost())
            {
                Globals.UserName = "alice";
                // A non-ASCII password checks that the encryption round trip keeps every
                // character.
                Globals.Password = "sécret";
                AddInHost.Call(host.Connect, "AddToDeleteCache", 42, "Contact");
                store = host.StorePath;
            }
            // The store is read after the host has been disposed, so it holds what shutdown wrote.
            var text = File.ReadAllText(store);
            Assert.DoesNotContain("73C3A963726574", text, StringComparison.OrdinalIgnoreCase);  // "sécret" in hex
            Assert.DoesNotContain("616C696365", text, StringComparison.OrdinalIgnoreCase);    // "alice"
            // The queue file is deleted so that the next start has to restore it from the store.
            File.Delete(DeleteQueue);

            using (new AddInHost(mailbox: store))
            {
                Assert.Equal("alice", Globals.UserName);
                Assert.Equal("sécret", Globals.Password);
                Assert.Equal("42", (string)XDocument.Load(DeleteQueue).Root.Elements("msg").Single().Attribute("ID"));
            }
        }
    }
}
