/*
 * Keeps a static, process-wide set of named layout definitions and one common layout string, and
 * raises LayoutChanged when either is replaced or updated. Changes made through the property
 * setters or UpdateLayout notify subscribers. UpdateLayout can also save a layout as a project
 * template with its formatting removed. UpdateLayouts rebuilds the whole set from the project's
 * storyboard types and stored templates, and reports progress and any type without a template
 * through LoadMessage.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Impression.Editors.DataEditors;

namespace ImpressionScribe
{
    public class LayoutManager
    {
        public static event EventHandler LayoutChanged;

        /// <summary>
        /// Assigning this field directly raises no LayoutChanged; only the Layouts setter does.
        /// </summary>
        public static LayoutDefinitions _layouts = new LayoutDefinitions();
        // Common Layout
        public static string _commonLayout = string.Empty;
        public static string CommonLayout
        {
            get { return _commonLayout; }
            set { _commonLayout = value; OnLayoutsChanged(EventArgs.Empty); }
        }
        public static LayoutDefinitions Layouts
        {
            get { return _layouts; }
            protected set { _layouts = value; OnLayoutsChanged(EventArgs.Empty); }
        }

        public static void AddLayout(LayoutDefinition ld)
        {
            _layouts.Add(ld);
            // Reassigns the same collection only to trigger the setter and raise LayoutChanged.
            Layouts = _layouts;
        }
        public static void RemoveLayout(LayoutDefinition ld)
        {
            _layouts.Remove(ld);
            Layouts = _layouts;
        }
        public static void Purge()
        {
            // Replaces the collection with a new empty one; code holding the old instance still
            // sees its old contents.
            Layouts = new LayoutDefinitions();
        }
        public static LayoutDefinition GetLayout(string name)
        {
            return Layouts.GetLayoutDefinitionOf(name);
        }
        public static void UpdateLayout(string name, string layout, bool shouldSave = true)
        {
            // An unknown name creates a new definition with a null filename; a known name only has
            // its layout text replaced.
            LayoutDefinition li = _layouts.GetLayoutDefinitionOf(name);
            if (li == null)
            { // New Layout
                li = new LayoutDefinition(name, layout, null);
                _layouts.Add(li);
            }
            else
            {
                li.Layout = layout;
            }
            _layouts.SetLayoutOf(li);
            if (shouldSave)
            {
                // The template is stored under the definition's storyboard type with its
                // formatting stripped.
                ProjectProperties.AddTemplate(li.StoryboardType, RemoveFormatting(li.Layout), li.Filename);
            }
            // Raises the event directly, not through the Layouts setter, because the collection
            // instance is unchanged.
            LayoutChanged?.Invoke(null, new EventArgs());
        }

        private static string RemoveFormatting(string layout)
        {
            // Example: "<a>\n\t<b/>\n</a>" becomes "<a><b/></a>". If the stripped text does not
            // parse as XML, the original layout is returned with its tabs and line breaks.
            string newLayout = System.Text.RegularExpressions.Regex.Replace(layout, @"\t|\n|\r", "");
            try
            {
                newLayout = System.Xml.Linq.XElement.Parse(newLayout).ToString(System.Xml.Linq.SaveOptions.DisableFormatting);
            }
            catch (Exception e)
            {
                Console.WriteLine("Could not parse XML element.  Data will be saved with some formatting.\n\nError: " + e.Message);
                return layout;
            }
            return newLayout;
        }

        public enum TemplateLoadMessageType{
            Error = -1,
            Message = 0
        }
        
        /// <summary>
        /// Starts with an empty delegate, so the event is never null.
        /// </summary>
        public static event TemplateLoadMesssageEventHandler LoadMessage = delegate { };
        
        public static void UpdateLayouts()
        {
            // Without a database the method returns without messages and leaves Layouts unchanged.
            if (StateData.Database == null) { return; }
            LoadMessage?.Invoke(null, new TemplateLoadMesssageChangedEventArgs(TemplateLoadMessageType.Message, "Loading Templates"));
            // Example: ";Quiz;Container;Video;" trims to "Quiz;Container;Video", giving three
            // types. "Container" is dropped from the missing list case-insensitively, so it is
            // never reported.
            List<string> sbTypes = new List<string>(ProjectProperties.StoryboardTypes.Trim(';').Split(';'));
            List<string> missingStoryboards = new List<string>(sbTypes);
            missingStoryboards.RemoveAll(n => n.Equals("container", StringComparison.OrdinalIgnoreCase));
            LayoutDefinitions newLayouts = new LayoutDefinitions();
            foreach (string sbType in sbTypes)
            {
                // Types without a stored template return null here and are skipped, so they stay
                // in the missing list.
                Impression.Persistence.PersistedPropertiesCollection data = ProjectProperties.Templates.GetPPC(sbType, null);
                if (data != null)
                {
                    string layout = data.GetString("layout", string.Empty);
                    string file = data.GetString("File", string.Empty);
                    missingStoryboards.RemoveAll(n => n.Equals(sbType, StringComparison.OrdinalIgnoreCase));
                    LoadMessage?.Invoke(null, new TemplateLoadMesssageChangedEventArgs(TemplateLoadMessageType.Message, String.Format("Loading Storyboard layout: {0}", sbType)));
                    LayoutDefinition li = new LayoutDefinition(sbType, layout, file);
                    newLayouts.Add(li);
                }
            }
            // One assignment raises a single LayoutChanged after all templates are loaded and
            // before any missing-layout errors are sent.
            Layouts = newLayouts;
            if (missingStoryboards.Count > 0)
            {
                foreach (string sb in missingStoryboards)
                {
                    LoadMessage?.Invoke(null, new TemplateLoadMesssageChangedEventArgs(TemplateLoadMessageType.Error, string.Format("Cannot find Storyboard layout for \"{0}\".", sb)));
                }
            }
        }

        protected static void OnLayoutsChanged(EventArgs e)
        {
            LayoutChanged?.Invoke(null, e);
        }


    } // LayoutManager
}
