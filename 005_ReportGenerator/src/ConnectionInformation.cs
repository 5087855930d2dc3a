using System;
using System.Collections.Generic;
using System.Linq;
using Impression.Connect;
using Impression.Persistence;

namespace ReportGenerator
{
    /// <summary>
    /// What the report generator knows of the running Scribe: the connector, the active lesson and
    /// storyboard, the project properties and the storyboard types. MainWindow refreshes it when the
    /// connector reports a change; ReportDocument, Detokenizer and the editors read it.
    /// </summary>
    public static class ConnectionInformation
    {
        public static ClientConnector Connector { get; set; }

        /// <summary>The last state fetched from the server: the active lesson's and storyboard's ids, the lesson's tokens and media folder.</summary>
        public static CoreInformation CoreInfo { get; set; }

        /// <summary>The active lesson with its storyboards and maps, as Scribe holds it.</summary>
        public static Lesson Lesson { get; set; }

        /// <summary>The active (or last updated) storyboard of the active lesson.</summary>
        public static Storyboard Storyboard { get; set; }

        /// <summary>The project's media folder; when empty, readers fall back to the active lesson's MediaPath.</summary>
        public static string MediaPath
        {
            get
            {
                return ProjectProperties?.GetPPC("Media", new PersistedPropertiesCollection("properties")).GetString("MediaPath", string.Empty) ?? string.Empty;
            }
        }

        public static PersistedPropertiesCollection ProjectProperties { get; set; }

        /// <summary>
        /// The project's storyboard types, kept in its general properties as one ';'-separated
        /// string. "Container" is always one of them.
        /// </summary>
        public static IEnumerable<string> StoryboardTypes
        {
            get
            {
                string types = ProjectProperties?.GetPPC("general", new PersistedPropertiesCollection("properties")).GetString("StoryboardTypes", string.Empty) ?? string.Empty;
                List<string> result = types.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries).Select(t => t.Trim()).Where(t => t.Length > 0).ToList();
                if (!result.Contains("Container", StringComparer.OrdinalIgnoreCase))
                {
                    result.Insert(0, "Container");
                }
                return result;
            }
        }

        /// <summary>
        /// Fetches the active lesson again and makes its active storyboard the current one.
        /// </summary>
        public static void RefreshActiveLesson(ClientConnector connector = null)
        {
            connector = connector ?? Connector;
            if (connector == null)
            {
                return;
            }

            CoreInfo = connector.GetCoreInformation();
            Lesson = string.IsNullOrEmpty(CoreInfo?.ActiveLessonID) ? null : connector.GetLesson(CoreInfo.ActiveLessonID);
            string sbid = CoreInfo?.ActiveSBID;
            Storyboard = Lesson != null && !string.IsNullOrEmpty(sbid) && Lesson.Storyboards.Contains(sbid)
                ? Lesson.Storyboards[sbid]
                : null;
        }

        /// <summary>
        /// Fetches one storyboard of the active lesson again and makes it the current one.
        /// </summary>
        public static void RefreshStoryboard(string sbid, ClientConnector connector = null)
        {
            connector = connector ?? Connector;
            if (connector == null || string.IsNullOrEmpty(sbid))
            {
                return;
            }

            if (Lesson == null)
            {
                RefreshActiveLesson(connector);
            }

            Storyboard storyboard = Lesson == null ? null : connector.GetStoryboard(sbid);
            if (storyboard != null)
            {
                Storyboard = storyboard;
            }
        }
    }
}
