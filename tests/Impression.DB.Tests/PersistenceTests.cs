/*
 * Checks the in-memory model with no database involved. A sample lesson is written as JSON and
 * XML, and the tests assert the exact shape readers navigate and that reading it back restores the
 * lesson. The sample's menu storyboard carries a location, nested property collections, a child
 * element collection, a canvas child and a package. Further tests cover Duplicate, the case rules
 * of the collections, and LessonMap editing and range queries.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Impression.Persistence;
using Newtonsoft.Json.Linq;
using Xunit;

namespace Impression.DB.Tests
{
    public class PersistenceTests
    {
        /// <summary>
        /// Builds the shared sample. menu's Next points at topic, Actions holds a nested Jump
        /// collection, and the default map puts topic under menu. The fixed SBIDs let the tests
        /// find storyboards by id.
        /// </summary>
        private static Lesson SampleLesson(out Storyboard menu, out Storyboard topic)
        {
            var lesson = new Lesson("Fire", "F1", "lesson-1", "doc-1", true);
            menu = new Storyboard { SBID = "sb-menu", Title = "Menu", SBType = "Menu", Category = StoryboardCategories.menu };
            topic = new Storyboard { SBID = "sb-topic", Title = "Topic", SBType = "Text", Category = StoryboardCategories.Container };
            menu.Properties.SetLocation("Next", new LocationData("sb-topic", "", ""));
            var actions = new PersistedPropertiesCollection("Actions");
            var jump = new PersistedPropertiesCollection("Jump");
            jump.SetInt("CanvasElements", 5);
            // The layout value holds markup, so serialization must keep it as text.
            jump.SetString("layout", "<Action><a/></Action>");
            actions.SetPPC("Jump", jump);
            menu.Properties.SetPPC("Actions", actions);
            var cards = new ChildElementCollection("cards");
            var card = new ChildElement("card", "Card") { ID = "ce-1" };
            card.SetString("text", "Smoke rises");
            cards.Add(card);
            menu.Properties.SetCEC("cards", cards);
            menu.Children.Add(new ChildElement("box", "canvasElement") { ID = "ce-2" });
            menu.Properties.SetPackage("HtmlFile", new PackageData("html", new AssetData("index.html", "Start page")));
            lesson.Storyboards.Add(menu);
            lesson.Storyboards.Add(topic);
            lesson.Maps.DefaultMap.Append(menu);
            lesson.Maps.DefaultMap.AppendChild(menu.SBID, topic.SBID);
            return lesson;
        }

        [Fact]
        public void LessonJsonHasTheShapeTheAssistantsReadAndRoundTrips()
        {
            // Parsed with Newtonsoft so the test walks the raw tree by key instead of going
            // through Lesson's own reader.
            JObject json = JObject.Parse(SampleLesson(out _, out _).ToJsonString(indent: true, format: false));

            Assert.Equal("lesson-1", (string)json["lessonid"]);
            JObject sb = (JObject)json["storyboards"][0];
            Assert.Equal(("sb-menu", "Menu", "menu"), ((string)sb["sbid"], (string)sb["type"], (string)sb["category"]));
            // Each property is an object under "props" with "type" and "value" keys. A location's
            // value keeps its start storyboard under "from".
            Assert.Equal("location", (string)sb["properties"]["props"]["Next"]["type"]);
            Assert.Equal("sb-topic", (string)sb["properties"]["props"]["Next"]["value"]["from"]);
            Assert.Equal("Smoke rises", (string)sb["properties"]["props"]["cards"]["value"]["children"][0]["props"]["text"]["value"]);
            // A storyboard's children sit in a collection object whose own "children" array holds
            // the elements.
            Assert.Equal("canvasElement", (string)sb["children"]["children"][0]["type"]);
            // Map items nest: topic appears inside the first item's "children", not as a second
            // top-level item.
            Assert.Equal("sb-topic", (string)json["maps"]["maps"][0]["items"][0]["children"][0]["sbid"]);

            Assert.True(Lesson.TryFromJson(json.ToString(), out Lesson back, out List<string> issues));
            Assert.Empty(issues);
            // "SB-MENU", "actions" and "jump" differ in case from the saved names, so ids and
            // property names must match without regard to case.
            Assert.Equal(5, back.Storyboards["SB-MENU"].Properties.GetPPC("actions").GetPPC("jump").GetInt("CanvasElements", 0));
            Assert.Equal("sb-menu", back.Maps.DefaultMap.ParentOf("sb-topic"));
            // Built with StoryboardCategories.Container, the storyboard is expected back with
            // StoryboardCategories.container.
            Assert.Equal(StoryboardCategories.container, back.Storyboards["sb-topic"].Category);
        }

        [Fact]
        public void LessonJsonProblemsAreReported()
        {
            // The input has two faults. Prop "x" uses "stringProp", the XML element name, as its
            // JSON type, and the map lists sbid "missing", which no storyboard has.
            string json = "{ \"lessonid\": \"l\", \"storyboards\": [ { \"sbid\": \"a\", \"type\": \"Text\", \"properties\": { \"name\": \"properties\", \"props\": { \"x\": { \"type\": \"stringProp\", \"value\": \"v\" } } } } ]," +
                          " \"maps\": { \"default\": \"primary\", \"maps\": [ { \"name\": \"primary\", \"items\": [ { \"sbid\": \"a\" }, { \"sbid\": \"missing\" } ] } ] } }";

            // Both faults are reported as issues, yet reading still succeeds, and the unrecognized
            // property is left out.
            Assert.True(Lesson.TryFromJson(json, out Lesson lesson, out List<string> issues));
            Assert.Equal(2, issues.Count);
            Assert.Contains(issues, i => i.Contains("stringProp"));
            Assert.Contains(issues, i => i.Contains("missing"));
            Assert.False(lesson.Storyboards["a"].Properties.Contains("x"));
            // Text that is not JSON fails and leaves the out lesson null.
            Assert.False(Lesson.TryFromJson("not json", out Lesson none, out _));
            Assert.Null(none);
            // An array where a storyboard object is expected gives null plus at least one error.
            Assert.Null(Storyboard.FromJson("[1]", out List<string> errors));
            Assert.NotEmpty(errors);
        }

        [Fact]
        public void XmlHasTheElementsTheReadersLookFor()
        {
            Lesson lesson = SampleLesson(out Storyboard menu, out _);
            XElement root = XElement.Parse(lesson.ToXmlString(true, false));

            XElement sb = root.Descendants("storyboard").First();
            Assert.Equal(("sb-menu", "Menu", "Menu", "menu"), ((string)sb.Attribute("sbid"), (string)sb.Attribute("title"), (string)sb.Attribute("type"), (string)sb.Attribute("category")));
            // Nested collections are ppcProp elements, identified by a name attribute, each
            // wrapping a ppc element.
            XElement actions = sb.Element("ppc").Elements("ppcProp").Single(e => (string)e.Attribute("name") == "Actions").Element("ppc");
            XElement jump = actions.Elements("ppcProp").Single().Element("ppc");
            Assert.Equal("5", (string)jump.Elements("intProp").Single(e => (string)e.Attribute("name") == "CanvasElements").Attribute("value"));
            // Value returns the element's text, so the markup string must have been written
            // escaped and not as child elements.
            Assert.Equal("<Action><a/></Action>", jump.Elements("stringProp").Single().Value);
            Assert.Equal("Smoke rises", sb.Element("ppc").Element("cecProp").Element("cec").Element("ce").Element("stringProp").Value);
            Assert.Equal("box", (string)sb.Element("cec").Element("ce").Attribute("name"));
            XElement package = sb.Element("ppc").Elements("packageProp").Single();
            // A package keeps folderName as an attribute and its asset as an assetProp, with a
            // filename attribute and a description child element.
            Assert.Equal(("html", "index.html", "Start page"), ((string)package.Attribute("folderName"), (string)package.Element("assetProp").Attribute("filename"), package.Element("assetProp").Element("description").Value));

            Lesson back = Lesson.FromXml(root.ToString());
            // Comparing the serialized properties checks the whole property tree in one assertion.
            Assert.Equal(menu.Properties.ToXmlString(), back.Storyboards[menu.SBID].Properties.ToXmlString());
            // A value of only spaces and a line break must survive formatted output and come back
            // exactly.
            menu.Properties.SetString("Gap", "  \r\n  ");
            Assert.Equal("  \r\n  ", Storyboard.FromXml(menu.ToXmlString(formatted: true)).Properties.GetString("Gap", ""));
        }

        [Fact]
        public void DuplicateGivesNewStoryboardIdsEverywhere()
        {
            Lesson lesson = SampleLesson(out Storyboard menu, out Storyboard topic);

            Lesson copy = lesson.Duplicate();

            Assert.False(copy.Storyboards.Contains(menu.SBID));
            string[] ids = copy.Maps.DefaultMap.ToArray();
            // Every id in the copy's map names a storyboard of the copy, and the reverse.
            Assert.Equal(ids.OrderBy(i => i), copy.Storyboards.Select(s => s.SBID).OrderBy(i => i));
            Storyboard newMenu = copy.Storyboards[ids[0]];
            // The menu's Next location is rewritten to topic's new id, while the original lesson
            // still points at "sb-topic".
            Assert.Equal(ids[1], newMenu.Properties.GetLocation("Next", null).StartPoint);
            Assert.Equal("sb-topic", menu.Properties.GetLocation("Next", null).StartPoint);
        }

        [Fact]
        public void CollectionsFollowTheCallersRules()
        {
            var storyboards = new StoryboardCollection();
            storyboards.Add(new Storyboard { SBID = "a", Title = "old" });
            // "A" differs from "a" only in case, so it replaces the first entry and a single
            // storyboard titled "new" remains.
            storyboards.Add(new Storyboard { SBID = "A", Title = "new" });
            Assert.Equal("new", Assert.Single(storyboards).Title);

            var ppc = new PersistedPropertiesCollection("properties");
            // A missing nested collection gives null rather than an empty one.
            Assert.Null(ppc.GetPPC("General"));
            ppc.SetPPC("general", new PersistedPropertiesCollection("general"));
            ppc.GetPPC("GENERAL").SetString("x", "1");
            // Names set as "general" and "x" are found as "General" and "X", and the stored string
            // "1" reads as the int 1.
            Assert.Equal(1, ppc.GetPPC("General").GetInt("X", 0));

            var map = new CourseMap();
            map.Append("g");
            map.AppendChild("g", "l");
            // g is top level, so its parent is "". l's top ancestor is g. In linear order g is
            // followed by l, and nothing follows l, so that gives "".
            Assert.Equal(("", "g", "l", ""), (map.ParentOf("g"), map.RelativeOf("l", "_topAncestor"), map.NextLinearOf("g"), map.NextLinearOf("l")));
        }

        [Fact]
        public void LessonMapEditsKeepTheTreeInOrder()
        {
            var map = new LessonMap("main");
            map.Append(new[] { "a", "b", "c" });
            map.AppendChild("b", new[] { "b1", "b2" });
            // Trace: a, b, c at top, b1 and b2 under b, then x after b1 and y before a. The linear
            // order is y a b b1 x b2 c.
            map.InsertAfter("b1", "x");
            map.InsertBefore("a", new[] { "y" });

            Assert.Equal(new[] { "y", "a", "b", "b1", "x", "b2", "c" }, map.ToArray());
            Assert.Equal(new[] { "b" }, map.GetMapFromLocation(new LocationData("b", "_current", ""), null).ToArray());
            // _current gives just b, and _lastDescendant runs from b to its last descendant b2.
            // The range from a to b also takes in b's descendants, ending at b2.
            Assert.Equal(new[] { "b", "b1", "x", "b2" }, map.GetMapFromLocation(new LocationData("b", "_lastDescendant", ""), null).ToArray());
            Assert.Equal(new[] { "a", "b", "b1", "x", "b2" }, map.GetMapFromLocation(new LocationData("a", "b", ""), null).ToArray());
            Assert.Equal(new[] { "b1", "x", "b2" }, map.GetMapOfDescendants("b").ToArray());

            // Removing b with false keeps its children at b's place on the top level, so b1 loses
            // its parent and x follows it. Removing a with true leaves y right before b1.
            map.Remove("b", false);
            Assert.Equal(("", "x"), (map.ParentOf("b1"), map.NextSiblingOf("b1")));
            map.Remove("a", true);
            Assert.Equal("y", map.PreviousSiblingOf("b1"));

            var storyboards = new StoryboardCollection();
            foreach (var id in new[] { "zz", "c", "y" }) storyboards.Add(new Storyboard { SBID = id });
            // The mapped ids come first in map order (y, c), then zz, which the map lacks.
            // ToCollection keeps only the mapped ones.
            Assert.Equal(new[] { "y", "c", "zz" }, storyboards.ToSBIDArray(map, true));
            Assert.Equal(new[] { "y", "c" }, map.ToCollection(storyboards).Select(sb => sb.SBID));
        }
    }
}
