/*
 * Holds one report project, meaning its name, settings, header, per-storyboard templates and
 * footer, in a shape that Newtonsoft.Json serializes.
 */
using WpfColorFontDialog;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace ReportGenerator
{
    public class ProjectData
    {
        public string ReportName { get; set; }
        /// <summary>
        /// FilePath is left out of the JSON, so a deserialized project starts with an empty
        /// FilePath.
        /// </summary>
        [JsonIgnore]
        public string FilePath { get; set; } = string.Empty;
        public string LastModified { get; set; }
        public ReportSettings ReportSettings { get; set; } = new ReportSettings();
        public DocumentFormatCollection Header { get; set; } = new DocumentFormatCollection();
        public List<DocumentTemplate> Templates { get; set; } = new List<DocumentTemplate>();
        public DocumentFormatCollection Footer { get; set; } = new DocumentFormatCollection();
    }
}
