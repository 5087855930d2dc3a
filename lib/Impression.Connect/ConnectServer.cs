/*
 * Runs Scribe's HTTP server on this machine for companion programs and pages. StartServer opens an
 * HttpListener with its own thread, which hands each request to the thread pool; Serve sends
 * /connect/ calls to Answer and every other path to ServeFile. Scribe reports state changes
 * (database, active lesson and storyboard, property selection) through methods that call Notify,
 * which appends a numbered notice and wakes requests parked in Events. One lock guards the
 * registered apps, the notices, the database, the active IDs and the count of waiting clients, and
 * Events and StopServer also wait on it as a monitor. Lesson, storyboard and canvas reads and
 * edits are passed to Scribe through the events below, whose handlers fill ref strings.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Impression.DB;
using Impression.Persistence;

namespace Impression.Connect
{
    /// <summary>
    /// Raised from a /connect/select call, on a thread-pool thread rather than Scribe's UI thread.
    /// </summary>
    public delegate void SelectStoryboardEventHandler(string SBID);
    /// <summary>
    /// The handler sets SBXML; left null, the client gets a 404, which ClientConnector reads as no
    /// such storyboard.
    /// </summary>
    public delegate void StoryboardXMLRequestEventHandler(string SBID, ref string SBXML);
    public delegate void LessonXMLRequestEventHandler(string LessonID, ref string LessonXML);
    public delegate void UpdateLessonXMLEventHandler(string LessonXML);
    public delegate void UpdateStoryboardXMLEventHandler(string StoryboardXML);
    /// <summary>
    /// ImagePath starts empty, and a null is sent as empty text, so this call always answers 200.
    /// </summary>
    public delegate void CanvasImageRequestEventHandler(string LessonID, string SBID, int Scale, ref string ImagePath);

    /// <summary>
    /// The server Scribe runs for its companion programs and views, over HTTP on this machine only
    /// (localhost and 127.0.0.1, at Port). Each registered application's folder is served under
    /// /{ApplicationID}/; the connect calls sit under /connect/ and carry property collections as
    /// XML. Change notices are numbered; a client asks /connect/events for those after the last it
    /// saw, and the request waits until there is one.
    /// </summary>
    public class ConnectServer
    {
        /// <summary>How long a client's request for notices waits when there are none.</summary>
        internal static readonly TimeSpan PollTime = TimeSpan.FromSeconds(20);

        /// <summary>
        /// Guards every field below and is also the monitor on which parked /connect/events
        /// requests wait and Notify pulses.
        /// </summary>
        private readonly object _gate = new object();
        private readonly List<ConnectApp> _apps = new List<ConnectApp>();
        /// <summary>
        /// Held in increasing Number order, at most 500; a client's "after" value picks the ones it
        /// has not yet seen.
        /// </summary>
        private readonly List<ChildElement> _notices = new List<ChildElement>();
        private HttpListener _listener;
        private ContentDatabase _database;
        private string _activeSBID = "";
        /// <summary>
        /// Number of the newest notice; it starts at 0, so the first notice is 1 and a client
        /// asking after=0 gets every kept notice.
        /// </summary>
        private int _lastNotice;
        /// <summary>
        /// Count of requests parked in Events; StopServer waits on it so they can carry the
        /// shutdown notice away.
        /// </summary>
        private int _waiting;

        public event SelectStoryboardEventHandler SelectStoryboard;
        public event StoryboardXMLRequestEventHandler StoryboardXMLRequest;
        public event LessonXMLRequestEventHandler LessonXMLRequest;
        public event UpdateLessonXMLEventHandler UpdateLessonXML;
        public event UpdateStoryboardXMLEventHandler UpdateStoryboardXML;
        public event CanvasImageRequestEventHandler CanvasImageRequest;

        public int Port { get; private set; }

        /// <summary>The session of the open database, handed to the programs it launches.</summary>
        public string SessionID { get; set; } = "";

        public string ActiveLessonID { get; private set; } = "";

        /// <summary>
        /// Setting it goes through SetActiveStoryboard, so it also posts an activeStoryboard
        /// notice.
        /// </summary>
        public string ActiveSBID
        {
            get { return _activeSBID; }
            set { SetActiveStoryboard(value); }
        }

        /// <summary>Listens on the port, or on a free one when the port is 0.</summary>
        public void StartServer(int port)
        {
            lock (_gate)
            {
                // A second call while listening does nothing, and the first port stays.
                if (_listener != null) return;
                if (port <= 0)
                {
                    // Binding a TCP listener to port 0 lets the system pick a free port, which is
                    // read back and released before HttpListener takes it.
                    var probe = new TcpListener(IPAddress.Loopback, 0);
                    probe.Start();
                    port = ((IPEndPoint)probe.LocalEndpoint).Port;
                    probe.Stop();
                }
                var listener = new HttpListener();
                // Both host names are registered so a client can reach the server as either;
                // ClientConnector and ConnectInterface use localhost.
                listener.Prefixes.Add("http://localhost:" + port + "/");
                listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
                try { listener.Start(); }
                catch (HttpListenerException)
                {
                    // Windows lets a user without a URL reservation listen on localhost only.
                    listener = new HttpListener();
                    listener.Prefixes.Add("http://localhost:" + port + "/");
                    listener.Start();
                }
                // Port and _listener are set only once a listener has started, so if the second
                // Start throws they stay as they were and the exception reaches the caller.
                Port = port;
                _listener = listener;
                // Each listener gets its own thread, which ends when that listener is closed.
                new Thread(() => Listen(listener)) { IsBackground = true, Name = "Connect server" }.Start();
            }
        }

        /// <summary>Tells the clients the server is going, and stops listening.</summary>
        public void StopServer()
        {
            HttpListener listener;
            lock (_gate)
            {
                listener = _listener;
                if (listener == null) return;
                Notify("shutdown", null, ActiveLessonID, _activeSBID);
                // Waiting clients take the notice before the listener goes.
                var until = DateTime.UtcNow.AddSeconds(2);
                while (_waiting > 0 && DateTime.UtcNow < until) Monitor.Wait(_gate, 100);
                // Cleared inside the lock so Events calls see null and return rather than park;
                // Close runs outside the lock.
                _listener = null;
            }
            // Closing makes GetContext throw in Listen, which ends that listener's thread.
            listener.Close();
        }

        /// <summary>Listens again on the same port if the listener has stopped (after a sleep, say).</summary>
        public void KeepAlive()
        {
            lock (_gate)
            {
                // Nothing to do when the server was never started or is still listening; otherwise
                // _listener is cleared so StartServer does not return early.
                if (_listener == null || _listener.IsListening) return;
                _listener = null;
            }
            // Runs outside this lock, since StartServer takes it itself; the same Port lets
            // clients that remember it reach the server again.
            StartServer(Port);
        }

        public void OpenDatabase(ContentDatabase database)
        {
            lock (_gate) _database = database;
            // A "database" notice tells clients to read the database again.
            Notify("database", null, ActiveLessonID, _activeSBID);
        }

        public void UpdateDatabase(ContentDatabase database) => OpenDatabase(database);

        /// <summary>Tells the clients to read the database again.</summary>
        public void ReloadDatabase() => Notify("database", null, ActiveLessonID, _activeSBID);

        /// <summary>Closes the programs not kept open, and forgets the database and the active lesson.</summary>
        public void CloseDatabase()
        {
            lock (_gate)
            {
                // Each running program not marked KeepAppOpen gets a "close" notice addressed to
                // it alone; Events then asks its window to close.
                foreach (var app in _apps.Where(a => a.Process != null && !a.KeepAppOpen && !a.Process.HasExited)) Notify("close", app.ApplicationID, "", "");
                _database = null;
                ActiveLessonID = "";
                _activeSBID = "";
            }
            // Posted with empty IDs, so every client sees that no lesson is active.
            Notify("activeLesson", null, "", "");
        }

        public void SetActiveLesson(string lessonID, string sbid)
        {
            lock (_gate)
            {
                // Nulls become empty strings, the value Core and the clients take as none.
                ActiveLessonID = lessonID ?? "";
                _activeSBID = sbid ?? "";
            }
            Notify("activeLesson", null, ActiveLessonID, _activeSBID);
        }

        public void SetActiveStoryboard(string sbid)
        {
            lock (_gate) _activeSBID = sbid ?? "";
            Notify("activeStoryboard", null, ActiveLessonID, _activeSBID);
        }

        /// <summary>
        /// Carries the given lesson ID, not the active one.
        /// </summary>
        public void LessonUpdated(string lessonID) => Notify("lessonUpdated", null, lessonID, "");

        public void StoryboardUpdated(string lessonID, string sbid) => Notify("storyboardUpdated", null, lessonID, sbid);

        /// <summary>The project's settings changed.</summary>
        public void ConfigurationUpdated() => Notify("configuration", null, ActiveLessonID, _activeSBID);

        /// <summary>The property being edited in Scribe, with the collection that holds it.</summary>
        public void PropertySelected(string propName, PersistedPropertiesCollection ppc, string childElementName, string contentType)
        {
            var data = new PersistedPropertiesCollection("selection");
            data.SetString("PropertyName", propName);
            data.SetString("ChildElementName", childElementName);
            data.SetString("ContentType", contentType);
            // With a null collection no Data is set; ClearPropertySelected sends the same kind
            // with no Data or property names at all.
            if (ppc != null) data.SetPPC("Collection", ppc);
            Notify("propertySelected", null, ActiveLessonID, _activeSBID, data);
        }

        public void ClearPropertySelected() => Notify("propertySelected", null, ActiveLessonID, _activeSBID);

        /// <summary>True while the application is registered and, for a program, still running.</summary>
        public bool ApplicationIsRunning(string applicationID)
        {
            // An application with no Process (a page) counts as running for as long as it is
            // registered.
            lock (_gate) return _apps.Any(a => a.ApplicationID == applicationID && (a.Process == null || !a.Process.HasExited));
        }

        /// <summary>
        /// Registers the application and starts it: a program gets the port, its application ID and
        /// Scribe's window as its three arguments; a page is served from its folder, and a browser
        /// page is opened in the browser. Tokens in the file name are replaced from the open project.
        /// </summary>
        public void LaunchApplication(ConnectApp app, string lessonID, string sbid, int hWnd)
        {
            if (app == null) throw new ArgumentNullException(nameof(app));
            ContentDatabase database;
            lock (_gate) database = _database;
            // Only names holding '%' go through the detokenizer, and only while a database is
            // open; the result is kept on the app.
            if (database != null && app.ApplicationFilename.IndexOf('%') >= 0)
                app.ApplicationFilename = new cytaRio.Detokenizer(lessonID ?? "", database.Course.GetCourseDescription(true), database).DetokenizeString(app.ApplicationFilename);
            // A relative name is resolved against the program's base directory; an empty name is
            // left empty.
            if (app.ApplicationFilename != "" && !Path.IsPathRooted(app.ApplicationFilename))
                app.ApplicationFilename = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, app.ApplicationFilename));
            // An activeLesson notice goes out before the app starts, so the program reads the
            // right lesson at once.
            if (!string.IsNullOrEmpty(lessonID) && lessonID != ActiveLessonID) SetActiveLesson(lessonID, sbid);

            lock (_gate)
            {
                // Launching again with the same ApplicationID replaces the earlier registration,
                // so each ID is registered once.
                _apps.RemoveAll(a => a.ApplicationID == app.ApplicationID);
                _apps.Add(app);
            }
            try
            {
                switch (app.ApplicationType)
                {
                    case ApplicationTypes.ConnectServer:
                        // The arguments are "port id hWnd", which ClientConnector.Initialize and
                        // ConnectInterface.Load read as args[1] and args[2]; port 50123, ID "abc"
                        // and handle 4242 give "50123 abc 4242".
                        var info = new ProcessStartInfo(app.ApplicationFilename, Port + " " + Quote(app.ApplicationID) + " " + hWnd)
                        {
                            UseShellExecute = false,
                            WorkingDirectory = Path.GetDirectoryName(app.ApplicationFilename)
                        };
                        app.Process = Process.Start(info);
                        break;
                    case ApplicationTypes.Browser:
                        // An ImpressionHelp app matches no case: it is only registered, so
                        // ServeFile serves its folder.
                        Process.Start(new ProcessStartInfo(UrlOf(app)) { UseShellExecute = true });
                        break;
                }
            }
            catch (Exception)
            {
                // What could not be started is not registered.
                lock (_gate) _apps.Remove(app);
                throw;
            }
        }

        /// <summary>Where a page application is served.</summary>
        private string UrlOf(ConnectApp app) =>
            "http://localhost:" + Port + "/" + Uri.EscapeDataString(app.ApplicationID) + "/" + Uri.EscapeDataString(Path.GetFileName(app.ApplicationFilename));

        /// <summary>
        /// Quotes the value only when it holds a space or quote, escaping inner quotes with a
        /// backslash: my app becomes "my app", a plain ID is unchanged.
        /// </summary>
        private static string Quote(string value) => value.IndexOfAny(new[] { ' ', '"' }) < 0 ? value : "\"" + value.Replace("\"", "\\\"") + "\"";

        /// <summary>
        /// A null applicationID stores Application as empty, which every client receives; otherwise
        /// only that application's Events call returns it.
        /// </summary>
        private void Notify(string kind, string applicationID, string lessonID, string sbid, PersistedPropertiesCollection data = null)
        {
            lock (_gate)
            {
                var notice = new ChildElement("notice", kind);
                // Numbers only grow for the life of this object, across StopServer and KeepAlive
                // too.
                notice.SetInt("Number", ++_lastNotice);
                notice.SetString("Kind", kind);
                notice.SetString("Application", applicationID ?? "");
                notice.SetString("LessonID", lessonID ?? "");
                notice.SetString("SBID", sbid ?? "");
                if (data != null) notice.SetPPC("Data", data);
                _notices.Add(notice);
                // Only the latest notices are kept; a client that fell further behind reads the state again.
                if (_notices.Count > 500) _notices.RemoveRange(0, _notices.Count - 500);
                // Wakes every parked Events call so each checks again for notices it is due.
                Monitor.PulseAll(_gate);
            }
        }

        private void Listen(HttpListener listener)
        {
            while (true)
            {
                HttpListenerContext context;
                // GetContext blocks; the three exceptions caught below end the thread, as when the
                // listener is closed.
                try { context = listener.GetContext(); }
                catch (HttpListenerException) { return; }
                catch (ObjectDisposedException) { return; }
                catch (InvalidOperationException) { return; }
                // Each request runs on the thread pool, so a long wait in Events does not hold up
                // the others.
                ThreadPool.QueueUserWorkItem(_ => Serve(context));
            }
        }

        private void Serve(HttpListenerContext context)
        {
            var response = context.Response;
            try
            {
                // The path is unescaped and split at its first slash: "/connect/events" gives
                // "connect" and "events", "/abc/page.html" gives app "abc" and file "page.html".
                var path = Uri.UnescapeDataString(context.Request.Url.AbsolutePath).Trim('/');
                var slash = path.IndexOf('/');
                var first = slash < 0 ? path : path.Substring(0, slash);
                var rest = slash < 0 ? "" : path.Substring(slash + 1);
                if (first == "connect") Answer(context, rest);
                else ServeFile(response, first, rest);
            }
            catch (Exception ex)
            {
                // Any failure becomes a 500 carrying the message; if even that cannot be written,
                // the error is dropped.
                try { Send(response, 500, "text/plain", ex.Message); } catch (Exception) { }
            }
        }

        private void Answer(HttpListenerContext context, string call)
        {
            var request = context.Request;
            var query = request.QueryString;
            string body = null;
            // With a body, the lesson and storyboard calls are updates (ClientConnector POSTs
            // them); without one they are reads.
            if (request.HasEntityBody)
                using (var reader = new StreamReader(request.InputStream, Encoding.UTF8)) body = reader.ReadToEnd();
            string xml = null;
            switch (call)
            {
                case "core": xml = Core().ToXmlString(); break;
                // A missing or unreadable "after" counts as 0.
                case "events": xml = Events(query["app"] ?? "", int.TryParse(query["after"], out var after) ? after : 0).ToXmlString(); break;
                case "settings": xml = Settings().ToXmlString(); break;
                case "properties":
                    ContentDatabase database;
                    lock (_gate) database = _database;
                    // Null when no database is open or the project has no properties, which
                    // becomes a 404.
                    xml = database?.Course.GetProjectProperties()?.ToXmlString();
                    break;
                case "lesson":
                    // Updates answer 200 with an empty body.
                    if (body != null) { UpdateLessonXML?.Invoke(body); xml = ""; break; }
                    LessonXMLRequest?.Invoke(query["id"] ?? "", ref xml);
                    break;
                case "storyboard":
                    if (body != null) { UpdateStoryboardXML?.Invoke(body); xml = ""; break; }
                    StoryboardXMLRequest?.Invoke(query["id"] ?? "", ref xml);
                    break;
                case "select":
                    SelectStoryboard?.Invoke(query["sbid"] ?? "");
                    xml = "";
                    break;
                case "canvas":
                    string imagePath = "";
                    // A missing or unreadable scale counts as 1.
                    CanvasImageRequest?.Invoke(query["lesson"] ?? "", query["sbid"] ?? "", int.TryParse(query["scale"], out var scale) ? scale : 1, ref imagePath);
                    Send(context.Response, 200, "text/plain", imagePath ?? "");
                    return;
            }
            // Unknown calls and reads whose handler left xml null both answer 404, which
            // ClientConnector turns into null.
            if (xml == null) Send(context.Response, 404, "text/plain", "Not found: " + call);
            else Send(context.Response, 200, "text/xml", xml);
        }

        /// <summary>What a client needs to know: the active lesson and storyboard, and the lesson's tokens.</summary>
        private PersistedPropertiesCollection Core()
        {
            ContentDatabase database;
            var core = new PersistedPropertiesCollection("core");
            lock (_gate)
            {
                database = _database;
                core.SetString("ActiveLessonID", ActiveLessonID);
                core.SetString("ActiveSBID", _activeSBID);
                core.SetInt("LastNotice", _lastNotice);
            }
            // ActiveLesson is added only when a database is open and a lesson is active; otherwise
            // ClientConnector reports it as null.
            if (database != null && ActiveLessonID != "")
            {
                var detokenizer = new cytaRio.Detokenizer(ActiveLessonID, database.Course.GetCourseDescription(true), database);
                var lesson = new PersistedPropertiesCollection("lesson");
                lesson.SetString("LessonID", ActiveLessonID);
                // The lesson's media folder is its %MEDIA_PATH% token, resolved by the
                // detokenizer.
                lesson.SetString("MediaPath", detokenizer.DetokenizePath("%MEDIA_PATH%"));
                lesson.SetPPC("Tokens", detokenizer.Tokens);
                core.SetPPC("ActiveLesson", lesson);
            }
            return core;
        }

        /// <summary>The open project's connection, as ConnectInterface hands it to a launched program.</summary>
        private PersistedPropertiesCollection Settings()
        {
            var settings = new PersistedPropertiesCollection("settings");
            ContentDatabase database;
            lock (_gate) database = _database;
            settings.SetString("SessionID", SessionID ?? "");
            // 0 for .mdb, 1 for SQL and -1 for no database or any other type, the codes
            // ConnectInterface.DatabaseType reads.
            settings.SetInt("DatabaseType", database is MDBContentDatabase ? 0 : database is SQLContentDatabase ? 1 : -1);
            // Without a database only the session and type are sent.
            if (database == null) return settings;
            settings.SetString("CurrentUser", database.CurrentUser);
            settings.SetString("CurrentMachine", database.CurrentMachine);
            if (database is MDBContentDatabase mdb) settings.SetString("MDBFilename", mdb.Filename);
            if (database is SQLContentDatabase sql)
            {
                settings.SetString("ConnectorDataSource", sql.Connector.ConnectorDataSource);
                settings.SetString("ConnectorCatalog", sql.Connector.ConnectorCatalog);
                settings.SetString("ConnectorUsername", sql.Connector.ConnectorUsername);
                settings.SetString("ConnectorPassword", sql.Connector.ConnectorPassword);
                settings.SetString("ContentCatalog", sql.ContentCatalog);
            }
            return settings;
        }

        /// <summary>The notices after the given one that concern this application, waiting for one if there are none.</summary>
        private PersistedPropertiesCollection Events(string applicationID, int after)
        {
            var answer = new PersistedPropertiesCollection("events");
            var due = new ChildElementCollection("Notices");
            List<ConnectApp> closing;
            lock (_gate)
            {
                // The deadline is fixed once, so however often the call wakes, it waits at most
                // PollTime in all.
                var until = DateTime.UtcNow + PollTime;
                _waiting++;
                try
                {
                    while (true)
                    {
                        // Notices with an empty Application go to every client, others only to the
                        // named one; due is filled only on the pass that ends the loop, so nothing
                        // is added twice.
                        due.AddRange(_notices.Where(n => n.GetInt("Number", 0) > after && n.GetString("Application", "") is string app && (app == "" || app == applicationID)));
                        var left = until - DateTime.UtcNow;
                        // Returns at once when notices are due, when the server is stopping, or at
                        // the deadline with an empty list.
                        if (due.Count > 0 || _listener == null || left <= TimeSpan.Zero) break;
                        // Wait releases the lock while parked, so Notify can post and pulse.
                        Monitor.Wait(_gate, left);
                    }
                }
                finally { _waiting--; Monitor.PulseAll(_gate); }
                // LastNotice is the newest number even when none were due, so the client's next
                // "after" skips notices meant for others.
                answer.SetInt("LastNotice", _lastNotice);
                // When a close notice is due, the started processes of this application are
                // collected to be closed.
                closing = due.Any(n => n.GetString("Kind", "") == "close") ? _apps.Where(a => a.ApplicationID == applicationID && a.Process != null).ToList() : new List<ConnectApp>();
            }
            answer.SetCEC("Notices", due);
            // The program has been told it is closed by Scribe before its window is asked to close.
            foreach (var app in closing) ThreadPool.QueueUserWorkItem(_ => { Thread.Sleep(500); try { app.Process.CloseMainWindow(); } catch (InvalidOperationException) { } });
            return answer;
        }

        private void ServeFile(HttpListenerResponse response, string applicationID, string file)
        {
            ConnectApp app;
            // The first path segment is the ApplicationID; programs started as ConnectServer are
            // never served as files.
            lock (_gate) app = _apps.FirstOrDefault(a => a.ApplicationID == applicationID && a.ApplicationType != ApplicationTypes.ConnectServer);
            // The folder gets exactly one trailing separator, so the prefix test below compares
            // whole folder names: C:\app\ does not match C:\apps\x.
            var folder = app == null ? null : Path.GetFullPath(app.Folder).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            // An empty file part serves the application's own file.
            var full = folder == null ? null : Path.GetFullPath(Path.Combine(folder, file == "" ? Path.GetFileName(app.ApplicationFilename) : file));
            // A file is sent only when it exists and lies inside the app's folder, compared
            // ignoring case; a path whose ".." leads outside gets 404.
            if (full == null || !full.StartsWith(folder, StringComparison.OrdinalIgnoreCase) || !File.Exists(full))
            {
                Send(response, 404, "text/plain", "Not found: " + applicationID + "/" + file);
                return;
            }
            Send(response, 200, ContentTypeOf(full), File.ReadAllBytes(full));
        }

        private static string ContentTypeOf(string file)
        {
            // The extension is lowercased, so ".HTML" matches too.
            switch (Path.GetExtension(file).ToLowerInvariant())
            {
                case ".htm": case ".html": return "text/html";
                case ".css": return "text/css";
                case ".js": return "application/javascript";
                case ".json": return "application/json";
                case ".xml": return "text/xml";
                case ".png": return "image/png";
                case ".jpg": case ".jpeg": return "image/jpeg";
                case ".gif": return "image/gif";
                case ".svg": return "image/svg+xml";
                default: return "application/octet-stream";
            }
        }

        /// <summary>
        /// Text is sent as UTF-8, with the charset added to the content type.
        /// </summary>
        private static void Send(HttpListenerResponse response, int status, string contentType, string text) =>
            Send(response, status, contentType + "; charset=utf-8", Encoding.UTF8.GetBytes(text));

        private static void Send(HttpListenerResponse response, int status, string contentType, byte[] body)
        {
            response.StatusCode = status;
            response.ContentType = contentType;
            response.ContentLength64 = body.Length;
            response.OutputStream.Write(body, 0, body.Length);
            // Closing ends the response, so each response is written once.
            response.Close();
        }
    }
}
