/*
 * Builds, from a project's persisted properties, an object tree that ToJson writes as indented
 * JSON for the storyboard viewer. The constructor drives the whole read. CanvasSettings takes
 * colours, strokes, font and per-action settings from the "Canvas" sub-collection, and Glossary
 * takes its settings from "Glossary". Storyboards lists templates that have a file.
 * LayoutDefaultsReader turns layout XML strings, from the general settings and from each template,
 * into dictionaries of default control values. The public fields and properties are what get
 * serialized, and enum values are written as camel-cased strings.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using Newtonsoft.Json.Serialization;
using Impression.Persistence;
using ImpressionCanvas;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows;
using System.Xml.Linq;

namespace ImpressionScribe
{
    /// <summary>
    ///     This class pulls from the ProjectProperties in order to create
    ///     a JSON object so that the storyboard viewer will
    ///     have access to default properties as were defined here.
    /// </summary>
    class ViewerConfiguration
    {
        /// <summary>
        /// Starts from CanvasDefaults, so any value that UpdateFromProperties does not reach keeps
        /// its default.
        /// </summary>
        public canvasSettings CanvasSettings = new canvasSettings();

        public GlossarySettings Glossary = new GlossarySettings();

        public List<StoryboardInfo> Storyboards = new List<StoryboardInfo>();

        /// <summary>
        /// Keyed by each template sub-collection's Name; a template appears here only when its
        /// Layout XML yields at least one default.
        /// </summary>
        public Dictionary<string, StoryboardDefaultSet> StoryboardDefaults = new Dictionary<string, StoryboardDefaultSet>();

        /// <summary>
        /// Stays empty unless the "CommonLayout" XML of "sbGeneral" yields defaults, in which case
        /// it is replaced by that layout's per-item dictionaries.
        /// </summary>
        public Dictionary<string, Dictionary<string, object>> CommonActionDefaults = new Dictionary<string, Dictionary<string, object>>();

        public class GlossarySettings
        {
            [JsonProperty("enabled")]
            public bool Enabled { get; set; } = true;

            [JsonProperty("linkMode")]
            public string LinkMode { get; set; } = "storyboard";

            /// <summary>
            /// Get-only and fixed, so this path is never read from the properties.
            /// </summary>
            [JsonProperty("dataFile")]
            public string DataFile => "glossary/glossary.json";

            public GlossarySettings()
            {
            }

            /// <summary>
            /// Uses the same fallbacks as the property initializers, so a glossary collection with
            /// neither key gives the same values as the parameterless constructor.
            /// </summary>
            public GlossarySettings(PersistedPropertiesCollection properties)
            {
                Enabled = properties.GetBoolean("Enabled", true);
                LinkMode = properties.GetString("LinkMode", "storyboard");
            }
        }

        public ViewerConfiguration(PersistedPropertiesCollection projectProperties)
        {
            CanvasSettings.UpdateFromProperties(projectProperties);
            Glossary = new GlossarySettings(projectProperties.GetPPC("Glossary", new PersistedPropertiesCollection("properties")));

            // ReadStoryboard returns null for blank XML, unparsable XML or XML with no recognised
            // defaults, which leaves CommonActionDefaults as it was.
            StoryboardDefaultSet commonDefaults = LayoutDefaultsReader.ReadStoryboard(
                projectProperties.GetPPC("sbGeneral", new PersistedPropertiesCollection("properties"))
                    .GetString("CommonLayout", string.Empty));
            if (commonDefaults != null)
            {
                // Only the defaults found inside sequencer items are kept; defaults of controls
                // outside any sequencer item in the common layout are dropped.
                CommonActionDefaults = commonDefaults.Items;
            }

            Storyboards.Clear();
            PersistedPropertiesCollection templatesPropertyCollection = projectProperties.GetPPC("Templates", new PersistedPropertiesCollection("properties"));
            // The file entry and the layout defaults are handled independently, so a template
            // without a File can still contribute defaults and a template with a File may
            // contribute none.
            foreach (string templateId in templatesPropertyCollection.PropertyNames)
            {
                PersistedPropertiesCollection templatePropertyCollection = templatesPropertyCollection.GetPPC(templateId, new PersistedPropertiesCollection("properties"));
                string templateFile = templatePropertyCollection.GetString("File", string.Empty);
                if (!string.IsNullOrWhiteSpace(templateFile))
                {
                    Storyboards.Add(new StoryboardInfo(templatePropertyCollection.Name, templateFile));
                }

                StoryboardDefaultSet storyboardDefaults = LayoutDefaultsReader.ReadStoryboard(
                    templatePropertyCollection.GetString("Layout", string.Empty));
                if (storyboardDefaults != null)
                {
                    // Indexer assignment, so a later template whose Name matches an earlier one
                    // overwrites its defaults.
                    StoryboardDefaults[templatePropertyCollection.Name] = storyboardDefaults;
                }
            }
        }

        public string ToJson() => JsonConvert.SerializeObject(this, Newtonsoft.Json.Formatting.Indented, new StringEnumConverter(new CamelCaseNamingStrategy(), true));

        public class canvasSettings
        {
            public string BackgroundColor { get; set; } = CanvasDefaults.BackgroundColor.ToHexaString();

            public string ShapeStrokeColor { get; set; } = CanvasDefaults.ShapeStrokeColor.ToHexaString();

            public string ShapeFillColor { get; set; } = CanvasDefaults.ShapeFillColor.ToHexaString();

            public string LineColor { get; set; } = CanvasDefaults.LineColor.ToHexaString();

            public int ShapeStroke { get; set; } = CanvasDefaults.ShapeStroke;

            public int LineStroke { get; set; } = CanvasDefaults.LineStroke;

            public FontData FontStyle { get; set; } = CanvasDefaults.FontStyle;

            public List<CustomAction> CustomActions { get; set; } = new List<CustomAction>();

            public class CustomAction
            {
                public string Name { get; set; }

                public string ActiveColor { get; set; } = CanvasDefaults.ActiveColor.ToHexaString();

                public Dictionary<string, object> Defaults { get; set; } = new Dictionary<string, object>();

                public CustomAction(string name, string color = null)
                {
                    Name = name;
                    if (color != null) ActiveColor = color;
                }
            }

            public canvasSettings() { }
            /// <summary>
            /// Any exception in the read is caught, shown as a warning and ends the update early.
            /// Values assigned before the failure keep their new values, later ones keep their
            /// previous values, and CustomActions may hold only the actions read so far.
            /// </summary>
            public void UpdateFromProperties(PersistedPropertiesCollection ppc)
            {
                try
                {
                    PersistedPropertiesCollection propertiesCollection = ppc.GetPPC("Canvas", new PersistedPropertiesCollection("properties"));
                    ColorData backgroundColor = propertiesCollection.GetColor("CanvasBackgroundColor", new ColorData(CanvasDefaults.BackgroundColor));
                    if (backgroundColor != null) BackgroundColor = backgroundColor.Color.ToHexaString();
                    ColorData shapeStrokeColor = propertiesCollection.GetColor("ShapeStrokeColor", new ColorData(CanvasDefaults.ShapeStrokeColor));
                    if (shapeStrokeColor != null) ShapeStrokeColor = shapeStrokeColor.Color.ToHexaString();
                    ColorData shapeFillColor = propertiesCollection.GetColor("ShapeFillColor", new ColorData(CanvasDefaults.ShapeFillColor));
                    if (shapeFillColor != null) ShapeFillColor = shapeFillColor.Color.ToHexaString();
                    ColorData lineColor = propertiesCollection.GetColor("LineColor", new ColorData(CanvasDefaults.LineColor));
                    if (lineColor != null) LineColor = lineColor.Color.ToHexaString();
                    ShapeStroke = propertiesCollection.GetInt("ShapeStrokeWidth", CanvasDefaults.ShapeStroke);
                    LineStroke = propertiesCollection.GetInt("LineWidth", CanvasDefaults.LineStroke);
                    FontStyle = propertiesCollection.GetFont("DefaultFont", CanvasDefaults.FontStyle);

                    // Cleared first so that a repeated call replaces the action list instead of
                    // appending to it.
                    CustomActions.Clear();
                    PersistedPropertiesCollection actionPropertyCollection = propertiesCollection.GetPPC("Actions", new PersistedPropertiesCollection("properties"));
                    foreach (string actionId in actionPropertyCollection.PropertyNames)
                    {
                        PersistedPropertiesCollection actionProperties = actionPropertyCollection.GetPPC(actionId, new PersistedPropertiesCollection("properties"));
                        ColorData activeColor = actionProperties.GetColor("ActionStrokeColor", new ColorData(CanvasDefaults.ActiveColor));
                        // Falls back to the default active colour whenever GetColor yields null.
                        string activeColorString = activeColor != null ? activeColor.Color.ToHexaString() : CanvasDefaults.ActiveColor.ToHexaString();
                        var configAction = new CustomAction(actionProperties.Name, activeColorString);
                        // Reads the lowercase "layout" key. ReadControls returns only top-level
                        // defaults, never null, so an action without layout XML gets an empty
                        // dictionary.
                        configAction.Defaults = LayoutDefaultsReader.ReadControls(actionProperties.GetString("layout", string.Empty));
                        CustomActions.Add(configAction);
                    }
                }
                catch (Exception ex)
                {
                    MessageBox.Show($"The was a problem exporting the configuration file.\n\nError: {ex.Message}"
                        , "Export Error"
                        , MessageBoxButton.OK
                        , MessageBoxImage.Warning);
                    return;
                }
            }
        }

        /// <summary>
        /// Properties holds defaults of controls outside any sequencer item; Items holds those
        /// found inside, grouped by the sequencer item's propertyName.
        /// </summary>
        public class StoryboardDefaultSet
        {
            public Dictionary<string, object> Properties { get; set; } = new Dictionary<string, object>();

            public Dictionary<string, Dictionary<string, object>> Items { get; set; } =
                new Dictionary<string, Dictionary<string, object>>();
        }

        internal static class LayoutDefaultsReader
        {
            public static StoryboardDefaultSet ReadStoryboard(string layoutXml)
            {
                var parsed = TryParse(layoutXml);
                if (parsed == null)
                {
                    return null;
                }

                var result = new StoryboardDefaultSet();
                Collect(parsed, null, result);
                // An empty result is reported as null so callers can skip storing it.
                return result.Properties.Count == 0 && result.Items.Count == 0 ? null : result;
            }

            /// <summary>
            /// Unlike ReadStoryboard, this returns an empty dictionary rather than null when the
            /// XML is blank, unparsable or holds nothing, and it discards item-level defaults.
            /// </summary>
            public static Dictionary<string, object> ReadControls(string layoutXml)
            {
                var parsed = TryParse(layoutXml);
                var result = new StoryboardDefaultSet();
                if (parsed != null)
                {
                    Collect(parsed, null, result);
                }

                return result.Properties;
            }

            /// <summary>
            /// Recursive walk of descendants in document order. For example, a layout with Number
            /// propertyName "speed" default "2" and, inside an element named "StepSequencerItem"
            /// with propertyName "intro", a Checkbox propertyName "autoplay" isChecked "True",
            /// gives Properties {speed: 2} and Items {intro: {autoplay: true}}.
            /// </summary>
            private static void Collect(XElement parent, string itemName, StoryboardDefaultSet result)
            {
                foreach (var child in parent.Elements())
                {
                    // Any element whose local name ends in "SequencerItem", in any letter case,
                    // starts a new item scope for its descendants. It is not itself read as a
                    // control. Without a propertyName the scope name is null, so its controls go
                    // to the top-level Properties.
                    if (child.Name.LocalName.EndsWith("SequencerItem", StringComparison.OrdinalIgnoreCase))
                    {
                        Collect(child, (string)child.Attribute("propertyName"), result);
                        continue;
                    }

                    if (TryReadDefault(child, out var name, out var value))
                    {
                        var target = result.Properties;
                        // TryGetValue leaves target null when the item is unknown, so the item's
                        // dictionary is created here, only once a default is actually found; items
                        // with no defaults never appear.
                        if (!string.IsNullOrEmpty(itemName) && !result.Items.TryGetValue(itemName, out target))
                        {
                            target = new Dictionary<string, object>();
                            result.Items[itemName] = target;
                        }

                        // A repeated name in the same scope overwrites, so the last one in
                        // document order wins.
                        target[name] = value;
                    }

                    // Descends even after a control produced a default, so nested elements are
                    // still examined.
                    Collect(child, itemName, result);
                }
            }

            private static bool TryReadDefault(XElement control, out string name, out object value)
            {
                name = (string)control.Attribute("propertyName");
                value = null;
                if (string.IsNullOrWhiteSpace(name))
                {
                    return false;
                }

                // Matching is on the exact, case-sensitive local name; any other element type
                // yields no default.
                switch (control.Name.LocalName)
                {
                    case "Checkbox":
                        var checkedValue = (string)control.Attribute("isChecked");
                        if (checkedValue == null) return false;
                        // Only "true" in any letter case gives true; any other present value, such
                        // as "1", gives false, while a missing attribute gives no default at all.
                        value = string.Equals(checkedValue.Trim(), "true", StringComparison.OrdinalIgnoreCase);
                        return true;
                    case "Number":
                        var numericDefault = ((string)control.Attribute("default"))?.Trim();
                        if (string.IsNullOrEmpty(numericDefault)) return false;
                        // Integer is tried first, so "3" becomes int 3. "2.5" or "1e3" fall
                        // through to double (2.5 and 1000.0). Parsing is culture-invariant, so
                        // "2,5" matches neither and gives no default.
                        if (int.TryParse(numericDefault, NumberStyles.Integer, CultureInfo.InvariantCulture, out var integer)) value = integer;
                        else if (double.TryParse(numericDefault, NumberStyles.Float, CultureInfo.InvariantCulture, out var number)) value = number;
                        else return false;
                        return true;
                    case "Color":
                        var colorText = ((string)control.Attribute("default"))?.Trim();
                        if (string.IsNullOrEmpty(colorText)) return false;
                        // Stored as the trimmed text, without checking that it is a valid colour.
                        value = colorText;
                        return true;
                    case "List":
                    case "RadioGroup":
                        // Every child whose isDefault is "true" counts, so two defaults whose
                        // texts are "Red" and "Blue" give "Red;Blue"; the text is the element's
                        // full trimmed Value, including text of nested elements.
                        var selected = control.Elements()
                            .Where(item => string.Equals(((string)item.Attribute("isDefault"))?.Trim(), "true", StringComparison.OrdinalIgnoreCase))
                            .Select(item => item.Value.Trim())
                            .ToList();
                        if (selected.Count == 0) return false;
                        value = string.Join(";", selected);
                        return true;
                    default:
                        return false;
                }
            }

            private static XElement TryParse(string layoutXml)
            {
                if (string.IsNullOrWhiteSpace(layoutXml)) return null;
                // Any parse exception is swallowed, so malformed XML is treated the same as no
                // XML.
                try { return XElement.Parse(layoutXml); } catch { return null; }
            }
        }

        public class StoryboardInfo
        {
            public string Title { get; set; } = "";
            public string Template { get; set; } = "";

            public StoryboardInfo(string title, string template)
            {
                Title = title;
                Template = template;
            }
        }
    }
}
