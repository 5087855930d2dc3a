/*
 * Checks a storyboard JSON against the controls that its type's layout XML marks as required. The
 * one-argument TryValidate loads the layout from the project templates. The two-argument one
 * parses it, checks the top-level controls against properties.props, then checks each matching
 * children.children item against the controls of its SequencerItem. A missing value passes when
 * the layout declares a default, and a present one fails when IsEmpty finds no real content. A
 * missing type, an unreadable template or unparsable XML lets the storyboard pass.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using Impression.Persistence;
using Newtonsoft.Json.Linq;

namespace ImpressionScribe.AI
{
    /// <summary>
    /// Fails when a required control (with a required meta) is missing from or empty
    /// in a storyboard, with a list of what's missing.
    /// </summary>
    public static class RequiredFieldsValidator
    {
        /// <summary>
        /// Matches any markup tag or a literal &amp;nbsp; so that formatting-only strings can be
        /// reduced to their visible text.
        /// </summary>
        private static readonly Regex Tags = new Regex("<[^>]+>|&nbsp;", RegexOptions.Compiled);

        /// <summary>The layout comes from the template of the storyboard's type.</summary>
        public static bool TryValidate(JObject storyboard, out string errors)
        {
            errors = null;
            string type = ((string)storyboard?["type"] ?? string.Empty).Trim();
            if (type.Length == 0) return true;
            string layout;
            try { layout = ProjectProperties.Templates.GetPPC(type, new PersistedPropertiesCollection("properties")).GetString("layout", string.Empty); }
            catch { return true; } // unreadable template: don't block the edit on that
            return TryValidate(storyboard, layout, out errors);
        }

        public static bool TryValidate(JObject storyboard, string layoutXml, out string errors)
        {
            errors = null;
            if (storyboard == null || string.IsNullOrWhiteSpace(layoutXml)) return true;
            XElement layout;
            try { layout = XElement.Parse(layoutXml); }
            catch { return true; } // unparsable layout: don't block the edit on that
            var problems = new List<string>();
            var props = storyboard["properties"]?["props"] as JObject;
            var items = storyboard["children"]?["children"] as Newtonsoft.Json.Linq.JArray;
            var children = items?.OfType<JObject>().ToList() ?? new List<JObject>();
            // A null item name makes messages name the bare property, as top-level controls need.
            CheckControls(layout, props, problems, null);
            // Sequencer items: each matching child item is checked against the
            // sequencer's controls.
            foreach (var sequencer in layout.Descendants().Where(e => e.Name.LocalName == "SequencerItem"))
            {
                // Sequencers nested within a SelectorItem are not checked at all.
                if (IsInsideSelectorItem(sequencer)) continue;
                string kind = (string)sequencer.Attribute("propertyName");
                if (string.IsNullOrWhiteSpace(kind)) continue;
                // Child items belong to a sequencer when their name equals its propertyName,
                // ignoring case.
                var itemList = children.Where(ce => string.Equals((string)ce["name"], kind, StringComparison.OrdinalIgnoreCase)).ToList();
                // A required sequencer with no matching items produces a single problem instead of
                // per-control ones.
                if (itemList.Count == 0 && IsRequired(sequencer))
                    problems.Add("at least one '" + kind + "' item (children.children entry with ce.name='" + kind + "')");
                for (int i = 0; i < itemList.Count; i++)
                    CheckControls(sequencer, itemList[i]["props"] as JObject, problems, string.Format("'{0}' item {1}", kind, i + 1));
            }
            if (problems.Count == 0) return true;
            // Distinct drops identical messages, such as when two controls in one container share
            // a propertyName.
            errors = "Required content is missing or empty: " + string.Join("; ", problems.Distinct())
                + ". Fill these in as the layout describes.";
            return false;
        }

        private static void CheckControls(XElement container, JObject props, List<string> problems, string itemName)
        {
            foreach (var control in ControlsOf(container))
            {
                string property = (string)control.Attribute("propertyName");
                if (string.IsNullOrWhiteSpace(property) || !IsRequired(control)) continue;
                var prop = props?[property];
                // A missing property fails only without a declared default; a present but blank
                // one always fails when required.
                if (prop == null) { if (!HasDeclaredDefault(control)) problems.Add(Describe(property, itemName)); continue; }
                if (IsEmpty(prop)) problems.Add(Describe(property, itemName) + " (it is empty)");
            }
        }

        /// <summary>Controls belonging to this level; layouts nest containers inside containers.</summary>
        private static IEnumerable<XElement> ControlsOf(XElement container)
        {
            // Walks depth-first, yielding a control before its nested controls; meta, SelectorItem
            // and SequencerItem elements and everything beneath them are left out, so sequencer
            // controls never count as top-level controls.
            foreach (var child in container.Elements())
            {
                string name = child.Name.LocalName;
                if (name == "meta" || name == "SelectorItem" || name == "SequencerItem") continue; // own levels
                yield return child;
                foreach (var descendant in ControlsOf(child)) yield return descendant;
            }
        }

        private static string Describe(string property, string itemName)
        {
            return itemName == null ? "'" + property + "'" : "'" + property + "' in " + itemName;
        }

        /// <summary>&lt;meta name="required"&gt;true&lt;/meta&gt; directly on the control.</summary>
        private static bool IsRequired(XElement element)
        {
            // Only meta elements that are direct children count, compared trimmed and
            // case-insensitively, so " TRUE " marks a control as required.
            return element.Elements().Any(m => m.Name.LocalName == "meta"
                && string.Equals((string)m.Attribute("name"), "required", StringComparison.OrdinalIgnoreCase)
                && string.Equals((m.Value ?? string.Empty).Trim(), "true", StringComparison.OrdinalIgnoreCase));
        }

        private static bool IsInsideSelectorItem(XElement element) => element.Ancestors().Any(a => a.Name.LocalName == "SelectorItem");

        /// <summary>A missing value is fine when the layout declares a default (isChecked, default or an isDefault option).</summary>
        private static bool HasDeclaredDefault(XElement control)
        {
            // The mere presence of isChecked or default is enough, whatever its value.
            if (control.Attribute("isChecked") != null || control.Attribute("default") != null) return true;
            // Any descendant with isDefault="true", such as an option entry, counts as a declared
            // default.
            return control.Descendants().Any(d => string.Equals((string)d.Attribute("isDefault"), "true", StringComparison.OrdinalIgnoreCase));
        }

        private static bool IsEmpty(JToken prop)
        {
            // Properties stored as objects keep their content under "value"; any other token is
            // taken as the value itself.
            var value = prop.Type == JTokenType.Object ? prop["value"] : prop;
            if (value == null || value.Type == JTokenType.Null) return true;
            switch (value.Type)
            {
                case JTokenType.Object:
                    string type = ((string)prop["type"] ?? string.Empty).Trim();
                    // Asset and package values count as filled only when they have a non-blank
                    // filename.
                    if (type == "asset" || type == "package") return string.IsNullOrWhiteSpace((string)value["filename"]);
                    // Any other object is empty when every field is a blank string: {"a":"
                    // ","b":""} and {} are empty, {"a":0} is not.
                    return !value.Children<Newtonsoft.Json.Linq.JProperty>().Any(p => p.Value.Type != JTokenType.String || !string.IsNullOrWhiteSpace((string)p.Value)); // {} row, all blank
                case JTokenType.Array: return !value.HasValues;
                // Strips tags and &nbsp; first, so "<p>&nbsp;</p>" reduces to an empty string and
                // is empty.
                case JTokenType.String: return string.IsNullOrWhiteSpace(Tags.Replace((string)value, string.Empty)); // tags/nbsp only: no real text
                default: return false; // numbers and booleans always count as a value
            }
        }
    }
}
