/*
 * Turns a Layout XML element into WPF controls inside a given panel. Both SetLayout overloads go
 * through Build, which stores the change handlers, empties the panel and then walks the elements
 * recursively with AddChildren and Create. Create maps each element name, ignoring case, to a
 * container, a static label or an editing control. Bind gives a property control its data and
 * sequencer context, and Track attaches the handlers and records the control in EditorControls,
 * which UpdateProperty later searches. ParentSequencer and ChildElementName are read only while
 * controls are built, so they must be set before SetLayout is called.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Xml.Linq;
using Impression.Editors.DataEditors.UserControls;
using Impression.Persistence;

namespace Impression.Editors.DataEditors
{
    /// <summary>
    /// Builds the editing controls of a layout (a &lt;Layout&gt; element) into a panel: groups,
    /// rows, titles and breaks arrange them; each property element becomes a control bound to
    /// its propertyName in the data. Elements it does not know are left out.
    /// </summary>
    public class LayoutGenerator
    {
        private readonly Panel _panel;
        /// <summary>
        /// These are kept in fields so the sequencer cases in Create get the same handlers as the
        /// property controls; each Build replaces them.
        /// </summary>
        private DataChangedEventHandler _dataChanged;
        private PropertyFocusChangedEventHandler _focusChanged;
        /// <summary>
        /// Null after the property-collection overload, so any sequencer built from that layout
        /// gets no storyboard.
        /// </summary>
        private Storyboard _storyboard;

        public LayoutGenerator(Panel panel)
        {
            _panel = panel;
        }

        /// <summary>The property and sequencer controls of the last layout set.</summary>
        public List<IEditorControl> EditorControls { get; } = new List<IEditorControl>();

        /// <summary>Shows a property again after it was changed elsewhere (undo, an assistant).</summary>
        public void UpdateProperty(string propertyName)
        {
            // Only controls that are ILayoutControl are refreshed, matched by name ignoring case;
            // every control bound to the same property is refreshed.
            foreach (var control in EditorControls.OfType<ILayoutControl>().Where(c => string.Equals(c.PropertyName, propertyName, System.StringComparison.OrdinalIgnoreCase)))
                control.UpdateView();
        }

        /// <summary>Set when the data is an item of a sequencer; its controls name both.</summary>
        public ISequencerControl ParentSequencer { get; set; }
        public string ChildElementName { get; set; }

        /// <summary>Lays out a storyboard: its properties, and its children for sequencers.</summary>
        public void SetLayout(XElement layout, Storyboard storyboard, DataChangedEventHandler dataChanged, PropertyFocusChangedEventHandler focusChanged)
        {
            _storyboard = storyboard;
            // A null storyboard gives null data; StoryboardEditor uses this with a null layout to
            // clear the panel.
            Build(layout, storyboard?.Properties, dataChanged, focusChanged);
        }

        /// <summary>Lays out a property collection (lesson properties, a sequencer item).</summary>
        public void SetLayout(XElement layout, PersistedPropertiesCollection data, DataChangedEventHandler dataChanged, PropertyFocusChangedEventHandler focusChanged)
        {
            _storyboard = null;
            Build(layout, data, dataChanged, focusChanged);
        }

        private void Build(XElement layout, PersistedPropertiesCollection data, DataChangedEventHandler dataChanged, PropertyFocusChangedEventHandler focusChanged)
        {
            _dataChanged = dataChanged;
            _focusChanged = focusChanged;
            // Emptying the panel and the list comes first, so a null layout leaves nothing shown
            // and nothing for UpdateProperty to find.
            _panel.Children.Clear();
            EditorControls.Clear();
            if (layout == null) return;
            AddChildren(layout, _panel, data);
        }

        private void AddChildren(XElement parent, Panel target, PersistedPropertiesCollection data)
        {
            // Elements are added in document order, which is the order they appear on screen.
            foreach (var element in parent.Elements())
            {
                var control = Create(element, data);
                if (control != null)
                    target.Children.Add(control);
            }
        }

        private UIElement Create(XElement element, PersistedPropertiesCollection data)
        {
            // A missing attribute becomes "", so controls always get non-null names and captions.
            string propertyName = (string)element.Attribute("propertyName") ?? "";
            string caption = (string)element.Attribute("caption") ?? "";
            // Only the local name is compared, in lower case, so "TextField" and "textfield" build
            // the same control.
            switch (element.Name.LocalName.ToLowerInvariant())
            {
                case "group":
                    var groupPanel = new StackPanel();
                    AddChildren(element, groupPanel, data);
                    return new GroupBox { Header = caption, Content = groupPanel, Margin = new Thickness(0, 4, 0, 4) };
                case "row":
                    // Children of a row flow side by side and wrap onto a new line when space runs
                    // out.
                    var row = new WrapPanel();
                    AddChildren(element, row, data);
                    return row;
                case "sectiontitle":
                    return new TextBlock { Text = caption, FontWeight = FontWeights.Bold, Margin = new Thickness(0, 8, 0, 2) };
                case "sectionbreak":
                    return new Separator();
                case "spacer":
                    return new Border { Height = 8 };
                case "instructions":
                    // Uses all the text inside the element, trimmed at both ends.
                    return new TextBlock { Text = element.Value.Trim(), TextWrapping = TextWrapping.Wrap, Margin = new Thickness(0, 2, 0, 4) };
                case "textfield":
                    // A missing lines attribute gives one line; a value that is not an integer
                    // makes the explicit conversion throw FormatException.
                    return Bind(new Textfield(propertyName, caption, (int?)element.Attribute("lines") ?? 1), data);
                case "scriptfield":
                    return Bind(new ScriptField(propertyName, caption), data);
                case "checkbox":
                    return Bind(new CheckboxField(propertyName, caption), data);
                case "number":
                    return Bind(new NumberField(propertyName, caption), data);
                case "color":
                    return Bind(new ColorField(propertyName, caption), data);
                case "font":
                    return Bind(new FontPicker(propertyName, caption), data);
                case "selector":
                case "radiogroup":
                    // Each option takes its value attribute, else its caption attribute, else its
                    // inner text; for example <Option caption="Red"/> gives "Red".
                    var options = element.Elements().Select(o => (string)o.Attribute("value") ?? (string)o.Attribute("caption") ?? o.Value);
                    return Bind(new SelectorField(propertyName, caption, options), data);
                case "graphic":
                    // Dimensions are shown only when showDimensions is present and true.
                    return Bind(new GraphicPicker(propertyName, caption) { ShowDimensions = (bool?)element.Attribute("showDimensions") ?? false }, data);
                case "audio":
                    return Bind(new AudioPicker(propertyName, caption), data);
                case "video":
                    return Bind(new VideoPicker(propertyName, caption), data);
                case "asset":
                    return Bind(new FilePicker(propertyName, caption), data);
                case "position":
                    return Bind(new PositionControl(propertyName, caption), data);
                case "offset":
                    return Bind(new Offset(propertyName, caption), data);
                case "rectangle":
                    return Bind(new RectangleControl(propertyName, caption), data);
                case "size":
                    return Bind(new SizeControl(propertyName, caption), data);
                case "storyboardlocation":
                    return Bind(new LocationField(propertyName, caption, false), data);
                case "storyboardrange":
                    // Same control as storyboardlocation; only the third argument changes, from
                    // false to true.
                    return Bind(new LocationField(propertyName, caption, true), data);
                case "sequencer":
                case "timesequencer":
                    // Sequencers receive the whole element and are not passed through Bind, so
                    // they get no Data, ParentSequencer or ChildElementName from this generator.
                    return Track(new SequencerControl(element, _storyboard, _dataChanged, _focusChanged));
                case "audiosequencer":
                    return Track(new AudioSequencer(element, _storyboard, _dataChanged, _focusChanged));
                case "videosequencer":
                    return Track(new VideoSequencer(element, _storyboard, _dataChanged, _focusChanged));
                default:
                    // Returning null makes AddChildren skip the element, along with anything
                    // nested inside it.
                    return null;
            }
        }

        private UIElement Bind(LayoutControl control, PersistedPropertiesCollection data)
        {
            // The context is copied onto the control now; changing these properties later does not
            // affect controls already built.
            control.ParentSequencer = ParentSequencer;
            control.ChildElementName = ChildElementName;
            control.Data = data;
            return Track(control);
        }

        private UIElement Track<T>(T control) where T : UIElement, IEditorControl
        {
            // A null handler is simply not attached.
            if (_dataChanged != null) control.DataChanged += _dataChanged;
            if (_focusChanged != null) control.PropertyFocusChanged += _focusChanged;
            // EditorControls ends up in depth-first order of the layout.
            EditorControls.Add(control);
            return control;
        }
    }
}
