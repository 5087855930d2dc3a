using System;
using System.IO;
using System.Linq;
using System.Reflection;
using Newtonsoft.Json;
using ReportGenerator;
using Xunit;

namespace ReportGenerator.Tests
{
    /// <summary>
    /// The .irpt report file: JSON with $type names (TypeNameHandling.Auto), written and read by
    /// JsonToBinarySaver; MainWindow.EnsureReportTypes refuses a file naming a type from elsewhere
    /// before it is deserialized.
    /// </summary>
    public class ReportFileTests
    {
        private static readonly JsonSerializerSettings Settings = new JsonSerializerSettings { TypeNameHandling = TypeNameHandling.Auto };

        private static void EnsureReportTypes(string json)
        {
            MethodInfo ensure = Type.GetType("ReportGenerator.MainWindow, ReportGenerator", true)
                .GetMethod("EnsureReportTypes", BindingFlags.NonPublic | BindingFlags.Static);
            try
            {
                ensure.Invoke(null, new object[] { json });
            }
            catch (TargetInvocationException ex)
            {
                throw ex.InnerException;
            }
        }

        [WindowsFact]
        public void ReportSavesAndLoadsWithTemplatesAndSettings()
        {
            ProjectData project = new ProjectData { ReportName = "Lesson report" };
            project.ReportSettings.UseHeader = true;
            project.ReportSettings.PaperSize = PaperSizes.A4;
            project.ReportSettings.AllTemplateExclusions.Add("Quiz");
            project.Header.Add(new ParagraphElement("Header %DATE%"));
            RowElement row = new RowElement();
            row.Children.Add(new ColumnElement { Width = 100 });
            project.Templates.Add(new DocumentTemplate("Video", new DocumentFormatCollection { row, new PageBreakElement() }));
            string path = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ".irpt");
            try
            {
                JsonToBinarySaver saver = new JsonToBinarySaver();
                saver.SaveAsIrpt(JsonConvert.SerializeObject(project, Settings), path);
                string json = saver.LoadFromIrpt(path);
                EnsureReportTypes(json);
                ProjectData loaded = JsonConvert.DeserializeObject<ProjectData>(json, Settings);

                Assert.Equal("Lesson report", loaded.ReportName);
                Assert.True(loaded.ReportSettings.UseHeader);
                Assert.Equal(PaperSizes.A4, loaded.ReportSettings.PaperSize);
                Assert.Equal(new[] { "Quiz" }, loaded.ReportSettings.AllTemplateExclusions);
                Assert.IsType<ParagraphElement>(Assert.Single(loaded.Header));
                DocumentTemplate template = Assert.Single(loaded.Templates);
                Assert.Equal("Video", template.StoryboardType);
                Assert.IsType<RowElement>(template.DocumentFormatCollection[0]);
                Assert.IsType<ColumnElement>(Assert.Single(((RowElement)template.DocumentFormatCollection[0]).Children));
                Assert.IsType<PageBreakElement>(template.DocumentFormatCollection[1]);
            }
            finally
            {
                File.Delete(path);
            }
        }

        [WindowsFact]
        public void ForeignTypeIsRefused()
        {
            string json = "{\"ReportName\":\"x\",\"Header\":[{\"$type\":\"System.IO.FileInfo, System.IO.FileSystem\",\"OriginalPath\":\"c:/x\"}]}";

            JsonSerializationException ex = Assert.Throws<JsonSerializationException>(() => EnsureReportTypes(json));
            Assert.Contains("System.IO.FileInfo", ex.Message);
        }
    }
}
