// Stands in for the MAPI message store (the mailbox behind Outlook and Redemption): folders, items,
// hidden (associated) items, MAPI properties by tag, the named-property map, recurrence, recipients,
// attachments and the COM add-in list, kept in one XML file (format: README.md, section
// "The mailbox file (stubs/Office)").
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;

namespace OfficeStandIn
{
    /// <summary>MAPI property types.</summary>
    internal static class PT
    {
        public const int Unspecified = 0, I2 = 2, Long = 3, R4 = 4, Double = 5, Error = 0xA, Boolean = 0xB,
                         I8 = 0x14, String8 = 0x1E, Unicode = 0x1F, SysTime = 0x40, Binary = 0x102;

        public static bool IsString(int t) { return t == String8 || t == Unicode; }
        public static bool IsInteger(int t) { return t == I2 || t == Long || t == I8; }

        public static int Infer(object value)
        {
            if (value is string) return Unicode;
            if (value is short) return I2;
            if (value is int) return Long;
            if (value is long) return I8;
            if (value is bool) return Boolean;
            if (value is DateTime) return SysTime;
            if (value is double || value is float || value is decimal) return Double;
            if (value is byte[] || value is object[]) return Binary;
            if (value is Enum) return Long;
            return Unicode;
        }

        /// <summary>Converts a value to the stored form of a type (string, short, int, long, double,
        /// bool, DateTime with Kind Unspecified holding the raw ticks, byte[]).</summary>
        public static object Coerce(object value, int type)
        {
            switch (type)
            {
                case String8:
                case Unicode:
                    return Convert.ToString(value, CultureInfo.InvariantCulture);
                case I2: return Convert.ToInt16(value, CultureInfo.InvariantCulture);
                case Long: return value is uint ? unchecked((int)(uint)value) : Convert.ToInt32(value, CultureInfo.InvariantCulture);
                case I8: return Convert.ToInt64(value, CultureInfo.InvariantCulture);
                case R4:
                case Double: return Convert.ToDouble(value, CultureInfo.InvariantCulture);
                case Boolean: return Convert.ToBoolean(value, CultureInfo.InvariantCulture);
                case SysTime: return DateTime.SpecifyKind(Convert.ToDateTime(value, CultureInfo.InvariantCulture), DateTimeKind.Unspecified);
                case Binary:
                    if (value is byte[]) return ((byte[])value).Clone();
                    if (value is object[]) return ((object[])value).Select(b => Convert.ToByte(b)).ToArray();
                    if (value is string) return Hex.ToBytes((string)value);
                    throw new InvalidCastException("binary property needs byte[]");
            }
            throw new COMException("unsupported property type 0x" + type.ToString("X4"), unchecked((int)0x80040102));
        }

        /// <summary>Value of a stored property read with the type of a tag: the same type, another string
        /// type or another integer type; any other type reads as missing.</summary>
        public static object Read(PropValue pv, int wantType)
        {
            if (pv == null) return null;
            if (wantType == Unspecified || wantType == pv.Type) return pv.Value;
            if (IsString(wantType) && IsString(pv.Type)) return pv.Value;
            if (IsInteger(wantType) && IsInteger(pv.Type))
            {
                try { return Coerce(pv.Value, wantType); } catch (OverflowException) { return null; }
            }
            return null;
        }

        /// <summary>Binary values leave the store as object[] of boxed bytes, as Redemption's
        /// Fields and MAPITable hand them out.</summary>
        public static object External(object v)
        {
            var bytes = v as byte[];
            if (bytes != null) return bytes.Select(b => (object)b).ToArray();
            return v;
        }
    }

    internal sealed class PropValue
    {
        public int Type;
        public object Value;
        public PropValue(int type, object value) { Type = PT.IsString(type) ? PT.Unicode : type; Value = value; }
        public PropValue Clone() { return new PropValue(Type, Value is byte[] ? ((byte[])Value).Clone() : Value); }
    }

    internal static class Hex
    {
        public static string FromBytes(byte[] b)
        {
            var sb = new StringBuilder(b.Length * 2);
            foreach (var x in b) sb.Append(x.ToString("X2"));
            return sb.ToString();
        }

        public static byte[] ToBytes(string s)
        {
            s = (s ?? "").Trim();
            if (s.StartsWith("0x", StringComparison.OrdinalIgnoreCase)) s = s.Substring(2);
            if (s.Length % 2 != 0) throw new FormatException("odd number of hex digits");
            var b = new byte[s.Length / 2];
            for (int i = 0; i < b.Length; i++) b[i] = Convert.ToByte(s.Substring(i * 2, 2), 16);
            return b;
        }
    }

    internal static class Tags
    {
        public const int PR_MESSAGE_CLASS = 0x001A001F, PR_SUBJECT = 0x0037001F, PR_SENSITIVITY = 0x00360003,
            PR_CLIENT_SUBMIT_TIME = 0x00390040, PR_SENDER_NAME = 0x0C1A001F, PR_SENDER_EMAIL_ADDRESS = 0x0C1F001F,
            PR_DISPLAY_BCC = 0x0E02001F, PR_DISPLAY_CC = 0x0E03001F, PR_DISPLAY_TO = 0x0E04001F,
            PR_MESSAGE_DELIVERY_TIME = 0x0E060040, PR_MESSAGE_FLAGS = 0x0E070003, PR_PARENT_ENTRYID = 0x0E090102,
            PR_HASATTACH = 0x0E1B000B, PR_ENTRYID = 0x0FFF0102, PR_BODY = 0x1000001F, PR_HTML = 0x1013001F,
            PR_INTERNET_MESSAGE_ID = 0x1035001F, PR_DISPLAY_NAME = 0x3001001F, PR_CREATION_TIME = 0x30070040,
            PR_LAST_MODIFICATION_TIME = 0x30080040, PR_SENDER_SMTP_ADDRESS = 0x5D01001F,
            PR_MSG_EDITOR_FORMAT = 0x59090003, PR_LONGTERM_ENTRYID_FROM_TABLE = 0x66700102;

        public static int Id(int tag) { return (tag >> 16) & 0xFFFF; }
        public static int Type(int tag) { return tag & 0xFFFF; }
        public static int Make(int id, int type) { return unchecked((int)(((uint)id << 16) | (uint)(type & 0xFFFF))); }

        public const int MSGFLAG_READ = 1, MSGFLAG_UNSENT = 8;
    }

    internal static class Guids
    {
        public static readonly Guid PS_PUBLIC_STRINGS = new Guid("00020329-0000-0000-C000-000000000046");
        public static readonly Guid PSETID_Address = new Guid("00062004-0000-0000-C000-000000000046");
        public static readonly Guid PSETID_Appointment = new Guid("00062002-0000-0000-C000-000000000046");
        public static readonly Guid PSETID_Common = new Guid("00062008-0000-0000-C000-000000000046");

        public static Guid Parse(string s) { return new Guid(s.Trim()); }
    }

    internal static class Errors
    {
        public const int MAPI_E_NOT_FOUND = unchecked((int)0x8004010F);
        public const int MAPI_E_INVALID_PARAMETER = unchecked((int)0x80070057);
        public const int MAPI_E_NO_ACCESS = unchecked((int)0x80070005);

        public static COMException NotFound(string what) { return new COMException(what, MAPI_E_NOT_FOUND); }
        public static COMException Invalid(string what) { return new COMException(what, MAPI_E_INVALID_PARAMETER); }
    }

    internal sealed class RecipientData
    {
        public int Type = 1; // MAPI_TO 1, MAPI_CC 2, MAPI_BCC 3
        public string Name = "";
        public string Address = "";
        public RecipientData Clone() { return (RecipientData)MemberwiseClone(); }
    }

    internal sealed class AttachmentData
    {
        public int Type = 1; // olByValue
        public string FileName = "";
        public byte[] Data = new byte[0];
        public AttachmentData Clone() { var a = (AttachmentData)MemberwiseClone(); a.Data = (byte[])Data.Clone(); return a; }
    }

    internal sealed class NamedProp
    {
        public Guid Guid;
        public string Name; // null for a numeric id
        public int Lid;
        public int Id;
    }

    internal sealed class AddInData
    {
        public string ProgId = "";
        public string Description = "";
        public bool Connect;
    }

    internal sealed class MessageData
    {
        public string EntryId = "";
        public FolderData Folder;
        public bool Hidden;
        public bool Removed;
        public Dictionary<int, PropValue> Props = new Dictionary<int, PropValue>();
        public List<RecipientData> Recipients = new List<RecipientData>();
        public List<AttachmentData> Attachments = new List<AttachmentData>();
        public RecurrenceData Recurrence;

        public MessageData CloneDetached()
        {
            var m = new MessageData { EntryId = EntryId, Folder = Folder, Hidden = Hidden };
            foreach (var kv in Props) m.Props[kv.Key] = kv.Value.Clone();
            m.Recipients = Recipients.Select(r => r.Clone()).ToList();
            m.Attachments = Attachments.Select(a => a.Clone()).ToList();
            m.Recurrence = Recurrence == null ? null : Recurrence.Clone();
            return m;
        }

        public string MessageClass
        {
            get
            {
                PropValue pv;
                return Props.TryGetValue(Tags.Id(Tags.PR_MESSAGE_CLASS), out pv) ? Convert.ToString(pv.Value) : "IPM.Note";
            }
        }

        /// <summary>A stored or store-computed property by id, given the recipient list that applies.</summary>
        public PropValue Get(int id, List<RecipientData> recipients, List<AttachmentData> attachments)
        {
            switch (id)
            {
                case 0x0FFF: // PR_ENTRYID
                // In this stub the long-term id is the entry id itself and is given for any
                // message. In an Exchange store it is a contents-table column that can differ from
                // a short-term PR_ENTRYID.
                case 0x6670: // PR_LONGTERM_ENTRYID_FROM_TABLE
                    return string.IsNullOrEmpty(EntryId) ? null : new PropValue(PT.Binary, Hex.ToBytes(EntryId));
                case 0x0E09: // PR_PARENT_ENTRYID
                    return Folder == null ? null : new PropValue(PT.Binary, Hex.ToBytes(Folder.EntryId));
                case 0x0E1B: // PR_HASATTACH
                    return new PropValue(PT.Boolean, attachments.Count > 0);
                case 0x0E04:
                case 0x0E03:
                case 0x0E02:
                    if (recipients.Count > 0)
                    {
                        int t = id == 0x0E04 ? 1 : id == 0x0E03 ? 2 : 3;
                        return new PropValue(PT.Unicode, string.Join("; ", recipients.Where(r => r.Type == t)
                            .Select(r => string.IsNullOrEmpty(r.Name) ? r.Address : r.Name).ToArray()));
                    }
                    break;
            }
            PropValue pv;
            return Props.TryGetValue(id, out pv) ? pv : null;
        }

        public static bool IsComputed(int id)
        {
            return id == 0x0FFF || id == 0x6670 || id == 0x0E09 || id == 0x0E1B;
        }
    }

    internal sealed class FolderData
    {
        public StoreData Store;
        public string Name = "";
        public int Kind; // OlDefaultFolders value, 0 for other folders
        public string EntryId = "";
        public List<MessageData> Items = new List<MessageData>();
        public List<MessageData> Hidden = new List<MessageData>();

        /// <summary>Raised (outside the store lock) when a normal item arrives in this folder.</summary>
        public event Action<MessageData> Arrived;

        public List<MessageData> List(bool hidden) { return hidden ? Hidden : Items; }

        public MessageData[] Snapshot(bool hidden)
        {
            lock (Store.Lock) return List(hidden).ToArray();
        }

        public void RaiseArrived(MessageData m)
        {
            var h = Arrived;
            if (h != null && !m.Hidden) h(m);
        }
    }

    internal sealed class StoreData
    {
        public readonly object Lock = new object();
        public string PathName;
        public string Uid = "";
        public string UserName = "Outlook User";
        public string UserAddress = "user@example.test";
        public List<FolderData> Folders = new List<FolderData>();
        public List<AddInData> AddIns = new List<AddInData>();
        private readonly List<NamedProp> _named = new List<NamedProp>();
        private readonly Dictionary<string, NamedProp> _namedByKey = new Dictionary<string, NamedProp>();
        private readonly Random _random = new Random();

        public static readonly string[][] DefaultFolders =
        {
            new[] { "Inbox", "6" }, new[] { "Contacts", "10" }, new[] { "Calendar", "9" },
            new[] { "Deleted Items", "3" }, new[] { "Drafts", "16" }, new[] { "Sent Items", "5" }, new[] { "Outbox", "4" }
        };

        public string StoreId { get { return "0000000038A1BB1005E5101AA1BB08002B2A56C20000" + Uid; } }

        public string NewEntryId()
        {
            var b = new byte[8];
            lock (_random) _random.NextBytes(b);
            return "00000000" + Uid + Hex.FromBytes(b);
        }

        public FolderData GetDefault(int kind)
        {
            return Folders.FirstOrDefault(f => f.Kind == kind);
        }

        public FolderData FolderById(string entryId)
        {
            return Folders.FirstOrDefault(f => string.Equals(f.EntryId, entryId, StringComparison.OrdinalIgnoreCase));
        }

        public MessageData FindMessage(string entryId)
        {
            if (string.IsNullOrEmpty(entryId)) return null;
            lock (Lock)
            {
                foreach (var f in Folders)
                {
                    foreach (var m in f.Items) if (string.Equals(m.EntryId, entryId, StringComparison.OrdinalIgnoreCase)) return m;
                    foreach (var m in f.Hidden) if (string.Equals(m.EntryId, entryId, StringComparison.OrdinalIgnoreCase)) return m;
                }
            }
            return null;
        }

        private static string Key(Guid g, string name, int lid)
        {
            return g.ToString("B").ToLowerInvariant() + (name != null ? "|s|" + name : "|n|" + lid.ToString(CultureInfo.InvariantCulture));
        }

        /// <summary>The store-wide id of a named property (0x8000 and up), created when absent and asked
        /// to; 0 when absent otherwise.</summary>
        public int NamedId(Guid g, string name, int lid, bool create)
        {
            lock (Lock)
            {
                NamedProp np;
                if (_namedByKey.TryGetValue(Key(g, name, lid), out np)) return np.Id;
                if (!create) return 0;
                if (_named.Count >= 0x7FFE) throw new COMException("named property map is full", unchecked((int)0x80040110));
                np = new NamedProp { Guid = g, Name = name, Lid = lid, Id = 0x8000 + _named.Count };
                _named.Add(np);
                _namedByKey[Key(g, name, lid)] = np;
                return np.Id;
            }
        }

        public NamedProp NamedById(int id)
        {
            lock (Lock) return id >= 0x8000 && id - 0x8000 < _named.Count ? _named[id - 0x8000] : null;
        }

        /// <summary>Time stamps that Save writes are whole seconds (UTC, raw).</summary>
        public static DateTime StampNow()
        {
            var n = DateTime.UtcNow;
            return new DateTime(n.Ticks - n.Ticks % TimeSpan.TicksPerSecond, DateTimeKind.Unspecified);
        }

        // ------------------------------------------------------------------ load

        public static StoreData Open(string path)
        {
            var s = new StoreData { PathName = Path.GetFullPath(path) };
            if (File.Exists(s.PathName))
            {
                s.Load();
            }
            else
            {
                s.Uid = Hex.FromBytes(Guid.NewGuid().ToByteArray());
                s.EnsureDefaultFolders();
                s.Save();
            }
            return s;
        }

        private void EnsureDefaultFolders()
        {
            foreach (var d in DefaultFolders)
            {
                int kind = int.Parse(d[1], CultureInfo.InvariantCulture);
                if (GetDefault(kind) != null) continue;
                var f = Folders.FirstOrDefault(x => x.Kind == 0 && string.Equals(x.Name, d[0], StringComparison.OrdinalIgnoreCase));
                if (f == null) Folders.Add(f = new FolderData { Store = this, Name = d[0] });
                f.Kind = kind;
            }
            foreach (var f in Folders) if (string.IsNullOrEmpty(f.EntryId)) f.EntryId = NewEntryId();
        }

        private void Load()
        {
            var doc = new XmlDocument { XmlResolver = null, PreserveWhitespace = true };
            doc.Load(PathName);
            var root = doc.DocumentElement;
            if (root == null || root.Name != "store") throw new FormatException(PathName + ": root element must be <store>");
            Uid = Attr(root, "uid");
            if (string.IsNullOrEmpty(Uid) || Uid.Length != 32) Uid = Hex.FromBytes(Guid.NewGuid().ToByteArray());
            UserName = Attr(root, "userName") ?? UserName;
            UserAddress = Attr(root, "userAddress") ?? UserAddress;
            var fileTime = DateTime.SpecifyKind(File.GetLastWriteTimeUtc(PathName), DateTimeKind.Unspecified);
            fileTime = new DateTime(fileTime.Ticks - fileTime.Ticks % TimeSpan.TicksPerSecond);

            foreach (XmlElement fe in root.SelectNodes("folder"))
            {
                var f = new FolderData { Store = this, Name = Attr(fe, "name") ?? "", EntryId = Attr(fe, "entryId") ?? "" };
                var d = DefaultFolders.FirstOrDefault(x => string.Equals(x[0], f.Name, StringComparison.OrdinalIgnoreCase));
                if (d != null && Folders.All(x => x.Kind != int.Parse(d[1]))) f.Kind = int.Parse(d[1], CultureInfo.InvariantCulture);
                Folders.Add(f);
                foreach (XmlElement ie in fe.SelectNodes("item"))
                {
                    var m = LoadItem(ie, f);
                    if (!m.Props.ContainsKey(Tags.Id(Tags.PR_LAST_MODIFICATION_TIME)))
                        m.Props[Tags.Id(Tags.PR_LAST_MODIFICATION_TIME)] = new PropValue(PT.SysTime, fileTime);
                    if (!m.Props.ContainsKey(Tags.Id(Tags.PR_CREATION_TIME)))
                        m.Props[Tags.Id(Tags.PR_CREATION_TIME)] = new PropValue(PT.SysTime, fileTime);
                    f.List(m.Hidden).Add(m);
                }
            }
            foreach (XmlElement ae in root.SelectNodes("comAddIns/comAddIn"))
            {
                AddIns.Add(new AddInData
                {
                    ProgId = Attr(ae, "progId") ?? "",
                    Description = Attr(ae, "description") ?? "",
                    Connect = ParseBool(Attr(ae, "connect") ?? "false")
                });
            }
            EnsureDefaultFolders();
        }

        private MessageData LoadItem(XmlElement ie, FolderData f)
        {
            var m = new MessageData
            {
                Folder = f,
                EntryId = Attr(ie, "entryId") ?? "",
                Hidden = ParseBool(Attr(ie, "hidden") ?? "false")
            };
            if (string.IsNullOrEmpty(m.EntryId)) m.EntryId = NewEntryId();
            var cls = Attr(ie, "messageClass");
            if (cls != null) m.Props[Tags.Id(Tags.PR_MESSAGE_CLASS)] = new PropValue(PT.Unicode, cls);

            foreach (XmlNode n in ie.ChildNodes)
            {
                var e = n as XmlElement;
                if (e == null) continue;
                switch (e.Name)
                {
                    case "prop":
                        LoadProp(e, m);
                        break;
                    case "recipient":
                        m.Recipients.Add(new RecipientData
                        {
                            Type = ParseInt(Attr(e, "type") ?? "1"),
                            Name = Attr(e, "name") ?? "",
                            Address = Attr(e, "address") ?? ""
                        });
                        break;
                    case "attachment":
                        m.Attachments.Add(new AttachmentData
                        {
                            Type = ParseInt(Attr(e, "type") ?? "1"),
                            FileName = Attr(e, "fileName") ?? "",
                            Data = Convert.FromBase64String(e.InnerText.Trim())
                        });
                        break;
                    case "recurrence":
                        m.Recurrence = RecurrenceData.FromXml(e);
                        break;
                    default:
                        throw new FormatException(PathName + ": unknown element <" + e.Name + "> in an item");
                }
            }
            if (m.Recurrence != null)
            {
                int id = NamedId(Guids.PSETID_Appointment, null, 0x8223, true);
                if (!m.Props.ContainsKey(id)) m.Props[id] = new PropValue(PT.Boolean, true);
            }
            return m;
        }

        private void LoadProp(XmlElement e, MessageData m)
        {
            int id, type;
            var tag = Attr(e, "tag");
            if (tag != null)
            {
                int t = ParseInt(tag);
                id = Tags.Id(t);
                type = Tags.Type(t);
            }
            else
            {
                var guid = Guids.Parse(Attr(e, "guid") ?? throw new FormatException(PathName + ": <prop> needs tag or guid"));
                var name = Attr(e, "name");
                var lid = Attr(e, "lid");
                id = name != null ? NamedId(guid, name, 0, true) : NamedId(guid, null, ParseInt(lid ?? "0"), true);
                type = ParseInt(Attr(e, "type") ?? "0x001F");
            }
            m.Props[id] = new PropValue(type, ParseValue(e.InnerText, type));
        }

        private static string Attr(XmlElement e, string name)
        {
            return e.HasAttribute(name) ? e.GetAttribute(name) : null;
        }

        public static int ParseInt(string s)
        {
            s = s.Trim();
            if (s.StartsWith("0x", StringComparison.OrdinalIgnoreCase))
                return unchecked((int)uint.Parse(s.Substring(2), NumberStyles.HexNumber, CultureInfo.InvariantCulture));
            return int.Parse(s, CultureInfo.InvariantCulture);
        }

        private static bool ParseBool(string s)
        {
            s = s.Trim();
            return s == "1" || string.Equals(s, "true", StringComparison.OrdinalIgnoreCase);
        }

        private static object ParseValue(string text, int type)
        {
            switch (type)
            {
                case PT.String8:
                case PT.Unicode: return text;
                case PT.Boolean: return ParseBool(text);
                case PT.SysTime: return ParseUtc(text);
                case PT.Binary: return Hex.ToBytes(text);
                case PT.I2: return (short)ParseInt(text);
                case PT.Long: return ParseInt(text);
                case PT.I8: return long.Parse(text.Trim(), CultureInfo.InvariantCulture);
                case PT.R4:
                case PT.Double: return double.Parse(text.Trim(), CultureInfo.InvariantCulture);
            }
            throw new FormatException("unsupported property type 0x" + type.ToString("X4"));
        }

        /// <summary>A local date-time: "yyyy-MM-ddTHH:mm[:ss]" or relative "today", "today+N", "today-N",
        /// each optionally followed by "THH:mm[:ss]".</summary>
        public static DateTime ParseLocal(string text)
        {
            text = text.Trim();
            if (text.StartsWith("today", StringComparison.OrdinalIgnoreCase))
            {
                var rest = text.Substring(5);
                var time = TimeSpan.Zero;
                int t = rest.IndexOfAny(new[] { 'T', 't', ' ' });
                if (t >= 0)
                {
                    time = TimeSpan.Parse(rest.Substring(t + 1), CultureInfo.InvariantCulture);
                    rest = rest.Substring(0, t);
                }
                int days = rest.Length == 0 ? 0 : int.Parse(rest, CultureInfo.InvariantCulture);
                return DateTime.Today.AddDays(days).Add(time);
            }
            return DateTime.SpecifyKind(DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.None), DateTimeKind.Unspecified);
        }

        /// <summary>A raw UTC value: absolute times are UTC ("Z" optional); relative ones ("today+1T10:00")
        /// are local and converted.</summary>
        private static DateTime ParseUtc(string text)
        {
            text = text.Trim();
            if (text.StartsWith("today", StringComparison.OrdinalIgnoreCase))
                return DateTime.SpecifyKind(DateTime.SpecifyKind(ParseLocal(text), DateTimeKind.Local).ToUniversalTime(), DateTimeKind.Unspecified);
            var d = DateTime.Parse(text, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal);
            return DateTime.SpecifyKind(d, DateTimeKind.Unspecified);
        }

        // ------------------------------------------------------------------ save

        public static string FormatDate(DateTime d, bool utc)
        {
            var s = d.ToString(d.Ticks % TimeSpan.TicksPerSecond == 0 ? "yyyy-MM-ddTHH:mm:ss" : "yyyy-MM-ddTHH:mm:ss.fffffff", CultureInfo.InvariantCulture);
            return utc ? s + "Z" : s;
        }

        private static string FormatValue(PropValue pv)
        {
            switch (pv.Type)
            {
                case PT.Boolean: return (bool)pv.Value ? "true" : "false";
                case PT.SysTime: return FormatDate((DateTime)pv.Value, true);
                case PT.Binary: return Hex.FromBytes((byte[])pv.Value);
                case PT.Double:
                case PT.R4: return Convert.ToDouble(pv.Value).ToString("R", CultureInfo.InvariantCulture);
                default: return Convert.ToString(pv.Value, CultureInfo.InvariantCulture);
            }
        }

        /// <summary>Writes the whole store to its file.</summary>
        public void Save()
        {
            lock (Lock)
            {
                var settings = new XmlWriterSettings { Indent = true, Encoding = new UTF8Encoding(false), NewLineHandling = NewLineHandling.Entitize };
                var tmp = PathName + ".tmp";
                using (var w = XmlWriter.Create(tmp, settings))
                {
                    w.WriteStartElement("store");
                    w.WriteAttributeString("uid", Uid);
                    w.WriteAttributeString("userName", UserName);
                    w.WriteAttributeString("userAddress", UserAddress);
                    foreach (var f in Folders)
                    {
                        w.WriteStartElement("folder");
                        w.WriteAttributeString("name", f.Name);
                        w.WriteAttributeString("entryId", f.EntryId);
                        foreach (var m in f.Items) WriteItem(w, m);
                        foreach (var m in f.Hidden) WriteItem(w, m);
                        w.WriteEndElement();
                    }
                    w.WriteStartElement("comAddIns");
                    foreach (var a in AddIns)
                    {
                        w.WriteStartElement("comAddIn");
                        w.WriteAttributeString("progId", a.ProgId);
                        w.WriteAttributeString("description", a.Description);
                        w.WriteAttributeString("connect", a.Connect ? "true" : "false");
                        w.WriteEndElement();
                    }
                    w.WriteEndElement();
                    w.WriteEndElement();
                }
                if (File.Exists(PathName)) File.Delete(PathName);
                File.Move(tmp, PathName);
            }
        }

        private void WriteItem(XmlWriter w, MessageData m)
        {
            w.WriteStartElement("item");
            w.WriteAttributeString("entryId", m.EntryId);
            w.WriteAttributeString("messageClass", m.MessageClass);
            if (m.Hidden) w.WriteAttributeString("hidden", "true");
            foreach (var kv in m.Props.OrderBy(k => k.Key))
            {
                if (kv.Key == Tags.Id(Tags.PR_MESSAGE_CLASS)) continue;
                w.WriteStartElement("prop");
                var np = NamedById(kv.Key);
                if (np == null)
                {
                    w.WriteAttributeString("tag", "0x" + Tags.Make(kv.Key, kv.Value.Type).ToString("X8"));
                }
                else
                {
                    w.WriteAttributeString("guid", np.Guid.ToString("B").ToUpperInvariant());
                    if (np.Name != null) w.WriteAttributeString("name", np.Name);
                    else w.WriteAttributeString("lid", "0x" + np.Lid.ToString("X4"));
                    w.WriteAttributeString("type", "0x" + kv.Value.Type.ToString("X4"));
                }
                w.WriteString(FormatValue(kv.Value));
                w.WriteEndElement();
            }
            foreach (var r in m.Recipients)
            {
                w.WriteStartElement("recipient");
                w.WriteAttributeString("type", r.Type.ToString(CultureInfo.InvariantCulture));
                w.WriteAttributeString("name", r.Name);
                w.WriteAttributeString("address", r.Address);
                w.WriteEndElement();
            }
            foreach (var a in m.Attachments)
            {
                w.WriteStartElement("attachment");
                w.WriteAttributeString("fileName", a.FileName);
                w.WriteAttributeString("type", a.Type.ToString(CultureInfo.InvariantCulture));
                w.WriteString(Convert.ToBase64String(a.Data));
                w.WriteEndElement();
            }
            if (m.Recurrence != null) m.Recurrence.WriteXml(w);
            w.WriteEndElement();
        }
    }
}
