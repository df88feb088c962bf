// Stands in for the CRM's SOAP service "CrmSyncService" (SOAP 1.1, document/literal wrapped,
// namespace http://tempuri.org/CRMtool/CrmSyncService) that the add-in reaches through its proxy
// com.ralvonex.outlook.CrmSyncService. It listens on 127.0.0.1 only and keeps accounts, contacts,
// events, logged messages and their attachments as plain files in a data folder.
//
//   mono CrmServer.exe <port> <dataDir> [accountsFile]
//
// accountsFile (default <dataDir>/accounts.txt): one "user:password" per line; blank lines and
// lines starting with '#' are ignored. It is read at every Login.
// Data folder: contacts/<ContactID>.xml, events/<CallBackID>.xml (XmlSerializer form of the proxy's
// Contact / CallBackEvent; a record's LastUpdated is its file's last write time, so a file edited by
// hand counts as a server change), contacts|events/lastid.txt (last id handed out),
// messages/<Id>/message.xml and messages/<Id>/attachments/<file>.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Xml.Serialization;
using CrmSynchAddIn.com.ralvonex.outlook;

namespace CrmServer
{
    internal static class Program
    {
        private const string Ns = "http://tempuri.org/CRMtool/CrmSyncService";
        private const string SoapNs = "http://schemas.xmlsoap.org/soap/envelope/";
        private const string SessionCookie = "CrmSession";

        private static string _dataDir;
        private static string _accountsFile;
        // session id (cookie value) -> user name; requests are handled one at a time
        private static readonly Dictionary<string, string> Sessions = new Dictionary<string, string>();
        private static readonly Dictionary<string, XmlSerializer> Serializers = new Dictionary<string, XmlSerializer>();

        private class Fault : Exception
        {
            public readonly string Code;
            public Fault(string code, string message) : base(message) { Code = code; }
        }

        private static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: mono CrmServer.exe <port> <dataDir> [accountsFile]");
                return 2;
            }
            _dataDir = Path.GetFullPath(args[1]);
            _accountsFile = Path.GetFullPath(args.Length > 2 ? args[2] : Path.Combine(_dataDir, "accounts.txt"));
            foreach (var sub in new[] { "contacts", "events", "messages" })
                Directory.CreateDirectory(Path.Combine(_dataDir, sub));
            if (!File.Exists(_accountsFile))
                Console.WriteLine("warning: no accounts file {0}; every Login fails", _accountsFile);

            var listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + int.Parse(args[0]) + "/");
            listener.Start();
            Console.WriteLine("CrmServer listening on http://127.0.0.1:{0}/ (data {1}, accounts {2})", args[0], _dataDir, _accountsFile);
            while (true)
            {
                var ctx = listener.GetContext();
                try { Handle(ctx); }
                catch (Exception ex) { Console.WriteLine("error: {0}", ex); }
                finally { ctx.Response.Close(); }
            }
        }

        private static void Handle(HttpListenerContext ctx)
        {
            if (ctx.Request.HttpMethod != "POST")
            {
                var text = Encoding.UTF8.GetBytes("CrmServer: stand-in for the CRM's CrmSyncService (SOAP 1.1). POST SOAP requests here.\n");
                ctx.Response.ContentType = "text/plain; charset=utf-8";
                ctx.Response.OutputStream.Write(text, 0, text.Length);
                return;
            }
            var cookie = ctx.Request.Cookies[SessionCookie];
            string session = cookie != null ? cookie.Value : null;
            string user = null;
            if (session != null) Sessions.TryGetValue(session, out user);
            string opName = "?";
            try
            {
                var doc = new XmlDocument { XmlResolver = null };
                doc.Load(ctx.Request.InputStream);
                var body = doc.DocumentElement == null ? null : doc.DocumentElement["Body", SoapNs];
                var op = body == null ? null : body.ChildNodes.OfType<XmlElement>().FirstOrDefault();
                if (op == null || op.NamespaceURI != Ns)
                    throw new Fault("Client", "No operation of " + Ns + " in the SOAP body");
                opName = op.LocalName;
                if (user == null && opName != "Login" && opName != "IsAuthenticated" && opName != "Logout")
                    throw new Fault("Client", "Not logged in");

                object result;
                switch (opName)
                {
                    case "Login":
                        if (session != null) Sessions.Remove(session);
                        user = Arg<string>(op, "UserName");
                        bool ok = CheckAccount(user, Arg<string>(op, "Password"));
                        if (ok)
                        {
                            session = Guid.NewGuid().ToString("N");
                            Sessions[session] = user;
                            ctx.Response.Headers.Add("Set-Cookie", SessionCookie + "=" + session + "; path=/");
                        }
                        Console.WriteLine("{0:HH:mm:ss} Login {1} (client {2}): {3}", DateTime.Now, user, Arg<string>(op, "ClientVersion"), ok);
                        result = ok;
                        break;
                    case "IsAuthenticated":
                        result = user != null;
                        break;
                    case "Logout":
                        if (session != null) Sessions.Remove(session);
                        result = null;
                        break;
                    case "ListContacts":
                        result = ListContacts(Arg<DateTime>(op, "LastUpdated"), Arg<DateTime>(op, "CurrentDate"), Arg<string>(op, "CurrentList"));
                        break;
                    case "SubmitUpdate":
                        result = SubmitUpdate(Arg<Contact>(op, "thisContact"));
                        break;
                    case "ListEvents":
                        result = ListEvents(Arg<DateTime>(op, "LastUpdated"), Arg<DateTime>(op, "CurrentDate"));
                        break;
                    case "SubmitEvent":
                        result = SubmitEvent(Arg<CallBackEvent>(op, "thisEvent"));
                        break;
                    case "LogMessage":
                        result = LogMessage(Arg<Message>(op, "message"));
                        break;
                    case "SaveAttachment":
                        result = SaveAttachment(Arg<string>(op, "fileName"), Arg<string>(op, "recordId"), Arg<byte[]>(op, "bytesSoFar"), Arg<int>(op, "offset"));
                        break;
                    default:
                        throw new Fault("Client", "Unknown operation " + opName);
                }
                if (opName != "Login") Console.WriteLine("{0:HH:mm:ss} {1} {2}: {3}", DateTime.Now, opName, user, Describe(result));
                WriteEnvelope(ctx.Response, 200, w =>
                {
                    w.WriteStartElement(opName + "Response", Ns);
                    if (result != null) Serializer(result.GetType(), opName + "Result").Serialize(w, result, PlainNamespaces());
                    w.WriteEndElement();
                });
            }
            catch (Exception ex)
            {
                var fault = ex as Fault ?? new Fault("Server", ex.Message);
                Console.WriteLine("{0:HH:mm:ss} {1} {2}: fault soap:{3} {4}", DateTime.Now, opName, user, fault.Code, fault.Message);
                WriteEnvelope(ctx.Response, 500, w =>
                {
                    w.WriteStartElement("soap", "Fault", SoapNs);
                    w.WriteElementString("faultcode", "soap:" + fault.Code);
                    w.WriteElementString("faultstring", fault.Message);
                    w.WriteEndElement();
                });
            }
        }

        // ---- accounts ----

        private static bool CheckAccount(string user, string password)
        {
            if (string.IsNullOrEmpty(user) || password == null || !File.Exists(_accountsFile)) return false;
            foreach (var raw in File.ReadAllLines(_accountsFile))
            {
                var line = raw.Trim();
                int colon = line.IndexOf(':');
                if (line.StartsWith("#") || colon < 1) continue;
                if (string.Equals(line.Substring(0, colon), user, StringComparison.OrdinalIgnoreCase) && line.Substring(colon + 1) == password)
                    return true;
            }
            return false;
        }

        // ---- contacts ----

        private static Contact[] ListContacts(DateTime lastUpdated, DateTime currentDate, string currentList)
        {
            var ids = string.IsNullOrEmpty(currentList) ? null : new HashSet<string>(currentList.Split(',').Select(s => s.Trim()));
            return LoadAll<Contact>("contacts")
                .Where(c => InWindow(c.LastUpdated, lastUpdated, currentDate) && (ids == null || ids.Contains(c.ContactID.ToString())))
                .Select(c => WithStatus(c, ServerAction.List, "changed on server")).ToArray();
        }

        // ContactID 0 = new contact (Insert, new id); known id = Update; id no longer on the server =
        // stored again under a new id (Insert, so the client stores the new id); Status.Action Delete
        // removes the file (Delete), or answers None when the server does not hold it.
        private static Contact SubmitUpdate(Contact contact)
        {
            var stored = contact.ContactID != 0 ? Load<Contact>("contacts", contact.ContactID) : null;
            if (contact.Status != null && contact.Status.Action == ServerAction.Delete)
            {
                if (stored == null) return WithStatus(contact, ServerAction.None, "contact " + contact.ContactID + " not found");
                File.Delete(RecordPath("contacts", contact.ContactID));
                return WithStatus(stored, ServerAction.Delete, "deleted");
            }
            var action = stored != null ? ServerAction.Update : ServerAction.Insert;
            if (stored == null) contact.ContactID = NextId("contacts");
            contact.Status = null;
            contact.LastUpdated = contact.LastSynchDate = Now();
            Save("contacts", contact.ContactID, contact, contact.LastUpdated);
            return WithStatus(contact, action, action == ServerAction.Insert ? "inserted" : "updated");
        }

        private static Contact WithStatus(Contact c, ServerAction action, string detail)
        {
            c.Status = new SynchStatus { Action = action, Success = true, Detail = detail };
            return c;
        }

        // ---- events ----

        // Events changed in the window, all as List; one with a DeleteDate (deleted on the server,
        // e.g. by editing its file) makes the client delete its appointment.
        private static CallBackEvent[] ListEvents(DateTime lastUpdated, DateTime currentDate)
        {
            return LoadAll<CallBackEvent>("events")
                .Where(e => InWindow(e.LastUpdated, lastUpdated, currentDate))
                .Select(e => WithStatus(e, ServerAction.List, e.DeleteDate > DateTime.MinValue ? "deleted on server" : "changed on server")).ToArray();
        }

        // As SubmitUpdate; in addition a change to an event the server has marked deleted (DeleteDate
        // set) is answered Delete, so the client deletes its appointment.
        private static CallBackEvent SubmitEvent(CallBackEvent ev)
        {
            var stored = ev.CallBackID != 0 ? Load<CallBackEvent>("events", ev.CallBackID) : null;
            if (ev.Status != null && ev.Status.Action == ServerAction.Delete)
            {
                if (stored == null) return WithStatus(ev, ServerAction.None, "event " + ev.CallBackID + " not found");
                File.Delete(RecordPath("events", ev.CallBackID));
                return WithStatus(stored, ServerAction.Delete, "deleted");
            }
            if (stored != null && stored.DeleteDate > DateTime.MinValue)
                return WithStatus(stored, ServerAction.Delete, "deleted on server");
            var action = stored != null ? ServerAction.Update : ServerAction.Insert;
            if (stored == null) ev.CallBackID = NextId("events");
            ev.Status = null;
            ev.LastUpdated = ev.LastSynchDate = Now();
            Save("events", ev.CallBackID, ev, ev.LastUpdated);
            return WithStatus(ev, action, action == ServerAction.Insert ? "inserted" : "updated");
        }

        private static CallBackEvent WithStatus(CallBackEvent e, ServerAction action, string detail)
        {
            e.Status = new SynchStatus { Action = action, Success = true, Detail = detail };
            return e;
        }

        // ---- messages ----

        private static LogMessageResult LogMessage(Message message)
        {
            if (message == null || string.IsNullOrEmpty(message.Id)) return LogMessageResult.Failed;
            var dir = MessageDir(message.Id);
            if (Directory.Exists(dir)) return LogMessageResult.Exists;
            Directory.CreateDirectory(Path.Combine(dir, "attachments"));
            using (var fs = File.Create(Path.Combine(dir, "message.xml")))
                Serializer(typeof(Message), null).Serialize(fs, message, PlainNamespaces());
            return LogMessageResult.Succeeded;
        }

        private static bool SaveAttachment(string fileName, string recordId, byte[] bytes, int offset)
        {
            if (string.IsNullOrEmpty(fileName) || string.IsNullOrEmpty(recordId) || bytes == null || offset < 0) return false;
            var dir = Path.Combine(MessageDir(recordId), "attachments");
            if (!Directory.Exists(dir)) return false;
            using (var fs = new FileStream(Path.Combine(dir, SafeName(fileName)), FileMode.OpenOrCreate, FileAccess.Write))
            {
                fs.Seek(offset, SeekOrigin.Begin);
                fs.Write(bytes, 0, bytes.Length);
            }
            return true;
        }

        private static string MessageDir(string id)
        {
            return Path.Combine(_dataDir, "messages", SafeName(id));
        }

        private static string SafeName(string name)
        {
            name = Regex.Replace(name, @"[^A-Za-z0-9._@+=-]", "_");
            return name.Trim('.').Length == 0 ? "_" + name : name;
        }

        // ---- record files ----

        private static string RecordPath(string kind, int id)
        {
            return Path.Combine(_dataDir, kind, id + ".xml");
        }

        // Writes the record and stamps the file with the time of this change, which is the record's
        // LastUpdated from now on.
        private static void Save(string kind, int id, object record, DateTime changed)
        {
            var path = RecordPath(kind, id);
            using (var fs = File.Create(path))
                Serializer(record.GetType(), null).Serialize(fs, record, PlainNamespaces());
            File.SetLastWriteTime(path, changed);
        }

        // whole milliseconds, so the file time keeps exactly the value sent to the client
        private static DateTime Now()
        {
            var now = DateTime.Now;
            return now.AddTicks(-(now.Ticks % TimeSpan.TicksPerMillisecond));
        }

        private static XmlSerializerNamespaces PlainNamespaces()
        {
            var names = new XmlSerializerNamespaces();
            names.Add("", Ns);
            return names;
        }

        private static T Load<T>(string kind, int id) where T : class
        {
            var path = RecordPath(kind, id);
            return File.Exists(path) ? Read<T>(path, id) : null;
        }

        private static IEnumerable<T> LoadAll<T>(string kind) where T : class
        {
            var list = new List<T>();
            foreach (var path in Directory.GetFiles(Path.Combine(_dataDir, kind), "*.xml"))
            {
                int id;
                if (int.TryParse(Path.GetFileNameWithoutExtension(path), out id)) list.Add(Read<T>(path, id));
            }
            return list;
        }

        // The file name gives the id and the file's last write time gives LastUpdated (and the
        // LastSynchDate the client stamps), whatever the file says.
        private static T Read<T>(string path, int id) where T : class
        {
            object record;
            try
            {
                using (var fs = File.OpenRead(path))
                    record = Serializer(typeof(T), null).Deserialize(fs);
            }
            catch (InvalidOperationException ex)
            {
                throw new Exception(path + ": " + ex.Message + (ex.InnerException != null ? " " + ex.InnerException.Message : ""));
            }
            var changed = File.GetLastWriteTime(path);
            var contact = record as Contact;
            if (contact != null)
            {
                contact.ContactID = id;
                contact.LastUpdated = contact.LastSynchDate = changed;
            }
            var ev = record as CallBackEvent;
            if (ev != null)
            {
                ev.CallBackID = id;
                ev.LastUpdated = ev.LastSynchDate = changed;
            }
            return (T)record;
        }

        private static int NextId(string kind)
        {
            var lastFile = Path.Combine(_dataDir, kind, "lastid.txt");
            int last = File.Exists(lastFile) ? int.Parse(File.ReadAllText(lastFile).Trim()) : 0;
            foreach (var path in Directory.GetFiles(Path.Combine(_dataDir, kind), "*.xml"))
            {
                int id;
                if (int.TryParse(Path.GetFileNameWithoutExtension(path), out id)) last = Math.Max(last, id);
            }
            File.WriteAllText(lastFile, (last + 1).ToString());
            return last + 1;
        }

        private static bool InWindow(DateTime changed, DateTime after, DateTime upTo)
        {
            var t = changed.ToUniversalTime();
            return t > after.ToUniversalTime() && t <= upTo.ToUniversalTime();
        }

        // ---- SOAP plumbing ----

        // One parameter of a wrapped request: the child element <name> of the operation element.
        private static T Arg<T>(XmlElement op, string name)
        {
            var el = op[name, Ns];
            if (el == null) return default(T);
            return (T)Serializer(typeof(T), name).Deserialize(new XmlNodeReader(el));
        }

        // The element name of a parameter or result in the service's namespace; rootName null = the
        // type's name (record files).
        private static XmlSerializer Serializer(Type type, string rootName)
        {
            rootName = rootName ?? type.Name;
            var key = type.FullName + "|" + rootName;
            XmlSerializer ser;
            if (!Serializers.TryGetValue(key, out ser))
            {
                ser = new XmlSerializer(type, new XmlRootAttribute(rootName) { Namespace = Ns });
                Serializers[key] = ser;
            }
            return ser;
        }

        private static void WriteEnvelope(HttpListenerResponse response, int status, Action<XmlWriter> writeBody)
        {
            var ms = new MemoryStream();
            using (var w = XmlWriter.Create(ms, new XmlWriterSettings { Encoding = new UTF8Encoding(false) }))
            {
                w.WriteStartDocument();
                w.WriteStartElement("soap", "Envelope", SoapNs);
                w.WriteAttributeString("xmlns", "xsi", null, "http://www.w3.org/2001/XMLSchema-instance");
                w.WriteAttributeString("xmlns", "xsd", null, "http://www.w3.org/2001/XMLSchema");
                w.WriteStartElement("soap", "Body", SoapNs);
                writeBody(w);
                w.WriteEndElement();
                w.WriteEndElement();
            }
            response.StatusCode = status;
            response.ContentType = "text/xml; charset=utf-8";
            response.ContentLength64 = ms.Length;
            ms.WriteTo(response.OutputStream);
        }

        private static string Describe(object result)
        {
            var list = result as Array;
            if (list != null) return list.Length + " record(s)";
            var contact = result as Contact;
            if (contact != null) return "contact " + contact.ContactID + " " + contact.Status.Action;
            var ev = result as CallBackEvent;
            if (ev != null) return "event " + ev.CallBackID + " " + ev.Status.Action;
            return result == null ? "done" : result.ToString();
        }
    }
}
