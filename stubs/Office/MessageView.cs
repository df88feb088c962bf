// Stands in for an opened MAPI message (IMessage) as Outlook items, Redemption RDO objects and
// Redemption "safe" objects see it: unsaved changes stay on the opened object until Save, object
// properties map to the MAPI tags and named properties that tables read, and Fields/PropertyAccessor
// resolve tags and DASL names to the same property.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;

namespace OfficeStandIn
{
    /// <summary>A property reached by an object-model name: a fixed tag or a named property.</summary>
    internal struct PropRef
    {
        public int Tag;
        public Guid Guid;
        public int Lid;
        public int Type;

        public static PropRef Fixed(int tag) { return new PropRef { Tag = tag, Type = Tags.Type(tag) }; }
        public static PropRef Named(Guid g, int lid, int type) { return new PropRef { Guid = g, Lid = lid, Type = type }; }

        /// <summary>The full tag, or 0 for a named property that has no id yet and is not to be created.</summary>
        public int Resolve(StoreData s, bool create)
        {
            if (Tag != 0) return Tag;
            int id = s.NamedId(Guid, null, Lid, create);
            return id == 0 ? 0 : Tags.Make(id, Type);
        }
    }

    internal enum ValueKind { String, Int, Bool, LocalDate }

    /// <summary>Object-model properties and the MAPI properties that hold them.</summary>
    internal static class ObjProps
    {
        public static readonly PropRef Subject = PropRef.Fixed(Tags.PR_SUBJECT);
        public static readonly PropRef Body = PropRef.Fixed(Tags.PR_BODY);
        public static readonly PropRef HTMLBody = PropRef.Fixed(Tags.PR_HTML);
        public static readonly PropRef MessageClass = PropRef.Fixed(Tags.PR_MESSAGE_CLASS);
        public static readonly PropRef Sensitivity = PropRef.Fixed(Tags.PR_SENSITIVITY);
        public static readonly PropRef LastModificationTime = PropRef.Fixed(Tags.PR_LAST_MODIFICATION_TIME);
        public static readonly PropRef CreationTime = PropRef.Fixed(Tags.PR_CREATION_TIME);
        public static readonly PropRef SentOn = PropRef.Fixed(Tags.PR_CLIENT_SUBMIT_TIME);
        public static readonly PropRef ReceivedTime = PropRef.Fixed(Tags.PR_MESSAGE_DELIVERY_TIME);
        public static readonly PropRef MessageFlags = PropRef.Fixed(Tags.PR_MESSAGE_FLAGS);
        public static readonly PropRef EditorFormat = PropRef.Fixed(Tags.PR_MSG_EDITOR_FORMAT);

        public static readonly PropRef Title = PropRef.Fixed(0x3A45001F);
        public static readonly PropRef FirstName = PropRef.Fixed(0x3A06001F);
        public static readonly PropRef LastName = PropRef.Fixed(0x3A11001F);
        public static readonly PropRef FullName = PropRef.Fixed(Tags.PR_DISPLAY_NAME);
        public static readonly PropRef JobTitle = PropRef.Fixed(0x3A17001F);
        public static readonly PropRef CompanyName = PropRef.Fixed(0x3A16001F);
        public static readonly PropRef BusinessTelephoneNumber = PropRef.Fixed(0x3A08001F);
        public static readonly PropRef HomeTelephoneNumber = PropRef.Fixed(0x3A09001F);
        public static readonly PropRef MobileTelephoneNumber = PropRef.Fixed(0x3A1C001F);
        public static readonly PropRef BusinessFaxNumber = PropRef.Fixed(0x3A24001F);
        public static readonly PropRef BusinessAddressStreet = PropRef.Named(Guids.PSETID_Address, 0x8045, PT.Unicode);
        public static readonly PropRef BusinessAddressCity = PropRef.Named(Guids.PSETID_Address, 0x8046, PT.Unicode);
        public static readonly PropRef BusinessAddressState = PropRef.Named(Guids.PSETID_Address, 0x8047, PT.Unicode);
        public static readonly PropRef BusinessAddressPostalCode = PropRef.Named(Guids.PSETID_Address, 0x8048, PT.Unicode);
        public static readonly PropRef BusinessAddressCountry = PropRef.Named(Guids.PSETID_Address, 0x8049, PT.Unicode);
        public static readonly PropRef WebPage = PropRef.Named(Guids.PSETID_Address, 0x802B, PT.Unicode);
        public static readonly PropRef Email1DisplayName = PropRef.Named(Guids.PSETID_Address, 0x8080, PT.Unicode);
        public static readonly PropRef Email1AddressType = PropRef.Named(Guids.PSETID_Address, 0x8082, PT.Unicode);
        public static readonly PropRef Email1Address = PropRef.Named(Guids.PSETID_Address, 0x8083, PT.Unicode);
        public static readonly PropRef Email1EntryID = PropRef.Named(Guids.PSETID_Address, 0x8085, PT.Binary);

        public static readonly PropRef Location = PropRef.Named(Guids.PSETID_Appointment, 0x8208, PT.Unicode);
        public static readonly PropRef Start = PropRef.Named(Guids.PSETID_Appointment, 0x820D, PT.SysTime);
        public static readonly PropRef End = PropRef.Named(Guids.PSETID_Appointment, 0x820E, PT.SysTime);
        public static readonly PropRef Duration = PropRef.Named(Guids.PSETID_Appointment, 0x8213, PT.Long);
        public static readonly PropRef AllDayEvent = PropRef.Named(Guids.PSETID_Appointment, 0x8215, PT.Boolean);
        public static readonly PropRef IsRecurring = PropRef.Named(Guids.PSETID_Appointment, 0x8223, PT.Boolean);
        public static readonly PropRef ReminderSet = PropRef.Named(Guids.PSETID_Common, 0x8503, PT.Boolean);

        /// <summary>
        /// Restrict, Find and Sort in this stub know only the names in this table, and any other
        /// name fails with a parse error. Outlook's filters also accept many other item properties,
        /// such as Categories or Importance, so a filter on one of those works in Outlook but fails
        /// here.
        /// </summary>
        private static readonly Dictionary<string, KeyValuePair<PropRef, ValueKind>> ByName =
            new Dictionary<string, KeyValuePair<PropRef, ValueKind>>(StringComparer.OrdinalIgnoreCase)
            {
                { "Subject", P(Subject, ValueKind.String) }, { "Body", P(Body, ValueKind.String) },
                { "MessageClass", P(MessageClass, ValueKind.String) }, { "Sensitivity", P(Sensitivity, ValueKind.Int) },
                { "LastModificationTime", P(LastModificationTime, ValueKind.LocalDate) },
                { "CreationTime", P(CreationTime, ValueKind.LocalDate) }, { "SentOn", P(SentOn, ValueKind.LocalDate) },
                { "ReceivedTime", P(ReceivedTime, ValueKind.LocalDate) },
                { "FirstName", P(FirstName, ValueKind.String) }, { "LastName", P(LastName, ValueKind.String) },
                { "FullName", P(FullName, ValueKind.String) }, { "CompanyName", P(CompanyName, ValueKind.String) },
                { "Email1Address", P(Email1Address, ValueKind.String) },
                { "Location", P(Location, ValueKind.String) }, { "Start", P(Start, ValueKind.LocalDate) },
                { "End", P(End, ValueKind.LocalDate) }, { "AllDayEvent", P(AllDayEvent, ValueKind.Bool) },
                { "IsRecurring", P(IsRecurring, ValueKind.Bool) }, { "Duration", P(Duration, ValueKind.Int) }
            };

        private static KeyValuePair<PropRef, ValueKind> P(PropRef p, ValueKind k) { return new KeyValuePair<PropRef, ValueKind>(p, k); }

        public static bool TryGet(string name, out PropRef p, out ValueKind kind)
        {
            KeyValuePair<PropRef, ValueKind> e;
            if (ByName.TryGetValue(name.Trim(), out e)) { p = e.Key; kind = e.Value; return true; }
            p = default(PropRef);
            kind = ValueKind.String;
            return false;
        }

        public static DateTime ToLocal(DateTime raw)
        {
            return DateTime.SpecifyKind(DateTime.SpecifyKind(raw, DateTimeKind.Utc).ToLocalTime(), DateTimeKind.Unspecified);
        }

        public static DateTime ToUtc(DateTime local)
        {
            return DateTime.SpecifyKind(DateTime.SpecifyKind(local, DateTimeKind.Local).ToUniversalTime(), DateTimeKind.Unspecified);
        }

        public static readonly DateTime NoDate = new DateTime(4501, 1, 1);

        /// <summary>The object-model value of a stored message, for Restrict, Find and Sort.</summary>
        public static object Value(StoreData s, MessageData m, string name)
        {
            PropRef p;
            ValueKind kind;
            if (!TryGet(name, out p, out kind))
                throw new COMException("Cannot parse condition. Unknown property \"" + name + "\".", unchecked((int)0x80020009));
            if (string.Equals(name, "MessageClass", StringComparison.OrdinalIgnoreCase)) return m.MessageClass;
            int tag = p.Resolve(s, false);
            object v = null;
            if (tag != 0)
            {
                lock (s.Lock) v = PT.Read(m.Get(Tags.Id(tag), m.Recipients, m.Attachments), Tags.Type(tag));
            }
            switch (kind)
            {
                case ValueKind.Int: return v == null ? 0 : Convert.ToInt32(v);
                case ValueKind.Bool: return v != null && Convert.ToBoolean(v);
                case ValueKind.LocalDate: return v == null ? (object)null : ToLocal((DateTime)v);
                default: return v == null ? "" : Convert.ToString(v);
            }
        }
    }

    /// <summary>Redemption's Fields indexer: a MAPI tag (int) or a DASL name (string) as the key.
    /// A missing property reads as null; writing null deletes the property.</summary>
    public sealed class Fields
    {
        private readonly MessageView _view;
        internal Fields(MessageView view) { _view = view; }

        public object this[object key]
        {
            get { return _view.GetField(key); }
            set { _view.SetField(key, value); }
        }
    }

    internal sealed class MessageView
    {
        public readonly StoreData Store;
        public MessageData Data;
        /// <summary>0 for a message; 2 (occurrence) or 3 (exception) for an instance of a series.</summary>
        public int OccurrenceState;
        private bool _new;
        private readonly Dictionary<int, PropValue> _pending = new Dictionary<int, PropValue>();
        private RecurrenceData _recur;
        private bool _recurTouched;
        private List<RecipientData> _recips;
        private List<AttachmentData> _atts;

        public MessageView(StoreData store, MessageData data)
        {
            Store = store;
            Data = data;
        }

        public static MessageView CreateNew(StoreData store, FolderData folder, bool hidden, string messageClass)
        {
            var m = new MessageData { Folder = folder, Hidden = hidden };
            m.Props[Tags.Id(Tags.PR_MESSAGE_CLASS)] = new PropValue(PT.Unicode, string.IsNullOrEmpty(messageClass) ? "IPM.Note" : messageClass);
            return new MessageView(store, m) { _new = true };
        }

        public bool IsNew { get { return _new; } }
        public string EntryId { get { return _new ? "" : Data.EntryId; } }
        public string MessageClass { get { return GetString(ObjProps.MessageClass); } }

        // ---------------------------------------------------------------- properties

        public List<RecipientData> Recipients { get { return _recips ?? Data.Recipients; } }
        public List<AttachmentData> Attachments { get { return _atts ?? Data.Attachments; } }

        public List<RecipientData> RecipientsForWrite()
        {
            if (_recips == null) lock (Store.Lock) _recips = Data.Recipients.Select(r => r.Clone()).ToList();
            return _recips;
        }

        public List<AttachmentData> AttachmentsForWrite()
        {
            if (_atts == null) lock (Store.Lock) _atts = Data.Attachments.Select(a => a.Clone()).ToList();
            return _atts;
        }

        public RecurrenceData Recurrence { get { return _recurTouched ? _recur : Data.Recurrence; } }

        public RecurrenceData RecurrenceForWrite()
        {
            if (!_recurTouched)
            {
                lock (Store.Lock) _recur = Data.Recurrence == null ? null : Data.Recurrence.Clone();
                _recurTouched = true;
            }
            return _recur;
        }

        public void SetRecurrence(RecurrenceData r)
        {
            _recur = r;
            _recurTouched = true;
        }

        public PropValue GetPv(int id)
        {
            PropValue pv;
            if (_pending.TryGetValue(id, out pv)) return pv;
            lock (Store.Lock) return Data.Get(id, Recipients, Attachments);
        }

        public object GetTag(int tag)
        {
            return PT.Read(GetPv(Tags.Id(tag)), Tags.Type(tag));
        }

        public void SetTag(int tag, object value)
        {
            // Any property write on an occurrence or exception view throws in this stub, so a
            // single instance of a series cannot be changed. In Outlook, an occurrence taken from
            // a series can be changed, and saving it turns it into an exception.
            if (OccurrenceState != 0) throw new NotSupportedException("stand-in: an occurrence of a series is read-only");
            int id = Tags.Id(tag);
            if (MessageData.IsComputed(id)) throw new COMException("computed property 0x" + tag.ToString("X8") + " cannot be set", unchecked((int)0x80040114));
            if (value == null || value == Type.Missing || value is DBNull)
            {
                _pending[id] = null;
                return;
            }
            int type = Tags.Type(tag);
            if (type == PT.Unspecified) type = PT.Infer(value);
            _pending[id] = new PropValue(type, PT.Coerce(value, type));
        }

        public object Get(PropRef p)
        {
            int tag = p.Resolve(Store, false);
            return tag == 0 ? null : GetTag(tag);
        }

        public void Set(PropRef p, object value) { SetTag(p.Resolve(Store, true), value); }

        public string GetString(PropRef p) { return Convert.ToString(Get(p), CultureInfo.InvariantCulture) ?? ""; }
        public void SetString(PropRef p, string value) { Set(p, value ?? ""); }
        public int GetInt(PropRef p) { var v = Get(p); return v == null ? 0 : Convert.ToInt32(v); }
        public void SetInt(PropRef p, int value) { Set(p, value); }
        public bool GetBool(PropRef p) { var v = Get(p); return v != null && Convert.ToBoolean(v); }
        public void SetBool(PropRef p, bool value) { Set(p, value); }

        public DateTime GetLocal(PropRef p)
        {
            var v = Get(p);
            return v == null ? ObjProps.NoDate : ObjProps.ToLocal((DateTime)v);
        }

        public void SetLocal(PropRef p, DateTime local) { Set(p, ObjProps.ToUtc(local)); }

        // ---------------------------------------------------------------- Fields / PropertyAccessor

        /// <summary>The full tag for an int tag or a DASL name; 0 when a named property has no id and
        /// create is false.</summary>
        public int ResolveKey(object key, bool create)
        {
            if (key is int || key is short || key is long || key is uint || key is ushort)
                return key is uint ? unchecked((int)(uint)key) : Convert.ToInt32(key);
            var s = key as string;
            if (s == null) throw Errors.Invalid("a property key must be a tag or a DASL name");
            s = s.Trim();
            // Only names under this mapi prefix and bare 0x tags resolve. A key in another DASL
            // namespace, such as urn:schemas:httpmail:subject, which Outlook's PropertyAccessor
            // accepts, falls through to the unknown-name error below.
            const string prefix = "http://schemas.microsoft.com/mapi/";
            if (s.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
            {
                var rest = s.Substring(prefix.Length);
                if (rest.StartsWith("proptag/", StringComparison.OrdinalIgnoreCase))
                    return StoreData.ParseInt(rest.Substring(8));
                bool isString = rest.StartsWith("string/", StringComparison.OrdinalIgnoreCase);
                bool isId = rest.StartsWith("id/", StringComparison.OrdinalIgnoreCase);
                if (isString || isId)
                {
                    rest = rest.Substring(isString ? 7 : 3);
                    int close = rest.StartsWith("{") ? rest.IndexOf('}') + 1 : rest.IndexOf('/');
                    if (close <= 0 || close >= rest.Length || rest[close] != '/') throw Errors.Invalid("bad DASL name " + s);
                    var g = Guids.Parse(rest.Substring(0, close));
                    var tail = rest.Substring(close + 1);
                    if (isString)
                    {
                        int id = Store.NamedId(g, tail, 0, create);
                        return id == 0 ? 0 : Tags.Make(id, PT.Unspecified);
                    }
                    var hex = tail.StartsWith("0x", StringComparison.OrdinalIgnoreCase) ? tail.Substring(2) : tail;
                    int v = unchecked((int)uint.Parse(hex, NumberStyles.HexNumber, CultureInfo.InvariantCulture));
                    int lid = hex.Length > 4 ? (v >> 16) & 0xFFFF : v;
                    int type = hex.Length > 4 ? v & 0xFFFF : PT.Unspecified;
                    int nid = Store.NamedId(g, null, lid, create);
                    return nid == 0 ? 0 : Tags.Make(nid, type);
                }
            }
            if (s.StartsWith("0x", StringComparison.OrdinalIgnoreCase)) return StoreData.ParseInt(s);
            throw Errors.Invalid("unknown property name " + s);
        }

        public object GetField(object key)
        {
            int tag = ResolveKey(key, false);
            return tag == 0 ? null : PT.External(GetTag(tag));
        }

        public void SetField(object key, object value)
        {
            SetTag(ResolveKey(key, value != null), value);
        }

        // ---------------------------------------------------------------- persistence

        public void Save()
        {
            // Saving an occurrence or exception throws in this stub. Outlook saves such an
            // instance as an exception of its series.
            if (OccurrenceState != 0) throw new NotSupportedException("stand-in: saving a single occurrence of a series is not supported");
            bool arrived;
            lock (Store.Lock)
            {
                if (Data.Removed) throw new COMException("The item has been moved or deleted.", Errors.MAPI_E_NOT_FOUND);
                foreach (var kv in _pending)
                {
                    if (kv.Value == null) Data.Props.Remove(kv.Key);
                    else Data.Props[kv.Key] = kv.Value;
                }
                _pending.Clear();
                if (_recips != null) { Data.Recipients = _recips; _recips = null; }
                if (_atts != null) { Data.Attachments = _atts; _atts = null; }
                if (_recurTouched) { Data.Recurrence = _recur; _recur = null; _recurTouched = false; }
                var now = StoreData.StampNow();
                Data.Props[Tags.Id(Tags.PR_LAST_MODIFICATION_TIME)] = new PropValue(PT.SysTime, now);
                arrived = _new;
                if (_new)
                {
                    Data.Props[Tags.Id(Tags.PR_CREATION_TIME)] = new PropValue(PT.SysTime, now);
                    Data.EntryId = Store.NewEntryId();
                    Data.Folder.List(Data.Hidden).Add(Data);
                    _new = false;
                }
                Store.Save();
            }
            if (arrived) Data.Folder.RaiseArrived(Data);
        }

        /// <summary>Removes the message from the store (Redemption's Delete).</summary>
        public void HardDelete()
        {
            // Deleting an occurrence or exception throws in this stub. In Outlook, deleting an
            // occurrence removes just that instance and keeps the rest of the series.
            if (OccurrenceState != 0) throw new NotSupportedException("stand-in: deleting a single occurrence of a series is not supported");
            _pending.Clear();
            if (_new) return;
            lock (Store.Lock)
            {
                if (Data.Removed) return;
                Data.Folder.List(Data.Hidden).Remove(Data);
                Data.Removed = true;
                Store.Save();
            }
        }

        /// <summary>Moves the saved message into another folder (it gets a new entry id there), dropping
        /// unsaved changes, and raises ItemAdd on that folder.</summary>
        public void MoveTo(FolderData target)
        {
            if (OccurrenceState != 0) throw new NotSupportedException("stand-in: moving a single occurrence of a series is not supported");
            _pending.Clear();
            _recips = null;
            _atts = null;
            _recur = null;
            _recurTouched = false;
            if (_new) return;
            lock (Store.Lock)
            {
                if (Data.Removed) throw new COMException("The item has been moved or deleted.", Errors.MAPI_E_NOT_FOUND);
                Data.Folder.List(Data.Hidden).Remove(Data);
                Data.Folder = target;
                Data.EntryId = Store.NewEntryId();
                target.List(Data.Hidden).Add(Data);
                Store.Save();
            }
            target.RaiseArrived(Data);
        }

        /// <summary>Applies unsaved changes (as Save) and then moves the message (used by Send).</summary>
        public void SaveAndMove(FolderData target)
        {
            Save();
            if (Data.Folder != target) MoveTo(target);
        }

        // ---------------------------------------------------------------- recurrence instances

        public TimeSpan StartTimeOfDay { get { return GetLocal(ObjProps.Start).TimeOfDay; } }

        public TimeSpan Length
        {
            get
            {
                var s = GetLocal(ObjProps.Start);
                var e = GetLocal(ObjProps.End);
                return e > s ? e - s : TimeSpan.Zero;
            }
        }

        /// <summary>A read-only view of one instance of this series.</summary>
        public MessageView Instance(DateTime start, DateTime end, ExceptionData ex)
        {
            MessageData copy;
            lock (Store.Lock) copy = Data.CloneDetached();
            foreach (var kv in _pending)
            {
                if (kv.Value == null) copy.Props.Remove(kv.Key);
                else copy.Props[kv.Key] = kv.Value.Clone();
            }
            copy.Recurrence = null;
            var v = new MessageView(Store, copy);
            v.Set(ObjProps.Start, ObjProps.ToUtc(start));
            v.Set(ObjProps.End, ObjProps.ToUtc(end));
            v.Set(ObjProps.Duration, (int)(end - start).TotalMinutes);
            if (ex != null)
            {
                if (ex.Subject != null) v.SetString(ObjProps.Subject, ex.Subject);
                if (ex.Location != null) v.SetString(ObjProps.Location, ex.Location);
                if (ex.Body != null) v.SetString(ObjProps.Body, ex.Body);
            }
            v.OccurrenceState = ex != null ? 3 : 2;
            return v;
        }

        /// <summary>The occurrence or exception of this series on the calendar day of 'date', or null.</summary>
        public MessageView FindInstance(DateTime date)
        {
            var r = Recurrence;
            if (r == null) return null;
            var day = date.Date;
            var exceptions = r.SortedExceptions();
            var moved = exceptions.FirstOrDefault(e => !e.Deleted && e.Start.Date == day);
            if (moved != null) return Instance(moved.Start, moved.End, moved);
            var length = Length;
            foreach (var start in r.Expand(StartTimeOfDay, day))
            {
                if (start.Date != day) continue;
                if (exceptions.Any(e => e.OriginalDate.Date == day)) continue;
                return Instance(start, start + length, null);
            }
            return null;
        }

        public int RecurrenceState
        {
            get
            {
                if (OccurrenceState != 0) return OccurrenceState;
                return Recurrence != null && GetBool(ObjProps.IsRecurring) ? 1 : 0;
            }
        }

        /// <summary>The pattern a new series gets: weekly on the start's weekday, no end.</summary>
        public RecurrenceData StartRecurrence()
        {
            var r = RecurrenceForWrite();
            if (r == null)
            {
                var start = GetLocal(ObjProps.Start);
                if (start == ObjProps.NoDate) start = DateTime.Today;
                r = new RecurrenceData { Type = 1, Interval = 1, DayOfWeekMask = 1 << (int)start.DayOfWeek, PatternStartDate = start.Date };
                SetRecurrence(r);
                SetBool(ObjProps.IsRecurring, true);
            }
            return r;
        }

        public void ClearRecurrence()
        {
            SetRecurrence(null);
            SetBool(ObjProps.IsRecurring, false);
        }
    }

    /// <summary>Restrict / Find / Sort over stored messages, with Outlook's (Jet) filter syntax:
    /// [Prop] or Prop, = &lt;&gt; &lt; &lt;= &gt; &gt;=, AND, OR, NOT, parentheses, 'text' or "text", numbers,
    /// True/False. Dates compare as local times.</summary>
    internal static class ItemQuery
    {
        public static List<MessageData> Sort(StoreData s, IEnumerable<MessageData> items, string prop, bool descending)
        {
            var list = items.ToList();
            if (string.IsNullOrEmpty(prop)) return list;
            var name = prop.Trim().Trim('[', ']');
            var keyed = list.Select((m, i) => new { m, i, k = ObjProps.Value(s, m, name) }).ToList();
            Comparison<object> cmp = CompareValues;
            keyed.Sort((a, b) =>
            {
                int c = cmp(a.k, b.k);
                if (descending) c = -c;
                return c != 0 ? c : a.i.CompareTo(b.i);
            });
            return keyed.Select(x => x.m).ToList();
        }

        private static int CompareValues(object a, object b)
        {
            if (a == null) return b == null ? 0 : -1;
            if (b == null) return 1;
            if (a is string) return string.Compare((string)a, (string)b, StringComparison.OrdinalIgnoreCase);
            return ((IComparable)a).CompareTo(b);
        }

        public static Func<MessageData, bool> Parse(StoreData s, string filter)
        {
            var p = new Parser(s, filter ?? "");
            var f = p.ParseOr();
            p.ExpectEnd();
            return f;
        }

        private sealed class Parser
        {
            private readonly StoreData _s;
            private readonly string _t;
            private int _i;

            public Parser(StoreData s, string text) { _s = s; _t = text; }

            private Exception Error(string what)
            {
                return new COMException("Cannot parse condition. Error at \"" + (_i < _t.Length ? _t.Substring(_i) : "") + "\": " + what, unchecked((int)0x80020009));
            }

            private void Skip() { while (_i < _t.Length && char.IsWhiteSpace(_t[_i])) _i++; }

            private bool Keyword(string k)
            {
                Skip();
                if (_i + k.Length > _t.Length || string.Compare(_t, _i, k, 0, k.Length, StringComparison.OrdinalIgnoreCase) != 0) return false;
                int end = _i + k.Length;
                if (end < _t.Length && (char.IsLetterOrDigit(_t[end]) || _t[end] == '_')) return false;
                _i = end;
                return true;
            }

            public void ExpectEnd()
            {
                Skip();
                if (_i < _t.Length) throw Error("unexpected text");
            }

            public Func<MessageData, bool> ParseOr()
            {
                var left = ParseAnd();
                while (Keyword("OR"))
                {
                    var l = left;
                    var r = ParseAnd();
                    left = m => l(m) || r(m);
                }
                return left;
            }

            private Func<MessageData, bool> ParseAnd()
            {
                var left = ParseNot();
                while (Keyword("AND"))
                {
                    var l = left;
                    var r = ParseNot();
                    left = m => l(m) && r(m);
                }
                return left;
            }

            private Func<MessageData, bool> ParseNot()
            {
                if (Keyword("NOT"))
                {
                    var inner = ParseNot();
                    return m => !inner(m);
                }
                Skip();
                if (_i < _t.Length && _t[_i] == '(')
                {
                    _i++;
                    var inner = ParseOr();
                    Skip();
                    if (_i >= _t.Length || _t[_i] != ')') throw Error("')' expected");
                    _i++;
                    return inner;
                }
                return ParseComparison();
            }

            private Func<MessageData, bool> ParseComparison()
            {
                Skip();
                string name;
                if (_i < _t.Length && _t[_i] == '[')
                {
                    int close = _t.IndexOf(']', _i);
                    if (close < 0) throw Error("']' expected");
                    name = _t.Substring(_i + 1, close - _i - 1);
                    _i = close + 1;
                }
                else
                {
                    int start = _i;
                    while (_i < _t.Length && (char.IsLetterOrDigit(_t[_i]) || _t[_i] == '_' || _t[_i] == '.')) _i++;
                    if (start == _i) throw Error("property name expected");
                    name = _t.Substring(start, _i - start);
                }
                PropRef unused;
                ValueKind kind;
                if (!ObjProps.TryGet(name, out unused, out kind)) throw Error("unknown property " + name);
                Skip();
                string op = null;
                foreach (var o in new[] { "<>", "<=", ">=", "=", "<", ">" })
                {
                    if (string.CompareOrdinal(_t, _i, o, 0, o.Length) == 0) { op = o; _i += o.Length; break; }
                }
                if (op == null) throw Error("operator expected");
                var literal = ParseLiteral();
                var value = Literal(literal, kind);
                var s = _s;
                return m =>
                {
                    var v = ObjProps.Value(s, m, name);
                    if (v == null) return false;
                    int c = CompareValues(v, value);
                    switch (op)
                    {
                        case "=": return c == 0;
                        case "<>": return c != 0;
                        case "<": return c < 0;
                        case "<=": return c <= 0;
                        case ">": return c > 0;
                        default: return c >= 0;
                    }
                };
            }

            private string ParseLiteral()
            {
                Skip();
                if (_i >= _t.Length) throw Error("value expected");
                char q = _t[_i];
                if (q == '\'' || q == '"')
                {
                    var sb = new System.Text.StringBuilder();
                    _i++;
                    while (true)
                    {
                        if (_i >= _t.Length) throw Error("unterminated string");
                        if (_t[_i] == q)
                        {
                            if (_i + 1 < _t.Length && _t[_i + 1] == q) { sb.Append(q); _i += 2; continue; }
                            _i++;
                            break;
                        }
                        sb.Append(_t[_i++]);
                    }
                    return sb.ToString();
                }
                int start = _i;
                while (_i < _t.Length && !char.IsWhiteSpace(_t[_i]) && _t[_i] != ')') _i++;
                return _t.Substring(start, _i - start);
            }

            private object Literal(string text, ValueKind kind)
            {
                switch (kind)
                {
                    case ValueKind.Int:
                        return Convert.ToInt32(text.Trim(), CultureInfo.InvariantCulture);
                    case ValueKind.Bool:
                        bool b;
                        if (bool.TryParse(text.Trim(), out b)) return b;
                        return Convert.ToInt32(text.Trim(), CultureInfo.InvariantCulture) != 0;
                    case ValueKind.LocalDate:
                        DateTime d;
                        if (DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, out d) ||
                            DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, out d))
                            return DateTime.SpecifyKind(d, DateTimeKind.Unspecified);
                        throw Error("date expected");
                    default:
                        return text;
                }
            }
        }
    }
}
