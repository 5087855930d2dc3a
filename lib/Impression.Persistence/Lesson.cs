/*
 * Holds a lesson's ids, its property collection, its maps and its storyboards, and reads and
 * writes the whole as XML or JSON. The collection setters replace null with an empty collection,
 * so these members are never null. Clone copies deeply and keeps every id. Duplicate starts from
 * Clone and gives each storyboard a new SBID everywhere the lesson refers to it. TryFromJson reads
 * leniently: it gathers problems in a list, returns false only when parsing throws, and finally
 * checks that every map id names a storyboard.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Newtonsoft.Json;
using Formatting = Newtonsoft.Json.Formatting;
using Newtonsoft.Json.Linq;

namespace Impression.Persistence
{
    /// <summary>
    /// A lesson: its ids, properties, maps and storyboards.
    /// XML: &lt;lesson lessonid title identifier classification documentid&gt;&lt;ppc name="properties"/&gt;
    /// &lt;maps default&gt;&lt;map/&gt;...&lt;/maps&gt;&lt;storyboards&gt;&lt;storyboard/&gt;...&lt;/storyboards&gt;&lt;/lesson&gt;.
    /// JSON: { "lessonid", "title", "identifier", "classification", "documentid",
    /// "maps": { "default", "maps": [ { "name", "items": [ { "sbid", "children" } ] } ] },
    /// "properties": ppc, "storyboards": [ storyboard, ... ] }.
    /// </summary>
    public class Lesson
    {
        /// <summary>
        /// The properties are named "properties", matching the &lt;ppc name="properties"&gt;
        /// element in the XML.
        /// </summary>
        private PersistedPropertiesCollection _properties = new PersistedPropertiesCollection("properties");
        private LessonMapCollection _maps = new LessonMapCollection();
        private StoryboardCollection _storyboards = new StoryboardCollection();

        public string LessonID { get; set; }
        public string Title { get; set; }
        public string Identifier { get; set; } = "";
        public string Classification { get; set; } = "";
        public string DocumentID { get; set; }

        /// <summary>
        /// Assigning null installs a fresh empty collection, keeping the never-null rule.
        /// </summary>
        public PersistedPropertiesCollection Properties { get { return _properties; } set { _properties = value ?? new PersistedPropertiesCollection("properties"); } }
        public LessonMapCollection Maps { get { return _maps; } set { _maps = value ?? new LessonMapCollection(); } }
        public StoryboardCollection Storyboards { get { return _storyboards; } set { _storyboards = value ?? new StoryboardCollection(); } }

        public Lesson(string title) : this(title, false) { }

        /// <summary>A new lesson with new ids; createDefaultMap gives it its (empty) default map.</summary>
        public Lesson(string title, bool createDefaultMap)
            : this(title, "", Guid.NewGuid().ToString(), Guid.NewGuid().ToString(), createDefaultMap) { }

        /// <summary>
        /// Null ids get new GUIDs, but "" is kept. FromXml passes "" for a missing attribute, so a
        /// missing id stays empty; the JSON reader passes null, so a missing id gets a GUID.
        /// </summary>
        public Lesson(string title, string identifier, string lessonID, string documentID, bool createDefaultMap)
        {
            Title = title ?? "";
            Identifier = identifier ?? "";
            LessonID = lessonID ?? Guid.NewGuid().ToString();
            DocumentID = documentID ?? Guid.NewGuid().ToString();
            // The default map has the name "".
            if (createDefaultMap) _maps.Add(new LessonMap(""));
        }

        public Lesson Clone()
        {
            // createDefaultMap is false because the cloned maps replace the collection anyway.
            var copy = new Lesson(Title, Identifier, LessonID, DocumentID, false)
            {
                Classification = Classification,
                Properties = (PersistedPropertiesCollection)_properties.Clone(),
                Maps = _maps.Clone(true),
                Storyboards = _storyboards.Clone(true)
            };
            return copy;
        }

        /// <summary>A copy whose storyboards have new SBIDs, changed in the maps and in location
        /// properties too, so that it can be added beside the original.</summary>
        public Lesson Duplicate()
        {
            // The copy is changed, not the original. The dictionary ignores case, like the map
            // lookups.
            var copy = Clone();
            var ids = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            // The clone has the same SBIDs, so each lookup below succeeds. SBIDs that differ only
            // in case share one entry and so one new id.
            foreach (var sb in _storyboards) ids[sb.SBID] = Guid.NewGuid().ToString();

            var storyboards = new StoryboardCollection();
            foreach (var sb in copy.Storyboards)
            {
                sb.SBID = ids[sb.SBID];
                // Location values are rewritten in the storyboard's own properties and in each
                // child element's properties.
                RemapLocations(sb.Properties, ids);
                foreach (var ce in sb.Children) RemapLocations(ce, ids);
                storyboards.Add(sb);
            }
            copy.Storyboards = storyboards;
            // Ids at every level of every map are rewritten. Map ids with no storyboard in this
            // lesson are left as they are.
            foreach (var map in copy.Maps) RemapMap(map.Root, ids);
            return copy;
        }

        private static void RemapMap(ItemMap.Node node, Dictionary<string, string> ids)
        {
            foreach (var c in node.Children)
            {
                string n;
                // The null check is needed because Dictionary.TryGetValue throws on a null key.
                if (c.ID != null && ids.TryGetValue(c.ID, out n)) c.ID = n;
                RemapMap(c, ids);
            }
        }

        private static void RemapLocations(PersistedPropertiesCollection ppc, Dictionary<string, string> ids)
        {
            foreach (var name in ppc.PropertyNames)
            {
                object v = ppc.GetValue(name);
                string n;
                // Start and end points naming a storyboard of this lesson move to the new id;
                // other points are kept. Nested property collections and child element lists are
                // searched recursively.
                if (v is LocationData l)
                {
                    if (ids.TryGetValue(l.StartPoint, out n)) l.StartPoint = n;
                    if (ids.TryGetValue(l.EndPoint, out n)) l.EndPoint = n;
                }
                else if (v is PersistedPropertiesCollection inner) RemapLocations(inner, ids);
                else if (v is ChildElementCollection cec) foreach (var ce in cec) RemapLocations(ce, ids);
            }
        }

        public LessonDescription ToLessonDescription()
        {
            // The kind is always LessonTypes.Lesson.
            return new LessonDescription(LessonID, Title, Identifier, LessonTypes.Lesson, Classification);
        }

        // ---- XML ----

        /// <summary>The lesson element; includeIDs false leaves out child element ids,
        /// updateObjectIDs gives child elements without an id a new one first.</summary>
        public XmlElement ToXml(XmlDocument doc, bool includeIDs = true, bool updateObjectIDs = false)
        {
            if (doc == null) doc = new XmlDocument();
            // This runs before writing, so the new ids appear in this output and also stay on the
            // objects afterwards.
            if (updateObjectIDs) UpdateObjectIDs();
            XmlElement e = doc.CreateElement("lesson");
            e.SetAttribute("lessonid", LessonID ?? "");
            e.SetAttribute("title", Title ?? "");
            e.SetAttribute("identifier", Identifier ?? "");
            e.SetAttribute("classification", Classification ?? "");
            e.SetAttribute("documentid", DocumentID ?? "");
            // Written in the order properties, maps, storyboards. The reader finds each part by
            // element name rather than by position.
            e.AppendChild(_properties.ToXml(doc));
            e.AppendChild(_maps.ToXml(doc));
            XmlElement sbs = doc.CreateElement("storyboards");
            // includeIDs is handed to each storyboard's writer.
            foreach (var sb in _storyboards) sbs.AppendChild(sb.ToXml(doc, includeIDs));
            e.AppendChild(sbs);
            return e;
        }

        private void UpdateObjectIDs()
        {
            foreach (var sb in _storyboards)
            {
                foreach (var ce in sb.Children)
                {
                    if (string.IsNullOrEmpty(ce.ID)) ce.ID = Guid.NewGuid().ToString();
                }
            }
        }

        public string ToXmlString(bool formatted = false, bool updateObjectIDs = false)
        {
            var doc = new XmlDocument();
            doc.AppendChild(ToXml(doc, true, updateObjectIDs));
            return XmlText.Write(doc.DocumentElement, formatted);
        }

        /// <summary>Reads a lesson from its XML, or null when the text holds no lesson.</summary>
        public static Lesson FromXml(string xml)
        {
            if (string.IsNullOrWhiteSpace(xml)) return null;
            XmlElement e = XmlText.Read(xml);
            // When the root is not <lesson>, the first <lesson> anywhere below it is used, as in a
            // wrapper document. If none is found, the result is null.
            if (e.LocalName != "lesson") e = e.SelectSingleNode(".//lesson") as XmlElement;
            return e == null ? null : FromXml(e);
        }

        internal static Lesson FromXml(XmlElement e)
        {
            // Missing attributes read as "", so lessonid and documentid stay "" rather than
            // becoming new GUIDs.
            var lesson = new Lesson(e.GetAttribute("title"), e.GetAttribute("identifier"), e.GetAttribute("lessonid"), e.GetAttribute("documentid"), false)
            {
                Classification = e.GetAttribute("classification")
            };
            // e["ppc"] is the first direct child element named ppc. Without one, the default empty
            // properties remain.
            var ppc = e["ppc"];
            if (ppc != null) lesson.Properties = PersistedPropertiesCollection.FromXml(ppc);
            lesson.Maps = LessonMapCollection.FromXml(e["maps"]);
            var sbs = e["storyboards"];
            if (sbs != null)
            {
                foreach (XmlNode n in sbs.ChildNodes)
                {
                    // Only <storyboard> children are read; other nodes are skipped.
                    if (n is XmlElement se && se.LocalName == "storyboard") lesson.Storyboards.Add(Storyboard.FromXml(se));
                }
            }
            return lesson;
        }

        // ---- JSON ----

        internal JObject ToJson()
        {
            var sbs = new JArray();
            foreach (var sb in _storyboards) sbs.Add(sb.ToJson());
            return new JObject
            {
                ["lessonid"] = LessonID ?? "",
                ["title"] = Title ?? "",
                ["identifier"] = Identifier ?? "",
                ["classification"] = Classification ?? "",
                ["documentid"] = DocumentID ?? "",
                ["maps"] = _maps.ToJson(),
                ["properties"] = _properties.ToJson(),
                ["storyboards"] = sbs
            };
        }

        /// <summary>The lesson's JSON; indent (or formatting) makes it indented.</summary>
        public string ToJsonString(bool indent = false, bool format = false, Formatting formatting = Formatting.None)
        {
            // indent true gives indented output whatever formatting says; otherwise formatting is
            // used.
            return ToJson().ToString(indent ? Formatting.Indented : formatting);
        }

        /// <summary>Reads a lesson from JSON; null when it can't be read.</summary>
        public static Lesson FromJson(string json)
        {
            Lesson lesson;
            List<string> issues;
            // The issues are dropped, so any text that parses yields a lesson, even one with
            // problems.
            return TryFromJson(json, out lesson, out issues) ? lesson : null;
        }

        /// <summary>Reads a lesson from JSON. False (and a null lesson) when the text isn't a
        /// lesson object; issues lists what was wrong or left out either way.</summary>
        public static bool TryFromJson(string json, out Lesson lesson, out List<string> issues)
        {
            issues = new List<string>();
            lesson = null;
            JObject jo;
            try
            {
                // Null text is parsed as "", which fails and is reported here as a false result.
                jo = JObject.Parse(json ?? "");
            }
            catch (JsonException ex)
            {
                issues.Add(ex.Message);
                return false;
            }
            // A missing lessonid arrives as null and becomes a new GUID, but it is still reported
            // below.
            var result = new Lesson((string)jo["title"] ?? "", (string)jo["identifier"] ?? "", (string)jo["lessonid"], (string)jo["documentid"], false)
            {
                Classification = (string)jo["classification"] ?? ""
            };
            if (string.IsNullOrWhiteSpace((string)jo["lessonid"])) issues.Add("lesson: no lessonid");
            if (jo["properties"] is JObject props)
            {
                // The collection name defaults to "properties"; its values are read from the
                // "props" object.
                result.Properties = new PersistedPropertiesCollection((string)props["name"] ?? "properties");
                result.Properties.ReadPropsJson(props["props"] as JObject, issues, "lesson properties: ");
            }
            // Read even when "maps" is absent or not an object, in which case a null object is
            // passed.
            result.Maps = LessonMapCollection.FromJson(jo["maps"] as JObject, issues);
            if (jo["storyboards"] is JArray sbs)
            {
                foreach (var t in sbs)
                {
                    // Entries that are not objects are reported and skipped.
                    if (t is JObject so) result.Storyboards.Add(Storyboard.FromJson(so, issues));
                    else issues.Add("storyboards: a storyboard must be an object");
                }
            }
            else issues.Add("lesson: no storyboards array");
            // This runs after all storyboards are read. Every id at every level of every map that
            // Storyboards.Contains doesn't find is reported, and the lesson is still returned.
            foreach (var map in result.Maps)
            {
                foreach (var id in map.ToArray())
                {
                    if (!result.Storyboards.Contains(id)) issues.Add("map '" + map.Name + "': no storyboard " + id);
                }
            }
            // The out value is set only here, so on a false result lesson stays null.
            lesson = result;
            return true;
        }
    }
}
