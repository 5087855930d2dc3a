using System;
using System.Net;
using System.Runtime.CompilerServices;
using System.Text;
using Impression.Persistence;

[assembly: InternalsVisibleTo("Impression.Connect.Tests")]

namespace Impression.DB
{
    /// <summary>
    /// The project connection of a program that Scribe's connect server started: the server's port
    /// and the program's application ID are its first two arguments, and the server answers with the
    /// open project's settings. Asked once per run; a program started otherwise uses its own settings.
    /// </summary>
    public static class ConnectInterface
    {
        private static readonly object Gate = new object();
        private static bool _asked;
        private static PersistedPropertiesCollection _settings;

        /// <summary>True when the program was started by the connect server and the server answered.</summary>
        public static bool UseConnectSettings => Settings != null;

        /// <summary>-1 none, 0 an .mdb project, 1 an SQL project.</summary>
        public static int DatabaseType => Settings?.GetInt("DatabaseType", -1) ?? -1;

        public static string ConnectorDataSource => Setting("ConnectorDataSource");
        public static string ConnectorCatalog => Setting("ConnectorCatalog");
        public static string ConnectorUsername => Setting("ConnectorUsername");
        public static string ConnectorPassword => Setting("ConnectorPassword");
        public static string ContentCatalog => Setting("ContentCatalog");
        public static string MDBFilename => Setting("MDBFilename");
        public static string CurrentUser => Setting("CurrentUser");
        public static string CurrentMachine => Setting("CurrentMachine");

        private static string Setting(string name) => Settings?.GetString(name, "") ?? "";

        private static PersistedPropertiesCollection Settings
        {
            get
            {
                lock (Gate)
                {
                    if (!_asked) Load(Environment.GetCommandLineArgs());
                    return _settings;
                }
            }
        }

        /// <summary>Asks the server named by the program's arguments for the project's settings.</summary>
        internal static void Load(string[] args)
        {
            lock (Gate)
            {
                _asked = true;
                _settings = null;
                if (args == null || args.Length < 3 || !int.TryParse(args[1], out var port)) return;
                using (var web = new WebClient { Encoding = Encoding.UTF8, Proxy = null })
                {
                    try { _settings = PersistedPropertiesCollection.FromXml(web.DownloadString("http://localhost:" + port + "/connect/settings?app=" + Uri.EscapeDataString(args[2]))); }
                    catch (WebException) { }
                }
            }
        }
    }
}
