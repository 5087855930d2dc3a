using System;
using System.IO;
using Impression.Persistence;

namespace Impression.Connect
{
    /// <summary>
    /// How the connect server starts an application. The values are the ones stored in the
    /// project's connect applications ("ApplicationType"): the manager dialog offers 1, 2 and 3.
    /// </summary>
    public enum ApplicationTypes
    {
        /// <summary>A page: its folder is served and the page is opened in the browser.</summary>
        Browser = 1,
        /// <summary>A program started with the port, its application ID and Scribe's window, so that it connects back.</summary>
        ConnectServer = 2,
        /// <summary>A page Scribe shows itself (help, live preview): its folder is served, nothing is started.</summary>
        ImpressionHelp = 3
    }

    /// <summary>One registered companion application, as the project's connect settings describe it.</summary>
    public class ConnectApp
    {
        public ConnectApp(int version, PersistedPropertiesCollection appInfo)
        {
            Version = version;
            appInfo = appInfo ?? new PersistedPropertiesCollection("properties");
            ApplicationID = appInfo.GetString("ApplicationID", "");
            if (ApplicationID == "") ApplicationID = Guid.NewGuid().ToString();
            ApplicationFilename = appInfo.GetString("ApplicationFilename", "");
            ApplicationType = (ApplicationTypes)appInfo.GetInt("ApplicationType", (int)ApplicationTypes.Browser);
            KeepAppOpen = appInfo.GetBoolean("KeepAppOpen", false);
        }

        public int Version { get; }
        public string ApplicationID { get; }
        public string ApplicationFilename { get; internal set; }
        public ApplicationTypes ApplicationType { get; }

        /// <summary>When false the program is closed with the project.</summary>
        public bool KeepAppOpen { get; }

        /// <summary>The folder served under /{ApplicationID}/: the file's folder, or the folder itself.</summary>
        internal string Folder => Directory.Exists(ApplicationFilename) ? ApplicationFilename : Path.GetDirectoryName(ApplicationFilename);

        /// <summary>The program started for it, for programs only.</summary>
        internal System.Diagnostics.Process Process { get; set; }
    }
}
