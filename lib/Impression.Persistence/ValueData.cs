/*
 * Small value classes that lessons store: media playback options, an asset file, a package folder
 * with its main asset, a colour, a font and a place to go to. Most of them convert to and from
 * both JSON and XML. Nested types delegate: PackageData writes and reads an AssetData, which
 * writes and reads its MediaOptions, each filling in an element its caller created. Readers lean
 * towards defaults: null strings become empty, absent objects become fresh defaults, and the Json
 * helpers at the end turn missing or unparseable booleans and numbers into false and 0.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.Xml;
using Newtonsoft.Json.Linq;

namespace Impression.Persistence
{
    /// <summary>Playback options of a media asset.</summary>
    public class MediaOptions
    {
        public string CaptionsFile { get; set; } = "";
        public bool AutoPlay { get; set; }
        public bool Loop { get; set; }
        public int Width { get; set; }
        public int Height { get; set; }

        /// <summary>
        /// Every member is a value type or a string, so the memberwise copy is independent of the
        /// original.
        /// </summary>
        public MediaOptions Clone() { return (MediaOptions)MemberwiseClone(); }

        internal JObject ToJson()
        {
            // The keys match the XML attribute names used by WriteXml and FromXml.
            return new JObject { ["captionsFile"] = CaptionsFile ?? "", ["autoplay"] = AutoPlay, ["loop"] = Loop, ["width"] = Width, ["height"] = Height };
        }

        internal static MediaOptions FromJson(JObject jo)
        {
            var m = new MediaOptions();
            // A null object gives all defaults: no captions file, both flags false, zero width and
            // height.
            if (jo == null) return m;
            m.CaptionsFile = (string)jo["captionsFile"] ?? "";
            m.AutoPlay = Json.Bool(jo["autoplay"]);
            m.Loop = Json.Bool(jo["loop"]);
            m.Width = Json.Int(jo["width"]);
            m.Height = Json.Int(jo["height"]);
            return m;
        }

        /// <summary>
        /// Fills an element that the caller created and named; FromXml reads the same attribute
        /// names back.
        /// </summary>
        internal void WriteXml(XmlElement e)
        {
            e.SetAttribute("captionsFile", CaptionsFile ?? "");
            // Written as lower-case words, which Json.Bool reads back; it would also accept "1" or
            // "yes".
            e.SetAttribute("autoplay", AutoPlay ? "true" : "false");
            e.SetAttribute("loop", Loop ? "true" : "false");
            e.SetAttribute("width", Width.ToString(CultureInfo.InvariantCulture));
            e.SetAttribute("height", Height.ToString(CultureInfo.InvariantCulture));
        }

        internal static MediaOptions FromXml(XmlElement e)
        {
            var m = new MediaOptions();
            // Missing attributes read as empty strings, which Json.Bool and Json.Int turn into
            // false and 0.
            if (e == null) return m;
            m.CaptionsFile = e.GetAttribute("captionsFile");
            m.AutoPlay = Json.Bool(e.GetAttribute("autoplay"));
            m.Loop = Json.Bool(e.GetAttribute("loop"));
            m.Width = Json.Int(e.GetAttribute("width"));
            m.Height = Json.Int(e.GetAttribute("height"));
            return m;
        }
    }

    /// <summary>A file used by a lesson: its name, description and source, and media options (never null).</summary>
    public class AssetData
    {
        /// <summary>
        /// The setter swaps null for fresh defaults, so Clone and the writers use this field
        /// without checks.
        /// </summary>
        private MediaOptions _media = new MediaOptions();

        public string Filename { get; set; }
        public string Description { get; set; }
        public string Source { get; set; }
        public MediaOptions MediaOptions { get { return _media; } set { _media = value ?? new MediaOptions(); } }

        public AssetData(string filename, string description) : this(filename, description, "", null) { }

        public AssetData(string filename, string description, string source, MediaOptions mediaOptions)
        {
            // Each null string becomes empty here; the properties can still be set to null later,
            // which is why the writers add their own null checks.
            Filename = filename ?? "";
            Description = description ?? "";
            Source = source ?? "";
            MediaOptions = mediaOptions;
        }

        /// <summary>
        /// The media options are cloned; the strings are immutable and shared.
        /// </summary>
        public object Clone() { return new AssetData(Filename, Description, Source, _media.Clone()); }

        internal JObject ToJson()
        {
            return new JObject { ["filename"] = Filename ?? "", ["description"] = Description ?? "", ["source"] = Source ?? "", ["media"] = _media.ToJson() };
        }

        internal static AssetData FromJson(JToken token)
        {
            // A bare JSON string is taken as the file name, with an empty description and source
            // and default media.
            if (token is JValue v && v.Type == JTokenType.String) return new AssetData((string)v, "");
            var jo = token as JObject;
            // Any other value that isn't an object, such as a number, array or null, gives an
            // empty asset.
            if (jo == null) return new AssetData("", "");
            // Missing or non-object media gives default options.
            return new AssetData((string)jo["filename"] ?? "", (string)jo["description"] ?? "", (string)jo["source"] ?? "", MediaOptions.FromJson(jo["media"] as JObject));
        }

        /// <summary>&lt;assetProp filename&gt;&lt;description/&gt;&lt;source/&gt;&lt;media .../&gt;&lt;/assetProp&gt;</summary>
        internal void WriteXml(XmlElement e)
        {
            e.SetAttribute("filename", Filename ?? "");
            // The description and source become child elements in that order, and the DOM escapes
            // their text; the media element follows. e must belong to a document, since
            // OwnerDocument creates them.
            foreach (var part in new[] { new[] { "description", Description }, new[] { "source", Source } })
            {
                var child = e.OwnerDocument.CreateElement(part[0]);
                child.InnerText = part[1] ?? "";
                e.AppendChild(child);
            }
            var media = e.OwnerDocument.CreateElement("media");
            _media.WriteXml(media);
            e.AppendChild(media);
        }

        /// <summary>
        /// A child element wins even when it is empty: its InnerText is "", not null, so the
        /// attribute of the same name is then ignored.
        /// </summary>
        internal static AssetData FromXml(XmlElement e)
        {
            // Description and source are child elements; an attribute of that name is read too.
            return new AssetData(e.GetAttribute("filename"), e["description"]?.InnerText ?? e.GetAttribute("description"),
                e["source"]?.InnerText ?? e.GetAttribute("source"), MediaOptions.FromXml(e["media"]));
        }
    }

    /// <summary>A folder of files shipped with a lesson, with its main asset.
    /// XML: &lt;packageProp folderName&gt;&lt;assetProp name="packageFile" .../&gt;&lt;/packageProp&gt;.</summary>
    public class PackageData
    {
        /// <summary>
        /// The Asset setter replaces null with an empty asset, so this field is set by every
        /// constructor and never null afterwards.
        /// </summary>
        private AssetData _asset;

        public string FolderName { get; set; }
        public AssetData Asset { get { return _asset; } set { _asset = value ?? new AssetData("", ""); } }

        public PackageData(string folderName) : this(folderName, null) { }

        public PackageData(string folderName, AssetData asset)
        {
            FolderName = folderName ?? "";
            Asset = asset;
        }

        /// <summary>
        /// Deep: the asset and its media options are cloned too.
        /// </summary>
        public PackageData Clone() { return new PackageData(FolderName, (AssetData)_asset.Clone()); }

        internal JObject ToJson() { return new JObject { ["folderName"] = FolderName ?? "", ["asset"] = _asset.ToJson() }; }

        internal static PackageData FromJson(JObject jo)
        {
            // Null gives an empty folder name and an empty asset.
            if (jo == null) return new PackageData("");
            // An absent asset passes null, which the setter replaces with an empty asset; a bare
            // string asset becomes a file name only.
            return new PackageData((string)jo["folderName"] ?? "", jo["asset"] != null ? AssetData.FromJson(jo["asset"]) : null);
        }

        internal void WriteXml(XmlElement e)
        {
            e.SetAttribute("folderName", FolderName ?? "");
            var asset = e.OwnerDocument.CreateElement("assetProp");
            // The asset element is marked packageFile. FromXml doesn't check this mark; it simply
            // takes the first assetProp child.
            asset.SetAttribute("name", "packageFile");
            _asset.WriteXml(asset);
            e.AppendChild(asset);
        }

        internal static PackageData FromXml(XmlElement e)
        {
            var a = e["assetProp"];
            // With no assetProp child, the package gets an empty asset.
            return new PackageData(e.GetAttribute("folderName"), a != null ? AssetData.FromXml(a) : null);
        }
    }

    /// <summary>A colour, kept as #AARRGGBB (or #RRGGBB when opaque).</summary>
    public class ColorData
    {
        public Color Color { get; set; }

        public ColorData(Color color) { Color = color; }

        /// <summary>The colour as HTML writes it: #RRGGBB, or #AARRGGBB when not opaque.</summary>
        public string HTMLString
        {
            // Example: FromArgb(255, 16, 32, 48) gives "#102030", and alpha 128 gives "#80102030";
            // Parse reads both forms back.
            get { return Color.A == 255 ? string.Format("#{0:X2}{1:X2}{2:X2}", Color.R, Color.G, Color.B) : ToHexString(); }
        }

        /// <summary>#AARRGGBB.</summary>
        public string ToHexString() { return string.Format("#{0:X2}{1:X2}{2:X2}{3:X2}", Color.A, Color.R, Color.G, Color.B); }

        internal static Color Parse(string text)
        {
            text = (text ?? "").Trim();
            if (text.StartsWith("#"))
            {
                // The digits after # are read as hex. Invalid digits throw FormatException and
                // more than eight throw OverflowException.
                uint v = uint.Parse(text.Substring(1), NumberStyles.HexNumber, CultureInfo.InvariantCulture);
                // Six digits carry no alpha, so full opacity is forced: "#102030" gives 0x00102030
                // | 0xFF000000 = 0xFF102030. Eight-digit text keeps its own alpha.
                if (text.Length == 7) v |= 0xFF000000;
                // Values from 0x80000000 up, which means any alpha of 128 or more, don't fit a
                // positive int. The unchecked cast keeps the bits, and FromArgb reads them as
                // AARRGGBB.
                return Color.FromArgb(unchecked((int)v));
            }
            // Blank text gives Color.Empty; any other text without # goes to Color.FromName.
            if (text.Length == 0) return Color.Empty;
            return Color.FromName(text);
        }
    }

    /// <summary>A font: family, size, weight, style, stretch, colour and underline.</summary>
    public class FontData
    {
        public enum FontWeights { Thin, ExtraLight, Light, Normal, Medium, SemiBold, Bold, ExtraBold, Black }
        public enum FontStyles { Normal, Italic, Oblique }
        public enum FontStretches { UltraCondensed, ExtraCondensed, Condensed, SemiCondensed, Normal, SemiExpanded, Expanded, ExtraExpanded, UltraExpanded }

        public string FamilyName { get; set; }
        public double EmSize { get; set; }
        public FontWeights FontWeight { get; set; }
        public FontStyles FontStyle { get; set; }
        public FontStretches FontStretch { get; set; }
        public ColorData FontColor { get; set; }
        public bool Underline { get; set; }

        /// <summary>
        /// Relies on enum order: SemiBold, Bold, ExtraBold and Black count as bold, so reordering
        /// FontWeights changes this.
        /// </summary>
        public bool Bold { get { return FontWeight >= FontWeights.SemiBold; } }
        /// <summary>
        /// Both Italic and Oblique count as italic.
        /// </summary>
        public bool Italic { get { return FontStyle != FontStyles.Normal; } }

        /// <summary>
        /// Normal weight, style and stretch, black colour, no underline.
        /// </summary>
        public FontData(string familyName, int emSize) : this(familyName, emSize, FontWeights.Normal, FontStyles.Normal, FontStretches.Normal, null, false) { }

        public FontData(string familyName, double emSize, FontWeights weight, FontStyles style, FontStretches stretch, ColorData fontColor, bool underline)
        {
            FamilyName = familyName ?? "";
            EmSize = emSize;
            FontWeight = weight;
            FontStyle = style;
            FontStretch = stretch;
            // A null colour becomes black, so the writers can call ToHexString unguarded.
            FontColor = fontColor ?? new ColorData(Color.Black);
            Underline = underline;
        }

        internal JObject ToJson()
        {
            return new JObject
            {
                ["family"] = FamilyName, ["size"] = EmSize, ["weight"] = FontWeight.ToString(), ["style"] = FontStyle.ToString(),
                ["stretch"] = FontStretch.ToString(), ["color"] = FontColor.ToHexString(), ["underline"] = Underline
            };
        }

        internal static FontData FromJson(JObject jo)
        {
            // Each value is read as a string and parsed by Make, as in the XML path. A JSON true
            // therefore arrives as "True", which Json.Bool accepts ignoring case.
            return Make((string)jo["family"], (string)jo["size"], (string)jo["weight"], (string)jo["style"], (string)jo["stretch"], (string)jo["color"], (string)jo["underline"]);
        }

        internal void WriteXml(XmlElement e)
        {
            e.SetAttribute("family", FamilyName);
            // Invariant culture keeps "." as the decimal mark that Make expects.
            e.SetAttribute("size", EmSize.ToString(CultureInfo.InvariantCulture));
            e.SetAttribute("weight", FontWeight.ToString());
            e.SetAttribute("style", FontStyle.ToString());
            e.SetAttribute("stretch", FontStretch.ToString());
            e.SetAttribute("color", FontColor.ToHexString());
            e.SetAttribute("underline", Underline ? "true" : "false");
        }

        internal static FontData FromXml(XmlElement e)
        {
            return Make(e.GetAttribute("family"), e.GetAttribute("size"), e.GetAttribute("weight"), e.GetAttribute("style"), e.GetAttribute("stretch"), e.GetAttribute("color"), e.GetAttribute("underline"));
        }

        private static FontData Make(string family, string size, string weight, string style, string stretch, string color, string underline)
        {
            double em;
            // A missing or unparseable size leaves em at 0, since TryParse then sets its output to
            // 0.
            double.TryParse(size, NumberStyles.Float, CultureInfo.InvariantCulture, out em);
            FontWeights w; FontStyles s; FontStretches st;
            // Names match ignoring case; a missing or unknown weight, style or stretch falls back
            // to Normal.
            if (!Enum.TryParse(weight, true, out w)) w = FontWeights.Normal;
            if (!Enum.TryParse(style, true, out s)) s = FontStyles.Normal;
            if (!Enum.TryParse(stretch, true, out st)) st = FontStretches.Normal;
            // An empty or missing colour passes null, which the constructor turns into black;
            // malformed #hex throws from ColorData.Parse.
            return new FontData(family, em, w, s, st, string.IsNullOrEmpty(color) ? null : new ColorData(ColorData.Parse(color)), Json.Bool(underline));
        }
    }

    /// <summary>A place in a lesson: the storyboard (or range start) it goes to, the range end, and a jump point.</summary>
    public class LocationData
    {
        public string StartPoint { get; set; }
        public string EndPoint { get; set; }
        public string JumpPoint { get; set; }

        public LocationData(string startPoint, string endPoint, string jumpPoint)
        {
            // Nulls become empty strings, so a bare start point has empty end and jump points.
            StartPoint = startPoint ?? "";
            EndPoint = endPoint ?? "";
            JumpPoint = jumpPoint ?? "";
        }

        public LocationData Clone() { return new LocationData(StartPoint, EndPoint, JumpPoint); }

        /// <summary>
        /// The JSON keys are from, to and map, not the property names.
        /// </summary>
        internal JObject ToJson() { return new JObject { ["from"] = StartPoint, ["to"] = EndPoint, ["map"] = JumpPoint }; }

        internal static LocationData FromJson(JToken token)
        {
            // A bare value is taken as the start point only; a JSON null casts to null, which the
            // constructor makes empty.
            if (token is JValue v) return new LocationData((string)v, "", "");
            var jo = token as JObject;
            // Anything other than an object gives all-empty points; missing keys read as null and
            // become empty.
            return jo == null ? new LocationData("", "", "") : new LocationData((string)jo["from"], (string)jo["to"], (string)jo["map"]);
        }
    }

    /// <summary>
    /// Lenient conversions shared by the XML and JSON readers: missing, null or unparseable input
    /// gives false or 0 instead of throwing.
    /// </summary>
    internal static class Json
    {
        internal static bool Bool(JToken t)
        {
            // A missing token or a JSON null is false.
            if (t == null || t.Type == JTokenType.Null) return false;
            if (t.Type == JTokenType.Boolean) return (bool)t;
            // Other tokens go through their text, so the integer 1 becomes "1" and then true.
            return Bool((string)t);
        }

        internal static bool Bool(string s)
        {
            s = (s ?? "").Trim();
            // After trimming, only "true" and "yes" in any case, and "1", are true; "0", "no",
            // "on" and empty text are false.
            return s.Equals("true", StringComparison.OrdinalIgnoreCase) || s == "1" || s.Equals("yes", StringComparison.OrdinalIgnoreCase);
        }

        internal static int Int(JToken t)
        {
            if (t == null || t.Type == JTokenType.Null) return 0;
            // Numbers are rounded, not truncated, with Math.Round's default to-even rule: 2.5
            // gives 2, 3.5 gives 4, 2.6 gives 3.
            if (t.Type == JTokenType.Integer || t.Type == JTokenType.Float) return (int)Math.Round((double)t);
            // String tokens such as "12" are parsed by Int(string).
            return Int((string)t);
        }

        internal static int Int(string s)
        {
            double d;
            // Invariant culture with exponents allowed: "12.6" gives 13 and "1e3" gives 1000,
            // while "1,000", "abc", empty text or null give 0.
            return double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out d) ? (int)Math.Round(d) : 0;
        }
    }
}
