/*
 * Models a child element as a named property collection that also carries an id and an element
 * type, plus an ordered, named list of such elements, and converts both to and from XML and JSON.
 * Each new element gets a fresh GUID id; the readers replace it only when the source supplies one,
 * and Clone keeps it. The collection's JSON reader passes an error list and a path prefix down to
 * each child, so problems are reported against their array positions.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using Newtonsoft.Json.Linq;

namespace Impression.Persistence
{
    /// <summary>An item of a child element collection: a property collection with an id, a name
    /// and an element type. XML: &lt;ce id name type&gt; with the property elements inside;
    /// JSON: { "id", "type", "name", "props" }.</summary>
    public class ChildElement : PersistedPropertiesCollection
    {
        public string ID { get; set; }
        public string ElementType { get; set; }

        /// <summary>
        /// A null elementType becomes "". The GUID set here is what survives when the XML or JSON
        /// being read has no id.
        /// </summary>
        public ChildElement(string name, string elementType) : base(name)
        {
            ElementType = elementType ?? "";
            ID = Guid.NewGuid().ToString();
        }

        public override object Clone()
        {
            // The copy keeps the same ID, so a clone stands for the same element rather than a new
            // one.
            var copy = new ChildElement(Name, ElementType) { ID = ID };
            CopyInto(copy);
            return copy;
        }

        /// <summary>
        /// A child element is written as a &lt;ce&gt; element carrying id, name and type
        /// attributes.
        /// </summary>
        protected override string XmlElementName { get { return "ce"; } }

        protected override void WriteXmlAttributes(XmlElement e)
        {
            e.SetAttribute("id", ID ?? "");
            e.SetAttribute("name", Name ?? "");
            e.SetAttribute("type", ElementType ?? "");
        }

        public static new ChildElement FromXml(XmlElement element)
        {
            if (element == null) return null;
            var ce = new ChildElement(element.GetAttribute("name"), element.GetAttribute("type"));
            // HasAttribute keeps the constructor's GUID when the attribute is absent. A present
            // but empty id attribute still sets ID to "".
            if (element.HasAttribute("id")) ce.ID = element.GetAttribute("id");
            ce.ReadPropsXml(element);
            return ce;
        }

        public override JObject ToJson(bool format = false)
        {
            return new JObject { ["id"] = ID ?? "", ["type"] = ElementType ?? "", ["name"] = Name ?? "", ["props"] = PropsToJson() };
        }

        public static new ChildElement FromJson(JObject json)
        {
            // The public reader passes no error list and an empty path.
            return FromJson(json, null, "");
        }

        internal static ChildElement FromJson(JObject json, List<string> errors, string path)
        {
            if (json == null) return null;
            var ce = new ChildElement((string)json["name"] ?? "", (string)json["type"] ?? "");
            string id = (string)json["id"];
            // A missing or blank JSON id keeps the generated GUID. This differs from XML, where an
            // empty id attribute is kept as "".
            if (!string.IsNullOrWhiteSpace(id)) ce.ID = id;
            ce.ReadPropsJson(json["props"] as JObject, errors, path);
            return ce;
        }
    }

    /// <summary>An ordered, named list of child elements. XML: &lt;cec name&gt;&lt;ce/&gt;...; JSON: { "name", "children": [...] }.</summary>
    public class ChildElementCollection : List<ChildElement>
    {
        public string Name { get; set; }

        public ChildElementCollection(string name)
        {
            Name = name ?? "";
        }

        public int Length { get { return Count; } }

        public object Clone()
        {
            var copy = new ChildElementCollection(Name);
            foreach (var ce in this) copy.Add((ChildElement)ce.Clone());
            return copy;
        }

        internal XmlElement ToXml(XmlDocument doc)
        {
            if (doc == null) doc = new XmlDocument();
            XmlElement e = doc.CreateElement("cec");
            e.SetAttribute("name", Name ?? "");
            foreach (var ce in this) e.AppendChild(ce.ToXml(doc));
            return e;
        }

        internal static ChildElementCollection FromXml(XmlElement element)
        {
            // Only direct <ce> children are read; text, comments and other elements are skipped.
            var cec = new ChildElementCollection(element.GetAttribute("name"));
            foreach (XmlNode n in element.ChildNodes)
            {
                if (n is XmlElement ce && ce.LocalName == "ce") cec.Add(ChildElement.FromXml(ce));
            }
            return cec;
        }

        internal JObject ToJson()
        {
            var children = new JArray();
            foreach (var ce in this) children.Add(ce.ToJson());
            return new JObject { ["name"] = Name ?? "", ["children"] = children };
        }

        internal static ChildElementCollection FromJson(JObject json, string defaultName, List<string> errors, string path)
        {
            // A null object, or one with no "name", gives defaultName.
            var cec = new ChildElementCollection((string)json?["name"] ?? defaultName);
            var children = json?["children"] as JArray;
            if (children == null) return cec;
            int i = 0;
            foreach (var child in children)
            {
                // With path "x" and i = 2, the child's own problems are prefixed "x[2].". A
                // non-object is reported as "x[2]: ..." and skipped, and i still advances so later
                // messages match array positions.
                if (child is JObject co) cec.Add(ChildElement.FromJson(co, errors, path + "[" + i + "]."));
                else errors?.Add(path + "[" + i + "]: a child element must be an object");
                i++;
            }
            return cec;
        }
    }
}
