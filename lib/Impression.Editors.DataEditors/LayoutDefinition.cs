using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Impression.Persistence;

namespace Impression.Editors.DataEditors
{
    /// <summary>
    /// The layout of one storyboard type: its layout XML (a &lt;Layout category="..."&gt; element
    /// holding the property controls) and the template file it came from.
    /// </summary>
    public class LayoutDefinition
    {
        public LayoutDefinition(string storyboardType, string layout, string filename = null)
        {
            StoryboardType = storyboardType;
            Layout = layout;
            Filename = filename;
        }

        public string StoryboardType { get; }
        public string Layout { get; set; }
        public string Filename { get; set; }

        /// <summary>The category named by the layout's root element; Undefined when the layout has none or cannot be read.</summary>
        public StoryboardCategories Category
        {
            get
            {
                try
                {
                    string category = XElement.Parse(Layout ?? "").Attribute("category")?.Value?.Trim();
                    return !string.IsNullOrEmpty(category) && !char.IsDigit(category[0]) && Enum.TryParse(category, true, out StoryboardCategories value)
                        ? value : StoryboardCategories.Undefined;
                }
                catch (System.Xml.XmlException)
                {
                    return StoryboardCategories.Undefined;
                }
            }
        }
    }

    /// <summary>
    /// The layouts of a project, one per storyboard type; types are matched ignoring case.
    /// </summary>
    public class LayoutDefinitions
    {
        public List<LayoutDefinition> _layouts = new List<LayoutDefinition>();

        /// <summary>Adds a layout, replacing one of the same storyboard type.</summary>
        public void Add(LayoutDefinition layout)
        {
            if (layout == null) return;
            var existing = GetLayoutDefinitionOf(layout.StoryboardType);
            if (existing != null) _layouts.Remove(existing);
            _layouts.Add(layout);
        }

        public void Remove(LayoutDefinition layout)
        {
            if (layout != null) _layouts.Remove(GetLayoutDefinitionOf(layout.StoryboardType) ?? layout);
        }

        /// <summary>The layout of a storyboard type, or null.</summary>
        public LayoutDefinition GetLayoutDefinitionOf(string storyboardType)
        {
            return _layouts.FirstOrDefault(l => string.Equals(l.StoryboardType, storyboardType, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>Stores a layout's text and file under its storyboard type (adding it when new).</summary>
        public void SetLayoutOf(LayoutDefinition layout)
        {
            var existing = GetLayoutDefinitionOf(layout.StoryboardType);
            if (existing == null)
                _layouts.Add(layout);
            else if (!ReferenceEquals(existing, layout))
            {
                existing.Layout = layout.Layout;
                existing.Filename = layout.Filename;
            }
        }
    }
}
