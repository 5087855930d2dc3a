/*
 * Builds the editing page for one storyboard and relays its controls' events to the host. Setting
 * the Storyboard, StoryboardLayouts or CommonLayout calls Refresh, which rebuilds the page: the
 * header, a common-properties panel, the type's layout through LayoutGenerator, and for question
 * categories a remediation and feedback panel. Events from the child controls are passed on with
 * their original sender. UpdateStoryboardProperty and UpdateControl push outside changes into the
 * existing controls without a rebuild. CommandRequest is never raised here.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Xml;
using System.Xml.Linq;
using Impression.Editors.DataEditors.UserControls;
using Impression.Persistence;

namespace Impression.Editors.DataEditors
{
    /// <summary>
    /// Shows and edits the current storyboard: its title and identifier, the common properties
    /// (project's common layout), the properties its storyboard type's layout names, and for
    /// question storyboards the remediation and feedback settings. Every edit is written to the
    /// storyboard and reported through DataChanged (StoryboardDataChanged for title/identifier).
    /// </summary>
    public class StoryboardEditor : UserControl
    {
        /// <summary>
        /// WPF calls this callback only when the value actually changes, so setting the same
        /// storyboard again does not rebuild the page.
        /// </summary>
        public static readonly DependencyProperty StoryboardProperty = DependencyProperty.Register(
            nameof(Storyboard), typeof(Storyboard), typeof(StoryboardEditor), new PropertyMetadata(null, (d, e) => ((StoryboardEditor)d).Refresh()));

        /// <summary>
        /// The header boxes and both panels are created once and added back to _root on each
        /// Refresh, so the handlers attached in the constructor stay in place.
        /// </summary>
        private readonly StackPanel _root = new StackPanel { Margin = new Thickness(8) };
        private readonly TextBox _title = new TextBox();
        private readonly TextBox _identifier = new TextBox();
        private readonly StackPanel _header = new StackPanel();
        private readonly StackPanel _layoutPanel = new StackPanel();
        private readonly LayoutGenerator _generator;
        private LayoutDefinitions _layouts = new LayoutDefinitions();
        private string _commonLayout = "";
        private CommonPropertiesPanel _commonPanel;
        private RemediationAndFeedbackPanel _remediationPanel;

        public StoryboardEditor()
        {
            _generator = new LayoutGenerator(_layoutPanel);
            Content = new ScrollViewer { Content = _root, VerticalScrollBarVisibility = ScrollBarVisibility.Auto };
            _header.Children.Add(Labelled("Title", _title));
            _header.Children.Add(Labelled("Identifier", _identifier));
            // Edits are stored only when a box loses focus; typing alone changes nothing.
            _title.LostFocus += (s, e) => StoreHeader("Title", _title.Text);
            _identifier.LostFocus += (s, e) => StoreHeader("Identifier", _identifier.Text);
        }

        public event DataChangedEventHandler DataChanged;
        public event PropertyFocusChangedEventHandler PropertyFocusChanged;
        public event StoryboardDataChangedEventHandler StoryboardDataChanged;
        public event CommandRequestEventHandler CommandRequest;

        public Storyboard Storyboard
        {
            get => (Storyboard)GetValue(StoryboardProperty);
            set => SetValue(StoryboardProperty, value);
        }

        /// <summary>The layouts of the project's storyboard types.</summary>
        public LayoutDefinitions StoryboardLayouts
        {
            get => _layouts;
            // A null value is replaced by an empty set, so Refresh never looks up layouts on null.
            set { _layouts = value ?? new LayoutDefinitions(); Refresh(); }
        }

        /// <summary>The layout XML of the properties every storyboard has.</summary>
        public string CommonLayout
        {
            get => _commonLayout;
            // A null value becomes "", which Parse treats as having no common layout.
            set { _commonLayout = value ?? ""; Refresh(); }
        }

        /// <summary>Builds the editor anew for the storyboard and layouts.</summary>
        public void Refresh()
        {
            _root.Children.Clear();
            _commonPanel = null;
            _remediationPanel = null;
            // Resetting the generator empties _layoutPanel and its control list, so controls from
            // the previous storyboard are no longer refreshed.
            _generator.SetLayout((XElement)null, (Storyboard)null, null, null);
            var sb = Storyboard;
            // Without a storyboard the editor stays empty.
            if (sb == null) return;

            // Setting Text does not raise LostFocus, so filling the boxes here records no change.
            _title.Text = sb.Title ?? "";
            _identifier.Text = sb.Identifier ?? "";
            _root.Children.Add(_header);

            // Blank or malformed common-layout XML gives null, and the common panel is then left
            // out.
            var common = Parse(_commonLayout);
            if (common != null)
            {
                _commonPanel = new CommonPropertiesPanel(common, sb);
                Forward(_commonPanel);
                _root.Children.Add(_commonPanel);
            }

            // The lookup by type ignores case. A missing definition gives a null layout, which
            // leaves _layoutPanel empty, but the panel is still added.
            var definition = _layouts.GetLayoutDefinitionOf(sb.SBType);
            // Passing this editor's relays makes the generated controls report through DataChanged
            // and PropertyFocusChanged.
            _generator.SetLayout(Parse(definition?.Layout), sb, OnControlDataChanged, OnControlFocusChanged);
            _root.Children.Add(_layoutPanel);

            var category = definition?.Category ?? StoryboardCategories.Undefined;
            // With no definition, or no readable category, the category is Undefined and the
            // remediation panel is not shown.
            if (category == StoryboardCategories.question || category == StoryboardCategories.questions)
            {
                _remediationPanel = new RemediationAndFeedbackPanel(sb);
                Forward(_remediationPanel);
                _root.Children.Add(_remediationPanel);
            }
        }

        /// <summary>Shows a control's data again after it changed elsewhere (undo, an assistant).</summary>
        public void UpdateControl(IEditorControl control, ChildElement element)
        {
            // A layout control rereads all of its data, while a sequencer redraws only the given
            // item; any other control is ignored.
            if (control is ILayoutControl layoutControl)
                layoutControl.UpdateView();
            else if (control is ISequencerControl sequencer)
                sequencer.UpdateItem(element);
        }

        /// <summary>Shows one storyboard property again: title, identifier or a layout property.</summary>
        public void UpdateStoryboardProperty(string propertyName)
        {
            var sb = Storyboard;
            if (sb == null) return;
            // Matches "title" and "identifier" ignoring case; any other name goes to the property
            // panels.
            switch ((propertyName ?? "").ToLowerInvariant())
            {
                case "title":
                    _title.Text = sb.Title ?? "";
                    break;
                case "identifier":
                    _identifier.Text = sb.Identifier ?? "";
                    break;
                default:
                    _generator.UpdateProperty(propertyName);
                    // The same property may appear in more than one panel, so each panel is asked
                    // to refresh it.
                    _commonPanel?.UpdateProperty(propertyName);
                    _remediationPanel?.UpdateProperty(propertyName);
                    break;
            }
        }

        private void StoreHeader(string propertyName, string value)
        {
            var sb = Storyboard;
            if (sb == null) return;
            string old = propertyName == "Title" ? sb.Title : sb.Identifier;
            // Leaving a box without changing its text raises no event.
            if (old == value) return;
            if (propertyName == "Title") sb.Title = value; else sb.Identifier = value;
            // Carries the new value and the old one, so the host can undo the change.
            StoryboardDataChanged?.Invoke(this, new StoryboardDataChangedEventArgs(sb, propertyName, value, old));
        }

        private void Forward(IEditorControl panel)
        {
            panel.DataChanged += OnControlDataChanged;
            panel.PropertyFocusChanged += OnControlFocusChanged;
        }

        /// <summary>
        /// The original sender is passed through, so handlers see the inner control and not this
        /// editor.
        /// </summary>
        private void OnControlDataChanged(object sender, DataChangedEventArgs e) => DataChanged?.Invoke(sender, e);

        private void OnControlFocusChanged(object sender, PropertyFocusChangedEventArgs e) => PropertyFocusChanged?.Invoke(sender, e);

        private static XElement Parse(string layout)
        {
            if (string.IsNullOrWhiteSpace(layout)) return null;
            // Only XmlException is caught; the result of parsing a blank string is never relied
            // on, because blank input is handled above.
            try { return XElement.Parse(layout); }
            catch (XmlException) { return null; }
        }

        private static UIElement Labelled(string caption, TextBox box)
        {
            var panel = new DockPanel { Margin = new Thickness(0, 2, 0, 2) };
            // The label has a fixed width of 140 and is docked left; the box, added last, fills
            // the rest of the row.
            var label = new TextBlock { Text = caption, Width = 140, Margin = new Thickness(0, 3, 6, 0) };
            DockPanel.SetDock(label, Dock.Left);
            panel.Children.Add(label);
            panel.Children.Add(box);
            return panel;
        }
    }
}
