using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Outlook;
using Xunit;

namespace CrmSynchAddIn.Tests
{
    /// <summary>
    /// The synchronization jobs as a user starts them: the ribbon's Synchronize button or the
    /// timer, against the CRM replacement.
    /// </summary>
    public class SyncTests
    {
        private sealed class Control : IRibbonControl
        {
            public Control(string id) { Id = id; }
            public string Id { get; private set; }
            public object Context { get { return null; } }
            public string Tag { get { return ""; } }
        }

        private static string HistoryPath { get { return Path.Combine(Logger.LogPath, "CrmSynchHistory.log"); } }

        private static int Runs()
        {
            return File.Exists(HistoryPath) ? File.ReadAllLines(HistoryPath).Count(l => l.Trim() == new string('=', 15)) : 0;
        }

        /// <summary>Runs <paramref name="start"/> and waits until a sync has written its closing separator.</summary>
        private static string Sync(Action start)
        {
            int before = Runs();
            long length = File.Exists(HistoryPath) ? new FileInfo(HistoryPath).Length : 0;
            start();
            var until = DateTime.Now.AddSeconds(30);
            while (Runs() == before)
            {
                Assert.True(DateTime.Now < until, "no sync finished in 30 s");
                Thread.Sleep(50);
            }
            var all = File.ReadAllText(HistoryPath);
            return all.Substring((int)Math.Min(length, all.Length));
        }

        private static string ClickSynch(AddInHost host)
        {
            return Sync(() => AddInHost.OnUi(() => host.Connect.ButtonClick(new Control("Synch"))));
        }

        private static AddInHost LoggedInHost()
        {
            CrmServerProcess.EnsureStarted();
            var host = new AddInHost();
            Globals.UserName = "alice";
            Globals.Password = "secret";
            return host;
        }

        [Fact]
        public void Explore2()
        {
            // duplicate: two appointments with CallBackID 7
            var store = File.ReadAllText("sample-store.xml");
            var cb = "<prop guid=\"{00020329-0000-0000-C000-000000000046}\" name=\"CRMTools.CallBackID\" type=\"0x0003\">7</prop>";
            store = store.Replace("<prop tag=\"0x0037001F\">Dentist</prop>", "<prop tag=\"0x0037001F\">Dentist</prop>" + cb);
            store = store.Replace("<prop tag=\"0x0037001F\">Project kickoff</prop>", "<prop tag=\"0x0037001F\">Project kickoff</prop>" + cb);
            var mailbox = Path.Combine(AddInHost.WorkDir, "dupes.xml");
            File.WriteAllText(mailbox, store);
            CrmServerProcess.EnsureStarted();
            using (var host = new AddInHost(mailbox: mailbox))
            {
                Globals.UserName = "alice"; Globals.Password = "secret";
                Globals.SyncCalendar = true;
                Globals.SyncContacts = true;
                Globals.CreateContacts = true;
                var f = Path.Combine(CrmServerProcess.DataDir, "contacts", "500.xml");
                File.WriteAllText(f, "<?xml version=\"1.0\"?><Contact xmlns=\"http://tempuri.org/CRMtool/CrmSyncService\"><FirstName>Server</FirstName><LastName>Only</LastName><City>Paris</City></Contact>");
                string log;
                using (new ModalAnswer(form =>
                {
                    ModalAnswer.Press(form, "Next >");
                    ModalAnswer.Press(form, "Next >");
                    ModalAnswer.Press(form, "OK");
                }))
                    log = ClickSynch(host);
                Console.WriteLine(log);
                foreach (var ev in Directory.GetFiles(Path.Combine(CrmServerProcess.DataDir, "events"), "*.xml"))
                {
                    var t = File.ReadAllText(ev);
                    if (t.Contains("Weekly")) File.WriteAllText(ev, t.Replace("Meeting room 2", "Room 9"));
                    if (t.Contains("Project kickoff")) File.WriteAllText(ev, t.Replace("<DeleteDate>0001-01-01T00:00:00</DeleteDate>", "<DeleteDate>2026-01-01T00:00:00</DeleteDate>"));
                }
                log = ClickSynch(host);
                Console.WriteLine(log);
                Console.WriteLine(AddInHost.TraceLog());
                host.App.SaveStore();
                File.Copy(host.StorePath, "/tmp/explore2-store.xml", true);
            }
        }

        [Fact]
        public void Explore()
        {
            using (var host = LoggedInHost())
            {
                Globals.SyncContacts = true;
                Globals.SyncCalendar = true;
                string log;
                using (new ModalAnswer(form =>
                {
                    ModalAnswer.Press(form, "Next >");
                    ModalAnswer.Press(form, ">>");
                    ModalAnswer.Press(form, "Next >");
                }))
                    log = ClickSynch(host);
                Console.WriteLine(log);
                Console.WriteLine(string.Join(" ", Directory.GetFiles(CrmServerProcess.DataDir, "*", SearchOption.AllDirectories)));
                var john = host.Folder(OlDefaultFolders.olFolderContacts).Items.Cast<object>().OfType<ContactItem>().First(c => c.FirstName == "John");
                var f = Path.Combine(CrmServerProcess.DataDir, "contacts", "3.xml");
                File.WriteAllText(f, File.ReadAllText(f).Replace("Springfield", "Boston"));
                log = ClickSynch(host);
                Console.WriteLine(log);
                john.Delete();
                var appt = host.Folder(OlDefaultFolders.olFolderCalendar).Items.Cast<object>().OfType<AppointmentItem>().First(c => c.Subject == "Dentist");
                appt.Delete();
                log = ClickSynch(host);
                Console.WriteLine(log);
                Console.WriteLine(string.Join(" ", Directory.GetFiles(CrmServerProcess.DataDir, "*", SearchOption.AllDirectories)));
                Console.WriteLine(AddInHost.TraceLog());
                host.App.SaveStore();
                File.Copy(host.StorePath, "/tmp/explore-store.xml", true);
            }
        }

        [Fact]
        public void ContactsFirstSyncAsksForTheSelectionThenSendsChangesBothWays()
        {
            using (var host = LoggedInHost())
            {
                Globals.SyncContacts = true;
                string log;
                using (new ModalAnswer(form =>
                {
                    ModalAnswer.Press(form, "Next >");
                    ModalAnswer.Press(form, ">>");
                    ModalAnswer.Press(form, "Next >");
                }))
                    log = ClickSynch(host);
                Console.WriteLine(log);
                Console.WriteLine(AddInHost.TraceLog());
            }
        }
    }
}
