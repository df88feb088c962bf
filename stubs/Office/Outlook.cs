// Stands in for Outlook's object model (the Microsoft.Office.Interop.Outlook primary interop
// assembly): Application, NameSpace, Explorers, folders, items and their events, over the one store
// of OfficeStandIn.StoreData. Host-only members (the Application constructor, SaveStore, OnQuit,
// DisplayedItems, ItemDisplayed) are marked HOST.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using OfficeStandIn;

namespace Microsoft.Office.Interop.Outlook
{
    public enum OlDefaultFolders
    {
        olFolderDeletedItems = 3,
        olFolderOutbox = 4,
        olFolderSentMail = 5,
        olFolderInbox = 6,
        olFolderCalendar = 9,
        olFolderContacts = 10,
        olFolderDrafts = 16
    }

    public enum OlItemType
    {
        olMailItem = 0,
        olAppointmentItem = 1,
        olContactItem = 2
    }

    public enum OlBodyFormat
    {
        olFormatUnspecified = 0,
        olFormatPlain = 1,
        olFormatHTML = 2,
        olFormatRichText = 3
    }

    public enum OlAttachmentType
    {
        olByValue = 1,
        olByReference = 4,
        olEmbeddeditem = 5,
        olOLE = 6
    }

    public enum OlSensitivity
    {
        olNormal = 0,
        olPersonal = 1,
        olPrivate = 2,
        olConfidential = 3
    }

    public enum OlRecurrenceState
    {
        olApptNotRecurring = 0,
        olApptMaster = 1,
        olApptOccurrence = 2,
        olApptException = 3
    }

    public enum OlRecurrenceType
    {
        olRecursDaily = 0,
        olRecursWeekly = 1,
        olRecursMonthly = 2,
        olRecursMonthNth = 3,
        olRecursYearly = 5,
        olRecursYearNth = 6
    }

    /// <summary>The type of RecurrencePattern.DayOfWeekMask (Sunday 1 ... Saturday 64); no caller names a value.</summary>
    [Flags]
    public enum OlDaysOfWeek
    {
    }

    public enum OlFolderDisplayMode
    {
        olFolderDisplayNormal = 0,
        olFolderDisplayFolderOnly = 1,
        olFolderDisplayNoNavigation = 2
    }

    public delegate void ApplicationEvents_11_QuitEventHandler();
    public delegate void ExplorersEvents_NewExplorerEventHandler(Explorer Explorer);
    public delegate void ExplorerEvents_10_CloseEventHandler();
    public delegate void ItemsEvents_ItemAddEventHandler(object Item);

    public interface ApplicationEvents_11_Event
    {
        event ApplicationEvents_11_QuitEventHandler Quit;
    }

    public interface ExplorerEvents_10_Event
    {
        event ExplorerEvents_10_CloseEventHandler Close;
    }

    /// <summary>Outlook's Application over one store file.</summary>
    public class Application : ApplicationEvents_11_Event
    {
        internal readonly StoreData Store;
        private readonly NameSpace _session;
        private readonly Explorers _explorers;
        private readonly Microsoft.Office.Core.COMAddIns _addIns;
        private readonly List<object> _displayed = new List<object>();
        private ApplicationEvents_11_QuitEventHandler _quit;

        /// <summary>HOST: opens the store file (an empty store with the default folders is created and
        /// saved when the file does not exist); version is e.g. "14.0.0.0" or "12.0.0.0".</summary>
        public Application(string storePath, string version)
        {
            Store = StoreData.Open(storePath);
            Version = version;
            _session = new NameSpace(this);
            _explorers = new Explorers(this);
            _addIns = new Microsoft.Office.Core.COMAddIns(Store);
        }

        public string Version { get; private set; }
        public Explorers Explorers { get { return _explorers; } }
        public NameSpace Session { get { return _session; } }
        public Microsoft.Office.Core.COMAddIns COMAddIns { get { return _addIns; } }

        /// <summary>The most recently opened explorer window that is still open, or null.</summary>
        public Explorer ActiveExplorer() { return _explorers.Active; }

        public NameSpace GetNamespace(string Type)
        {
            if (!string.Equals(Type, "MAPI", StringComparison.OrdinalIgnoreCase)) throw Errors.Invalid("only the MAPI namespace exists");
            return _session;
        }

        /// <summary>A new unsaved item; it is saved into Drafts, Calendar or Contacts.</summary>
        public object CreateItem(OlItemType ItemType)
        {
            switch (ItemType)
            {
                case OlItemType.olMailItem:
                    var mail = MessageView.CreateNew(Store, Store.GetDefault((int)OlDefaultFolders.olFolderDrafts), false, "IPM.Note");
                    mail.SetInt(ObjProps.MessageFlags, Tags.MSGFLAG_READ | Tags.MSGFLAG_UNSENT);
                    mail.SetInt(ObjProps.Sensitivity, 0);
                    return new MailItem(this, mail);
                case OlItemType.olAppointmentItem:
                    var appt = MessageView.CreateNew(Store, Store.GetDefault((int)OlDefaultFolders.olFolderCalendar), false, "IPM.Appointment");
                    appt.SetInt(ObjProps.Sensitivity, 0);
                    return new AppointmentItem(this, appt);
                case OlItemType.olContactItem:
                    var contact = MessageView.CreateNew(Store, Store.GetDefault((int)OlDefaultFolders.olFolderContacts), false, "IPM.Contact");
                    contact.SetInt(ObjProps.Sensitivity, 0);
                    return new ContactItem(this, contact);
            }
            // Outlook also creates tasks, notes, posts, journal entries and distribution lists.
            // This stub throws for every type except mail, appointment and contact.
            throw Errors.Invalid("unsupported item type " + ItemType);
        }

        /// <summary>HOST: writes the store to its file (items also save it on Save, Delete and Send).</summary>
        public void SaveStore() { Store.Save(); }

        /// <summary>HOST: raises the Quit event, as Outlook does when it closes.</summary>
        public void OnQuit()
        {
            var h = _quit;
            if (h != null) h();
        }

        /// <summary>HOST: items the add-in asked to display (MailItem.Display), oldest first.</summary>
        public IList<object> DisplayedItems { get { lock (_displayed) return _displayed.ToList(); } }

        /// <summary>HOST: raised when an item's Display() is called, with the item.</summary>
        public event Action<object> ItemDisplayed;

        internal void Displayed(object item)
        {
            lock (_displayed) _displayed.Add(item);
            var h = ItemDisplayed;
            if (h != null) h(item);
        }

        event ApplicationEvents_11_QuitEventHandler ApplicationEvents_11_Event.Quit
        {
            add { _quit += value; }
            remove { _quit -= value; }
        }
    }

    public class NameSpace
    {
        private readonly Application _app;
        internal NameSpace(Application app) { _app = app; }

        public MAPIFolder GetDefaultFolder(OlDefaultFolders FolderType)
        {
            var f = _app.Store.GetDefault((int)FolderType);
            if (f == null) throw Errors.NotFound("no default folder " + FolderType);
            return new MAPIFolder(_app, f);
        }

        /// <summary>The store session; Redemption's RDOSession.MAPIOBJECT takes it to open the same store.</summary>
        public object MAPIOBJECT { get { return _app.Store; } }
    }

    public class Explorers : IEnumerable
    {
        private readonly Application _app;
        private readonly List<Explorer> _list = new List<Explorer>();
        internal Explorers(Application app) { _app = app; }

        /// <summary>Opens a new explorer window on a folder and raises NewExplorer.</summary>
        public Explorer Add(object Folder, OlFolderDisplayMode DisplayMode = OlFolderDisplayMode.olFolderDisplayNormal)
        {
            var folder = Folder as MAPIFolder;
            if (folder == null) throw Errors.Invalid("Folder must be a MAPIFolder");
            var e = new Explorer(this, folder);
            lock (_list) _list.Add(e);
            var h = NewExplorer;
            if (h != null) h(e);
            return e;
        }

        public event ExplorersEvents_NewExplorerEventHandler NewExplorer;

        internal Explorer Active { get { lock (_list) return _list.LastOrDefault(); } }

        internal void Remove(Explorer e) { lock (_list) _list.Remove(e); }

        public IEnumerator GetEnumerator()
        {
            lock (_list) return _list.ToArray().GetEnumerator();
        }
    }

    public class Explorer : ExplorerEvents_10_Event
    {
        private readonly Explorers _owner;
        private readonly Microsoft.Office.Core.CommandBars _bars = new Microsoft.Office.Core.CommandBars();
        private ExplorerEvents_10_CloseEventHandler _close;

        internal Explorer(Explorers owner, MAPIFolder folder)
        {
            _owner = owner;
            CurrentFolder = folder;
        }

        /// <summary>
        /// Setting this only stores the folder. Outlook also raises BeforeFolderSwitch and
        /// FolderSwitch when the folder changes, and this stub has neither event.
        /// </summary>
        public MAPIFolder CurrentFolder { get; set; }
        public Microsoft.Office.Core.CommandBars CommandBars { get { return _bars; } }
        /// <summary>
        /// The suffix here is fixed and does not follow Application.Version. Outlook's caption
        /// changes between versions, and newer ones end in "Outlook".
        /// </summary>
        public string Caption { get { return CurrentFolder.Name + " - Microsoft Outlook"; } }

        /// <summary>Closes the window: raises Close and leaves Application.Explorers.</summary>
        public void Close()
        {
            var h = _close;
            if (h != null) h();
            _owner.Remove(this);
        }

        event ExplorerEvents_10_CloseEventHandler ExplorerEvents_10_Event.Close
        {
            add { _close += value; }
            remove { _close -= value; }
        }
    }

    public class MAPIFolder
    {
        internal readonly Application App;
        internal readonly FolderData Folder;

        internal MAPIFolder(Application app, FolderData folder)
        {
            App = app;
            Folder = folder;
        }

        public string EntryID { get { return Folder.EntryId; } }
        public string StoreID { get { return Folder.Store.StoreId; } }
        public string Name { get { return Folder.Name; } }
        public Items Items { get { return new Items(App, Folder); } }
    }

    /// <summary>The normal (not hidden) items of a folder.</summary>
    public class Items : IEnumerable
    {
        private readonly Application _app;
        private readonly FolderData _folder;
        private readonly object _sync = new object();
        private ItemsEvents_ItemAddEventHandler _itemAdd;

        internal Items(Application app, FolderData folder)
        {
            _app = app;
            _folder = folder;
        }

        public int Count { get { return _folder.Snapshot(false).Length; } }

        /// <summary>By 1-based index, or by subject.</summary>
        public object this[object Index]
        {
            get
            {
                var all = _folder.Snapshot(false);
                var s = Index as string;
                MessageData m;
                if (s != null)
                {
                    m = all.FirstOrDefault(x => string.Equals(ObjProps.Value(_folder.Store, x, "Subject") as string, s, StringComparison.OrdinalIgnoreCase));
                    if (m == null) throw Errors.NotFound("no item with subject " + s);
                }
                else
                {
                    int i = Convert.ToInt32(Index);
                    if (i < 1 || i > all.Length) throw new IndexOutOfRangeException("Array index out of bounds.");
                    m = all[i - 1];
                }
                return OutlookItems.Wrap(_app, new MessageView(_folder.Store, m));
            }
        }

        /// <summary>Raised with the Outlook item object when an item arrives in the folder (first save,
        /// move, an Outlook Delete into Deleted Items, Send into Sent Items).</summary>
        public event ItemsEvents_ItemAddEventHandler ItemAdd
        {
            add
            {
                lock (_sync)
                {
                    // Subscribing to the folder's Arrived event keeps this Items object reachable
                    // while any handler is attached, so ItemAdd keeps firing even if the caller
                    // drops its reference. In Outlook, an Items object that is not kept referenced
                    // can be collected, and then its ItemAdd stops firing.
                    if (_itemAdd == null) _folder.Arrived += OnArrived;
                    _itemAdd += value;
                }
            }
            remove
            {
                lock (_sync)
                {
                    _itemAdd -= value;
                    if (_itemAdd == null) _folder.Arrived -= OnArrived;
                }
            }
        }

        private void OnArrived(MessageData m)
        {
            var h = _itemAdd;
            if (h != null) h(OutlookItems.Wrap(_app, new MessageView(_folder.Store, m)));
        }

        public IEnumerator GetEnumerator()
        {
            return _folder.Snapshot(false).Select(m => OutlookItems.Wrap(_app, new MessageView(_folder.Store, m))).ToArray().GetEnumerator();
        }
    }

    internal static class OutlookItems
    {
        public static object Wrap(Application app, MessageView v)
        {
            var cls = v.MessageClass;
            if (cls.StartsWith("IPM.Contact", StringComparison.OrdinalIgnoreCase)) return new ContactItem(app, v);
            if (cls.StartsWith("IPM.Appointment", StringComparison.OrdinalIgnoreCase)) return new AppointmentItem(app, v);
            // Every other message class, including tasks, meeting requests and reports, comes back
            // as a MailItem here. Outlook returns its own item type for each of them.
            return new MailItem(app, v);
        }

        /// <summary>Outlook's Delete: into Deleted Items, or gone when it already is there.</summary>
        public static void Delete(MessageView v)
        {
            // Outlook deletes a single occurrence by turning it into a deleted exception of its
            // series. This stub throws instead.
            if (v.OccurrenceState != 0) throw new NotSupportedException("stand-in: deleting a single occurrence of a series is not supported");
            var deleted = v.Store.GetDefault((int)OlDefaultFolders.olFolderDeletedItems);
            if (v.IsNew) return;
            if (v.Data.Folder == deleted) v.HardDelete();
            else v.MoveTo(deleted);
        }
    }

    public class ContactItem : IMessageObject
    {
        private readonly Application _app;
        private readonly MessageView _v;
        internal ContactItem(Application app, MessageView v) { _app = app; _v = v; }
        MessageView IMessageObject.View { get { return _v; } }

        public string Subject { get { return _v.GetString(ObjProps.Subject); } set { _v.SetString(ObjProps.Subject, value); } }
        public string EntryID { get { return _v.EntryId; } }
        public string MessageClass { get { return _v.MessageClass; } set { _v.SetString(ObjProps.MessageClass, value); } }
        public string FirstName { get { return _v.GetString(ObjProps.FirstName); } set { _v.SetString(ObjProps.FirstName, value); } }
        public string LastName { get { return _v.GetString(ObjProps.LastName); } set { _v.SetString(ObjProps.LastName, value); } }

        public PropertyAccessor PropertyAccessor { get { return new PropertyAccessor(_v); } }
        public void Save() { _v.Save(); }
        public void Delete() { OutlookItems.Delete(_v); }
    }

    public class AppointmentItem : IMessageObject
    {
        private readonly Application _app;
        private readonly MessageView _v;
        internal AppointmentItem(Application app, MessageView v) { _app = app; _v = v; }
        MessageView IMessageObject.View { get { return _v; } }

        public string Subject { get { return _v.GetString(ObjProps.Subject); } set { _v.SetString(ObjProps.Subject, value); } }
        public string EntryID { get { return _v.EntryId; } }
        public string MessageClass { get { return _v.MessageClass; } set { _v.SetString(ObjProps.MessageClass, value); } }
        /// <summary>
        /// Body, Location, Start, End, AllDayEvent, Duration and Sensitivity are read-only here. In
        /// Outlook they can all be set.
        /// </summary>
        public string Body { get { return _v.GetString(ObjProps.Body); } }
        public string Location { get { return _v.GetString(ObjProps.Location); } }
        public DateTime Start { get { return _v.GetLocal(ObjProps.Start); } }
        public DateTime End { get { return _v.GetLocal(ObjProps.End); } }
        public DateTime LastModificationTime { get { return _v.GetLocal(ObjProps.LastModificationTime); } }
        public bool AllDayEvent { get { return _v.GetBool(ObjProps.AllDayEvent); } }
        public bool IsRecurring { get { return _v.GetBool(ObjProps.IsRecurring); } }
        public int Duration { get { return (int)_v.Length.TotalMinutes; } }
        public OlSensitivity Sensitivity { get { return (OlSensitivity)_v.GetInt(ObjProps.Sensitivity); } }
        public OlRecurrenceState RecurrenceState { get { return (OlRecurrenceState)_v.RecurrenceState; } }

        public RecurrencePattern GetRecurrencePattern()
        {
            if (_v.OccurrenceState != 0) throw new COMException("An occurrence has no recurrence pattern.", Errors.MAPI_E_NOT_FOUND);
            _v.StartRecurrence();
            return new RecurrencePattern(_app, _v);
        }

        public PropertyAccessor PropertyAccessor { get { return new PropertyAccessor(_v); } }
        public void Save() { _v.Save(); }
        public void Delete() { OutlookItems.Delete(_v); }
    }

    public class MailItem : IMessageObject
    {
        private readonly Application _app;
        private readonly MessageView _v;
        private Inspector _inspector;
        internal MailItem(Application app, MessageView v) { _app = app; _v = v; }
        MessageView IMessageObject.View { get { return _v; } }

        public string Subject { get { return _v.GetString(ObjProps.Subject); } set { _v.SetString(ObjProps.Subject, value); } }
        public string EntryID { get { return _v.EntryId; } }
        public string MessageClass { get { return _v.MessageClass; } set { _v.SetString(ObjProps.MessageClass, value); } }
        public string Body { get { return _v.GetString(ObjProps.Body); } set { _v.SetString(ObjProps.Body, value); } }

        /// <summary>PR_MSG_EDITOR_FORMAT; without it HTML when an HTML body is stored, plain otherwise.</summary>
        public OlBodyFormat BodyFormat
        {
            get
            {
                var f = _v.Get(ObjProps.EditorFormat);
                if (f != null) return (OlBodyFormat)Convert.ToInt32(f);
                return _v.Get(ObjProps.HTMLBody) != null ? OlBodyFormat.olFormatHTML : OlBodyFormat.olFormatPlain;
            }
            // Setting this only records the number. Outlook also converts the stored body to the
            // new format, for example HTML to plain text.
            set { _v.SetInt(ObjProps.EditorFormat, (int)value); }
        }

        /// <summary>The display names of the To recipients; setting it replaces them with the
        /// ';'-separated addresses given.</summary>
        public string To
        {
            get { return Convert.ToString(_v.GetTag(Tags.PR_DISPLAY_TO)) ?? ""; }
            set
            {
                var list = _v.RecipientsForWrite();
                list.RemoveAll(r => r.Type == 1);
                foreach (var part in (value ?? "").Split(';'))
                {
                    var p = part.Trim();
                    if (p.Length == 0) continue;
                    string name = p, address = p;
                    int lt = p.IndexOf('<');
                    if (lt >= 0 && p.EndsWith(">"))
                    {
                        address = p.Substring(lt + 1, p.Length - lt - 2).Trim();
                        name = p.Substring(0, lt).Trim().Trim('"');
                        if (name.Length == 0) name = address;
                    }
                    list.Add(new RecipientData { Type = 1, Name = name, Address = address });
                }
            }
        }

        public Recipients Recipients { get { return new Recipients(_v); } }
        public Attachments Attachments { get { return new Attachments(_v); } }

        public bool Sent { get { return (_v.GetInt(ObjProps.MessageFlags) & Tags.MSGFLAG_UNSENT) == 0; } }
        public DateTime SentOn { get { return _v.GetLocal(ObjProps.SentOn); } }

        /// <summary>Sends the mail: it is stamped as sent by the store's user and lands in Sent Items.</summary>
        public void Send()
        {
            if (_v.Recipients.Count == 0) throw new COMException("Outlook does not recognize one or more names.", unchecked((int)0x80004005));
            if (Sent) throw new COMException("The item has already been sent.", unchecked((int)0x80004005));
            var s = _v.Store;
            var now = StoreData.StampNow();
            _v.SetInt(ObjProps.MessageFlags, _v.GetInt(ObjProps.MessageFlags) & ~Tags.MSGFLAG_UNSENT | Tags.MSGFLAG_READ);
            _v.Set(ObjProps.SentOn, now);
            _v.Set(ObjProps.ReceivedTime, now);
            _v.SetTag(Tags.PR_SENDER_NAME, s.UserName);
            _v.SetTag(Tags.PR_SENDER_EMAIL_ADDRESS, s.UserAddress);
            _v.SetTag(Tags.PR_SENDER_SMTP_ADDRESS, s.UserAddress);
            if (_v.GetTag(Tags.PR_INTERNET_MESSAGE_ID) == null)
            {
                int at = s.UserAddress.IndexOf('@');
                _v.SetTag(Tags.PR_INTERNET_MESSAGE_ID, "<" + Guid.NewGuid().ToString("N") + "@" + (at >= 0 ? s.UserAddress.Substring(at + 1) : "localhost") + ">");
            }
            // Outlook hands a sent mail to the Outbox and its transport, and the item object can
            // no longer be used after Send. This stub moves it straight into Sent Items and keeps
            // the object usable.
            var sentItems = s.GetDefault((int)OlDefaultFolders.olFolderSentMail);
            if (_v.IsNew) _v.Data.Folder = sentItems;
            _v.SaveAndMove(sentItems);
        }

        /// <summary>Shows the item: recorded in Application.DisplayedItems and ItemDisplayed (HOST).</summary>
        public void Display([Optional] object Modal)
        {
            // This only records the item and ignores Modal. Outlook opens an inspector window,
            // which is modal when Modal is true.
            if (_app != null) _app.Displayed(this);
        }

        public Inspector GetInspector
        {
            get { return _inspector ?? (_inspector = new Inspector(this)); }
        }

        public void Save() { _v.Save(); }
        public void Delete() { OutlookItems.Delete(_v); }
    }

    public class Recipients
    {
        private readonly MessageView _v;
        internal Recipients(MessageView v) { _v = v; }
        public int Count { get { return _v.Recipients.Count; } }
    }

    public class Attachments
    {
        private readonly MessageView _v;
        internal Attachments(MessageView v) { _v = v; }

        public int Count { get { return _v.Attachments.Count; } }

        /// <summary>Attaches a file by value: its bytes are copied now.</summary>
        public Attachment Add(object Source, [Optional] object Type, [Optional] object Position, [Optional] object DisplayName)
        {
            // Outlook also accepts an Outlook item as Source and honours Type and Position. Here
            // only a file path works, Type and Position are ignored, and every attachment is
            // stored by value.
            var path = Source as string;
            if (path == null) throw Errors.Invalid("stand-in: only a file path can be attached");
            var a = new AttachmentData
            {
                Type = (int)OlAttachmentType.olByValue,
                FileName = DisplayName as string ?? System.IO.Path.GetFileName(path),
                Data = System.IO.File.ReadAllBytes(path)
            };
            _v.AttachmentsForWrite().Add(a);
            return new Attachment(a);
        }
    }

    public class Attachment
    {
        private readonly AttachmentData _a;
        internal Attachment(AttachmentData a) { _a = a; }
    }

    public class Inspector
    {
        private readonly object _item;
        internal Inspector(object item) { _item = item; }
        public object CurrentItem { get { return _item; } }
    }

    /// <summary>Reads and writes properties by DASL name; a missing property throws.</summary>
    public class PropertyAccessor
    {
        private readonly MessageView _v;
        internal PropertyAccessor(MessageView v) { _v = v; }

        public object GetProperty(string SchemaName)
        {
            int tag = _v.ResolveKey(SchemaName, false);
            var value = tag == 0 ? null : _v.GetTag(tag);
            if (value == null) throw Errors.NotFound("The property \"" + SchemaName + "\" is unknown or cannot be found.");
            return value;
        }

        public void SetProperty(string SchemaName, object Value) { _v.SetField(SchemaName, Value); }

        public object SetProperties(object SchemaNames, object Values)
        {
            var names = ((IEnumerable)SchemaNames).Cast<object>().ToArray();
            var values = ((IEnumerable)Values).Cast<object>().ToArray();
            if (names.Length != values.Length) throw Errors.Invalid("SchemaNames and Values differ in length");
            for (int i = 0; i < names.Length; i++) _v.SetField(Convert.ToString(names[i]), values[i]);
            // Outlook returns an array of error codes, one for each property it could not set,
            // rather than null.
            return null;
        }
    }

    public class RecurrencePattern
    {
        private readonly Application _app;
        private readonly MessageView _v;
        internal RecurrencePattern(Application app, MessageView v) { _app = app; _v = v; }
        private PatternCore P { get { return new PatternCore(_v); } }

        /// <summary>
        /// These pattern properties are read-only here, although PatternCore has setters for them.
        /// In Outlook they can all be set.
        /// </summary>
        public OlRecurrenceType RecurrenceType { get { return (OlRecurrenceType)P.Type; } }
        public int Interval { get { return P.Interval; } }
        public int Instance { get { return P.Instance; } }
        public int DayOfMonth { get { return P.DayOfMonth; } }
        public int MonthOfYear { get { return P.MonthOfYear; } }
        public OlDaysOfWeek DayOfWeekMask { get { return (OlDaysOfWeek)P.DayOfWeekMask; } }
        public DateTime PatternStartDate { get { return P.PatternStartDate; } }
        public DateTime PatternEndDate { get { return P.PatternEndDate; } }
        public bool NoEndDate { get { return P.NoEndDate; } }
        public Exceptions Exceptions { get { return new Exceptions(_app, _v); } }

        /// <summary>The occurrence or exception on the day of StartDate; throws when there is none.</summary>
        public AppointmentItem GetOccurrence(DateTime StartDate)
        {
            var inst = _v.FindInstance(StartDate);
            if (inst == null) throw Errors.NotFound("You changed one of the recurrences of this item, and this instance no longer exists.");
            return new AppointmentItem(_app, inst);
        }
    }

    /// <summary>Exceptions of a series, 1-based, by original date.</summary>
    public class Exceptions
    {
        private readonly Application _app;
        private readonly MessageView _v;
        internal Exceptions(Application app, MessageView v) { _app = app; _v = v; }

        private List<ExceptionData> Sorted { get { var r = _v.Recurrence; return r == null ? new List<ExceptionData>() : r.SortedExceptions(); } }

        public int Count { get { return Sorted.Count; } }

        public Exception this[object Index]
        {
            get
            {
                var l = Sorted;
                int i = Convert.ToInt32(Index);
                if (i < 1 || i > l.Count) throw new IndexOutOfRangeException("Array index out of bounds.");
                return new Exception(_app, _v, l[i - 1]);
            }
        }
    }

    public class Exception
    {
        private readonly Application _app;
        private readonly MessageView _v;
        private readonly ExceptionData _e;
        internal Exception(Application app, MessageView v, ExceptionData e) { _app = app; _v = v; _e = e; }

        public bool Deleted { get { return _e.Deleted; } }
        public DateTime OriginalDate { get { return _e.OriginalDate; } }

        public AppointmentItem AppointmentItem
        {
            get
            {
                if (_e.Deleted) throw Errors.NotFound("The occurrence was deleted.");
                return new AppointmentItem(_app, _v.Instance(_e.Start, _e.End, _e));
            }
        }
    }
}

namespace OfficeStandIn
{
    /// <summary>An object of either object model that stands for one opened message.</summary>
    internal interface IMessageObject
    {
        MessageView View { get; }
    }

    /// <summary>Reads and writes a series' pattern on an opened appointment (shared by Outlook's
    /// RecurrencePattern and Redemption's RDORecurrencePattern).</summary>
    internal sealed class PatternCore
    {
        private readonly MessageView _v;
        public PatternCore(MessageView v) { _v = v; }

        private RecurrenceData R { get { return _v.Recurrence ?? _v.StartRecurrence(); } }
        private RecurrenceData W { get { return _v.RecurrenceForWrite() ?? _v.StartRecurrence(); } }

        public int Type
        {
            get { return R.Type; }
            set
            {
                var w = W;
                if (w.Type == value) return;
                w.Type = value;
                w.Interval = 1;
                w.DayOfWeekMask = 0;
                w.DayOfMonth = 0;
                w.MonthOfYear = 0;
                w.Instance = 0;
            }
        }

        public int Interval { get { return R.Interval; } set { W.Interval = value; } }
        public int Instance { get { return R.Instance; } set { W.Instance = value; } }
        public int DayOfMonth { get { return R.DayOfMonth; } set { W.DayOfMonth = value; } }
        public int MonthOfYear { get { return R.MonthOfYear; } set { W.MonthOfYear = value; } }
        public int DayOfWeekMask { get { return R.DayOfWeekMask; } set { W.DayOfWeekMask = value; } }
        public DateTime PatternStartDate { get { return R.PatternStartDate; } set { W.PatternStartDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified); } }

        public bool NoEndDate
        {
            get { return R.EndKind == RecurrenceData.NoEnd; }
            set
            {
                var w = W;
                if (value) w.EndKind = RecurrenceData.NoEnd;
                else if (w.EndKind == RecurrenceData.NoEnd) w.EndKind = RecurrenceData.EndByDate;
            }
        }

        public DateTime PatternEndDate
        {
            get
            {
                var r = R;
                if (r.EndKind == RecurrenceData.EndByDate) return r.PatternEndDate;
                if (r.EndKind == RecurrenceData.EndAfterOccurrences) return r.LastOccurrence(_v.StartTimeOfDay);
                return RecurrenceData.NoEndDateValue;
            }
            set
            {
                var w = W;
                w.EndKind = RecurrenceData.EndByDate;
                w.PatternEndDate = DateTime.SpecifyKind(value, DateTimeKind.Unspecified);
            }
        }

        public int Occurrences
        {
            get
            {
                var r = R;
                if (r.EndKind == RecurrenceData.EndAfterOccurrences) return r.Occurrences;
                if (r.EndKind == RecurrenceData.EndByDate) return r.Expand(_v.StartTimeOfDay, r.PatternEndDate).Count;
                return 0;
            }
            set
            {
                var w = W;
                w.EndKind = RecurrenceData.EndAfterOccurrences;
                w.Occurrences = value;
            }
        }

        public int EndKind { get { return R.EndKind; } }

        public DateTime StartTime { get { return R.PatternStartDate.Date + _v.StartTimeOfDay; } }
    }
}
