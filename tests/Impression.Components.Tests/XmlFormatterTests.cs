/*
 * Checks XmlFormatter: how output flags decide the declaration and indentation of a formatted
 * document, where the flags are read from, and that a lone storyboard can be wrapped in a lesson
 * that parses back.
 */
using System.Xml;
using Impression.Components;
using Impression.Persistence;
using Xunit;

namespace Impression.Components.Tests
{
    public class XmlFormatterTests
    {
        /// <summary>
        /// Starts with a utf-16 declaration, so the tests can see whether it is dropped or
        /// replaced.
        /// </summary>
        const string Source = "<?xml version=\"1.0\" encoding=\"utf-16\"?><lesson><storyboard title=\"a\" /></lesson>";

        [Fact]
        public void PlainOutputDropsTheOldDeclarationAndDoesNotIndent()
        {
            XmlDocument doc = XmlFormatter.GetFormattedXml(Source, XmlOutputFlags.None);

            // With no flags the declaration is gone and no whitespace is added between elements.
            Assert.Equal("<lesson><storyboard title=\"a\" /></lesson>", doc.OuterXml);
        }

        [Fact]
        public void PrettyprintIndentsWithTabsAndProcessingInstructionsAddAUtf8Declaration()
        {
            XmlDocument doc = XmlFormatter.GetFormattedXml(Source, XmlOutputFlags.Prettyprint | XmlOutputFlags.IncludeProcessingInstructions);

            Assert.StartsWith("<?xml version=\"1.0\" encoding=\"utf-8\"?>", doc.OuterXml);
            // Line endings are normalized first, so the check holds whether CRLF or LF is written.
            Assert.Contains("<lesson>\n\t<storyboard", doc.OuterXml.Replace("\r\n", "\n"));
        }

        [Fact]
        public void FlagsComeFromTheExportSettingsElseTheDefault()
        {
            PersistedPropertiesCollection project = new PersistedPropertiesCollection("properties");
            // Without project properties the default flags are returned.
            Assert.Equal(XmlFormatter.DefaultFlags, XmlFormatter.GetXmlOutputFlags(null));

            PersistedPropertiesCollection export = new PersistedPropertiesCollection("Export");
            // The integer stored under Export/LessonXMLOutputFlags is expected to read back as
            // exactly these two flags.
            export.SetInt("LessonXMLOutputFlags", 0xC0, EncodingTypes.None);
            project.SetPPC("Export", export, EncodingTypes.None);

            Assert.Equal(XmlOutputFlags.Prettyprint | XmlOutputFlags.IncludeProcessingInstructions, XmlFormatter.GetXmlOutputFlags(project));
        }

        [Fact]
        public void AStoryboardCanBeWrappedInALessonOfItsTitle()
        {
            Storyboard sb = new Storyboard { Title = "Alone", SBType = "title" };

            // The true argument asks for the wrapper; the result parses as a lesson named after
            // the storyboard, which holds it under the same SBID and in the default map.
            XmlDocument doc = XmlFormatter.GetFormattedXml(sb, XmlOutputFlags.None, true);
            Lesson lesson = Lesson.FromXml(doc.OuterXml);

            Assert.Equal("Alone", lesson.Title);
            Assert.True(lesson.Maps.DefaultMap.Contains(sb.SBID));
            Assert.Equal("Alone", lesson.Storyboards[sb.SBID].Title);
        }
    }
}
