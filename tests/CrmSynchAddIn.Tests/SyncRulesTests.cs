/*
 * Pins down the single rules the sync jobs follow. Each test builds a small mailbox from
 * sample-store.xml, then runs OutContact, OutEvent, MergeQueues, a Synch click or a timer tick
 * against it. It then checks what was found, written, queued or scheduled. Mailbox, Named and Utc
 * build the item XML. Tests that need the CRM server go through SyncTests.LoggedInHost. Private
 * state is set through SyncTests.Set and AddInHost.Call.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Linq;
using CrmSynchAddIn.com.ralvonex.outlook;
using CrmSynchAddIn.Forms;
using CrmSynchAddIn.Utilities;
using Microsoft.Office.Interop.Outlook;
using Xunit;

namespace CrmSynchAddIn.Tests
{
    /// <summary>
    /// The rules the synchronization jobs rest on: which Outlook items count as changed, the date
    /// windows, what each server action does to Outlook, the delete queue's merge and the
    /// auto-sync interval.
    /// </summary>
    public class SyncRulesTests
    {
        /// <summary>
        /// Named writes every CRMTools property under this property set, and the assertions only
        /// hold if the add-in reads those values back from it.
        /// </summary>
        private const string PsPublic = "{00020329-0000-0000-C000-000000000046}";

        /// <summary>The sample mailbox with the items of one folder replaced.</summary>
        private static string Mailbox(string folder, string items)
        {
            var store = File.ReadAllText("sample-store.xml");
            // The folder name goes into the pattern unescaped, so it must hold no regex
            // metacharacters. The lazy match with Singleline spans lines but stops at the first
            // closing folder tag. $1 and $2 keep the opening tag with its attributes and the
            // closing tag around the new items.
            store = Regex.Replace(store, "(<folder name=\"" + folder + "\"[^>]*>).*?(</folder>)", "$1" + items + "$2", RegexOptions.Singleline);
            // A fresh GUID per call keeps the cases of a theory from overwriting each other's
            // mailboxes in the shared work directory.
            var path = Path.Combine(AddInHost.WorkDir, Guid.NewGuid().ToString("N") + "-mailbox.xml");
            File.WriteAllText(path, store);
            return path;
        }

        private static string Named(string name, string type, object value)
        {
            // Example: Named("CRMTools.ContactID", "0x0003", 5) gives a prop element with the
            // PsPublic guid, that name, type 0x0003 and the text 5.
            return string.Format("<prop guid=\"{0}\" name=\"{1}\" type=\"{2}\">{3}</prop>", PsPublic, name, type, value);
        }

        /// <summary>
        /// The format has no fractional seconds and a literal Z, so it is only correct for UTC
        /// times, which is what every caller here passes.
        /// </summary>
        private static string Utc(DateTime time) { return time.ToString("yyyy-MM-ddTHH:mm:ssZ"); }

        [Theory]
        [InlineData(0, 60, null, true)]     // edited after the anchor, never stamped by the add-in
        [InlineData(0, 60, 30, true)]       // edited after the add-in's last stamp
        [InlineData(0, 60, 90, false)]      // the add-in's own save after the edit
        [InlineData(0, -60, null, false)]   // edited before the anchor
        [InlineData(2, 60, null, false)]    // private
        public void OutlookContactCountsAsChangedWhenNormalAndEditedAfterAnchorAndStamp(int sensitivity, int modifiedSeconds, int? stampSeconds, bool changed)
        {
            // Worked case: with modifiedSeconds 60 and stampSeconds 30, the edit lands one minute
            // after the anchor and the CRMTools.LastModified stamp 30 s after it. The edit is
            // newer than both, so the contact counts. With a stamp of 90 the add-in's save is
            // newer, so it does not.
            var anchor = new DateTime(2026, 3, 1, 12, 0, 0, DateTimeKind.Utc);
            var contact = "<item messageClass=\"IPM.Contact\"><prop tag=\"0x3A06001F\">Ann</prop><prop tag=\"0x3A11001F\">Lee</prop>" +
                          "<prop tag=\"0x00360003\">" + sensitivity + "</prop>" +
                          "<prop tag=\"0x30080040\">" + Utc(anchor.AddSeconds(modifiedSeconds)) + "</prop>" +
                          Named("CRMTools.ContactID", "0x0003", 5) +
                          (stampSeconds == null ? "" : Named("CRMTools.LastModified", "0x0040", Utc(anchor.AddSeconds(stampSeconds.Value)))) +
                          "</item>";
            // On a day-first locale the anchor's date is not read with day and month swapped.
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-GB");
            // The finally restores the thread's culture even when an assertion fails, so later
            // tests on this thread keep their own culture.
            try
            {
                // Only this one item is in Contacts, so the result is either Ann or nothing.
                using (new AddInHost(mailbox: Mailbox("Contacts", contact)))
                {
                    var found = new OutContact().GetOLContacts(anchor, false);
                    Assert.Equal(changed ? new[] { "Ann" } : new string[0], found.Select(c => c.FirstName));
                }
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        [Theory]
        [InlineData("today+1T10:00", "today+1T11:00", null, null, true)]     // within the coming year
        [InlineData("today-2T10:00", "today-2T11:00", null, null, false)]    // over
        [InlineData("today+400T10:00", "today+400T11:00", null, null, false)] // more than a year ahead
        [InlineData("today-30T10:00", "today-30T11:00", "patternStartDate=\"today-30\"", null, true)]               // endless series
        [InlineData("today-30T10:00", "today-30T11:00", "patternStartDate=\"today-30\" patternEndDate=\"today-10\"", null, false)] // series over
        [InlineData("today+400T10:00", "today+400T11:00", "patternStartDate=\"today+400\"", null, false)]           // series starts after a year
        [InlineData("today+1T10:00", "today+1T11:00", null, -1, true)]       // edited after the anchor
        [InlineData("today+1T10:00", "today+1T11:00", null, 1, false)]       // unchanged since the anchor
        public void AppointmentsAreScannedWithinTheYearAheadAndAfterTheAnchor(string start, string end, string recurrence, int? anchorDays, bool scanned)
        {
            const string appt = "{00062002-0000-0000-C000-000000000046}";
            // Start, end and the recurring flag are written as named properties of the appointment
            // set, using the lids 0x820D, 0x820E and 0x8223 in that order. Dates are given as
            // offsets from today so the cases stay true whenever they run.
            var item = "<item messageClass=\"IPM.Appointment\"><prop tag=\"0x0037001F\">Review</prop><prop tag=\"0x00360003\">0</prop>" +
                       "<prop tag=\"0x30080040\">today-5</prop>" +
                       "<prop guid=\"" + appt + "\" lid=\"0x820D\" type=\"0x0040\">" + start + "</prop>" +
                       "<prop guid=\"" + appt + "\" lid=\"0x820E\" type=\"0x0040\">" + end + "</prop>" +
                       "<prop guid=\"" + appt + "\" lid=\"0x8223\" type=\"0x000B\">" + (recurrence != null).ToString().ToLower() + "</prop>" +
                       (recurrence == null ? "" : "<recurrence type=\"0\" interval=\"1\" " + recurrence + "/>") + "</item>";
            using (new AddInHost(mailbox: Mailbox("Calendar", item)))
            {
                // The item was last modified at today-5. An anchorDays of -1 puts the anchor a day
                // before that edit, so the item is scanned. A value of 1 puts it a day after, so
                // it is skipped. Null uses DateTime.MinValue, so only the date window decides.
                var anchor = anchorDays == null ? DateTime.MinValue : DateTime.Today.AddDays(-5 + anchorDays.Value);
                var found = new OutEvent().GetOLEvents(anchor, false);
                Assert.Equal(scanned ? new[] { "Review" } : new string[0], found.Select(e => e.EventName));
            }
        }

        [Theory]
        [InlineData(1999, true)]
        [InlineData(2001, false)]
        [InlineData(4501, true)]
        public void ContactAnchorOutsideTheYears2000To4500MeansAFirstSync(int anchorYear, bool wizard)
        {
            // A hidden FolderSynch message carries the contacts anchor as CRMTools.LastSynchDate;
            // only its year differs between the cases.
            var synch = "<item messageClass=\"IPM.Note.CRMTools.FolderSynch\" hidden=\"true\"><prop tag=\"0x0037001F\">CRMTools.FolderSynch</prop>" +
                        Named("CRMTools.LastSynchDate", "0x0040", anchorYear + "-06-01T00:00:00Z") + "</item>";
            var store = File.ReadAllText("sample-store.xml");
            // The sample's contacts are kept and the FolderSynch message is appended after them
            // inside the Contacts folder.
            var mailbox = Mailbox("Contacts", Regex.Match(store, "<folder name=\"Contacts\"[^>]*>(.*?)</folder>", RegexOptions.Singleline).Groups[1].Value + synch);
            using (var host = SyncTests.LoggedInHost(mailbox))
            {
                Globals.SyncContacts = true;
                // Cancel is pressed on the first-sync wizard and Yes on anything else. A caption
                // ending in Contacts shows the wizard came up. Example: 1999 and 4501 fall outside
                // the years 2000 to 4500, so the anchor counts as a first sync; 2001 falls inside
                // it.
                using (var answer = new ModalAnswer(form => ModalAnswer.Press(form, form is InitForm ? "Cancel" : "Yes")))
                {
                    SyncTests.ClickSynch(host);
                    Assert.Equal(wizard, answer.Captions.Any(c => c.EndsWith("Contacts")));
                }
            }
        }

        /// <summary>A contact left on the private side of the first-sync wizard is made Private, whatever its server id.</summary>
        [Fact]
        public void ContactLeftOnThePrivateSideIsPrivateWhateverItsServerId()
        {
            var mailbox = Path.Combine(AddInHost.WorkDir, Guid.NewGuid().ToString("N") + "-mailbox.xml");
            // Before the sync, Mary Jones gets server id 2, so the test shows that having an id
            // does not keep her off the private side.
            File.WriteAllText(mailbox, File.ReadAllText("sample-store.xml").Replace("<prop tag=\"0x0037001F\">Mary Jones</prop>",
                "<prop tag=\"0x0037001F\">Mary Jones</prop>" + Named("CRMTools.ContactID", "0x0003", 2)));
            using (var host = SyncTests.LoggedInHost(mailbox))
            {
                Globals.SyncContacts = true;
                // Only John is moved to the synchronized side; Mary stays where the wizard put
                // her.
                using (new ModalAnswer(SyncTests.Choose("Smith, John")))
                    SyncTests.ClickSynch(host);
                var mary = SyncTests.Item<ContactItem>(host, OlDefaultFolders.olFolderContacts, c => c.FirstName == "Mary");
                Assert.Equal(2, Convert.ToInt32(mary.PropertyAccessor.GetProperty("http://schemas.microsoft.com/mapi/proptag/0x00360003")));
            }
        }

        [Theory]
        [InlineData(ServerAction.Delete, true, 0, "John")]    // (as None) server deletions leave Outlook contacts alone
        [InlineData(ServerAction.Insert, true, 77, "John")]   // only the server id is written
        [InlineData(ServerAction.List, true, 77, "Johnny")]   // the server's fields are copied
        [InlineData(ServerAction.List, false, 0, "John")]     // a failed reply is skipped
        public void ServerReplyToAContactActsByItsAction(ServerAction action, bool success, int contactId, string firstName)
        {
            using (var host = new AddInHost())
            {
                var john = SyncTests.Item<ContactItem>(host, OlDefaultFolders.olFolderContacts, c => c.FirstName == "John");
                // SynchID carries John's EntryID, so the reply is matched to his Outlook item.
                // Only the action and the success flag change between cases.
                new OutContact().SynchContact(new Contact
                {
                    ContactID = 77, SynchID = john.EntryID, FirstName = "Johnny", LastName = "Smith", LastUpdated = DateTime.Now,
                    Status = new SynchStatus { Action = action, Success = success }
                }, 1);
                // John is looked up again by last name because a copied reply renames him Johnny.
                john = SyncTests.Item<ContactItem>(host, OlDefaultFolders.olFolderContacts, c => c.LastName == "Smith");
                // A ContactID of 0 shows that no server id was written, as in the Delete and the
                // failed List cases.
                Assert.Equal(contactId, john.ContactID());
                Assert.Equal(firstName, john.FirstName);
            }
        }

        [Theory]
        [InlineData(ServerAction.Insert, false, "Dentist")]      // only the server id is written
        [InlineData(ServerAction.List, false, "Dentist moved")] // the server's fields are copied
        [InlineData(ServerAction.List, true, null)]            // deleted on the server
        [InlineData(ServerAction.Delete, false, null)]          // the reply to a deletion
        public void ServerReplyToAnEventActsByItsAction(ServerAction action, bool deletedOnServer, string subject)
        {
            using (var host = new AddInHost())
            {
                var dentist = SyncTests.Item<AppointmentItem>(host, OlDefaultFolders.olFolderCalendar, a => a.Subject == "Dentist");
                new OutEvent().SynchEvent(new CallBackEvent
                {
                    CallBackID = 88, SynchID = dentist.EntryID, EventName = "Dentist moved", EventLocation = "Dr. Brown",
                    CallBackStart = DateTime.Today.AddDays(3).AddHours(9), CallBackEnd = DateTime.Today.AddDays(3).AddHours(10),
                    LastUpdated = DateTime.Now, DeleteDate = deletedOnServer ? DateTime.Today : DateTime.MinValue,
                    Status = new SynchStatus { Action = action, Success = true }
                }, 1);
                // The sample Dentist is already at Dr. Brown, so this lookup finds it whether or
                // not the reply's fields were copied. Null means the appointment was removed.
                var appt = SyncTests.Item<AppointmentItem>(host, OlDefaultFolders.olFolderCalendar, a => a.Location == "Dr. Brown");
                Assert.Equal(subject, appt == null ? null : appt.Subject);
                if (appt != null)
                    Assert.Equal(88, appt.CallBackId());
            }
        }

        [Fact]
        public void DeletedItemsAreQueuedByServerIdAndType()
        {
            // A contact and an appointment with the same server id 5, and a contact never synced.
            var store = File.ReadAllText("sample-store.xml")
                .Replace("<prop tag=\"0x0037001F\">John Smith</prop>", "<prop tag=\"0x0037001F\">John Smith</prop>" + Named("CRMTools.ContactID", "0x0003", 5))
                .Replace("<prop tag=\"0x0037001F\">Dentist</prop>", "<prop tag=\"0x0037001F\">Dentist</prop>" + Named("CRMTools.CallBackID", "0x0003", 5));
            var mailbox = Path.Combine(AddInHost.WorkDir, Guid.NewGuid().ToString("N") + "-mailbox.xml");
            File.WriteAllText(mailbox, store);
            // The queue file sits under Logger.LogPath and is deleted first, so only this test's
            // deletions appear in it.
            var path = Path.Combine(Logger.LogPath, "DeleteCache.xml");
            File.Delete(path);
            using (var host = new AddInHost(mailbox: mailbox))
            {
                SyncTests.Item<ContactItem>(host, OlDefaultFolders.olFolderContacts, c => c.FirstName == "John").Delete();
                SyncTests.Item<AppointmentItem>(host, OlDefaultFolders.olFolderCalendar, a => a.Subject == "Dentist").Delete();
                SyncTests.Item<ContactItem>(host, OlDefaultFolders.olFolderContacts, c => c.FirstName == "Mary").Delete();
                // Each queued msg is read as ID:Type. The shared id 5 appears once for each type.
                // Mary has no server id and is never queued.
                var entries = XDocument.Load(path).Root.Elements("msg").Select(m => (string)m.Attribute("ID") + ":" + (string)m.Attribute("Type"));
                Assert.Equal("5:Contact 5:Appointment", string.Join(" ", entries));
            }
            // The queue is removed again so later tests do not start with these entries.
            File.Delete(path);
        }

        [Theory]
        // no disk queue: the profile's copy becomes it
        [InlineData(null, "<msgs><msg ID='5' Type='Contact'/></msgs>", "5:Contact")]
        // a legacy profile entry already on disk is not added again; a new one is
        [InlineData("<msgs><msg ID='5' Type='Contact'/></msgs>", "<msgs><msg ContactID='5'/><msg ID='9' Type='Appointment'/></msgs>", "5:Contact 9:Appointment")]
        // duplicates on disk of a profile entry are removed
        [InlineData("<msgs><msg ID='5' Type='Contact'/><msg ContactID='5' MessageType='Contact'/></msgs>", "<msgs><msg ID='5' Type='Contact'/></msgs>", "5:Contact")]
        public void DeleteQueueFromTheProfileIsMergedIntoTheDiskQueue(string disk, string profile, string merged)
        {
            using (var host = new AddInHost())
            {
                var path = Path.Combine(Logger.LogPath, "DeleteCache.xml");
                // A null disk value means no queue file exists before the merge.
                if (disk == null)
                    File.Delete(path);
                else
                    File.WriteAllText(path, disk);
                // Both private members are set on the running host before MergeQueues is called
                // directly, so the merge sees exactly this profile copy.
                SyncTests.Set(host.Connect, "_merged", false);
                SyncTests.Set(host.Connect, "_profileQ", profile);
                AddInHost.Call(host.Connect, "MergeQueues");
                var entries = XDocument.Load(path).Root.Elements("msg")
                    .Select(m => ((string)m.Attribute("ID") ?? (string)m.Attribute("ContactID")) + ":" + ((string)m.Attribute("Type") ?? (string)m.Attribute("MessageType")));
                Assert.Equal(merged, string.Join(" ", entries));
                File.Delete(path);
            }
        }

        [Theory]
        [InlineData(5, 0, 0, 5)]
        [InlineData(15, 0, 0, 15)]
        [InlineData(30, 0, 0, 30)]
        [InlineData(0, 0, 0, 60)]     // hour
        [InlineData(1, 0, 1, 0)]      // day
        [InlineData(2, 0, 7, 0)]      // week
        [InlineData(3, 1, 0, 0)]      // month
        [InlineData(4, 0, 0, 60)]     // unknown: hourly
        public void AutoSyncSchedulesTheNextSyncOneIntervalAhead(int interval, int months, int days, int minutes)
        {
            using (var host = SyncTests.LoggedInHost())
            {
                // Not the first start; no folder is enabled, so the sync has nothing to do and succeeds.
                SyncTests.Set(host.Connect, "FirstRun", false);
                Globals.AutoSync = true;
                Globals.AutoSyncInterval = interval;
                var before = DateTime.Now;
                // The before and after readings bracket the tick, so the check is a range and not
                // an exact instant.
                SyncTests.TimerTick(host);
                var after = DateTime.Now;
                Assert.InRange(Globals.NextSyncDate, before.AddMonths(months).AddDays(days).AddMinutes(minutes),
                                                     after.AddMonths(months).AddDays(days).AddMinutes(minutes));
            }
        }
    }
}
