/*
 * Creates project databases in a temporary file from chosen legacy settings, reloads their
 * properties and runs TemplateLayoutConverter on them. Each run waits up to thirty seconds for the
 * completion callback, collecting every storyboard layout by title along the way. Other tests read
 * a template layout out of a saved project into LayoutParser, reject a layout with another root
 * element, and get and set template titles with TemplateParser's static helpers on an
 * HtmlAgilityPack document. NewProject rewrites the same file path each time, so a test works with
 * one project at a time.
 */
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Xml.Linq;
using HtmlAgilityPack;
using Impression.DB;
using Impression.Persistence;
using Xunit;

namespace ImpressionScribe.Tests
{
    /// <summary>
    /// Storyboard templates and layouts of a project made with the data layer: the legacy settings
    /// converted to layouts, the layout read for the assistants, the template title of an import.
    /// TemplateParser's instances report load errors in a WPF message box, so only its title
    /// functions (what the template import calls) run here.
    /// </summary>
    public sealed class TemplateLayoutTests : IDisposable
    {
        private readonly string _path = Path.Combine(Path.GetTempPath(), "scribe-templates-" + Guid.NewGuid().ToString("N") + ".mdb");

        public void Dispose() { File.Delete(_path); }

        private MDBContentDatabase NewProject(PersistedPropertiesCollection props)
        {
            // The file is emptied before each project, and Validate(true) must succeed on it
            // before the properties are saved.
            File.WriteAllBytes(_path, new byte[0]);
            var db = new MDBContentDatabase(_path);
            Assert.True(db.Validate(true));
            db.Course.SaveProjectProperties(props);
            return db;
        }

        private static PersistedPropertiesCollection Section(PersistedPropertiesCollection props, string name)
        {
            // Section creates a named sub-collection, attaches it to the parent and returns it, so
            // values can be set on it or further sections nested under it.
            var section = new PersistedPropertiesCollection(name);
            props.SetPPC(name, section);
            return section;
        }

        [Fact]
        public async Task LegacyProject_ConvertsTypesToLayouts_AndDropsFlashVideo()
        {
            var legacy = new PersistedPropertiesCollection("properties");
            // Three legacy types are listed; mcText and FlashVideo get their own sections under
            // sbTypeSpecific below, while Menu gets none.
            Section(legacy, "General").SetString("StoryboardTypes", "Multiple-Choice Text;FlashVideo;Menu;");
            Section(legacy, "sbGeneral").SetBoolean("SupportsObjectiveID", true);
            var specific = Section(legacy, "sbTypeSpecific");
            Section(specific, "mcText");
            Section(specific, "FlashVideo");
            var db = NewProject(legacy);

            // The converter works on the properties read back from the database, not on the
            // collection built above.
            var props = db.Course.GetProjectProperties();
            var converter = new TemplateLayoutConverter(props);
            var layouts = new ConcurrentDictionary<string, StoryboardLayoutConversionCompleteEventArgs>();
            var done = new TaskCompletionSource<bool>();
            // Results go into a ConcurrentDictionary and the end is signalled through a
            // TaskCompletionSource, so the test can await the conversion however its callbacks are
            // scheduled.
            converter.StoryboardLayoutConversionComplete = (s, e) => layouts[e.StoryboardTitle] = e;
            converter.DatabaseConversionComplete = (s, e) => done.TrySetResult(e.Success);
            converter.BeginConversion();

            // WaitAsync throws TimeoutException after thirty seconds, so a conversion that never
            // reports completion fails the test rather than hanging it.
            Assert.True(await done.Task.WaitAsync(TimeSpan.FromSeconds(30)));
            Assert.Equal(TemplateLayoutConverter.StoryboardConversionStatus.Success, layouts["Multiple-Choice Text"].Status);
            Assert.Contains("propertyName=\"Distractor1\"", layouts["Multiple-Choice Text"].Layout);
            // Layouts are keyed by display title: the type listed as FlashVideo reports as "Flash
            // Video", and its status is Unsupported.
            Assert.Equal(TemplateLayoutConverter.StoryboardConversionStatus.Unsupported, layouts["Flash Video"].Status);
            Assert.Equal(TemplateLayoutConverter.StoryboardConversionStatus.Success, layouts["Menu"].Status);
            // After conversion the type-specific section is gone and Flash Video is dropped from
            // the type list, which is read here under the name "general".
            Assert.Null(props.GetPPC("sbTypeSpecific"));
            Assert.Equal("Multiple-Choice Text;Menu;", props.GetPPC("general").GetString("StoryboardTypes", ""));
            // SupportsObjectiveID in sbGeneral turns into an ObjectiveID field in the common
            // layout, whose category attribute is "other".
            var common = XElement.Parse(props.GetPPC("sbGeneral").GetString("CommonLayout", ""));
            Assert.Equal("other", (string)common.Attribute("category"));
            Assert.Contains(common.Elements(), e => (string)e.Attribute("propertyName") == "ObjectiveID");
        }

        /// <summary>Saves the legacy settings as a project, converts its reloaded settings and
        /// waits for the end: the conversion's result, the converted settings, the layouts by title.</summary>
        private async Task<(bool Success, PersistedPropertiesCollection Props, ConcurrentDictionary<string, StoryboardLayoutConversionCompleteEventArgs> Layouts)> ConvertLegacy(PersistedPropertiesCollection legacy)
        {
            var layouts = new ConcurrentDictionary<string, StoryboardLayoutConversionCompleteEventArgs>();
            var done = new TaskCompletionSource<bool>();
            var props = NewProject(legacy).Course.GetProjectProperties();
            new TemplateLayoutConverter(props)
            {
                StoryboardLayoutConversionComplete = (s, e) => layouts[e.StoryboardTitle] = e,
                DatabaseConversionComplete = (s, e) => done.TrySetResult(e.Success)
            }.BeginConversion();
            return (await done.Task.WaitAsync(TimeSpan.FromSeconds(30)), props, layouts);
        }

        /// <summary>Legacy settings with these storyboard types and an sbGeneral section, given out too.</summary>
        private static PersistedPropertiesCollection Legacy(string storyboardTypes, out PersistedPropertiesCollection sbGeneral)
        {
            var legacy = new PersistedPropertiesCollection("properties");
            Section(legacy, "General").SetString("StoryboardTypes", storyboardTypes);
            sbGeneral = Section(legacy, "sbGeneral");
            return legacy;
        }

        [Fact]
        public async Task LegacyUser1Field_KeepsItsOwnProperty_BesideReferences()
        {
            var legacy = Legacy("Menu;", out var sbGeneral);
            // References and User1 are both enabled, so the common layout must hold both fields in
            // that order, with User1 last and carrying its caption.
            sbGeneral.SetBoolean("SupportsReferences", true);
            sbGeneral.SetBoolean("SupportsUser1", true);
            sbGeneral.SetString("User1Caption", "Reviewer:");

            var result = await ConvertLegacy(legacy);

            Assert.True(result.Success);
            var common = XElement.Parse(result.Props.GetPPC("sbGeneral").GetString("CommonLayout", ""));
            Assert.Equal(new[] { "References", "User1" }, common.Elements().Select(e => (string)e.Attribute("propertyName")));
            Assert.Equal("Reviewer:", (string)common.Elements().Last().Attribute("caption"));
        }

        [Fact]
        public async Task LegacyListNamesWithAmpersandOrBrackets_BecomeListItems()
        {
            var legacy = Legacy("Placeholder;Simulation;", out var sbGeneral);
            sbGeneral.SetBoolean("SupportsConfiguration", true);
            sbGeneral.SetString("ConfigurationType", "SingleSelect");
            // The configuration names contain XML-special characters; as listItem text they come
            // back unescaped through XElement.Value.
            sbGeneral.SetString("Configurations", "R&D;Sales <EU>;");
            var specific = Section(legacy, "sbTypeSpecific");
            // The placeholder types have no trailing semicolon, unlike the configuration list, and
            // both forms yield exactly two items.
            Section(specific, "Placeholder").SetString("PlaceholderTypes", "Drag & drop;Hot spot");
            var simulation = Section(specific, "Simulation");
            simulation.SetBoolean("SupportsSimulationTypes", true);
            simulation.SetString("SimulationTypes", "Show <me>;Try me");

            var result = await ConvertLegacy(legacy);

            Assert.True(result.Success);
            var common = XElement.Parse(result.Props.GetPPC("sbGeneral").GetString("CommonLayout", ""));
            Assert.Equal(new[] { "R&D", "Sales <EU>" }, common.Descendants("listItem").Select(e => e.Value));
            Assert.Equal(new[] { "Drag & drop", "Hot spot" }, XElement.Parse(result.Layouts["Placeholder"].Layout).Descendants("listItem").Select(e => e.Value));
            Assert.Equal(new[] { "Show <me>", "Try me" }, XElement.Parse(result.Layouts["Simulation"].Layout).Descendants("listItem").Select(e => e.Value));
        }

        [Fact]
        public void TemplateLayout_ParsedForTheAssistant_KeepsDescribedFieldsOnly()
        {
            var props = new PersistedPropertiesCollection("properties");
            var quiz = Section(Section(props, "Templates"), "Quiz");
            // Of the four top-level items, the spacer has no property name and notes has no
            // description, so only question, found inside its group, and shuffle reach the plan.
            quiz.SetString("Layout",
                "<Layout category=\"question\">" +
                "<Group><description>Question block</description><TextField propertyName=\"question\"><description>The question text</description></TextField></Group>" +
                "<Spacer><description>gap</description></Spacer>" +
                "<Checkbox propertyName=\"shuffle\"><meta name=\"required\"> TRUE </meta></Checkbox>" +
                "<TextField propertyName=\"notes\" />" +
                "</Layout>");
            var db = NewProject(props);

            // The layout is read back from the saved project, so it passes through the database
            // before parsing.
            string layout = db.Course.GetProjectProperties().GetPPC("Templates").GetPPC("Quiz").GetString("Layout", "");
            LayoutPlanElement plan = LayoutParser.ParseLayout(layout);

            Assert.Equal(new[] { "question", "shuffle" }, plan.Children.Select(c => c.PropertyName));
            Assert.Equal("The question text", plan.Children[0].Description);
            // The required meta value is padded with spaces and upper-cased, yet it still reads as
            // true.
            Assert.True(plan.Children[1].IsRequired);
            // The JSON form names each field's property with a PropertyName key.
            Assert.Contains("\"PropertyName\": \"shuffle\"", LayoutParser.ParseLayoutToJson(layout));
        }

        [Fact]
        public void LayoutWithAnotherRoot_IsRejected()
        {
            // Only a Layout root element is accepted.
            Assert.Throws<InvalidOperationException>(() => LayoutParser.ParseLayout("<Form><TextField propertyName=\"a\"/></Form>"));
        }

        [Fact]
        public void TemplateTitle_MissingIsReported_AndSetBeforeTheViewer()
        {
            // The template settings for HtmlAgilityPack are applied before the document is loaded.
            TemplateParser.ConfigureHtmlAgilityPackForTemplates();
            var doc = new HtmlDocument();
            doc.LoadHtml("<html><body><div id=\"viewer\"></div><storyboard-definition></storyboard-definition></body></html>");
            // The document has a viewer div but no title, so the NO_TITLE value comes back.
            Assert.Equal(TemplateParser.NO_TITLE, TemplateParser._getTitle(doc));

            TemplateParser._setTitle(doc, "Quiz 2");

            Assert.Equal("Quiz 2", TemplateParser._getTitle(doc));
            // Setting the title leaves a meta element directly before the node that HTML_PATH
            // selects.
            Assert.Equal("meta", doc.DocumentNode.SelectSingleNode(TemplateParser.HTML_PATH).PreviousSibling.Name);
        }
    }
}
