/*
 * Tests the Connect server through which outside programs work with Scribe's open project: a
 * ClientConnector reaches it on a local port, reads the active lesson, storyboard and project
 * properties, and exchanges updates in both directions. Scribe sets up the editor side for each
 * test: a file project from the template with a two-storyboard lesson and a media path property, a
 * ConnectServer on a free port, handlers that answer lesson and storyboard requests from the
 * in-memory lesson, and that lesson set active. Other tests launch programs through
 * LaunchApplication, serve a registered help folder over HTTP, pass an open file or PostgreSQL
 * project to ConnectInterface through command-line arguments, and close the project to shut a
 * client down. Events are collected in a BlockingCollection so that each assertion waits for the
 * message it expects.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using Impression.DB;
using Impression.Persistence;
using Npgsql;
using Xunit;

namespace Impression.Connect.Tests
{
    /// <summary>Scribe's side as ConnectServerManager wires it, on a file project of the data layer.</summary>
    public sealed class Scribe : IDisposable
    {
        public Scribe()
        {
            Folder = Path.Combine(Path.GetTempPath(), "connect-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Folder);
            var file = Path.Combine(Folder, "project.mdb");
            // The template is copied into the test's own folder, which Dispose deletes.
            File.Copy(Path.Combine(AppContext.BaseDirectory, "impressionMDB.template"), file);
            Database = new MDBContentDatabase(file, "tester", "bench");
            Assert.True(Database.Validate(true));

            Lesson = new Lesson("Wiring", true);
            foreach (var title in new[] { "Tools", "Safety" })
            {
                var sb = new Storyboard { Title = title };
                Lesson.Storyboards.Add(sb);
                // Storyboards are added in order, so SBID(0) is Tools and SBID(1) is Safety.
                Lesson.Maps.First().Append(sb);
            }
            var course = new CourseDescription("Electrics", "EL");
            // The course entry reuses the lesson's LessonID, so the saved course points at this
            // lesson.
            course.LessonDescriptions.Add(new LessonDescription(Lesson.LessonID, Lesson.Title, "W1", LessonTypes.Normal, ""));
            course.Map.Append(Lesson.LessonID);
            Database.Course.SaveEditorChanges(null, course, new System.Collections.Generic.Dictionary<string, Lesson> { { Lesson.LessonID, Lesson } });
            var properties = new PersistedPropertiesCollection("properties");
            var media = new PersistedPropertiesCollection("properties");
            // %MDB_PATH% is stored unexpanded: clients get it expanded to the project folder in
            // the core information, but unchanged from GetProjectProperties.
            media.SetString("MediaPath", "%MDB_PATH%/media");
            properties.SetPPC("Media", media);
            Database.Course.SaveProjectProperties(properties);

            Server = new ConnectServer();
            Server.StopServer();
            // Port 0 lets the system choose a free port, which tests read back from Server.Port.
            Server.StartServer(0);
            // The handlers answer by filling the ref string; an unknown id leaves it as it was,
            // which reaches the client as a null lesson.
            Server.LessonXMLRequest += (string id, ref string xml) => { if (id == Lesson.LessonID) xml = Lesson.ToXmlString(); };
            Server.StoryboardXMLRequest += (string id, ref string xml) => { if (Lesson.Storyboards.Contains(id)) xml = Lesson.Storyboards[id].ToXmlString(true); };
            Server.OpenDatabase(Database);
            // The lesson and its first storyboard become what clients read as active.
            Server.SetActiveLesson(Lesson.LessonID, SBID(0));
        }

        public string Folder { get; }
        public MDBContentDatabase Database { get; }
        public Lesson Lesson { get; }
        public ConnectServer Server { get; }
        public string SBID(int index) => Lesson.Storyboards[index].SBID;

        public ClientConnector Connect(string applicationID = "")
        {
            // Initialize runs right away, so callers can only attach handlers that need no
            // Initialized event.
            var client = new ClientConnector { Port = Server.Port, ApplicationID = applicationID };
            client.Initialize();
            return client;
        }

        public void Dispose()
        {
            Server.StopServer();
            // An IOException from the recursive delete is swallowed, so cleanup cannot fail a
            // test.
            try { Directory.Delete(Folder, true); } catch (IOException) { }
        }
    }

    public class ConnectServerTests
    {
        private static string WaitFor(BlockingCollection<string> seen)
        {
            // Waits up to ten seconds and takes one item in arrival order, so each call consumes
            // exactly one event.
            Assert.True(seen.TryTake(out var item, TimeSpan.FromSeconds(10)), "nothing arrived");
            return item;
        }

        [Fact]
        public void ClientSeesTheActiveLessonStoryboardAndProjectProperties()
        {
            using var scribe = new Scribe();
            var seen = new BlockingCollection<string>();
            // Built by hand instead of through Connect, so the Initialized handler is attached
            // before Initialize runs.
            var client = new ClientConnector { Port = scribe.Server.Port };
            client.Initialized += (s, e) => seen.Add("initialized");
            client.Initialize();
            Assert.Equal("initialized", WaitFor(seen));

            var core = client.GetCoreInformation();
            Assert.Equal(scribe.Lesson.LessonID, core.ActiveLessonID);
            Assert.Equal(scribe.SBID(0), core.ActiveSBID);
            Assert.Equal("Wiring", core.ActiveLesson.Tokens.GetString("%LESSON_TITLE%", ""));
            // The stored media path is expanded to the project's folder; backslashes are turned
            // into slashes so the comparison holds on either path style.
            Assert.Equal(Path.Combine(scribe.Folder, "media"), core.ActiveLesson.MediaPath.Replace('\\', '/'));

            Assert.Equal("Wiring", client.GetLesson(core.ActiveLessonID).Title);
            Assert.Equal("Safety", client.GetStoryboard(scribe.SBID(1)).Title);
            // The request handler leaves the XML untouched for an unknown id, and the client
            // returns null.
            Assert.Null(client.GetLesson("no such lesson"));
            Assert.Equal("%MDB_PATH%/media", client.GetProjectProperties().GetPPC("Media").GetString("MediaPath", ""));
        }

        [Fact]
        public void UpdatesArePushedBothWays()
        {
            using var scribe = new Scribe();
            var seen = new BlockingCollection<string>();
            var client = scribe.Connect();
            client.LessonUpdated += (s, e) => seen.Add("lesson " + e.LessonID);
            client.StoryboardUpdated += (s, e) => seen.Add("storyboard " + e.SBID);
            client.ActiveStoryboardChanged += (s, e) => seen.Add("active storyboard " + e.SBID);
            client.Shutdown += (s, e) => seen.Add("shutdown");
            // All client and server handlers are attached before the first push, so no event can
            // arrive unobserved.
            client.Subscribe();
            scribe.Server.UpdateLessonXML += xml => seen.Add("lesson from client " + Lesson.FromXml(xml).Title);
            scribe.Server.UpdateStoryboardXML += xml => seen.Add("storyboard from client " + Storyboard.FromXml(xml).Title);
            scribe.Server.SelectStoryboard += sbid => seen.Add("select " + sbid);

            scribe.Server.LessonUpdated(scribe.Lesson.LessonID);
            Assert.Equal("lesson " + scribe.Lesson.LessonID, WaitFor(seen));
            scribe.Server.StoryboardUpdated(scribe.Lesson.LessonID, scribe.SBID(1));
            Assert.Equal("storyboard " + scribe.SBID(1), WaitFor(seen));
            // Setting ActiveSBID pushes ActiveStoryboardChanged and also changes what
            // GetCoreInformation reports.
            scribe.Server.ActiveSBID = scribe.SBID(1);
            Assert.Equal("active storyboard " + scribe.SBID(1), WaitFor(seen));
            Assert.Equal(scribe.SBID(1), client.GetCoreInformation().ActiveSBID);

            var edited = client.GetLesson(scribe.Lesson.LessonID);
            edited.Title = "Wiring, revised";
            // Client-to-server direction: the edited lesson XML reaches the server's
            // UpdateLessonXML handler with its new title.
            client.UpdateLessonXML(edited.ToXmlString());
            Assert.Equal("lesson from client Wiring, revised", WaitFor(seen));
            client.UpdateStoryboardXML(client.GetStoryboard(scribe.SBID(0)).ToXmlString(true));
            Assert.Equal("storyboard from client Tools", WaitFor(seen));
            client.SelectStoryboard(scribe.SBID(0));
            Assert.Equal("select " + scribe.SBID(0), WaitFor(seen));

            scribe.Server.StopServer();
            // Stopping the server sends Shutdown, but CloseReceived stays false; closing the
            // project in the last test sets it.
            Assert.Equal("shutdown", WaitFor(seen));
            Assert.False(client.CloseReceived);
        }

        [Fact]
        public void ARegisteredFolderIsServedAndNothingOutsideIt()
        {
            using var scribe = new Scribe();
            var help = Directory.CreateDirectory(Path.Combine(scribe.Folder, "help")).FullName;
            File.WriteAllText(Path.Combine(help, "index.html"), "<h1>Help</h1>");
            var props = new PersistedPropertiesCollection("properties");
            props.SetString("ApplicationID", "$HELP");
            props.SetInt("ApplicationType", (int)ApplicationTypes.ImpressionHelp);
            props.SetString("ApplicationFilename", Path.Combine(help, "index.html"));

            // Launching a help application registers the folder of its ApplicationFilename under
            // its ApplicationID.
            scribe.Server.LaunchApplication(new ConnectApp(1, props), scribe.Lesson.LessonID, null, 0);

            Assert.True(scribe.Server.ApplicationIsRunning("$HELP"));
            using var http = new HttpClient();
            var root = "http://127.0.0.1:" + scribe.Server.Port + "/";
            // Files of that folder are served under /{ApplicationID}/.
            Assert.Equal("<h1>Help</h1>", http.GetStringAsync(root + "$HELP/index.html").Result);
            // Scribe's views load the page as http://localhost:{port}/{appId}/index.html.
            Assert.Equal("<h1>Help</h1>", http.GetStringAsync("http://localhost:" + scribe.Server.Port + "/$HELP/index.html").Result);
            // An encoded "../" aimed at project.mdb in the parent folder gets 404, as does an
            // application ID that was never registered.
            Assert.Equal(HttpStatusCode.NotFound, http.GetAsync(root + "$HELP/..%2Fproject.mdb").Result.StatusCode);
            Assert.Equal(HttpStatusCode.NotFound, http.GetAsync(root + "$OTHER/index.html").Result.StatusCode);
        }

        [Fact]
        public void ALaunchedProgramTakesTheOpenProjectThroughConnectInterface()
        {
            using var scribe = new Scribe();
            var argsFile = Path.Combine(scribe.Folder, "args.txt");
            var script = Path.Combine(scribe.Folder, "packager.sh");
            // The script writes its own path and arguments to a .part file and then renames it, so
            // the poll below never reads a half-written file.
            File.WriteAllText(script, "#!/bin/sh\necho \"$0\" \"$@\" > '" + argsFile + ".part' && mv '" + argsFile + ".part' '" + argsFile + "'\n");
            // File.SetUnixFileMode throws on Windows, so this test runs only on Unix-like systems.
            File.SetUnixFileMode(script, UnixFileMode.UserRead | UnixFileMode.UserWrite | UnixFileMode.UserExecute);
            var props = new PersistedPropertiesCollection("properties");
            props.SetString("ApplicationID", "$PACKAGER");
            props.SetInt("ApplicationType", (int)ApplicationTypes.ConnectServer);
            props.SetString("ApplicationFilename", script);

            scribe.Server.LaunchApplication(new ConnectApp(1, props), scribe.Lesson.LessonID, scribe.SBID(0), 4242);
            // Polls up to 100 times at 50 ms, five seconds in all, for the renamed file.
            for (int i = 0; i < 100 && !File.Exists(argsFile); i++) Thread.Sleep(50);
            var args = File.ReadAllText(argsFile).Trim().Split(' ');
            // Skip(1) drops the script path ($0); what remains is the server port, the application
            // ID and the 4242 passed to LaunchApplication.
            Assert.Equal(new[] { scribe.Server.Port.ToString(), "$PACKAGER", "4242" }, args.Skip(1));

            // ConnectInterface is static; loading these arguments fetches the open project from
            // the server: the file project (type 0) with Scribe's user and machine.
            ConnectInterface.Load(args);
            Assert.True(ConnectInterface.UseConnectSettings);
            Assert.Equal(0, ConnectInterface.DatabaseType);
            Assert.Equal(scribe.Database.Filename, ConnectInterface.MDBFilename);
            Assert.Equal("tester", ConnectInterface.CurrentUser);
            Assert.Equal("bench", ConnectInterface.CurrentMachine);

            // With only a program name and no port, the Connect settings are off and DatabaseType
            // is -1.
            ConnectInterface.Load(new[] { "packager" });
            Assert.False(ConnectInterface.UseConnectSettings);
            Assert.Equal(-1, ConnectInterface.DatabaseType);
        }

        [Fact]
        public void AnSqlProjectIsHandedOnWithItsConnector()
        {
            // Pooling is off, so each administrative connection really closes when disposed.
            var server = new NpgsqlConnectionStringBuilder(Environment.GetEnvironmentVariable("IMPRESSION_PG")
                ?? "Host=127.0.0.1;Port=5432;Username=impression;Password=impression") { Database = "postgres", Pooling = false };
            // Ten hex digits of a GUID keep the name short and unique; the content catalog adds
            // "_c".
            var connectorCatalog = "impr_connect_" + Guid.NewGuid().ToString("N").Substring(0, 10);
            var contentCatalog = connectorCatalog + "_c";
            void Execute(string sql)
            {
                using var c = new NpgsqlConnection(server.ToString());
                c.Open();
                using var cmd = new NpgsqlCommand(sql, c);
                cmd.ExecuteNonQuery();
            }
            // The connector database has to exist before SQLConnectorDatabase validates it.
            Execute("CREATE DATABASE " + connectorCatalog);
            var connectServer = new ConnectServer();
            try
            {
                var connector = new SQLConnectorDatabase(server.Host + ":" + server.Port, connectorCatalog, server.Username, server.Password, "tester", "bench");
                Assert.True(connector.Validate(true));
                connector.MakeContentDatabase(server.Username, server.Password, contentCatalog, server.Username, server.Password, "Electrics", "");
                connectServer.StartServer(0);
                connectServer.OpenDatabase(connector.GetContentDatabase(contentCatalog));

                // Arguments in the order a launched program receives them: program name, port,
                // application ID and a trailing number.
                ConnectInterface.Load(new[] { "packager", connectServer.Port.ToString(), "$PACKAGER", "0" });

                // DatabaseType 1 marks a SQL project; instead of a file name the connector's data
                // source, catalog and credentials are passed on, with the content catalog.
                Assert.Equal(1, ConnectInterface.DatabaseType);
                Assert.Equal((server.Host + ":" + server.Port, connectorCatalog, server.Username, server.Password, contentCatalog),
                    (ConnectInterface.ConnectorDataSource, ConnectInterface.ConnectorCatalog, ConnectInterface.ConnectorUsername, ConnectInterface.ConnectorPassword, ConnectInterface.ContentCatalog));
            }
            finally
            {
                connectServer.StopServer();
                // Pools are cleared and content is dropped before its connector, with FORCE ending
                // any sessions left open.
                NpgsqlConnection.ClearAllPools();
                Execute("DROP DATABASE IF EXISTS " + contentCatalog + " WITH (FORCE)");
                Execute("DROP DATABASE IF EXISTS " + connectorCatalog + " WITH (FORCE)");
            }
        }

        [Fact]
        public void ClosingTheProjectTellsALaunchedProgramToClose()
        {
            using var scribe = new Scribe();
            var script = Path.Combine(scribe.Folder, "report.sh");
            // The script sleeps 30 seconds, so it is still running when the project closes.
            File.WriteAllText(script, "#!/bin/sh\nsleep 30\n");
            File.SetUnixFileMode(script, UnixFileMode.UserRead | UnixFileMode.UserWrite | UnixFileMode.UserExecute);
            var props = new PersistedPropertiesCollection("properties");
            props.SetString("ApplicationID", "$REPORT_GENERATOR");
            props.SetInt("ApplicationType", (int)ApplicationTypes.ConnectServer);
            props.SetString("ApplicationFilename", script);
            var app = new ConnectApp(1, props);
            scribe.Server.LaunchApplication(app, scribe.Lesson.LessonID, scribe.SBID(0), 0);
            Assert.True(scribe.Server.ApplicationIsRunning("$REPORT_GENERATOR"));
            var seen = new BlockingCollection<string>();
            // Connecting under the launched program's ID ties this client to that application.
            var client = scribe.Connect("$REPORT_GENERATOR");
            client.Shutdown += (s, e) => seen.Add("shutdown");
            client.Subscribe();

            // Closing the project, not stopping the server, is what the launched program is told
            // about.
            scribe.Server.CloseDatabase();

            Assert.Equal("shutdown", WaitFor(seen));
            // Unlike a server stop, closing the project sets CloseReceived.
            Assert.True(client.CloseReceived);
            // After the close no lesson is active, so the ID is empty.
            Assert.Equal("", client.GetCoreInformation().ActiveLessonID);
            // The sleeping script is killed so it does not outlive the test.
            app.Process.Kill();
        }
    }
}
