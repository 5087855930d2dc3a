/*
 * Checks Optimizer.OptimizeLesson one LessonOptimizeFlags value at a time, on small lessons built
 * in memory. It also checks how GetLessonOptimizeFlags reads the flags from the project's Export
 * properties. The flags cover removing empty maps, orphaned storyboards, blank properties and
 * last-modified stamps, and trimming storyboards to the properties their type declares. Tests that
 * need no project settings pass null for the project properties.
 */
using System.Linq;
using Impression.Components;
using Impression.Persistence;
using Xunit;

namespace Impression.Components.Tests
{
    public class OptimizerTests
    {
        /// <summary>
        /// Puts the storyboard both in the lesson's storyboard list and in its default map. A
        /// storyboard that is only in the list is what the orphan test expects to be removed.
        /// </summary>
        static Storyboard AddMapped(Lesson lesson, string sbType)
        {
            Storyboard sb = new Storyboard { Title = sbType, SBType = sbType };
            lesson.Storyboards.Add(sb);
            lesson.Maps.DefaultMap.Append(sb);
            return sb;
        }

        [Fact]
        public void FlagsComeFromTheExportSettingsElseTheDefault()
        {
            PersistedPropertiesCollection project = new PersistedPropertiesCollection("properties");
            // A project with no Export collection gives DefaultFlags.
            Assert.Equal(Optimizer.DefaultFlags, Optimizer.GetLessonOptimizeFlags(project));

            PersistedPropertiesCollection export = new PersistedPropertiesCollection("Export");
            // The stored int is read as a bit set. The assertion below expects 0x14 to be exactly
            // RemoveEmptyMaps combined with RemoveOrphanedStoryboards.
            export.SetInt("LessonOptimizeFlags", 0x14, EncodingTypes.None);
            project.SetPPC("Export", export, EncodingTypes.None);

            Assert.Equal(LessonOptimizeFlags.RemoveEmptyMaps | LessonOptimizeFlags.RemoveOrphanedStoryboards, Optimizer.GetLessonOptimizeFlags(project));
        }

        [Fact]
        public void RemoveEmptyMapsKeepsMapsWithStoryboards()
        {
            Lesson lesson = new Lesson("L", true);
            AddMapped(lesson, "title");
            lesson.Maps.Add(new LessonMap("empty"));

            Optimizer.OptimizeLesson(lesson, LessonOptimizeFlags.RemoveEmptyMaps, null);

            // The default map, which holds the title storyboard, stays and the empty one is gone.
            // Looking up a missing map name gives null.
            Assert.Single(lesson.Maps);
            Assert.Null(lesson.Maps["empty"]);
        }

        [Fact]
        public void RemoveOrphanedStoryboardsDropsStoryboardsOfNoMap()
        {
            Lesson lesson = new Lesson("L", true);
            Storyboard mapped = AddMapped(lesson, "title");
            lesson.Storyboards.Add(new Storyboard { Title = "orphan" });

            Optimizer.OptimizeLesson(lesson, LessonOptimizeFlags.RemoveOrphanedStoryboards, null);

            // Only the mapped storyboard's SBID remains.
            Assert.Equal(new[] { mapped.SBID }, lesson.Storyboards.Select(sb => sb.SBID));
        }

        [Fact]
        public void OptimizeStoryboardsKeepsOnlyTheTypesPropertiesAndDropsUnusedRemediation()
        {
            Lesson lesson = new Lesson("L", true);
            Storyboard title = AddMapped(lesson, "Title");
            title.Properties.SetString("TitleText", "Hi", EncodingTypes.None);
            title.Properties.SetString("NarrationText", "Say hi", EncodingTypes.None);
            // RemediationType and Question are both expected to go, since only TitleText and
            // NarrationText stay. The leftover child element is removed as well.
            title.Properties.SetString("RemediationType", "custom messages;", EncodingTypes.None);
            title.Properties.SetString("Question", "?", EncodingTypes.None);
            title.Children.Add(new ChildElement("leftover", "button"));
            Storyboard menu = AddMapped(lesson, "menu");
            ChildElement item = new ChildElement("item", "x");
            item.SetString("ItemTitle", "Go", EncodingTypes.None);
            item.SetString("Color", "red", EncodingTypes.None);
            menu.Children.Add(item);
            menu.Children.Add(new ChildElement("blank", "x"));

            Optimizer.OptimizeLesson(lesson, LessonOptimizeFlags.OptimizeStoryboards, new PersistedPropertiesCollection("properties"));

            Assert.Equal(new[] { "TitleText", "NarrationText" }, title.Properties.PropertyNames);
            Assert.Empty(title.Children);
            // Of the menu's two children, the blank one is dropped. The one with a title survives
            // with element type menuItem and keeps only ItemTitle.
            Assert.Equal("menuItem", Assert.Single(menu.Children).ElementType);
            Assert.Equal(new[] { "ItemTitle" }, item.PropertyNames);
        }

        [Fact]
        public void OptimizeStoryboardsDropsCommandPropertiesTheDefinitionDoesNotDeclare()
        {
            // Builds the definitions the optimizer reads from the project, nested as
            // sbTypeSpecific, then command, then a commands list. That list holds one definition,
            // Jump, with a single field, Target.
            PersistedPropertiesCollection project = new PersistedPropertiesCollection("properties");
            ChildElement field = new ChildElement("field", "FieldDefinition");
            field.SetString("PropertyName", "Target", EncodingTypes.None);
            field.SetInt("PropertyType", 2, EncodingTypes.None);   // single line text
            ChildElement definition = new ChildElement("definition", "CommandDefinition");
            definition.SetString("CommandName", "Jump", EncodingTypes.None);
            definition.SetCEC("Fields", new ChildElementCollection("Fields") { field }, EncodingTypes.None);
            PersistedPropertiesCollection command = new PersistedPropertiesCollection("command");
            command.SetCEC("commands", new ChildElementCollection("commands") { definition }, EncodingTypes.None);
            PersistedPropertiesCollection specific = new PersistedPropertiesCollection("sbTypeSpecific");
            specific.SetPPC("command", command, EncodingTypes.None);
            project.SetPPC("sbTypeSpecific", specific, EncodingTypes.None);

            Lesson lesson = new Lesson("L", true);
            Storyboard sb = AddMapped(lesson, "command");
            // CommandType "jump" is expected to select the definition named "Jump". Target, a
            // declared field, stays along with CommandType and NarrationText, while the undeclared
            // Target2 is dropped.
            sb.Properties.SetString("CommandType", "jump", EncodingTypes.None);
            sb.Properties.SetString("Target", "sb2", EncodingTypes.None);
            sb.Properties.SetInt("Target2", 3, EncodingTypes.None);
            sb.Properties.SetInt("NarrationText", 1, EncodingTypes.None);

            Optimizer.OptimizeLesson(lesson, LessonOptimizeFlags.OptimizeStoryboards, project);

            Assert.Equal(new[] { "CommandType", "Target", "NarrationText" }, sb.Properties.PropertyNames);
        }

        [Fact]
        public void RemoveBlankPropsDropsEmptyTextAssetsAndLocationsAlsoNested()
        {
            Lesson lesson = new Lesson("L", true);
            Storyboard sb = AddMapped(lesson, "title");
            sb.Properties.SetString("Empty", "", EncodingTypes.None);
            sb.Properties.SetString("Text", "kept", EncodingTypes.None);
            sb.Properties.SetAsset("NoFile", new AssetData("", "described"), EncodingTypes.None);
            sb.Properties.SetLocation("Nowhere", new LocationData("", "", "x"), EncodingTypes.None);
            sb.Properties.SetInt("Zero", 0, EncodingTypes.None);
            ChildElement child = new ChildElement("c", "e");
            child.SetString("Blank", "", EncodingTypes.None);
            sb.Children.Add(child);

            // Empty text, an asset with an empty first argument and a location with empty first
            // arguments are expected to go, while an int of 0 counts as set. The blank string
            // inside the child element goes too.
            Optimizer.OptimizeLesson(lesson, LessonOptimizeFlags.RemoveBlankProps, null);

            Assert.Equal(new[] { "Text", "Zero" }, sb.Properties.PropertyNames);
            Assert.Empty(child.PropertyNames);
        }

        [Fact]
        public void RemoveLastModifiedDropsTheStamps()
        {
            Lesson lesson = new Lesson("L", true);
            Storyboard sb = AddMapped(lesson, "title");
            lesson.Properties.SetString("ModifiedBy", "me", EncodingTypes.None);
            lesson.Properties.SetString("Author", "me", EncodingTypes.None);
            sb.Properties.SetString("LastModified", "today", EncodingTypes.None);

            Optimizer.OptimizeLesson(lesson, LessonOptimizeFlags.RemoveLastModified, null);

            // ModifiedBy on the lesson and LastModified on the storyboard are removed, while
            // Author stays.
            Assert.Equal(new[] { "Author" }, lesson.Properties.PropertyNames);
            Assert.Empty(sb.Properties.PropertyNames);
        }
    }
}
