/*
 * Data model for report-wide page and formatting options, where each property starts from an
 * initializer or, for bools and enums, from the type's zero value.
 */
using Impression.Persistence;
using System.Collections.Generic;
using WpfColorFontDialog;

namespace ReportGenerator
{
    /// <summary>
    /// ReportSettings represents the settings data model required for a report
    /// </summary>

    public class ReportSettings
    {
        public bool UseHeader { get; set; }
        public bool UseFooter { get; set; }
        /// <summary>
        /// A .NET custom date format string whose default gives a two-digit month, a two-digit day
        /// and a four-digit year separated by slashes.
        /// </summary>
        public string DateTimeFormat { get; set; } = "MM/dd/yyyy";
        public PageOrientation Orientation { get; set; }
        public PaperSizes PaperSize { get; set; }
        public FontInfo DefaultFont { get; set; } = new FontInfo();
        public double HeaderFooterMargin { get; set; } = .5;
        public bool EnableSpellCheck { get; set; } = true;
        public bool ShowPageNumbers { get; set; }
        public PageNumberLocations PageNumberLocation { get; set; } = PageNumberLocations.Footer;
        public PageBreakRules PageBreakRule { get; set; } = PageBreakRules.Manual;
        /// <summary>
        /// Starts as an empty list rather than null, so items can be added without first creating
        /// it.
        /// </summary>
        public List<string> AllTemplateExclusions { get; set; } = new List<string>();
    }
}
