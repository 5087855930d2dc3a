/*
 * Static state shared across the application: the open project, the active template and its name,
 * the reports folder and a dirty flag.
 */
using System;

namespace ReportGenerator
{
    public static class ProjectVariables
    {
        public static ProjectData ProjectData { get; set; } = new ProjectData();
        public static DocumentTemplate ActiveDocumentTemplate { get; set; }
        /// <summary>
        /// Holds the text NONE until another name is assigned.
        /// </summary>
        public static string CurrentTemplateName { get; set; } = "NONE";
        public static string ReportsFolder { get; set; } = String.Empty;
        public static bool IsDirty = false;
    }
}
