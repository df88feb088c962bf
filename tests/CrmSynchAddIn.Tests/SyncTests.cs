/*
 * Runs whole sync jobs end to end, the way a user starts them. A ribbon click or timer tick is
 * started on the host, and Sync polls the history log until one more closing line of fifteen '='
 * appears. Sync then returns only the log text written since it started, and collects Notification
 * pop-up texts along the way. ModalAnswer callbacks answer each dialog the job opens. LoggedInHost
 * wipes the server's contacts and events and sets credentials. ServerFile and EditServerFile read
 * and change the server's per-record XML files, so both directions of a sync can be checked.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Application = System.Windows.Forms.Application;
using CrmSynchAddIn.Forms;
using CrmSynchAddIn.Utilities;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Outlook;
using Xunit;

namespace CrmSynchAddIn.Tests
{
    /// <summary>
    /// The synchronization jobs as a user starts them (the ribbon's Synchronize button, or the
    /// timer), against the CRM replacement.
    /// </summary>
    public class SyncTests
    {
        /// <summary>
        /// Other test classes also use this path.
        /// </summary>
        internal static string HistoryPath { get { return Path.Combine(Logger.LogPath, "CrmSynchHistory.log"); } }

        /// <summary>The history log, read while the add-in may be writing to it.</summary>
        private static string History()
        {
            if (!File.Exists(HistoryPath))
                return "";
            // ReadWrite and Delete sharing let the read go ahead while the add-in still holds the
            // file open for writing. A missing file reads as empty, so Runs then counts 0.
            using (var reader = new StreamReader(new FileStream(HistoryPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite | FileShare.Delete)))
                return reader.ReadToEnd();
        }

        private static int Runs()
        {
            // A run is counted by a line that is exactly fifteen '=' after trimming; Trim also
            // drops the '\r' of CRLF line ends.
            return History().Split('\n').Count(l => l.Trim() == new string('=', 15));
        }

        /// <summary>Texts of the notification pop-ups seen during the last <see cref="Sync"/>.</summary>
        internal static readonly List<string> Notifications = new List<string>();

        /// <summary>
        /// Runs <paramref name="start"/>, waits until a sync has written its closing line to the
        /// history log and returns what that sync wrote there.
        /// </summary>
        internal static string Sync(Action start)
        {
            // The run count and log length are taken before start runs. The wait therefore waits
            // for one new run, and the result holds only text written after this point.
            int before = Runs();
            int length = History().Length;
            Notifications.Clear();
            start();
            // The 30 s limit turns a sync that never finishes into a failed assertion instead of a
            // hung test.
            var until = DateTime.Now.AddSeconds(30);
            while (Runs() == before)
            {
                Assert.True(DateTime.Now < until, "no sync finished in 30 s");
                try
                {
                    // OpenForms can change while this thread enumerates it, which throws
                    // InvalidOperationException, so that poll is skipped. Except drops texts
                    // already seen, and ToList runs the query before AddRange changes the list.
                    Notifications.AddRange(Application.OpenForms.OfType<Notification>().Select(n => n.Message).Except(Notifications).ToList());
                }
                catch (InvalidOperationException) { }
                Thread.Sleep(20);
            }
            var all = History();
            // Math.Min guards against a log that got shorter meanwhile; in that case an empty
            // string is returned.
            return all.Substring(Math.Min(length, all.Length));
        }

        internal static string ClickSynch(AddInHost host)
        {
            // The click is run through AddInHost.OnUi, the same path a ribbon press takes.
            return Sync(() => AddInHost.OnUi(() => host.Connect.ButtonClick(new RibbonControl("Synch"))));
        }

        internal static string TimerTick(AddInHost host)
        {
            // The update check of the same tick is not part of these jobs: it counts as done today.
            Set(host.Connect, "_lastUpdateCheck", DateTime.Now);
            // TimerFired is invoked on a pool thread, as a timer callback would be, with null for
            // both of its arguments.
            return Sync(() => ThreadPool.QueueUserWorkItem(_ => AddInHost.Call(host.Connect, "TimerFired", null, null)));
        }

        internal static void Set(object target, string name, object value)
        {
            const BindingFlags flags = BindingFlags.NonPublic | BindingFlags.Instance;
            // A non-public instance property of that name wins. Otherwise a field is used, and a
            // name that matches neither throws a NullReferenceException, which fails the test.
            var property = target.GetType().GetProperty(name, flags);
            if (property != null)
                property.SetValue(target, value);
            else
                target.GetType().GetField(name, flags).SetValue(target, value);
        }

        /// <summary>
        /// Starts the CRM replacement, without the contacts and events other tests left there: a
        /// sync brings every server record changed since its anchor into Outlook.
        /// </summary>
        internal static void FreshServer()
        {
            CrmServerProcess.EnsureStarted();
            // The server is started if needed. Only its stored contact and event files are
            // deleted.
            foreach (var file in CrmServerProcess.Files("contacts").Concat(CrmServerProcess.Files("events")))
                File.Delete(file);
        }

        internal static AddInHost LoggedInHost(string mailbox = "sample-store.xml")
        {
            FreshServer();
            var host = new AddInHost(mailbox: mailbox);
            // With both values set, the ribbon's logging group shows and a sync runs without
            // asking for a login, as the credential tests show by leaving them unset.
            Globals.UserName = "alice";
            Globals.Password = "secret";
            return host;
        }

        /// <summary>The text of a message box (Mono draws it; no control holds it), or the form's caption.</summary>
        internal static string Text(Form form)
        {
            // msgbox_text is looked up on the form's runtime type; forms that lack it fall back to
            // their caption.
            var field = form.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance);
            return field != null ? (string)field.GetValue(form) : form.Text;
        }

        internal static T Item<T>(AddInHost host, OlDefaultFolders folder, Func<T, bool> match)
        {
            // OfType skips items of other kinds in the folder. No match gives default(T), which is
            // null for these interop types.
            return host.Folder(folder).Items.Cast<object>().OfType<T>().FirstOrDefault(match);
        }

        private static string ServerFile(string kind, int id)
        {
            var path = Path.Combine(CrmServerProcess.DataDir, kind, id + ".xml");
            // Null means the server holds no file for that id, which the tests read as deleted or
            // never sent.
            return File.Exists(path) ? File.ReadAllText(path) : null;
        }

        private static void EditServerFile(string kind, int id, string from, string to)
        {
            var path = Path.Combine(CrmServerProcess.DataDir, kind, id + ".xml");
            // This is a plain text replace. If from is absent, the file is rewritten unchanged,
            // and only later assertions reveal it.
            File.WriteAllText(path, File.ReadAllText(path).Replace(from, to));
        }

        /// <summary>The InitForm wizard: Next, move the named rows to the synchronized side, Next.</summary>
        internal static Action<Form> Choose(params string[] names)
        {
            return form =>
            {
                var init = form as InitForm;
                // Forms other than the wizard get OK, so the same callback also clears the message
                // boxes the sync shows.
                if (init == null)
                {
                    ModalAnswer.Press(form, "OK");
                    return;
                }
                ModalAnswer.Press(form, "Next >");
                // The private-side list is virtual, so rows are reached by index up to
                // VirtualListSize through the Items indexer.
                var list = init.Controls.Find("lvwPrivate", true).OfType<ListView>().Single();
                foreach (var name in names)
                {
                    // First throws when no row's text equals the name, which fails the test on a
                    // misspelt name.
                    var row = Enumerable.Range(0, list.VirtualListSize).First(i => list.Items[i].Text == name);
                    // Each name is selected on its own and moved with the '> ' button before the
                    // next one is looked up.
                    list.SelectedIndices.Clear();
                    list.SelectedIndices.Add(row);
                    ModalAnswer.Press(form, "> ");
                }
                ModalAnswer.Press(form, "Next >");
            };
        }

        [Fact]
        public void ContactsFirstSyncAsksWhichToSendThenChangesTravelBothWays()
        {
            using (var host = LoggedInHost())
            {
                Globals.SyncContacts = true;
                string log;
                // A cancelled wizard is asked again on the next sync.
                using (new ModalAnswer(form => ModalAnswer.Press(form, form is InitForm ? "Cancel" : "Yes")))
                    log = ClickSynch(host);
                // With the wizard cancelled, the contact phase never reports completion.
                Assert.DoesNotContain("Contact Synch complete", log);
                // Next with nothing chosen and Cancel on "Continue anyway?" go back to the choice.
                var choose = Choose("Smith, John", "Private, Peter");
                using (new ModalAnswer(form =>
                {
                    // The wizard gets Next twice and then Back, and then choose runs on it.
                    // Dialogs raised meanwhile that offer Cancel are cancelled, and choose presses
                    // OK on any other form.
                    if (form is InitForm)
                    {
                        ModalAnswer.Press(form, "Next >");
                        ModalAnswer.Press(form, "Next >");
                        ModalAnswer.Press(form, "< Back");
                    }
                    // Ampersands are stripped because mnemonic markers can sit in a button's text.
                    if (!(form is InitForm) && form.Controls.OfType<Button>().Any(b => b.Text.Replace("&", "") == "Cancel"))
                        ModalAnswer.Press(form, "Cancel");
                    else
                        choose(form);
                }))
                    log = ClickSynch(host);
                Assert.Contains("Found 2 selected Outlook contacts for initial synch", log);

                var john = Item<ContactItem>(host, OlDefaultFolders.olFolderContacts, c => c.FirstName == "John");
                var mary = Item<ContactItem>(host, OlDefaultFolders.olFolderContacts, c => c.FirstName == "Mary");
                var peter = Item<ContactItem>(host, OlDefaultFolders.olFolderContacts, c => c.FirstName == "Peter");
                // Peter is moved across despite his last name, so he is sent like John.
                int johnId = john.ContactID(), peterId = peter.ContactID();
                Assert.Contains("<LastName>Smith</LastName>", ServerFile("contacts", johnId));
                Assert.Contains("<LastName>Private</LastName>", ServerFile("contacts", peterId));
                // Mary, left unselected, is marked Private and never sent.
                Assert.Equal(0, mary.ContactID());
                Assert.Equal(2, Convert.ToInt32(mary.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x00360003")));

                // Outlook -> server and server -> Outlook. The store stamps saves in whole seconds,
                // so the edit waits for the second after the sync's own stamps.
                Thread.Sleep(1000);
                peter.LastName = "Public";
                peter.Save();
                // The server file is edited directly, so the next sync sees a change made only on
                // the server.
                EditServerFile("contacts", johnId, "Springfield", "Boston");
                log = ClickSynch(host);
                // Only Peter's save counts as an Outlook change; the stamps the first sync wrote
                // on John and Mary do not.
                Assert.Contains("Found 1 changed Outlook contacts", log);
                Assert.Contains("<LastName>Public</LastName>", ServerFile("contacts", peterId));
                // John's Outlook copy now holds Boston in the named address property where the
                // server file had Springfield.
                Assert.Equal("Boston", john.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/id/{00062004-0000-0000-C000-000000000046}/8046001F"));

                // "Sync all server contacts": one the server holds and Outlook lacks is created.
                Globals.CreateContacts = true;
                var serverOnly = Path.Combine(CrmServerProcess.DataDir, "contacts", "90001.xml");
                // This record has no SynchID, so Outlook has no matching item and one must be
                // created when CreateContacts is on.
                File.WriteAllText(serverOnly, "<Contact xmlns=\"http://tempuri.org/CRMtool/CrmSyncService\"><FirstName>Sam</FirstName><LastName>Server</LastName></Contact>");
                ClickSynch(host);
                var sam = Item<ContactItem>(host, OlDefaultFolders.olFolderContacts, c => c.FirstName == "Sam");
                Assert.Equal(90001, sam.ContactID());
            }
        }

        [Fact]
        public void CalendarSendsAppointmentsCleansDuplicatesAndAppliesServerChanges()
        {
            // Two copies of the dentist appointment share the server id 70001.
            var store = File.ReadAllText("sample-store.xml");
            // Searching forward from 200 characters before the subject finds the next '<item'.
            // That is taken as the Dentist item's start, so its opening tag must be the first one
            // in that stretch. The 7 takes in '</item>'.
            int start = store.IndexOf("<item", store.IndexOf("Dentist") - 200), end = store.IndexOf("</item>", start) + 7;
            var dentist = store.Substring(start, end - start).Replace("<prop tag=\"0x00360003\">0</prop>",
                "<prop tag=\"0x00360003\">0</prop><prop guid=\"{00020329-0000-0000-C000-000000000046}\" name=\"CRMTools.CallBackID\" type=\"0x0003\">70001</prop>");
            // A monthly series on the second Monday, starting on next month's.
            var month = new DateTime(DateTime.Today.Year, DateTime.Today.Month, 1).AddMonths(1);
            // Example: if next month's first day is a Thursday (4), then (1 - 4 + 7) % 7 = 4 days
            // reach the first Monday, and 7 more reach the second.
            var days = (month.AddDays(((int)DayOfWeek.Monday - (int)month.DayOfWeek + 7) % 7 + 7) - DateTime.Today).Days;
            var board = "<item messageClass=\"IPM.Appointment\"><prop tag=\"0x0037001F\">Board meeting</prop><prop tag=\"0x00360003\">0</prop>" +
                        "<prop guid=\"{00062002-0000-0000-C000-000000000046}\" lid=\"0x820D\" type=\"0x0040\">today+" + days + "T09:00</prop>" +
                        "<prop guid=\"{00062002-0000-0000-C000-000000000046}\" lid=\"0x820E\" type=\"0x0040\">today+" + days + "T10:00</prop>" +
                        "<prop guid=\"{00062002-0000-0000-C000-000000000046}\" lid=\"0x8223\" type=\"0x000B\">true</prop>" +
                        "<recurrence type=\"3\" interval=\"1\" instance=\"2\" dayOfWeekMask=\"2\" patternStartDate=\"today+" + days + "\"/></item>";
            var mailbox = Path.Combine(AddInHost.WorkDir, "calendar-dupes.xml");
            // The Dentist item appears twice where it was, and the board meeting follows, so both
            // copies carry server id 70001.
            File.WriteAllText(mailbox, store.Substring(0, start) + dentist + dentist + board + store.Substring(end));
            using (var host = LoggedInHost(mailbox))
            {
                Globals.SyncCalendar = true;
                var log = ClickSynch(host);
                Assert.Contains("Found 4 new or changed Outlook Appointments", log);
                Assert.Contains(Properties.Resources.synchronizing_calendar, Notifications);
                var appts = host.Folder(OlDefaultFolders.olFolderCalendar).Items.Cast<object>().OfType<AppointmentItem>().ToList();
                // Only one Dentist is left after the sync, so the copy sharing its server id has
                // been removed.
                Assert.Equal(new[] { "Board meeting", "Dentist", "Project kickoff", "Weekly team meeting" }, appts.Select(a => a.Subject).OrderBy(n => n));
                var ids = appts.ToDictionary(a => a.Subject, a => a.CallBackId());
                Assert.Contains("<EventLocation>Dr. Brown</EventLocation>", ServerFile("events", ids["Dentist"]));
                var weekly = ServerFile("events", ids["Weekly team meeting"]);
                Assert.Contains("<IsRecurring>true</IsRecurring>", weekly);
                // the occurrence moved to 14:00-14:30 (local) on its day
                var moved = DateTime.Today.AddDays(10).AddHours(14).ToUniversalTime();
                // The exception is stored as a UTC start|end pair, written to the minute with zero
                // seconds and milliseconds.
                Assert.Contains(string.Format("<ExceptionMap>{0:yyyy-MM-ddTHH:mm}:00.000Z|{1:yyyy-MM-ddTHH:mm}:00.000Z</ExceptionMap>", moved, moved.AddMinutes(30)), weekly);
                // every second Monday of the year after the first one
                var occurrences = System.Text.RegularExpressions.Regex.Match(ServerFile("events", ids["Board meeting"]), "<OccurrenceMap>(.*)</OccurrenceMap>").Groups[1].Value;
                // Occurrences are joined by '[]'; the range accepts either 11 or 12 pieces.
                Assert.InRange(occurrences.Split(new[] { "[]" }, StringSplitOptions.None).Length, 11, 12);

                // Server changes come back; nothing changed in Outlook, so nothing is sent.
                EditServerFile("events", ids["Weekly team meeting"], "Meeting room 2", "Room 9");
                // A real DeleteDate marks Project kickoff as deleted on the server, so the sync
                // removes it from Outlook.
                EditServerFile("events", ids["Project kickoff"], "<DeleteDate>0001-01-01T00:00:00</DeleteDate>", "<DeleteDate>2026-01-01T00:00:00</DeleteDate>");
                // the second Monday of May, every year
                EditServerFile("events", ids["Board meeting"], "<RecurrenceType>3</RecurrenceType>", "<RecurrenceType>6</RecurrenceType>");
                EditServerFile("events", ids["Board meeting"], "<MonthOfYear>0</MonthOfYear>", "<MonthOfYear>5</MonthOfYear>");
                log = ClickSynch(host);
                // Applying the server's edits to Outlook does not make those items count as
                // Outlook changes on this run.
                Assert.Contains("Found 0 changed Outlook Appointments", log);
                Assert.Null(Item<AppointmentItem>(host, OlDefaultFolders.olFolderCalendar, a => a.Subject == "Project kickoff"));
                var series = Item<AppointmentItem>(host, OlDefaultFolders.olFolderCalendar, a => a.Subject == "Weekly team meeting");
                Assert.Equal("Room 9", series.Location);
                // The moved occurrence survives the server update as the series' only exception.
                Assert.Equal(1, series.GetRecurrencePattern().Exceptions.Count);
                var yearly = Item<AppointmentItem>(host, OlDefaultFolders.olFolderCalendar, a => a.Subject == "Board meeting").GetRecurrencePattern();
                Assert.Equal(new object[] { OlRecurrenceType.olRecursYearNth, 2, (OlDaysOfWeek)2, 5 },
                             new object[] { yearly.RecurrenceType, yearly.Instance, yearly.DayOfWeekMask, yearly.MonthOfYear });
            }
        }

        [Fact]
        public void OutlookDeletionsAreQueuedAndReachTheServerAfterARestart()
        {
            string mailbox;
            int contactId, eventId;
            using (var host = LoggedInHost())
            {
                // Both items get server ids in this first sync and are then deleted, which queues
                // them by id.
                Globals.SyncContacts = Globals.SyncCalendar = true;
                using (new ModalAnswer(Choose("Smith, John")))
                    ClickSynch(host);
                var john = Item<ContactItem>(host, OlDefaultFolders.olFolderContacts, c => c.FirstName == "John");
                var dentist = Item<AppointmentItem>(host, OlDefaultFolders.olFolderCalendar, a => a.Subject == "Dentist");
                contactId = john.ContactID();
                eventId = dentist.CallBackId();
                john.Delete();
                dentist.Delete();
                // The store path is kept so the second host opens the same mailbox and its profile
                // message.
                mailbox = host.StorePath;
            }
            // The queue comes back from the profile message even when the disk copy is gone.
            File.Delete(Path.Combine(Logger.LogPath, "DeleteCache.xml"));
            using (var host = new AddInHost(mailbox: mailbox))
            {
                // The new host already has alice without the test setting it, so the credentials
                // came from the profile.
                Assert.Equal("alice", Globals.UserName);
                Globals.SyncContacts = Globals.SyncCalendar = true;
                // Both records still exist on the server until the queued deletions are sent.
                Assert.NotNull(ServerFile("contacts", contactId));
                Assert.NotNull(ServerFile("events", eventId));
                var log = ClickSynch(host);
                Assert.Contains("Found 1 changed Outlook contacts", log);
                // Both records are gone even though the disk queue was deleted before the restart.
                Assert.Null(ServerFile("contacts", contactId));
                Assert.Null(ServerFile("events", eventId));
            }
        }

        [Fact]
        public void SyncWithoutCredentialsAsksForThemAndRefusesAWrongPassword()
        {
            FreshServer();
            using (var host = new AddInHost())
            {
                Globals.SyncCalendar = true;
                var texts = new List<string>();
                string log;
                using (new ModalAnswer(form =>
                {
                    var login = form as LoginForm;
                    // The login form first gets the wrong password; every other form has its text
                    // recorded and OK pressed.
                    if (login != null)
                    {
                        login.txtUserName.Text = "alice";
                        login.txtPassword.Text = "wrong";
                        ModalAnswer.Press(login, "OK");
                        return;
                    }
                    texts.Add(Text(form));
                    ModalAnswer.Press(form, "OK");
                    // Once the failure message is dismissed, a login form still holding 'wrong' is
                    // answered again. BeginInvoke queues that answer on the form's thread, so it
                    // runs after this callback returns.
                    login = Application.OpenForms.OfType<LoginForm>().FirstOrDefault();
                    if (login != null && login.txtPassword.Text == "wrong")
                        login.BeginInvoke((Action)(() => { login.txtPassword.Text = "secret"; ModalAnswer.Press(login, "OK"); }));
                }))
                    log = ClickSynch(host);
                // Exactly two messages appear, in order: the failure, then the success.
                Assert.Equal(new[] { "Login failed", Properties.Resources.login_succeeded }, texts);
                Assert.Contains("Calendar Sync complete", log);
                Assert.Equal("secret", Globals.Password);
            }
        }

        [Fact]
        public void TimerAsksForTheFirstLoginThenSyncsWhenDueAndStoresTheNextDate()
        {
            FreshServer();
            using (var host = new AddInHost())
            {
                // A fresh profile starts with FirstRun true, and the tick answers that by asking
                // for a login.
                Assert.True((bool)AddInHost.Get(host.Connect, "FirstRun"));
                string log;
                bool okWhileLoggingIn = true;
                using (new ModalAnswer(form =>
                {
                    var login = form as LoginForm;
                    if (login != null)
                    {
                        login.txtUserName.Text = "alice";
                        login.txtPassword.Text = "secret";
                    }
                    ModalAnswer.Press(form, "OK");
                    if (login != null)
                        okWhileLoggingIn = login.btnOK.Enabled;
                }))
                    log = TimerTick(host);
                // A second OK while the login is on its way cannot start another one.
                Assert.False(okWhileLoggingIn);
                // After the first login, calendar, recurring and hourly automatic sync are all on.
                Assert.True(Globals.SyncCalendar && Globals.SyncRecurring && Globals.AutoSync);
                Assert.Equal((int)Globals.Interval.Hourly, Globals.AutoSyncInterval);
                Assert.Contains("Calendar Sync complete", log);
                var next = Globals.NextSyncDate;
                Assert.InRange(next, DateTime.Now.AddMinutes(59), DateTime.Now.AddHours(1));

                var profile = host.HiddenItems(OlDefaultFolders.olFolderInbox).Item("CRM Tools");
                // The next date is read from the profile message by a named field id. OR-ing 0x40
                // uses the same type code the tests give date properties.
                var stored = profile.Fields[profile.GetIDsFromNames("{235F87E5-3C80-488c-96BD-AE7D2CF4EB84}", 0x459) | 0x40];
                // The profile holds the date in UTC; the one-second tolerance covers rounding in
                // storage.
                Assert.Equal(next.ToUniversalTime(), Convert.ToDateTime(stored), TimeSpan.FromSeconds(1));

                // Not due yet: the next tick does nothing.
                Set(host.Connect, "_lastUpdateCheck", DateTime.Now);
                // With the update check marked done and the next date an hour away, a direct
                // TimerFired call leaves NextSyncDate as it was.
                AddInHost.Call(host.Connect, "TimerFired", null, null);
                Assert.Equal(next, Globals.NextSyncDate);
            }
        }
    }
}
