/*
 * Reads and writes one lesson screen as XML or JSON, and keeps a lookup of such screens that
 * ignores case and preserves the order they were added in. The writers emit the scalar attributes
 * or keys first, then hand the properties and children to their own collection types'
 * ToXml/ToJson. The readers do the reverse and fall back to empty defaults. The JSON reader also
 * collects non-fatal problems in an error list instead of throwing. CategoryName and ParseCategory
 * give the category a single text form shared by both formats. Clone copies the scalars and asks
 * both collections for their own Clone.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using Newtonsoft.Json;
using Formatting = Newtonsoft.Json.Formatting;
using Newtonsoft.Json.Linq;

namespace Impression.Persistence
{
    /// <summary>
    /// One storyboard (screen) of a lesson: its id, title, type, category, properties and child
    /// elements. XML: &lt;storyboard sbid title type category classification identifier shortid&gt;
    /// &lt;ppc name="properties"/&gt;&lt;cec name="children"/&gt;&lt;/storyboard&gt;. JSON: { "sbid",
    /// "title", "type", "category", "classification", "identifier", "shortid", "properties": ppc,
    /// "children": { "name", "children": [...] } }.
    /// </summary>
    public class Storyboard
    {
        /// <summary>
        /// The setters below replace null with a fresh empty collection of the same name, so these
        /// fields are never null and every writer can use them without checks.
        /// </summary>
        private PersistedPropertiesCollection _properties = new PersistedPropertiesCollection("properties");
        private ChildElementCollection _children = new ChildElementCollection("children");

        public string SBID { get; set; }
        public string Title { get; set; } = "";
        public string SBType { get; set; } = "";
        public StoryboardCategories Category { get; set; }
        public string Classification { get; set; } = "";
        public string Identifier { get; set; } = "";
        public int ShortID { get; set; }

        public PersistedPropertiesCollection Properties { get { return _properties; } set { _properties = value ?? new PersistedPropertiesCollection("properties"); } }
        public ChildElementCollection Children { get { return _children; } set { _children = value ?? new ChildElementCollection("children"); } }

        public Storyboard()
        {
            // Each new storyboard gets a fresh GUID. FromXml overwrites it with the sbid
            // attribute, even an empty one. FromJson keeps it when the JSON has no usable sbid.
            SBID = Guid.NewGuid().ToString();
        }

        public object Clone()
        {
            // SBID is copied too, so the copy clashes with the original in a StoryboardCollection,
            // where an equal SBID replaces the entry; Clone(string) gives it a distinct id.
            var copy = new Storyboard
            {
                SBID = SBID, Title = Title, SBType = SBType, Category = Category, Classification = Classification,
                Identifier = Identifier, ShortID = ShortID,
                Properties = (PersistedPropertiesCollection)_properties.Clone(),
                Children = (ChildElementCollection)_children.Clone()
            };
            return copy;
        }

        /// <summary>A copy under another SBID (a new one when sbid is null).</summary>
        public Storyboard Clone(string sbid)
        {
            var copy = (Storyboard)Clone();
            // Only null gets a new GUID; any other value, even an empty string, is used as given.
            copy.SBID = sbid ?? Guid.NewGuid().ToString();
            return copy;
        }

        /// <summary>The category as the layouts write it (lower case where it has such a name).</summary>
        internal static string CategoryName(StoryboardCategories category)
        {
            // Scans the names in declaration order and returns the first lower-case one whose
            // value equals category, so a lower-case alias beats the default name; with no such
            // alias ToString's name is written.
            foreach (var name in Enum.GetNames(typeof(StoryboardCategories)))
            {
                if (char.IsLower(name[0]) && (StoryboardCategories)Enum.Parse(typeof(StoryboardCategories), name) == category) return name;
            }
            return category.ToString();
        }

        internal static StoryboardCategories ParseCategory(string text)
        {
            StoryboardCategories c;
            // Trimmed and case-insensitive; null, empty or unknown text gives Undefined.
            // Enum.TryParse also accepts numeric text, so "2" yields the value 2.
            return Enum.TryParse((text ?? "").Trim(), true, out c) ? c : StoryboardCategories.Undefined;
        }

        // ---- XML ----

        public XmlDocument ToXml()
        {
            var doc = new XmlDocument();
            doc.AppendChild(ToXml(doc, true));
            return doc;
        }

        public XmlElement ToXml(XmlDocument doc, bool includeIDs)
        {
            // With a null doc a new document is made. The element is returned but not appended, so
            // the caller must append it, as ToXml() and ToXmlString do.
            if (doc == null) doc = new XmlDocument();
            XmlElement e = doc.CreateElement("storyboard");
            e.SetAttribute("sbid", SBID ?? "");
            e.SetAttribute("title", Title ?? "");
            e.SetAttribute("type", SBType ?? "");
            e.SetAttribute("category", CategoryName(Category));
            e.SetAttribute("classification", Classification ?? "");
            e.SetAttribute("identifier", Identifier ?? "");
            // Invariant culture, so Json.Int, which parses with the invariant culture too, reads
            // the number back the same.
            e.SetAttribute("shortid", ShortID.ToString(CultureInfo.InvariantCulture));
            e.AppendChild(_properties.ToXml(doc));
            XmlElement children = _children.ToXml(doc);
            // IDs are removed from the produced XML only, after the collection has written them:
            // every ce element below children loses its id, while the storyboard's own sbid stays.
            if (!includeIDs)
            {
                foreach (XmlElement ce in children.SelectNodes(".//ce")) ce.RemoveAttribute("id");
            }
            e.AppendChild(children);
            return e;
        }

        public string ToXmlString(bool formatted = false, bool includeIDs = true)
        {
            var doc = new XmlDocument();
            doc.AppendChild(ToXml(doc, includeIDs));
            return XmlText.Write(doc.DocumentElement, formatted);
        }

        public static Storyboard FromXml(string xml)
        {
            // Null, empty or whitespace-only text gives null without parsing.
            if (string.IsNullOrWhiteSpace(xml)) return null;
            XmlElement e = XmlText.Read(xml);
            // A wrapper root is accepted: the first storyboard element below it is used, and none
            // found gives null.
            if (e.LocalName != "storyboard") e = e.SelectSingleNode(".//storyboard") as XmlElement;
            return e == null ? null : FromXml(e);
        }

        internal static Storyboard FromXml(XmlElement e)
        {
            // Missing attributes read as empty strings. A storyboard with no sbid therefore gets
            // an empty SBID, not the constructor's GUID, and a missing shortid becomes 0 through
            // Json.Int.
            var sb = new Storyboard
            {
                SBID = e.GetAttribute("sbid"),
                Title = e.GetAttribute("title"),
                SBType = e.GetAttribute("type"),
                Category = ParseCategory(e.GetAttribute("category")),
                Classification = e.GetAttribute("classification"),
                Identifier = e.GetAttribute("identifier"),
                ShortID = Json.Int(e.GetAttribute("shortid"))
            };
            // Only the first ppc and cec child elements are read; when either is absent the empty
            // default collection stays.
            var ppc = e["ppc"];
            if (ppc != null) sb.Properties = PersistedPropertiesCollection.FromXml(ppc);
            var cec = e["cec"];
            if (cec != null) sb.Children = ChildElementCollection.FromXml(cec);
            return sb;
        }

        // ---- JSON ----

        public JObject ToJson(bool format = false)
        {
            // ShortID is written as a JSON number. Json.Int reads it back and would also accept a
            // numeric string.
            return new JObject
            {
                ["sbid"] = SBID ?? "",
                ["title"] = Title ?? "",
                ["type"] = SBType ?? "",
                ["category"] = CategoryName(Category),
                ["classification"] = Classification ?? "",
                ["identifier"] = Identifier ?? "",
                ["shortid"] = ShortID,
                ["properties"] = _properties.ToJson(),
                ["children"] = _children.ToJson()
            };
        }

        public string ToJsonString(bool format = false, Formatting formatting = Formatting.Indented)
        {
            return ToJson(format).ToString(formatting);
        }

        /// <summary>Reads a storyboard from its JSON. Problems that don't stop the reading are
        /// listed in errors; text that isn't a JSON object gives null.</summary>
        public static Storyboard FromJson(string json, out List<string> errors)
        {
            errors = new List<string>();
            JObject jo;
            try
            {
                // Null becomes empty text, which fails to parse like any text that isn't an
                // object. JsonReaderException derives from JsonException, so every parse failure
                // ends up in errors with a null result.
                jo = JObject.Parse(json ?? "");
            }
            catch (JsonException ex)
            {
                errors.Add(ex.Message);
                return null;
            }
            return FromJson(jo, errors);
        }

        internal static Storyboard FromJson(JObject jo, List<string> errors)
        {
            var sb = new Storyboard();
            string sbid = (string)jo["sbid"];
            // A missing or blank sbid is recorded, and the storyboard keeps its constructor GUID.
            if (string.IsNullOrWhiteSpace(sbid)) errors.Add("storyboard: no sbid");
            else sb.SBID = sbid;
            sb.Title = (string)jo["title"] ?? "";
            sb.SBType = (string)jo["type"] ?? "";
            // The message uses the raw sbid, so without one it reads "storyboard : no type"; the
            // storyboard is still returned.
            if (sb.SBType.Length == 0) errors.Add("storyboard " + sbid + ": no type");
            sb.Category = ParseCategory((string)jo["category"]);
            sb.Classification = (string)jo["classification"] ?? "";
            sb.Identifier = (string)jo["identifier"] ?? "";
            sb.ShortID = Json.Int(jo["shortid"]);
            // Prefix for nested errors, e.g. "storyboard s1: " followed by the nested message.
            string path = "storyboard " + sbid + ": ";
            if (jo["properties"] is JObject props)
            {
                // The properties object carries its own name (default "properties") and its values
                // under "props". A props value that is missing or not an object is passed on as
                // null.
                sb.Properties = new PersistedPropertiesCollection((string)props["name"] ?? "properties");
                sb.Properties.ReadPropsJson(props["props"] as JObject, errors, path);
            }
            if (jo["children"] is JObject children)
            {
                // The children value is an object holding a name and an inner children array;
                // ChildElementCollection.FromJson reads both.
                sb.Children = ChildElementCollection.FromJson(children, "children", errors, path + "children");
            }
            else if (jo["children"] != null && jo["children"].Type != JTokenType.Null)
            {
                // A children value that is neither an object nor null is reported and the empty
                // default stays; a missing key is not reported.
                errors.Add(path + "children must be an object with name and children");
            }
            return sb;
        }
    }

    /// <summary>The storyboards of a lesson, by SBID (ignoring case), in the order they were added.
    /// Adding an SBID already present replaces that storyboard in place.</summary>
    public class StoryboardCollection : IEnumerable<Storyboard>
    {
        /// <summary>
        /// Insertion order is kept. Lookups scan this list linearly, comparing SBIDs ordinally and
        /// ignoring case.
        /// </summary>
        private readonly List<Storyboard> _list = new List<Storyboard>();

        public int Length { get { return _list.Count; } }

        public int Count { get { return _list.Count; } }

        /// <summary>The storyboard of that SBID, or null.</summary>
        public Storyboard this[string sbid]
        {
            // A null or empty sbid gives null; otherwise the first storyboard whose SBID matches
            // ignoring case.
            get { return string.IsNullOrEmpty(sbid) ? null : _list.FirstOrDefault(s => string.Equals(s.SBID, sbid, StringComparison.OrdinalIgnoreCase)); }
        }

        public Storyboard this[int index] { get { return _list[index]; } }

        private int IndexOf(string sbid)
        {
            // Gives -1 when nothing matches; Add, Contains and Remove all go through this search.
            return _list.FindIndex(s => string.Equals(s.SBID, sbid, StringComparison.OrdinalIgnoreCase));
        }

        public void Add(Storyboard storyboard)
        {
            if (storyboard == null) throw new ArgumentNullException(nameof(storyboard));
            int i = IndexOf(storyboard.SBID);
            // Replacing keeps the position: adding A, B, then a new storyboard with SBID "a"
            // leaves two entries, the new one at index 0. While SBIDs aren't changed after adding,
            // each one appears once.
            if (i >= 0) _list[i] = storyboard; else _list.Add(storyboard);
        }

        public bool Contains(string sbid) { return IndexOf(sbid) >= 0; }

        public bool Contains(Storyboard storyboard) { return storyboard != null && Contains(storyboard.SBID); }

        public void Remove(string sbid)
        {
            int i = IndexOf(sbid);
            // An unknown SBID is ignored.
            if (i >= 0) _list.RemoveAt(i);
        }

        public void Remove(Storyboard storyboard) { if (storyboard != null) Remove(storyboard.SBID); }

        public object Clone() { return Clone(true); }

        /// <summary>A new collection; deep copies the storyboards too, otherwise holds the same ones.</summary>
        public StoryboardCollection Clone(bool deep)
        {
            var copy = new StoryboardCollection();
            // A shallow copy shares the Storyboard objects, so edits to them show through both
            // collections; a deep copy clones each storyboard and keeps its SBID.
            foreach (var sb in _list) copy._list.Add(deep ? (Storyboard)sb.Clone() : sb);
            return copy;
        }

        /// <summary>The SBIDs: with no map all of them in collection order; with a map those it
        /// holds in map order, followed by the unmapped ones when includeUnmapped.</summary>
        public string[] ToSBIDArray(LessonMap map, bool includeUnmapped)
        {
            // Without a map, every SBID is returned in collection order.
            if (map == null) return _list.Select(s => s.SBID).ToArray();
            // Map order, keeping only ids this collection holds. Example: map B, X, A over
            // storyboards A, B, C gives B, A; with includeUnmapped, C is added when the map lacks
            // it.
            var ids = map.ToArray().Where(Contains).ToList();
            if (includeUnmapped) ids.AddRange(_list.Select(s => s.SBID).Where(id => !map.Contains(id)));
            return ids.ToArray();
        }

        /// <summary>
        /// Enumerates the live list, so adding, replacing or removing during a loop makes List's
        /// enumerator throw InvalidOperationException.
        /// </summary>
        public IEnumerator<Storyboard> GetEnumerator() { return _list.GetEnumerator(); }

        IEnumerator IEnumerable.GetEnumerator() { return _list.GetEnumerator(); }
    }
}
