// Stand-in for the remote-session server, which can't be had here: XML-RPC on /xmlrpcsecure plus the participants' links, sessions in memory.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Security;
using System.Text;
using System.Threading;
using System.Xml;

namespace RemoteSessionServer
{
    /// <summary>
    /// One session as the stand-in keeps it.
    /// </summary>
    public class RemoteSession
    {
        public string ID { get; set; }
        public int Product { get; set; }
        public DateTime ValidFrom { get; set; }
        public DateTime ValidTo { get; set; }
        /// <summary>
        /// Participant names by role: 0 master, 1 client.
        /// </summary>
        public SortedDictionary<int, string> Participants { get; } = new SortedDictionary<int, string>();
        /// <summary>
        /// Roles whose link has been fetched.
        /// </summary>
        public HashSet<int> Joined { get; } = new HashSet<int>();
        public bool WebClientPresent { get; set; }
        public bool Deleted { get; set; }
        public int StatusQueries { get; set; }

        /// <summary>
        /// 0 until the master has fetched its link, then 1; 2 once deleted. The client's link is sent to the visitor only once the session runs.
        /// </summary>
        public int State => Deleted ? 2 : Joined.Contains(0) ? 1 : 0;
    }

    /// <summary>
    /// Serves one request at a time on a background thread, so the sessions need no locks.
    /// </summary>
    public class RemoteSessionListener : IDisposable
    {
        // Server status codes, as in part 004's StatusCode.
        const int NoError = 0, InvalidType = 107, InvalidSessionID = 108, InvalidLicenseInfo = 110;
        const string DateFormat = "yyyyMMdd'T'HH':'mm':'ss";
        readonly HttpListener _listener = new HttpListener();
        readonly string _licenseNumber, _licensePassword, _clientVersion;
        int _lastSessionID;

        public RemoteSessionListener(int port, string licenseNumber, string licensePassword, string clientVersion)
        {
            Address = "http://127.0.0.1:" + port;
            _listener.Prefixes.Add(Address + "/");
            _licenseNumber = licenseNumber;
            _licensePassword = licensePassword;
            _clientVersion = clientVersion;
        }

        /// <summary>
        /// The base address, without a trailing slash, as the library's serverAddress wants it.
        /// </summary>
        public string Address { get; }
        public ConcurrentDictionary<string, RemoteSession> Sessions { get; } = new ConcurrentDictionary<string, RemoteSession>();

        public void Start()
        {
            _listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Dispose()
        {
            _listener.Close();
        }

        void Serve()
        {
            while (true)
            {
                HttpListenerContext context;
                try
                {
                    context = _listener.GetContext();
                }
                catch (Exception)
                {
                    return; // closed
                }
                try
                {
                    Handle(context);
                }
                catch (Exception ex)
                {
                    Console.Error.WriteLine(ex);
                    context.Response.StatusCode = 500;
                }
                context.Response.Close();
            }
        }

        void Handle(HttpListenerContext context)
        {
            string path = context.Request.Url.AbsolutePath;
            byte[] body;
            if (context.Request.HttpMethod == "POST" && path == "/xmlrpcsecure")
            {
                var call = new XmlDocument();
                call.Load(context.Request.InputStream);
                body = Encoding.UTF8.GetBytes(Answer(call));
                context.Response.ContentType = "text/xml";
            }
            else if (context.Request.HttpMethod == "GET" && Join(path))
                // The client starts the downloaded file, so it is a program: this one, which without arguments is the placeholder client.
                body = System.IO.File.ReadAllBytes(typeof(RemoteSessionListener).Assembly.Location);
            else
            {
                context.Response.StatusCode = 404;
                body = new byte[0];
            }
            context.Response.ContentLength64 = body.Length;
            context.Response.OutputStream.Write(body, 0, body.Length);
        }

        /// <summary>
        /// A GET of /download/SESSION/ROLE/FILE or /web/SESSION/ROLE counts as that participant joining.
        /// </summary>
        bool Join(string path)
        {
            string[] parts = path.Trim('/').Split('/');
            if (parts.Length < 3 || (parts[0] != "download" && parts[0] != "web") || !Sessions.TryGetValue(parts[1], out RemoteSession session)
                || !int.TryParse(parts[2], out int role) || !session.Participants.ContainsKey(role))
                return false;
            session.Joined.Add(role);
            if (parts[0] == "web")
                session.WebClientPresent = true;
            return true;
        }

        string Answer(XmlDocument call)
        {
            string reply;
            try
            {
                List<object> args = call.SelectNodes("/methodCall/params/param/value").Cast<XmlNode>().Select(Read).ToList();
                reply = "<params><param><value>" + Write(Dispatch(call.SelectSingleNode("/methodCall/methodName")?.InnerText.Trim(), args)) + "</value></param></params>";
            }
            catch (Exception ex)
            {
                reply = "<fault><value>" + Write(new Dictionary<string, object> { ["faultCode"] = 1, ["faultString"] = ex.Message }) + "</value></fault>";
            }
            return "<?xml version=\"1.0\"?><methodResponse>" + reply + "</methodResponse>";
        }

        object Dispatch(string method, List<object> a)
        {
            switch (method)
            {
                case "GetClientVersion": return _clientVersion;
                case "CreateSession": return CreateSession((string)a[0], (DateTime)a[1], (DateTime)a[2], (int)a[6], (string)a[12]);
                case "AddParticipant": return AddParticipant((string)a[0], (int)a[1], (string)a[2]);
                case "GetSessionStatus": return GetSessionStatus((string)a[0]);
                case "DeleteSession": return DeleteSession((string)a[0]);
                default: throw new MissingMethodException("Unknown method " + method);
            }
        }

        Dictionary<string, object> CreateSession(string licenseNr, DateTime validFrom, DateTime validTo, int product, string licensePassword)
        {
            if (licenseNr != _licenseNumber || licensePassword != _licensePassword)
                return Status(new Dictionary<string, object> { ["SessionID"] = "" }, InvalidLicenseInfo, "Invalid license info");
            var session = new RemoteSession { ID = Interlocked.Increment(ref _lastSessionID).ToString(CultureInfo.InvariantCulture), Product = product, ValidFrom = validFrom, ValidTo = validTo };
            Sessions[session.ID] = session;
            return Status(new Dictionary<string, object> { ["SessionID"] = session.ID }, NoError, "OK");
        }

        Dictionary<string, object> AddParticipant(string sessionID, int role, string userName)
        {
            var reply = new Dictionary<string, object> { ["UserURL"] = "", ["UserID"] = "", ["WebURL"] = "" };
            if (!Sessions.TryGetValue(sessionID, out RemoteSession session))
                return Status(reply, InvalidSessionID, "Invalid session ID");
            if (role != 0 && role != 1)
                return Status(reply, InvalidType, "Invalid role");
            session.Participants[role] = userName;
            reply["UserURL"] = Address + "/download/" + sessionID + "/" + role + "/client.exe";
            reply["UserID"] = sessionID + "-" + role;
            reply["WebURL"] = Address + "/web/" + sessionID + "/" + role;
            return Status(reply, NoError, "OK");
        }

        Dictionary<string, object> GetSessionStatus(string sessionID)
        {
            Sessions.TryGetValue(sessionID, out RemoteSession session);
            if (session != null)
                session.StatusQueries++;
            // Every member is sent, also for an unknown ID, because the client treats a missing one as an error.
            var reply = new Dictionary<string, object>
            {
                ["State"] = session?.State ?? 0,
                ["Recording"] = 0,
                ["SessionStart"] = session?.ValidFrom ?? DateTime.MinValue,
                ["SessionEnd"] = session?.ValidTo ?? DateTime.MinValue,
                ["ParticipantList"] = session?.Participants.Values.ToArray() ?? new string[0],
                ["TelcoRunning"] = false,
                ["IsWebClientPresent"] = session?.WebClientPresent ?? false
            };
            return session == null ? Status(reply, InvalidSessionID, "Invalid session ID") : Status(reply, NoError, "OK");
        }

        Dictionary<string, object> DeleteSession(string sessionID)
        {
            if (!Sessions.TryGetValue(sessionID, out RemoteSession session))
                return Status(new Dictionary<string, object>(), InvalidSessionID, "Invalid session ID");
            session.Deleted = true;
            return Status(new Dictionary<string, object>(), NoError, "OK");
        }

        static Dictionary<string, object> Status(Dictionary<string, object> reply, int code, string message)
        {
            reply["StatusCode"] = code;
            reply["StatusMsg"] = message;
            return reply;
        }

        static object Read(XmlNode value)
        {
            XmlNode typed = value.SelectSingleNode("*");
            string text = (typed ?? value).InnerText;
            switch (typed?.Name ?? "string")
            {
                case "string": return text;
                case "i4": case "int": return int.Parse(text, CultureInfo.InvariantCulture);
                case "boolean": return text.Trim() == "1";
                case "dateTime.iso8601": return DateTime.ParseExact(text.Trim(), DateFormat, CultureInfo.InvariantCulture);
                default: throw new NotSupportedException("Unsupported XML-RPC type " + typed.Name);
            }
        }

        static string Write(object value)
        {
            switch (value)
            {
                case string s: return "<string>" + SecurityElement.Escape(s) + "</string>";
                case int i: return "<i4>" + i.ToString(CultureInfo.InvariantCulture) + "</i4>";
                case bool b: return "<boolean>" + (b ? "1" : "0") + "</boolean>";
                case DateTime d: return "<dateTime.iso8601>" + d.ToString(DateFormat, CultureInfo.InvariantCulture) + "</dateTime.iso8601>";
                case string[] list: return "<array><data>" + string.Concat(list.Select(v => "<value>" + Write(v) + "</value>")) + "</data></array>";
                case Dictionary<string, object> members: return "<struct>" + string.Concat(members.Select(m => "<member><name>" + m.Key + "</name><value>" + Write(m.Value) + "</value></member>")) + "</struct>";
                default: throw new NotSupportedException("Cannot write " + value);
            }
        }
    }
}
