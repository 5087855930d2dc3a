/*
 * Keeps named, typed property values in first-set order with a case-insensitive index over them,
 * converts values between kinds when they are read, and writes and reads them as XML elements or
 * JSON objects. Every setter goes through Put, which keeps a name's first position and spelling
 * while replacing its value and encoding. Every getter goes through Raw and either converts what
 * it finds or falls back to the caller's default. Clone copies nested values through CloneValue.
 * XML goes out through ToXml and WritePropXml and comes back through ReadPropsXml, with XmlText
 * turning elements into text and back while keeping whitespace and carriage returns; JSON goes
 * through PropsToJson and ReadPropsJson, which reports bad entries into an optional error list.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using Newtonsoft.Json.Linq;

namespace Impression.Persistence
{
    /// <summary>Named properties, read and written by name.</summary>
    public interface IPersistedPropertiesCollection
    {
        string Name { get; set; }
        int Length { get; }
        IEnumerable<string> PropertyNames { get; }
        bool Contains(string name);
        void Remove(string name);
        string GetString(string name, string defaultValue);
        /// <summary>
        /// In PersistedPropertiesCollection the encoding is stored with the property and written
        /// only as an XML attribute; JSON neither writes nor reads it.
        /// </summary>
        void SetString(string name, string value, EncodingTypes encoding = EncodingTypes.None);
        int GetInt(string name, int defaultValue);
        void SetInt(string name, int value, EncodingTypes encoding = EncodingTypes.None);
        bool GetBoolean(string name, bool defaultValue = false);
        void SetBoolean(string name, bool value, EncodingTypes encoding = EncodingTypes.None);
        /// <summary>
        /// In PersistedPropertiesCollection this returns null when the property is absent or of
        /// another kind; the two-argument form returns the given default instead.
        /// </summary>
        PersistedPropertiesCollection GetPPC(string name);
        PersistedPropertiesCollection GetPPC(string name, PersistedPropertiesCollection defaultValue);
        void SetPPC(string name, PersistedPropertiesCollection value, EncodingTypes encoding = EncodingTypes.None);
        ChildElementCollection GetCEC(string name, ChildElementCollection defaultValue);
        void SetCEC(string name, ChildElementCollection value, EncodingTypes encoding = EncodingTypes.None);
        AssetData GetAsset(string name, AssetData defaultValue = null);
        object GetValue(string name, object defaultValue = null);
        void SetValue(string name, object value);
        string ToXmlString(bool formatted = false, bool saveNamespace = false);
    }

    /// <summary>
    /// Named, typed properties (string, number, boolean, nested collections, assets, packages,
    /// colours, fonts, locations, rectangles). Names are matched ignoring case; the order of
    /// first setting is kept. Values are held as set: reading a collection or asset gives the
    /// stored object itself.
    /// XML: &lt;ppc name="..."&gt; with one element per property (stringProp, intProp, floatProp,
    /// boolProp, ppcProp, cecProp, assetProp, packageProp, colorProp, fontProp, locationProp,
    /// rectProp), each with a name attribute. JSON: { "name": ..., "props": { name: { "type", "value" } } }.
    /// </summary>
    public class PersistedPropertiesCollection : IPersistedPropertiesCollection
    {
        /// <summary>
        /// One entry per property; the same instance sits in both _props and _index, so a value
        /// changed through either is seen by the other.
        /// </summary>
        internal sealed class Prop
        {
            /// <summary>
            /// Spelling of the name as first set; a later set under different case keeps this
            /// spelling.
            /// </summary>
            public string Name;
            public object Value;
            public EncodingTypes Encoding;
        }

        /// <summary>
        /// Gives the first-set order used by PropertyNames, Clone and both writers.
        /// </summary>
        private readonly List<Prop> _props = new List<Prop>();
        /// <summary>
        /// Case-insensitive lookup by name; it must hold exactly the entries of _props, so each add
        /// and remove touches both.
        /// </summary>
        private readonly Dictionary<string, Prop> _index = new Dictionary<string, Prop>(StringComparer.OrdinalIgnoreCase);

        public string Name { get; set; }

        public PersistedPropertiesCollection(string name)
        {
            // Null becomes empty here, but the Name setter doesn't guard, which is why the writers
            // apply ?? "" again.
            Name = name ?? "";
        }

        public int Length { get { return _props.Count; } }

        /// <summary>
        /// Returns a snapshot array, so a caller may remove properties while looping over the
        /// names.
        /// </summary>
        public IEnumerable<string> PropertyNames { get { return _props.Select(p => p.Name).ToArray(); } }

        public bool Contains(string name) { return name != null && _index.ContainsKey(name); }

        public void Remove(string name)
        {
            Prop p;
            if (name != null && _index.TryGetValue(name, out p))
            {
                _index.Remove(name);
                // List.Remove matches the entry by reference here, since Prop doesn't override
                // Equals.
                _props.Remove(p);
            }
        }

        public void Clear()
        {
            _props.Clear();
            _index.Clear();
        }

        /// <summary>
        /// Shared lookup for every getter: a null name or a missing property gives null, which the
        /// getters treat as absent. A property set to null through SetValue looks absent too.
        /// </summary>
        private object Raw(string name)
        {
            Prop p;
            return name != null && _index.TryGetValue(name, out p) ? p.Value : null;
        }

        private void Put(string name, object value, EncodingTypes encoding)
        {
            if (name == null) throw new ArgumentNullException(nameof(name));
            Prop p;
            // A new name is appended to the list; an existing one keeps its place and spelling, so
            // setting "Title" and then "TITLE" leaves one property named Title.
            if (!_index.TryGetValue(name, out p))
            {
                p = new Prop { Name = name };
                _props.Add(p);
                _index[name] = p;
            }
            p.Value = value;
            // The encoding is replaced as well, so a later set without an encoding drops an
            // earlier one.
            p.Encoding = encoding;
        }

        // ---- typed access ----

        public string GetString(string name, string defaultValue)
        {
            object v = Raw(name);
            if (v == null) return defaultValue;
            if (v is string s) return s;
            // Lowercase words, so GetBoolean reads them back as the same value.
            if (v is bool b) return b ? "true" : "false";
            // Invariant culture keeps the decimal point, so 2.5 reads as "2.5" in any locale.
            if (v is double d) return d.ToString(CultureInfo.InvariantCulture);
            if (v is ColorData c) return c.HTMLString;
            if (v is AssetData a) return a.Filename;
            // Catches int and other convertible scalars; nested collections, fonts, locations,
            // packages and rectangles fall through to the default.
            if (v is IConvertible) return Convert.ToString(v, CultureInfo.InvariantCulture);
            return defaultValue;
        }

        /// <summary>
        /// Null is stored as an empty string, so the property still exists and reads back as "".
        /// </summary>
        public void SetString(string name, string value, EncodingTypes encoding = EncodingTypes.None) { Put(name, value ?? "", encoding); }

        public int GetInt(string name, int defaultValue)
        {
            object v = Raw(name);
            if (v is int i) return i;
            // Math.Round rounds halves to even: 2.5 gives 2 and 3.5 gives 4.
            if (v is double d) return (int)Math.Round(d);
            if (v is bool b) return b ? 1 : 0;
            if (v is string s)
            {
                double parsed;
                // Text is parsed as a number before rounding, so "7.6" gives 8; text that isn't a
                // number gives the default.
                if (double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out parsed)) return (int)Math.Round(parsed);
            }
            return defaultValue;
        }

        public void SetInt(string name, int value, EncodingTypes encoding = EncodingTypes.None) { Put(name, value, encoding); }

        /// <summary>A number property (a float prop, or an int).</summary>
        public double GetNumber(string name, double defaultValue)
        {
            // Unlike GetInt, a boolean isn't taken as a number here and gives the default.
            object v = Raw(name);
            if (v is double d) return d;
            if (v is int i) return i;
            if (v is string s)
            {
                double parsed;
                if (double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out parsed)) return parsed;
            }
            return defaultValue;
        }

        public bool GetBoolean(string name, bool defaultValue = false)
        {
            object v = Raw(name);
            if (v is bool b) return b;
            // Any non-zero int is true, so 2 and -1 both read as true.
            if (v is int i) return i != 0;
            if (v is string s)
            {
                // Trimmed and compared ignoring case: " Yes " gives true and "0" false; any other
                // text, or a double, gives the default.
                s = s.Trim();
                if (s.Equals("true", StringComparison.OrdinalIgnoreCase) || s == "1" || s.Equals("yes", StringComparison.OrdinalIgnoreCase)) return true;
                if (s.Equals("false", StringComparison.OrdinalIgnoreCase) || s == "0" || s.Equals("no", StringComparison.OrdinalIgnoreCase)) return false;
            }
            return defaultValue;
        }

        public void SetBoolean(string name, bool value, EncodingTypes encoding = EncodingTypes.None) { Put(name, value, encoding); }

        /// <summary>The nested collection, or null when there is none.</summary>
        public PersistedPropertiesCollection GetPPC(string name) { return Raw(name) as PersistedPropertiesCollection; }

        public PersistedPropertiesCollection GetPPC(string name, PersistedPropertiesCollection defaultValue)
        {
            // Returns the stored instance, not a copy, so changes to it change this collection.
            return Raw(name) as PersistedPropertiesCollection ?? defaultValue;
        }

        public void SetPPC(string name, PersistedPropertiesCollection value, EncodingTypes encoding = EncodingTypes.None) { Put(name, value, encoding); }

        public ChildElementCollection GetCEC(string name, ChildElementCollection defaultValue)
        {
            // Same as GetPPC: the stored instance itself, and a property of another kind gives the
            // default rather than a conversion.
            return Raw(name) as ChildElementCollection ?? defaultValue;
        }

        public void SetCEC(string name, ChildElementCollection value, EncodingTypes encoding = EncodingTypes.None) { Put(name, value, encoding); }

        public AssetData GetAsset(string name, AssetData defaultValue = null)
        {
            object v = Raw(name);
            if (v is AssetData a) return a;
            // A plain string is wrapped in a new AssetData on each call; that object isn't stored,
            // so changing it leaves the property as it was.
            if (v is string s) return new AssetData(s, "");
            return defaultValue;
        }

        public void SetAsset(string name, AssetData value, EncodingTypes encoding = EncodingTypes.None) { Put(name, value, encoding); }

        public PackageData GetPackage(string name, PackageData defaultValue = null) { return Raw(name) as PackageData ?? defaultValue; }

        public void SetPackage(string name, PackageData value, EncodingTypes encoding = EncodingTypes.None) { Put(name, value, encoding); }

        public ColorData GetColor(string name, ColorData defaultValue)
        {
            object v = Raw(name);
            if (v is ColorData c) return c;
            // Empty text skips parsing and gives the default.
            if (v is string s && s.Length > 0)
            {
                // Text that Parse rejects with a FormatException gives the default as well.
                try { return new ColorData(ColorData.Parse(s)); } catch (FormatException) { }
            }
            return defaultValue;
        }

        public void SetColor(string name, ColorData value, EncodingTypes encoding = EncodingTypes.None) { Put(name, value, encoding); }

        public FontData GetFont(string name, FontData defaultValue) { return Raw(name) as FontData ?? defaultValue; }

        public void SetFont(string name, FontData value, EncodingTypes encoding = EncodingTypes.None) { Put(name, value, encoding); }

        public LocationData GetLocation(string name, LocationData defaultValue = null)
        {
            object v = Raw(name);
            if (v is LocationData l) return l;
            // A plain string becomes the start point of a new, unstored LocationData with empty
            // end and jump.
            if (v is string s) return new LocationData(s, "", "");
            return defaultValue;
        }

        public void SetLocation(string name, LocationData value, EncodingTypes encoding = EncodingTypes.None) { Put(name, value, encoding); }

        public Rectangle GetRectangle(string name, Rectangle defaultValue)
        {
            object v = Raw(name);
            // Rectangle is a struct, so the caller gets a copy and can't change the stored value
            // through it.
            return v is Rectangle r ? r : defaultValue;
        }

        public void SetRectangle(string name, Rectangle value, EncodingTypes encoding = EncodingTypes.None) { Put(name, value, encoding); }

        /// <summary>The stored object itself, whatever its kind.</summary>
        public object GetValue(string name, object defaultValue = null) { return Raw(name) ?? defaultValue; }

        /// <summary>
        /// Unlike the typed setters, null isn't replaced: the name stays listed but reads as absent
        /// and is left out of both XML and JSON.
        /// </summary>
        public void SetValue(string name, object value) { Put(name, value, EncodingTypes.None); }

        // ---- copies ----

        public virtual object Clone()
        {
            var copy = new PersistedPropertiesCollection(Name);
            // CopyInto is protected so an override of Clone can fill an instance of its own type
            // the same way.
            CopyInto(copy);
            return copy;
        }

        protected void CopyInto(PersistedPropertiesCollection target)
        {
            // Keeps each name, its order and its encoding; values go through CloneValue, so nested
            // collections, assets, packages, colours, fonts and locations become new objects.
            foreach (var p in _props) target.Put(p.Name, CloneValue(p.Value), p.Encoding);
        }

        internal static object CloneValue(object v)
        {
            if (v is PersistedPropertiesCollection ppc) return ppc.Clone();
            if (v is ChildElementCollection cec) return cec.Clone();
            if (v is AssetData a) return a.Clone();
            if (v is PackageData pk) return pk.Clone();
            if (v is ColorData c) return new ColorData(c.Color);
            // Colours and fonts are rebuilt from their parts; the font's colour gets its own
            // ColorData too.
            if (v is FontData f) return new FontData(f.FamilyName, f.EmSize, f.FontWeight, f.FontStyle, f.FontStretch, new ColorData(f.FontColor.Color), f.Underline);
            if (v is LocationData l) return l.Clone();
            if (v is ICloneable cl) return cl.Clone();
            // Strings, numbers, booleans and boxed rectangles are returned as they are, since none
            // of them can be changed in place.
            return v;
        }

        // ---- XML ----

        protected virtual string XmlElementName { get { return "ppc"; } }

        /// <summary>
        /// Together with XmlElementName this is overridable, so a subclass can write its own
        /// element name and attributes while the property children stay the same.
        /// </summary>
        protected virtual void WriteXmlAttributes(XmlElement e) { e.SetAttribute("name", Name ?? ""); }

        public XmlElement ToXml(XmlDocument doc, bool saveNamespace = false)
        {
            // With no document a new one is made; the element is returned unattached, so the
            // caller must append it.
            if (doc == null) doc = new XmlDocument();
            XmlElement e = doc.CreateElement(XmlElementName);
            WriteXmlAttributes(e);
            WritePropsXml(e);
            return e;
        }

        internal void WritePropsXml(XmlElement e)
        {
            // Child elements must be created by the document that owns e, or AppendChild throws.
            XmlDocument doc = e.OwnerDocument;
            foreach (var p in _props)
            {
                XmlElement pe = WritePropXml(doc, p);
                // A property whose value is null gives no element and is left out of the XML.
                if (pe != null) e.AppendChild(pe);
            }
        }

        private static XmlElement WritePropXml(XmlDocument doc, Prop p)
        {
            object v = p.Value;
            string kind;
            // The first matching type wins: float and decimal share floatProp with double, and any
            // unlisted type is written as text through Convert.ToString.
            if (v is string) kind = "stringProp";
            else if (v is int) kind = "intProp";
            else if (v is double || v is float || v is decimal) kind = "floatProp";
            else if (v is bool) kind = "boolProp";
            else if (v is PersistedPropertiesCollection) kind = "ppcProp";
            else if (v is ChildElementCollection) kind = "cecProp";
            else if (v is AssetData) kind = "assetProp";
            else if (v is PackageData) kind = "packageProp";
            else if (v is ColorData) kind = "colorProp";
            else if (v is FontData) kind = "fontProp";
            else if (v is LocationData) kind = "locationProp";
            else if (v is Rectangle) kind = "rectProp";
            else if (v == null) return null;
            else kind = "stringProp";

            XmlElement e = doc.CreateElement(kind);
            e.SetAttribute("name", p.Name);
            // Written only when not None; the reader takes a missing or unknown attribute as None.
            if (p.Encoding != EncodingTypes.None) e.SetAttribute("encoding", p.Encoding.ToString());
            switch (kind)
            {
                case "stringProp":
                    string s = v as string ?? Convert.ToString(v, CultureInfo.InvariantCulture);
                    // IsXmlSafe decides whether the raw text can be carried as element text.
                    if (IsXmlSafe(s)) e.InnerText = s;
                    else
                    {
                        // Text that XML can't carry (control characters) goes in base64.
                        e.SetAttribute("base64", "true");
                        e.InnerText = Convert.ToBase64String(Encoding.UTF8.GetBytes(s));
                    }
                    break;
                case "intProp":
                case "floatProp":
                    // Invariant culture, so 1.5 is written as "1.5" and parses back the same in
                    // any locale.
                    e.SetAttribute("value", Convert.ToString(v, CultureInfo.InvariantCulture));
                    break;
                case "boolProp":
                    e.SetAttribute("value", (bool)v ? "true" : "false");
                    break;
                case "ppcProp":
                    // The nested collection writes its own element, with its own name attribute,
                    // inside the ppcProp element.
                    e.AppendChild(((PersistedPropertiesCollection)v).ToXml(doc));
                    break;
                case "cecProp":
                    e.AppendChild(((ChildElementCollection)v).ToXml(doc));
                    break;
                // Assets, packages and fonts write their parts straight onto the property element,
                // and their FromXml methods read them from it.
                case "assetProp":
                    ((AssetData)v).WriteXml(e);
                    break;
                case "packageProp":
                    ((PackageData)v).WriteXml(e);
                    break;
                case "colorProp":
                    // XML uses ToHexString while JSON uses HTMLString; both are read back through
                    // ColorData.Parse.
                    e.SetAttribute("value", ((ColorData)v).ToHexString());
                    break;
                case "fontProp":
                    ((FontData)v).WriteXml(e);
                    break;
                case "locationProp":
                    var l = (LocationData)v;
                    // Location and rectangle parts are plain attributes; ReadPropsXml rebuilds
                    // them from the same attribute names.
                    e.SetAttribute("start", l.StartPoint);
                    e.SetAttribute("end", l.EndPoint);
                    e.SetAttribute("jump", l.JumpPoint);
                    break;
                case "rectProp":
                    var r = (Rectangle)v;
                    e.SetAttribute("left", r.Left.ToString(CultureInfo.InvariantCulture));
                    e.SetAttribute("top", r.Top.ToString(CultureInfo.InvariantCulture));
                    e.SetAttribute("width", r.Width.ToString(CultureInfo.InvariantCulture));
                    e.SetAttribute("height", r.Height.ToString(CultureInfo.InvariantCulture));
                    break;
            }
            return e;
        }

        private static bool IsXmlSafe(string s)
        {
            foreach (char c in s)
            {
                if (c < 0x20 && c != '\t' && c != '\n' && c != '\r') return false;
                if (c == '\uFFFE' || c == '\uFFFF') return false;
            }
            return true;
        }

        internal void ReadPropsXml(XmlElement e)
        {
            foreach (XmlNode n in e.ChildNodes)
            {
                var pe = n as XmlElement;
                // Whitespace text nodes, which XmlText.Read keeps when the XML was indented, are
                // skipped here.
                if (pe == null) continue;
                // A missing name attribute gives an empty name, which is then stored like any
                // other.
                string name = pe.GetAttribute("name");
                EncodingTypes enc;
                // Parsed ignoring case; a missing or unrecognised value gives None.
                if (!Enum.TryParse(pe.GetAttribute("encoding"), true, out enc)) enc = EncodingTypes.None;
                object value;
                switch (pe.LocalName)
                {
                    case "stringProp":
                        string s = pe.InnerText;
                        // Decoded only when the attribute is exactly "true", as WritePropXml
                        // writes it.
                        if (pe.GetAttribute("base64") == "true") s = Encoding.UTF8.GetString(Convert.FromBase64String(s));
                        value = s;
                        break;
                    case "intProp":
                        value = Json.Int(pe.GetAttribute("value"));
                        break;
                    case "floatProp":
                        double d;
                        // A value that doesn't parse leaves d at 0.
                        double.TryParse(pe.GetAttribute("value"), NumberStyles.Float, CultureInfo.InvariantCulture, out d);
                        value = d;
                        break;
                    case "boolProp":
                        value = Json.Bool(pe.GetAttribute("value"));
                        break;
                    case "ppcProp":
                        var inner = pe["ppc"];
                        // Only a child element named ppc is read; without one the property becomes
                        // an empty collection named after the property.
                        value = inner != null ? FromXml(inner) : new PersistedPropertiesCollection(name);
                        break;
                    case "cecProp":
                        var cec = pe["cec"];
                        // As for ppcProp: only a child named cec is read, or an empty collection
                        // named after the property takes its place.
                        value = cec != null ? ChildElementCollection.FromXml(cec) : new ChildElementCollection(name);
                        break;
                    case "assetProp":
                        value = AssetData.FromXml(pe);
                        break;
                    case "packageProp":
                        value = PackageData.FromXml(pe);
                        break;
                    case "colorProp":
                        value = new ColorData(ColorData.Parse(pe.GetAttribute("value")));
                        break;
                    case "fontProp":
                        value = FontData.FromXml(pe);
                        break;
                    case "locationProp":
                        value = new LocationData(pe.GetAttribute("start"), pe.GetAttribute("end"), pe.GetAttribute("jump"));
                        break;
                    case "rectProp":
                        value = new Rectangle(Json.Int(pe.GetAttribute("left")), Json.Int(pe.GetAttribute("top")), Json.Int(pe.GetAttribute("width")), Json.Int(pe.GetAttribute("height")));
                        break;
                    default:
                        // Unknown element names are skipped without error, so the remaining
                        // properties still load.
                        continue;
                }
                // A name repeated in the XML overwrites the earlier value but keeps the first
                // one's position.
                Put(name, value, enc);
            }
        }

        public string ToXmlString(bool formatted = false, bool saveNamespace = false)
        {
            var doc = new XmlDocument();
            // The element becomes the document element, so XmlText.Write writes exactly that one
            // element.
            doc.AppendChild(ToXml(doc, saveNamespace));
            return XmlText.Write(doc.DocumentElement, formatted);
        }

        public static PersistedPropertiesCollection FromXml(string xml)
        {
            // Blank text gives null rather than an empty collection; malformed XML throws from
            // LoadXml.
            if (string.IsNullOrWhiteSpace(xml)) return null;
            return FromXml(XmlText.Read(xml));
        }

        public static PersistedPropertiesCollection FromXml(XmlElement element)
        {
            if (element == null) return null;
            // The element's own name isn't checked; only its name attribute and its children are
            // read.
            var ppc = new PersistedPropertiesCollection(element.GetAttribute("name"));
            ppc.ReadPropsXml(element);
            return ppc;
        }

        // ---- JSON ----

        public virtual JObject ToJson(bool format = false)
        {
            // Holds the name and the props only; property encodings are not part of the JSON.
            return new JObject { ["name"] = Name ?? "", ["props"] = PropsToJson() };
        }

        internal JObject PropsToJson()
        {
            var props = new JObject();
            foreach (var p in _props)
            {
                JObject jp = PropToJson(p.Value);
                // Null values are left out, as in XML. Names are unique ignoring case, so no two
                // of them clash in the case-sensitive JObject.
                if (jp != null) props[p.Name] = jp;
            }
            return props;
        }

        private static JObject PropToJson(object v)
        {
            string type;
            JToken value;
            // Doubles are tagged "int" with a float token; ReadPropsJson tells them apart by token
            // type and keeps them as doubles, so 2.5 comes back as 2.5, not 2. Float, decimal and
            // other unlisted types are written as text and read back as strings.
            if (v is string s) { type = "string"; value = s; }
            else if (v is int i) { type = "int"; value = i; }
            else if (v is double d) { type = "int"; value = d; }
            else if (v is bool b) { type = "bool"; value = b; }
            else if (v is PersistedPropertiesCollection ppc) { type = "ppc"; value = ppc.ToJson(); }
            else if (v is ChildElementCollection cec) { type = "cec"; value = cec.ToJson(); }
            else if (v is AssetData a) { type = "asset"; value = a.ToJson(); }
            else if (v is PackageData pk) { type = "package"; value = pk.ToJson(); }
            else if (v is ColorData c) { type = "color"; value = c.HTMLString; }
            else if (v is FontData f) { type = "font"; value = f.ToJson(); }
            else if (v is LocationData l) { type = "location"; value = l.ToJson(); }
            else if (v is Rectangle r) { type = "rect"; value = new JObject { ["left"] = r.Left, ["top"] = r.Top, ["width"] = r.Width, ["height"] = r.Height }; }
            else if (v == null) return null;
            else { type = "string"; value = Convert.ToString(v, CultureInfo.InvariantCulture); }
            return new JObject { ["type"] = type, ["value"] = value };
        }

        /// <summary>Reads the "props" object of a JSON collection; unknown types are reported in errors and left out.</summary>
        internal void ReadPropsJson(JObject props, List<string> errors, string path)
        {
            // A missing props object leaves the collection unchanged.
            if (props == null) return;
            foreach (var jp in props.Properties())
            {
                var po = jp.Value as JObject;
                if (po == null)
                {
                    // Error messages carry the dotted path of the property, so an entry inside a
                    // nested collection "style" reads as "style.name: ...".
                    errors?.Add(path + jp.Name + ": a property must be an object with type and value");
                    continue;
                }
                // A missing type means string; the type is matched ignoring case and surrounding
                // spaces, while error messages quote it as given.
                string typeName = ((string)po["type"] ?? "string").Trim();
                string type = typeName.ToLowerInvariant();
                JToken v = po["value"];
                object value;
                switch (type)
                {
                    case "string":
                    case "text":
                        // Null gives ""; a non-string token is kept as its compact JSON text, so 5
                        // gives "5" and {"a":1} gives {"a":1}.
                        value = v == null || v.Type == JTokenType.Null ? "" : v.Type == JTokenType.String ? (string)v : v.ToString(Newtonsoft.Json.Formatting.None);
                        break;
                    case "int":
                    case "integer":
                        // A float token tagged int is kept as a double, matching how PropToJson
                        // writes doubles.
                        if (v != null && v.Type == JTokenType.Float) value = (double)v;
                        else value = Json.Int(v);
                        break;
                    case "number":
                    case "float":
                        // A missing or null value gives 0.
                        value = v == null || v.Type == JTokenType.Null ? 0d : (double)v;
                        break;
                    case "bool":
                    case "boolean":
                        value = Json.Bool(v);
                        break;
                    case "ppc":
                        // The nested name comes from its value, or from the property name when it
                        // has none; its errors get the property path plus a dot as their prefix.
                        var inner = new PersistedPropertiesCollection((string)v?["name"] ?? jp.Name);
                        inner.ReadPropsJson(v?["props"] as JObject, errors, path + jp.Name + ".");
                        value = inner;
                        break;
                    case "cec":
                        value = ChildElementCollection.FromJson(v as JObject, jp.Name, errors, path + jp.Name);
                        break;
                    case "asset":
                        value = AssetData.FromJson(v);
                        break;
                    case "package":
                        value = PackageData.FromJson(v as JObject);
                        break;
                    case "color":
                        // Any exception from parsing is reported, and the property is skipped
                        // rather than stored.
                        try { value = new ColorData(ColorData.Parse((string)v)); }
                        catch (Exception) { errors?.Add(path + jp.Name + ": not a colour: " + v); continue; }
                        break;
                    case "font":
                        // A value that isn't an object gives an empty font instead of an error.
                        value = v is JObject fo ? FontData.FromJson(fo) : new FontData("", 0);
                        break;
                    case "location":
                        value = LocationData.FromJson(v);
                        break;
                    case "rect":
                        var ro = v as JObject;
                        // A value that isn't an object gives Rectangle.Empty.
                        value = ro == null ? Rectangle.Empty : new Rectangle(Json.Int(ro["left"]), Json.Int(ro["top"]), Json.Int(ro["width"]), Json.Int(ro["height"]));
                        break;
                    case "ceref":
                        // A ceref is kept as a plain string, so it is read back as a string
                        // property and written out with type "string".
                        value = (string)v?["targetId"] ?? (v as JValue)?.ToString() ?? "";
                        break;
                    default:
                        // Unknown types are reported and the property is skipped, so the rest
                        // still load.
                        errors?.Add(path + jp.Name + ": unknown property type '" + typeName + "'");
                        continue;
                }
                // JSON carries no encoding, so every property read here has None.
                Put(jp.Name, value, EncodingTypes.None);
            }
        }

        public static PersistedPropertiesCollection FromJson(JObject json)
        {
            if (json == null) return null;
            var ppc = new PersistedPropertiesCollection((string)json["name"] ?? "");
            // No error list is passed, so problems are dropped and bad entries simply go missing.
            ppc.ReadPropsJson(json["props"] as JObject, null, "");
            return ppc;
        }
    }

    internal static class XmlText
    {
        /// <summary>The document element of the text; whitespace is kept so that text values come back exactly.</summary>
        internal static XmlElement Read(string xml)
        {
            // PreserveWhitespace keeps leading, trailing and whitespace-only text in string
            // values, which would otherwise be dropped on load.
            var doc = new XmlDocument { PreserveWhitespace = true };
            doc.LoadXml(xml);
            return doc.DocumentElement;
        }

        internal static string Write(XmlNode node, bool formatted)
        {
            // Entitized new lines keep a value's \r when it is read back.
            var settings = new XmlWriterSettings { OmitXmlDeclaration = true, Indent = formatted, ConformanceLevel = ConformanceLevel.Fragment, NewLineHandling = NewLineHandling.Entitize };
            var sb = new StringBuilder();
            // The settings above use Fragment conformance and no declaration, so the text is just
            // the node's markup; any indentation they add between elements is skipped again by
            // ReadPropsXml.
            using (var w = XmlWriter.Create(new StringWriter(sb, CultureInfo.InvariantCulture), settings))
            {
                node.WriteTo(w);
            }
            // The writer is disposed before sb is read, so all buffered output has reached it.
            return sb.ToString();
        }
    }
}
