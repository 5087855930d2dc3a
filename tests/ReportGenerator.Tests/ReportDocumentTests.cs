/*
 * Checks that processing a storyboard with a template whose first argument is null, on a new
 * document, still leaves section properties as the body's last child. It sets the static
 * ProjectVariables.ProjectData and ConnectionInformation.Storyboard and does not reset them.
 */
using System.IO;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Wordprocessing;
using Impression.Persistence;
using ReportGenerator;
using Xunit;

namespace ReportGenerator.Tests
{
    public class ReportDocumentTests
    {
        [Fact]
        public void TemplateWithoutTypeStillGivesAReport()
        {
            ProjectVariables.ProjectData = new ProjectData();
            ConnectionInformation.Storyboard = new Storyboard { Title = "Intro", SBType = "Video" };
            using (MemoryStream stream = new MemoryStream())
            using (WordprocessingDocument document = WordprocessingDocument.Create(stream, WordprocessingDocumentType.Document))
            {
                // ProcessStoryboard writes into the main part, which a newly created package does
                // not have yet.
                document.AddMainDocumentPart();
                ReportDocument.ProcessStoryboard(ProjectVariables.ProjectData, new DocumentTemplate(null, new DocumentFormatCollection()), document, "");

                Assert.IsType<SectionProperties>(document.MainDocumentPart.Document.Body.LastChild);
            }
        }
    }
}
