/*
 * Pairs a storyboard type name with the document format collection used for it, and ProjectData
 * keeps a list of these as its Templates.
 */
using System.Windows.Controls;
using Impression.Persistence;
using DocumentFormat.OpenXml.Office.Word;
using ReportGenerator.UserControls;

namespace ReportGenerator
{
    public class DocumentTemplate
    {
        public string StoryboardType { get; set; }
        public DocumentFormatCollection DocumentFormatCollection { get; set; }

        /// <summary>
        /// Both arguments are stored as given, with no null checks.
        /// </summary>
        public DocumentTemplate(string storyboardType, DocumentFormatCollection documentFormatCollection)
        {
            this.StoryboardType = storyboardType;
            this.DocumentFormatCollection = documentFormatCollection;
        }
    }
}
