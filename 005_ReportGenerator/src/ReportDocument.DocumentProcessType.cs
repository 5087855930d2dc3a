/*
 * Adds to the partial ReportDocument class a nested enum that tells two processing kinds apart,
 * Lesson and Storyboard.
 */
using System.Windows.Documents;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Validation;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using Impression.DB.Helpers;
using Impression.Persistence;
using Paragraph = DocumentFormat.OpenXml.Wordprocessing.Paragraph;
using System.Windows;
using System.Windows.Controls;
using static ReportGenerator.ReportDocument;
using Xceed.Wpf.Toolkit;
using DocumentFormat.OpenXml.Drawing.Diagrams;
using DocumentFormat.OpenXml.Drawing.Charts;

namespace ReportGenerator
{
    public partial class ReportDocument
    {
        public enum DocumentProcessType
        {
            /// <summary>
            /// The explicit values 0 and 1 keep numeric casts or stored numbers meaning the same
            /// member even if the members are reordered.
            /// </summary>
            Lesson = 0,
            Storyboard = 1
        }
    }
}
