// Stands in for Redemption's RDO object model (RDOSession, RDOFolder, RDOItems, RDOMail,
// RDOContactItem, RDOAppointmentItem, RDORecurrencePattern, RDOExceptions, RDOAddressEntry and their
// enums), over the same store as the Outlook stand-in.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using OfficeStandIn;

namespace Redemption
{
    public enum rdoDefaultFolders
    {
        olFolderDeletedItems = 3,
        olFolderOutbox = 4,
        olFolderSentMail = 5,
        olFolderInbox = 6,
        olFolderCalendar = 9,
        olFolderContacts = 10,
        olFolderDrafts = 16
    }

    public enum rdoRecurrenceState
    {
        rdoApptNotRecurring = 0,
        rdoApptMaster = 1,
        rdoApptOccurrence = 2,
        rdoApptException = 3
    }

    /// <summary>Both spellings name the same values (0 daily, 1 weekly, 2 monthly, 3 monthNth,
    /// 5 yearly, 6 yearNth).</summary>
    public enum rdoRecurrenceType
    {
        rdoRecursDaily = 0,
        rdoRecursWeekly = 1,
        rdoRecursMonthly = 2,
        rdoRecursMonthNth = 3,
        rdoRecursYearly = 5,
        rdoRecursYearNth = 6,
        olRecursDaily = 0,
        olRecursWeekly = 1,
        olRecursMonthly = 2,
        olRecursMonthNth = 3,
        olRecursYearly = 5,
        olRecursYearNth = 6
    }

    public enum rdoRecurrenceEndKind
    {
        rdoEndByDate = 0,
        rdoOccurrences = 1,
        rdoNoEnd = 2
    }

    public enum rdoExchangeConnectionMode
    {
        olNoExchange = 0
    }

    /// <summary>A session; it is usable once MAPIOBJECT is set to Outlook's Namespace.MAPIOBJECT.</summary>
    public class RDOSession
    {
        private StoreData _store;
        internal RDOSession() { }

        internal StoreData Store
        {
            get
            {
                if (_store == null) throw new COMException("The session is not logged on.", unchecked((int)0x80040111));
                return _store;
            }
        }

        public object MAPIOBJECT
        {
            get { return _store; }
            set
            {
                var s = value as StoreData;
                if (s == null) throw Errors.Invalid("MAPIOBJECT must be the Namespace.MAPIOBJECT of the Outlook stand-in");
                _store = s;
            }
        }

        public bool LoggedOn { get { return _store != null; } }

        public rdoExchangeConnectionMode ExchangeConnectionMode { get { return rdoExchangeConnectionMode.olNoExchange; } }

        public RDOAddressEntry CurrentUser { get { return new RDOAddressEntry(Store.UserAddress); } }

        public RDOFolder GetDefaultFolder(rdoDefaultFolders FolderType)
        {
            var f = Store.GetDefault((int)FolderType);
            if (f == null) throw Errors.NotFound("no default folder " + FolderType);
            return new RDOFolder(this, f);
        }

        /// <summary>The message with that entry id in any folder (hidden items too), or null when there
        /// is none. There is one store, so the store id is not needed.</summary>
        public RDOMail GetMessageFromID(string EntryIDMessage, [Optional] object EntryIDStore, [Optional] object Flags)
        {
            // Here a missing entry id gives null, and EntryIDStore and Flags are ignored;
            // Redemption instead raises a MAPI_E_NOT_FOUND error when the message cannot be
            // opened.
            var m = Store.FindMessage(EntryIDMessage);
            return m == null ? null : Rdo.Wrap(this, new MessageView(Store, m));
        }

        /// <summary>The RDO object over the same opened message as an Outlook item.</summary>
        public object GetRDOObjectFromOutlookObject(object OutlookObject)
        {
            var o = OutlookObject as IMessageObject;
            if (o != null) return Rdo.Wrap(this, o.View);
            var f = OutlookObject as Microsoft.Office.Interop.Outlook.MAPIFolder;
            if (f != null) return new RDOFolder(this, f.Folder);
            throw Errors.Invalid("not an Outlook item or folder");
        }
    }

    public class RDOAddressEntry
    {
        private readonly string _smtp;
        internal RDOAddressEntry(string smtp) { _smtp = smtp; }
        public string SMTPAddress { get { return _smtp; } }
    }

    internal static class Rdo
    {
        public static RDOMail Wrap(RDOSession s, MessageView v)
        {
            // Only contact and appointment classes get their own wrapper here; tasks, meeting
            // requests and every other class come back as plain RDOMail, unlike Redemption, which
            // returns its specific item types for them.
            var cls = v.MessageClass;
            if (cls.StartsWith("IPM.Contact", StringComparison.OrdinalIgnoreCase)) return new RDOContactItem(s, v);
            if (cls.StartsWith("IPM.Appointment", StringComparison.OrdinalIgnoreCase)) return new RDOAppointmentItem(s, v);
            return new RDOMail(s, v);
        }

        /// <summary>The id of a named property (created when absent), shifted into the high 16 bits.</summary>
        public static int IdsFromNames(StoreData s, string guid, object id)
        {
            var g = Guids.Parse(guid);
            var name = id as string;
            int pid = name != null ? s.NamedId(g, name, 0, true) : s.NamedId(g, null, Convert.ToInt32(id), true);
            return Tags.Make(pid, PT.Unspecified);
        }
    }

    public class RDOFolder
    {
        internal readonly RDOSession SessionRef;
        internal readonly FolderData Folder;

        internal RDOFolder(RDOSession session, FolderData folder)
        {
            SessionRef = session;
            Folder = folder;
        }

        public string Name { get { return Folder.Name; } }
        public string StoreID { get { return Folder.Store.StoreId; } }
        public RDOSession Session { get { return SessionRef; } }
        public RDOItems Items { get { return new RDOItems(SessionRef, Folder, false, null); } }
        public RDOItems HiddenItems { get { return new RDOItems(SessionRef, Folder, true, null); } }

        public int GetIDsFromNames(string GUID, object ID) { return Rdo.IdsFromNames(Folder.Store, GUID, ID); }
    }

    /// <summary>Items or hidden items of a folder, or the result of Restrict; Sort orders this
    /// collection for Find and GetFirst/GetNext.</summary>
    public class RDOItems
    {
        private readonly RDOSession _session;
        private readonly FolderData _folder;
        private readonly bool _hidden;
        private readonly List<MessageData> _restricted;
        private string _sort;
        private bool _descending;
        private List<MessageData> _walk;
        private int _pos;

        internal RDOItems(RDOSession session, FolderData folder, bool hidden, List<MessageData> restricted)
        {
            _session = session;
            _folder = folder;
            _hidden = hidden;
            _restricted = restricted;
        }

        private StoreData Store { get { return _folder.Store; } }

        private List<MessageData> Current()
        {
            var list = _restricted != null ? _restricted.Where(m => !m.Removed).ToList() : _folder.Snapshot(_hidden).ToList();
            return _sort == null ? list : ItemQuery.Sort(Store, list, _sort, _descending);
        }

        public int Count { get { return Current().Count; } }

        public MAPITable MAPITable { get { return new MAPITable(Store, Current); } }

        /// <summary>A new unsaved item of that message class (entry id empty until Save).</summary>
        public RDOMail Add([Optional] object Type)
        {
            // Only a string Type is used; a number such as an olItemType value is ignored and
            // gives IPM.Note in this stub, while Redemption also accepts item-type numbers.
            var cls = Type as string ?? "IPM.Note";
            return Rdo.Wrap(_session, MessageView.CreateNew(Store, _folder, _hidden, cls));
        }

        public void Sort(string Columns, bool Descending = false)
        {
            PropRef p;
            ValueKind k;
            if (!ObjProps.TryGet((Columns ?? "").Trim().Trim('[', ']'), out p, out k)) throw Errors.Invalid("unknown property " + Columns);
            _sort = Columns;
            _descending = Descending;
        }

        /// <summary>The first item in sort order that matches, or null.</summary>
        public RDOMail Find(string Filter)
        {
            var match = ItemQuery.Parse(Store, Filter);
            var m = Current().FirstOrDefault(match);
            return m == null ? null : Rdo.Wrap(_session, new MessageView(Store, m));
        }

        public RDOItems Restrict(string Filter)
        {
            var match = ItemQuery.Parse(Store, Filter);
            var r = new RDOItems(_session, _folder, _hidden, Current().Where(match).ToList());
            r._sort = _sort;
            r._descending = _descending;
            return r;
        }

        /// <summary>Starts a walk over a snapshot of the collection.</summary>
        public RDOMail GetFirst()
        {
            _walk = Current();
            _pos = 0;
            return GetNext();
        }

        public RDOMail GetNext()
        {
            if (_walk == null || _pos >= _walk.Count) return null;
            return Rdo.Wrap(_session, new MessageView(Store, _walk[_pos++]));
        }
    }

    public class RDOMail : IMessageObject
    {
        internal readonly RDOSession SessionRef;
        internal readonly MessageView View;
        private readonly Fields _fields;

        internal RDOMail(RDOSession session, MessageView view)
        {
            SessionRef = session;
            View = view;
            _fields = new Fields(view);
        }

        MessageView IMessageObject.View { get { return View; } }

        public Fields Fields { get { return _fields; } }
        public string EntryID { get { return View.EntryId; } }
        public string Subject { get { return View.GetString(ObjProps.Subject); } set { View.SetString(ObjProps.Subject, value); } }
        public string Body { get { return View.GetString(ObjProps.Body); } set { View.SetString(ObjProps.Body, value); } }
        public int Sensitivity { get { return View.GetInt(ObjProps.Sensitivity); } set { View.SetInt(ObjProps.Sensitivity, value); } }
        public DateTime LastModificationTime { get { return View.GetLocal(ObjProps.LastModificationTime); } }

        public int GetIDsFromNames(string GUID, object ID) { return Rdo.IdsFromNames(View.Store, GUID, ID); }

        public void Save() { View.Save(); }

        /// <summary>Removes the message from the store.</summary>
        public void Delete([Optional] object DeleteFlags) { View.HardDelete(); }
    }

    public class RDOContactItem : RDOMail
    {
        internal RDOContactItem(RDOSession session, MessageView view) : base(session, view) { }

        public string Title { get { return View.GetString(ObjProps.Title); } set { View.SetString(ObjProps.Title, value); } }
        public string FirstName { get { return View.GetString(ObjProps.FirstName); } set { View.SetString(ObjProps.FirstName, value); } }
        public string LastName { get { return View.GetString(ObjProps.LastName); } set { View.SetString(ObjProps.LastName, value); } }
        public string JobTitle { get { return View.GetString(ObjProps.JobTitle); } set { View.SetString(ObjProps.JobTitle, value); } }
        public string CompanyName { get { return View.GetString(ObjProps.CompanyName); } set { View.SetString(ObjProps.CompanyName, value); } }
        public string BusinessAddressStreet { get { return View.GetString(ObjProps.BusinessAddressStreet); } set { View.SetString(ObjProps.BusinessAddressStreet, value); } }
        public string BusinessAddressCity { get { return View.GetString(ObjProps.BusinessAddressCity); } set { View.SetString(ObjProps.BusinessAddressCity, value); } }
        public string BusinessAddressState { get { return View.GetString(ObjProps.BusinessAddressState); } set { View.SetString(ObjProps.BusinessAddressState, value); } }
        public string BusinessAddressPostalCode { get { return View.GetString(ObjProps.BusinessAddressPostalCode); } set { View.SetString(ObjProps.BusinessAddressPostalCode, value); } }
        public string BusinessAddressCountry { get { return View.GetString(ObjProps.BusinessAddressCountry); } set { View.SetString(ObjProps.BusinessAddressCountry, value); } }
        public string WebPage { get { return View.GetString(ObjProps.WebPage); } set { View.SetString(ObjProps.WebPage, value); } }
        public string BusinessTelephoneNumber { get { return View.GetString(ObjProps.BusinessTelephoneNumber); } set { View.SetString(ObjProps.BusinessTelephoneNumber, value); } }
        public string HomeTelephoneNumber { get { return View.GetString(ObjProps.HomeTelephoneNumber); } set { View.SetString(ObjProps.HomeTelephoneNumber, value); } }
        public string MobileTelephoneNumber { get { return View.GetString(ObjProps.MobileTelephoneNumber); } set { View.SetString(ObjProps.MobileTelephoneNumber, value); } }
        public string BusinessFaxNumber { get { return View.GetString(ObjProps.BusinessFaxNumber); } set { View.SetString(ObjProps.BusinessFaxNumber, value); } }
        public string Email1Address { get { return View.GetString(ObjProps.Email1Address); } set { View.SetString(ObjProps.Email1Address, value); } }
        public string Email1AddressType { get { return View.GetString(ObjProps.Email1AddressType); } set { View.SetString(ObjProps.Email1AddressType, value); } }
        public string Email1DisplayName { get { return View.GetString(ObjProps.Email1DisplayName); } set { View.SetString(ObjProps.Email1DisplayName, value); } }

        /// <summary>The entry id as a hex string (stored as binary).</summary>
        public string Email1EntryID
        {
            get { var b = View.Get(ObjProps.Email1EntryID) as byte[]; return b == null ? "" : Hex.FromBytes(b); }
            set { View.Set(ObjProps.Email1EntryID, string.IsNullOrEmpty(value) ? null : Hex.ToBytes(value)); }
        }
    }

    public class RDOAppointmentItem : RDOMail
    {
        internal RDOAppointmentItem(RDOSession session, MessageView view) : base(session, view) { }

        public string Location { get { return View.GetString(ObjProps.Location); } set { View.SetString(ObjProps.Location, value); } }

        /// <summary>Local time.</summary>
        public DateTime Start
        {
            get { return View.GetLocal(ObjProps.Start); }
            set { View.SetLocal(ObjProps.Start, value); UpdateDuration(); }
        }

        /// <summary>Local time.</summary>
        public DateTime End
        {
            get { return View.GetLocal(ObjProps.End); }
            set { View.SetLocal(ObjProps.End, value); UpdateDuration(); }
        }

        private void UpdateDuration()
        {
            if (View.Get(ObjProps.Start) != null && View.Get(ObjProps.End) != null) View.SetInt(ObjProps.Duration, (int)View.Length.TotalMinutes);
        }

        public bool AllDayEvent { get { return View.GetBool(ObjProps.AllDayEvent); } set { View.SetBool(ObjProps.AllDayEvent, value); } }
        public bool ReminderSet { get { return View.GetBool(ObjProps.ReminderSet); } set { View.SetBool(ObjProps.ReminderSet, value); } }
        public bool IsRecurring { get { return View.OccurrenceState != 0 || View.GetBool(ObjProps.IsRecurring); } }
        public rdoRecurrenceState RecurrenceState { get { return (rdoRecurrenceState)View.RecurrenceState; } }

        /// <summary>The series pattern; on a single appointment it starts a weekly series (saved with
        /// the appointment).</summary>
        public RDORecurrencePattern GetRecurrencePattern()
        {
            if (View.OccurrenceState != 0) throw new COMException("An occurrence has no recurrence pattern.", Errors.MAPI_E_NOT_FOUND);
            View.StartRecurrence();
            return new RDORecurrencePattern(this);
        }

        public void ClearRecurrencePattern() { View.ClearRecurrence(); }
    }

    public class RDORecurrencePattern
    {
        private readonly RDOAppointmentItem _appt;
        private readonly PatternCore _p;

        internal RDORecurrencePattern(RDOAppointmentItem appt)
        {
            _appt = appt;
            _p = new PatternCore(appt.View);
        }

        public rdoRecurrenceType RecurrenceType { get { return (rdoRecurrenceType)_p.Type; } set { _p.Type = (int)value; } }
        public int Interval { get { return _p.Interval; } set { _p.Interval = value; } }
        public int Instance { get { return _p.Instance; } set { _p.Instance = value; } }
        public int DayOfMonth { get { return _p.DayOfMonth; } set { _p.DayOfMonth = value; } }
        public int MonthOfYear { get { return _p.MonthOfYear; } set { _p.MonthOfYear = value; } }
        public int DayOfWeekMask { get { return _p.DayOfWeekMask; } set { _p.DayOfWeekMask = value; } }
        public DateTime PatternStartDate { get { return _p.PatternStartDate; } set { _p.PatternStartDate = value; } }
        public DateTime PatternEndDate { get { return _p.PatternEndDate; } set { _p.PatternEndDate = value; } }
        public bool NoEndDate { get { return _p.NoEndDate; } set { _p.NoEndDate = value; } }
        public int Occurrences { get { return _p.Occurrences; } set { _p.Occurrences = value; } }
        public rdoRecurrenceEndKind PatternEndKind { get { return (rdoRecurrenceEndKind)_p.EndKind; } }
        public DateTime StartTime { get { return _p.StartTime; } }
        public RDOExceptions Exceptions { get { return new RDOExceptions(_appt.View); } }

        /// <summary>The occurrence (RecurrenceState Occurrence) or exception (Exception) on the calendar
        /// day of Date, as an RDOAppointmentItem; throws when the series has none that day.</summary>
        public object GetOccurence(object Date)
        {
            var inst = _appt.View.FindInstance(Convert.ToDateTime(Date));
            if (inst == null) throw Errors.NotFound("Could not find the requested occurrence.");
            return Rdo.Wrap(_appt.SessionRef, inst);
        }
    }

    /// <summary>Exceptions of a series, 1-based, ordered by OriginalDate.</summary>
    public class RDOExceptions
    {
        private readonly MessageView _v;
        internal RDOExceptions(MessageView v) { _v = v; }

        private List<ExceptionData> Sorted { get { var r = _v.Recurrence; return r == null ? new List<ExceptionData>() : r.SortedExceptions(); } }

        public int Count { get { return Sorted.Count; } }

        public RDOException Item(int Index)
        {
            var l = Sorted;
            if (Index < 1 || Index > l.Count) throw new IndexOutOfRangeException("Array index out of bounds.");
            return new RDOException(l[Index - 1]);
        }
    }

    public class RDOException
    {
        private readonly ExceptionData _e;
        internal RDOException(ExceptionData e) { _e = e; }
        public bool Deleted { get { return _e.Deleted; } }
        public DateTime OriginalDate { get { return _e.OriginalDate; } }
        public DateTime StartDateTime { get { return _e.Start; } }
        public DateTime EndDateTime { get { return _e.End; } }
    }
}
