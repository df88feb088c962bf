// Stands in for Redemption's "safe" objects and MAPI tables (Redemption.MAPIFolder, SafeItems,
// MessageItem, SafeMailItem, SafeRecipients, SafeRecipient, AddressEntry, Attachments, Attachment,
// MAPITable, TableFilter, RestrictionProperty, RestrictionKind, PropsRelop) and RedemptionLoader,
// over the same store as the Outlook stand-in.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using OfficeStandIn;

namespace Redemption
{
    public enum RestrictionKind
    {
        RES_PROPERTY = 4
    }

    public enum PropsRelop
    {
        RELOP_EQ = 4
    }

    /// <summary>Creates Redemption objects (the loader that normally finds the Redemption DLL).</summary>
    public static class RedemptionLoader
    {
        /// <summary>A new session; set MAPIOBJECT to Outlook's Namespace.MAPIOBJECT to use it.</summary>
        public static RDOSession new_RDOSession() { return new RDOSession(); }
        public static MAPIFolder new_MAPIFolder() { return new MAPIFolder(); }
        public static SafeMailItem new_SafeMailItem() { return new SafeMailItem(); }
    }

    /// <summary>Redemption's safe folder: set Item to an Outlook MAPIFolder or an RDOFolder.</summary>
    public class MAPIFolder
    {
        private object _item;
        private FolderData _folder;
        internal MAPIFolder() { }

        public object Item
        {
            get { return _item; }
            set
            {
                var of = value as Microsoft.Office.Interop.Outlook.MAPIFolder;
                var rf = value as RDOFolder;
                if (of != null) _folder = of.Folder;
                else if (rf != null) _folder = rf.Folder;
                else throw Errors.Invalid("Item must be an Outlook MAPIFolder or an RDOFolder");
                _item = value;
            }
        }

        private FolderData Folder
        {
            get
            {
                if (_folder == null) throw new COMException("Item is not set.", unchecked((int)0x80004005));
                return _folder;
            }
        }

        public SafeItems HiddenItems { get { return new SafeItems(Folder, true); } }
    }

    public class SafeItems
    {
        private readonly FolderData _folder;
        private readonly bool _hidden;

        internal SafeItems(FolderData folder, bool hidden)
        {
            _folder = folder;
            _hidden = hidden;
        }

        /// <summary>By subject (the first match) or by 1-based index; null when there is none.</summary>
        public MessageItem Item(object Index)
        {
            var all = _folder.Snapshot(_hidden);
            MessageData m;
            var s = Index as string;
            if (s != null)
            {
                m = all.FirstOrDefault(x => string.Equals(ObjProps.Value(_folder.Store, x, "Subject") as string, s, StringComparison.OrdinalIgnoreCase));
            }
            else
            {
                int i = Convert.ToInt32(Index);
                m = i >= 1 && i <= all.Length ? all[i - 1] : null;
            }
            return m == null ? null : new MessageItem(new MessageView(_folder.Store, m));
        }

        /// <summary>A new unsaved message of that class (entry id empty until Save).</summary>
        public MessageItem Add([Optional] object Type)
        {
            return new MessageItem(MessageView.CreateNew(_folder.Store, _folder, _hidden, Type as string ?? "IPM.Note"));
        }

        public MAPITable MAPITable { get { return new MAPITable(_folder.Store, () => _folder.Snapshot(_hidden).ToList()); } }
    }

    public class MessageItem : IMessageObject
    {
        private readonly MessageView _v;
        private readonly Fields _fields;

        internal MessageItem(MessageView v)
        {
            _v = v;
            _fields = new Fields(v);
        }

        MessageView IMessageObject.View { get { return _v; } }

        public Fields Fields { get { return _fields; } }
        public string EntryID { get { return _v.EntryId; } }
        public string Subject { get { return _v.GetString(ObjProps.Subject); } set { _v.SetString(ObjProps.Subject, value); } }
        public int GetIDsFromNames(string GUID, object ID) { return Rdo.IdsFromNames(_v.Store, GUID, ID); }
        public void Save() { _v.Save(); }
    }

    /// <summary>Redemption's safe mail item: set Item to an Outlook MailItem; it reads the same
    /// opened message.</summary>
    public class SafeMailItem
    {
        private object _item;
        private MessageView _view;
        private Fields _fields;
        internal SafeMailItem() { }

        public object Item
        {
            get { return _item; }
            set
            {
                var o = value as IMessageObject;
                if (o == null) throw Errors.Invalid("Item must be an Outlook item");
                _view = o.View;
                _fields = new Fields(_view);
                _item = value;
            }
        }

        private MessageView V
        {
            get
            {
                if (_view == null) throw new COMException("Item is not set.", unchecked((int)0x80004005));
                return _view;
            }
        }

        public Fields Fields { get { var v = V; return _fields; } }
        public string Body { get { return V.GetString(ObjProps.Body); } }
        public string HTMLBody { get { return V.GetString(ObjProps.HTMLBody); } }
        public string To { get { return Convert.ToString(V.GetTag(Tags.PR_DISPLAY_TO)) ?? ""; } }
        public string CC { get { return Convert.ToString(V.GetTag(Tags.PR_DISPLAY_CC)) ?? ""; } }

        /// <summary>The sender from the message's sender properties, or null when it has none.</summary>
        public AddressEntry Sender
        {
            get
            {
                var smtp = V.GetTag(Tags.PR_SENDER_SMTP_ADDRESS) as string ?? V.GetTag(Tags.PR_SENDER_EMAIL_ADDRESS) as string;
                return smtp == null ? null : new AddressEntry(smtp);
            }
        }

        public SafeRecipients Recipients { get { return new SafeRecipients(V); } }
        public Attachments Attachments { get { return new Attachments(V); } }
    }

    public class SafeRecipients
    {
        private readonly MessageView _v;
        internal SafeRecipients(MessageView v) { _v = v; }
        public int Count { get { return _v.Recipients.Count; } }

        /// <summary>1-based.</summary>
        public SafeRecipient Item(object Index)
        {
            var l = _v.Recipients;
            int i = Convert.ToInt32(Index);
            if (i < 1 || i > l.Count) throw new IndexOutOfRangeException("Array index out of bounds.");
            return new SafeRecipient(l[i - 1]);
        }
    }

    public class SafeRecipient
    {
        private readonly RecipientData _r;
        internal SafeRecipient(RecipientData r) { _r = r; }
        public AddressEntry AddressEntry { get { return new AddressEntry(_r.Address); } }
    }

    public class AddressEntry
    {
        private readonly string _smtp;
        internal AddressEntry(string smtp) { _smtp = smtp; }
        public string SMTPAddress { get { return _smtp; } }
    }

    public class Attachments
    {
        private readonly MessageView _v;
        internal Attachments(MessageView v) { _v = v; }

        public int Count { get { return _v.Attachments.Count; } }

        /// <summary>1-based.</summary>
        public Attachment Item(object Index)
        {
            var l = _v.Attachments;
            int i = Convert.ToInt32(Index);
            if (i < 1 || i > l.Count) throw new IndexOutOfRangeException("Array index out of bounds.");
            return new Attachment(l[i - 1]);
        }
    }

    public class Attachment
    {
        private readonly AttachmentData _a;
        internal Attachment(AttachmentData a) { _a = a; }

        /// <summary>1 = by value (olByValue).</summary>
        public int Type { get { return _a.Type; } }
        public string FileName { get { return _a.FileName; } }
        public int Size { get { return _a.Data.Length; } }

        /// <summary>The content as byte[].</summary>
        public object AsArray { get { return _a.Data.Clone(); } }
    }

    /// <summary>A table over a snapshot of a folder's items: Columns (tags), rows in pages from the
    /// cursor, Sort, and Filter (FindFirst/FindNext, which move the cursor that GetRow reads).
    /// Cells hold the value of the column's type, object[] of bytes for binary, null when missing.</summary>
    public class MAPITable
    {
        private readonly StoreData _store;
        private readonly Func<List<MessageData>> _source;
        private List<MessageData> _rows;
        private object _columns;
        private int[] _tags = { Tags.PR_ENTRYID, Tags.PR_SUBJECT, Tags.PR_MESSAGE_CLASS };
        private TableFilter _filter;
        internal int Cursor;

        internal MAPITable(StoreData store, Func<List<MessageData>> source)
        {
            _store = store;
            _source = source;
        }

        internal List<MessageData> Rows { get { return _rows ?? (_rows = _source()); } }

        /// <summary>int[] or object[] of int tags; rows come back in this order.</summary>
        public object Columns
        {
            get { return _columns; }
            set
            {
                var e = value as IEnumerable;
                _tags = e != null ? e.Cast<object>().Select(t => t is uint ? unchecked((int)(uint)t) : Convert.ToInt32(t)).ToArray()
                                  : new[] { Convert.ToInt32(value) };
                _columns = value;
            }
        }

        public int RowCount { get { return Rows.Count; } }

        /// <summary>Up to Count rows from the cursor (which moves past them), as an array of row arrays;
        /// null when no row is left.</summary>
        public object GetRows(int Count)
        {
            var rows = Rows;
            if (Cursor < 0) Cursor = 0;
            if (Cursor >= rows.Count || Count <= 0) return null;
            var page = rows.Skip(Cursor).Take(Count).Select(m => (object)Row(m)).ToArray();
            Cursor += page.Length;
            return page;
        }

        /// <summary>The row at the cursor (the one FindFirst/FindNext found), or null.</summary>
        public object GetRow()
        {
            var rows = Rows;
            return Cursor >= 0 && Cursor < rows.Count ? Row(rows[Cursor]) : null;
        }

        public void Sort(object Columns, [Optional] object Descending)
        {
            var e = Columns as IEnumerable;
            // Only the first tag of an array is sorted on in this stub; Redemption's
            // MAPITable.Sort sorts on every column given.
            int tag = e != null && !(Columns is string) ? Convert.ToInt32(e.Cast<object>().First()) : Convert.ToInt32(Columns);
            bool desc = Descending is bool && (bool)Descending;
            var keyed = Rows.Select((m, i) => new { m, i, k = Raw(m, tag) }).ToList();
            keyed.Sort((a, b) =>
            {
                int c = CompareCells(a.k, b.k);
                if (desc) c = -c;
                return c != 0 ? c : a.i.CompareTo(b.i);
            });
            _rows = keyed.Select(x => x.m).ToList();
            Cursor = 0;
        }

        public TableFilter Filter { get { return _filter ?? (_filter = new TableFilter(this)); } }

        private object[] Row(MessageData m)
        {
            return _tags.Select(t => PT.External(Raw(m, t))).ToArray();
        }

        internal object Raw(MessageData m, int tag)
        {
            lock (_store.Lock) return PT.Read(m.Get(Tags.Id(tag), m.Recipients, m.Attachments), Tags.Type(tag));
        }

        internal static int CompareCells(object a, object b)
        {
            if (a == null) return b == null ? 0 : -1;
            if (b == null) return 1;
            if (a is string || b is string) return string.Compare(Convert.ToString(a), Convert.ToString(b), StringComparison.OrdinalIgnoreCase);
            var ab = a as byte[];
            var bb = b as byte[];
            if (ab != null || bb != null)
            {
                ab = ab ?? PT.Coerce(a, PT.Binary) as byte[];
                bb = bb ?? PT.Coerce(b, PT.Binary) as byte[];
                for (int i = 0; i < Math.Min(ab.Length, bb.Length); i++) if (ab[i] != bb[i]) return ab[i].CompareTo(bb[i]);
                return ab.Length.CompareTo(bb.Length);
            }
            if (a is DateTime || b is DateTime) return Convert.ToDateTime(a).CompareTo(Convert.ToDateTime(b));
            if (a is bool || b is bool) return Convert.ToBoolean(a).CompareTo(Convert.ToBoolean(b));
            return Convert.ToDouble(a).CompareTo(Convert.ToDouble(b));
        }
    }

    /// <summary>The search criteria of a MAPITable (a property restriction).</summary>
    public class TableFilter
    {
        private readonly MAPITable _table;
        private RestrictionProperty _restriction;
        internal TableFilter(MAPITable table) { _table = table; }

        /// <summary>Only RES_PROPERTY is supported; returns the RestrictionProperty to fill in.</summary>
        public object SetKind(RestrictionKind Kind)
        {
            if (Kind != RestrictionKind.RES_PROPERTY) throw new NotSupportedException("stand-in: only RES_PROPERTY restrictions are supported");
            return _restriction = new RestrictionProperty();
        }

        public bool FindFirst(bool Forward) { return Search(Forward ? 0 : _table.RowCount - 1, Forward); }

        public bool FindNext(bool Forward) { return Search(_table.Cursor + (Forward ? 1 : -1), Forward); }

        private bool Search(int from, bool forward)
        {
            var rows = _table.Rows;
            for (int i = from; i >= 0 && i < rows.Count; i += forward ? 1 : -1)
            {
                if (!Matches(rows[i])) continue;
                _table.Cursor = i;
                return true;
            }
            _table.Cursor = forward ? rows.Count : -1;
            return false;
        }

        private bool Matches(MessageData m)
        {
            if (_restriction == null) return true;
            var cell = _table.Raw(m, _restriction.ulPropTag);
            var value = _restriction.lpProp;
            if (cell == null || value == null) return false;
            int c = MAPITable.CompareCells(cell, value);
            switch (_restriction.relop)
            {
                case PropsRelop.RELOP_EQ: return c == 0;
            }
            throw new NotSupportedException("stand-in: relop " + _restriction.relop + " is not supported");
        }
    }

    /// <summary>A RES_PROPERTY restriction: the property ulPropTag compared with lpProp by relop.</summary>
    public class RestrictionProperty
    {
        internal RestrictionProperty() { }
        public int ulPropTag { get; set; }
        public PropsRelop relop { get; set; }
        public object lpProp { get; set; }
    }
}
