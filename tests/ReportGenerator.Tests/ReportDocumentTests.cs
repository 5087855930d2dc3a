using System;
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using Impression.Connect;
using Impression.Persistence;
using ReportGenerator;
using Xunit;

namespace ReportGenerator.Tests
{
    /// <summary>
    /// ReportDocument writes the Word report of a storyboard or of a lesson of the data layer; the
    /// result is read back with OpenXml.
    /// </summary>
    public class ReportDocumentTests : IDisposable
    {
        // A 1x1 PNG.
        private static readonly byte[] Png = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mNk+M9QDwADhgGAWjR9awAAAABJRU5ErkJggg==");
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "rg-report-" + Path.GetRandomFileName());

        public ReportDocumentTests()
        {
            Directory.CreateDirectory(_folder);
            File.WriteAllBytes(Path.Combine(_folder, "logo.png"), Png);
        }

        public void Dispose()
        {
            Directory.Delete(_folder, true);
        }

        private static Storyboard MakeStoryboard(string sbid, string type, string narration)
        {
            Storyboard storyboard = new Storyboard { SBID = sbid, SBType = type, Title = sbid };
            storyboard.Properties.SetString("Narration", narration);
            return storyboard;
        }

        private Lesson MakeLesson()
        {
            Lesson lesson = new Lesson("Safety", true);
            lesson.Storyboards.Add(MakeStoryboard("sb1", "Video", "First narration"));
            lesson.Storyboards.Add(MakeStoryboard("sb2", "Quiz", "Second narration"));
            lesson.Maps.DefaultMap.Append("sb1");
            lesson.Maps.DefaultMap.Append("sb2");
            return lesson;
        }

        private ProjectData MakeProject()
        {
            ProjectData project = new ProjectData { ReportName = "Lesson report" };
            project.ReportSettings.UseHeader = true;
            project.ReportSettings.UseFooter = true;
            project.ReportSettings.ShowPageNumbers = true;
            project.ReportSettings.PageBreakRule = PageBreakRules.AfterStoryboard;
            project.Header.Add(new ParagraphElement("Lesson report header"));
            project.Footer.Add(new ParagraphElement("Lesson report footer"));

            ParagraphElement narration = new ParagraphElement("Narration: [N]");
            ParagraphData data = new ParagraphData("[N]") { DataType = DataTypes.Text, PropertyType = PropertyTypes.Common };
            data.PropertyQuery.PropertyName = "Narration";
            narration.ParagraphDataCollection.Add(data);
            ColumnElement text = new ColumnElement { Width = 50 };
            text.Children.Add(narration);
            ColumnElement picture = new ColumnElement { Width = 50 };
            picture.Children.Add(new GraphicElement(Path.Combine(_folder, "logo.png")) { GraphicSource = GraphicSourceTypes.File });
            RowElement row = new RowElement();
            row.Children.Add(text);
            row.Children.Add(picture);
            project.Templates.Add(new DocumentTemplate("ALL", new DocumentFormatCollection { row }));
            project.Templates.Add(new DocumentTemplate("Video", new DocumentFormatCollection { new ParagraphElement("Video storyboard") }));
            return project;
        }

        private string Write(Action<ProjectData, WordprocessingDocument> process, Lesson lesson, Storyboard current)
        {
            ProjectData project = MakeProject();
            ProjectVariables.ProjectData = project;
            ConnectionInformation.CoreInfo = new CoreInformation
            {
                ActiveLessonID = lesson.LessonID,
                ActiveLesson = new LessonInformation { LessonID = lesson.LessonID, MediaPath = _folder, Tokens = new PersistedPropertiesCollection("tokens") }
            };
            ConnectionInformation.Lesson = lesson;
            ConnectionInformation.Storyboard = current;
            string path = Path.Combine(_folder, "report.docx");
            using (WordprocessingDocument document = WordprocessingDocument.Create(path, DocumentFormat.OpenXml.WordprocessingDocumentType.Document))
            {
                document.AddMainDocumentPart();
                process(project, document);
                document.Save();
            }
            return path;
        }

        [WindowsFact]
        public void StoryboardReportHasHeaderFooterRowColumnsTokenAndGraphic()
        {
            Lesson lesson = MakeLesson();
            string path = Write((p, d) => ReportDocument.ProcessStoryboard(p, d, _folder), lesson, lesson.Storyboards["sb1"]);

            using (WordprocessingDocument document = WordprocessingDocument.Open(path, false))
            {
                Body body = document.MainDocumentPart.Document.Body;
                TableRow row = Assert.Single(body.Descendants<TableRow>());
                Assert.Equal(2, row.Elements<TableCell>().Count());
                Assert.Contains("Narration: First narration", body.InnerText);
                Assert.Contains("Video storyboard", body.InnerText);
                Assert.Single(body.Descendants<Drawing>());
                Assert.Single(document.MainDocumentPart.ImageParts);
                Assert.Contains("Lesson report header", document.MainDocumentPart.HeaderParts.Single().Header.InnerText);
                Assert.Contains("Lesson report footer", document.MainDocumentPart.FooterParts.Single().Footer.InnerText);
                Assert.Contains(document.MainDocumentPart.FooterParts.Single().Footer.Descendants<FieldCode>(), f => f.Text.StartsWith("PAGE"));
                Assert.IsType<SectionProperties>(body.LastChild);
            }
        }

        [WindowsFact]
        public void LessonReportHasEachStoryboardWithAPageBreakBetween()
        {
            Lesson lesson = MakeLesson();
            string path = Write((p, d) => ReportDocument.ProcessLesson(p, d, _folder), lesson, null);

            using (WordprocessingDocument document = WordprocessingDocument.Open(path, false))
            {
                Body body = document.MainDocumentPart.Document.Body;
                string text = body.InnerText;
                Assert.True(text.IndexOf("First narration", StringComparison.Ordinal) < text.IndexOf("Second narration", StringComparison.Ordinal));
                // Only the Video storyboard has a type template.
                Assert.Single(body.Descendants<Text>(), t => t.Text.Contains("Video storyboard"));
                Assert.Equal(2, body.Descendants<Table>().Count());
                // A break after each storyboard but the last.
                Assert.Single(body.Descendants<Break>(), b => b.Type?.Value == BreakValues.Page);
            }
        }
    }
}
