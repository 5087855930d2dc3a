/*
 * SequencerControl lists the storyboard's child elements whose name is one of the layout's item
 * kinds and numbers them in order. Selecting a list entry builds that item's own layout below the
 * list, and its property edits go straight to the handlers passed in. Add, Delete and MoveUp all
 * run through Change, which takes snapshots of the children before and after the edit, raises
 * DataChanged with both, rebuilds the list and reselects the item. MediaSequencer adds a file box
 * above the list. That box stores a file name in an asset property of the storyboard's own
 * properties, under the layout's fileNameProperty or a default name.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Xml.Linq;
using Impression.Components;
using Impression.Persistence;

namespace Impression.Editors.DataEditors.UserControls
{
    /// <summary>
    /// A sequence of child elements of the storyboard, one kind per item element of the layout
    /// (its propertyName names the kind, its own children lay out an item's properties). Items
    /// are added, deleted and moved up here; the selected item is edited below the list.
    /// </summary>
    public class SequencerControl : UserControl, ISequencerControl
    {
        private readonly ListBox _list = new ListBox { MinHeight = 80, MaxHeight = 200 };
        private readonly ComboBox _kinds = new ComboBox { Width = 160 };
        private readonly StackPanel _itemPanel = new StackPanel { Margin = new Thickness(12, 4, 0, 0) };
        /// <summary>
        /// Kind lookup ignores case, so a child named "caption" matches an item layout whose
        /// propertyName is "Caption".
        /// </summary>
        private readonly Dictionary<string, XElement> _itemLayouts = new Dictionary<string, XElement>(System.StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// With no storyboard this is a separate empty collection, so edits reach nothing stored.
        /// </summary>
        private readonly ChildElementCollection _children;
        /// <summary>
        /// These handlers are handed to every item's LayoutGenerator and do not pass through this
        /// control's DataChanged.
        /// </summary>
        private readonly DataChangedEventHandler _itemChanged;
        private readonly PropertyFocusChangedEventHandler _itemFocus;

        public SequencerControl(XElement layout, Storyboard storyboard, DataChangedEventHandler itemChanged, PropertyFocusChangedEventHandler itemFocus)
        {
            PropertyName = (string)layout.Attribute("propertyName") ?? "";
            Caption = (string)layout.Attribute("caption") ?? "";
            Storyboard = storyboard;
            _children = storyboard?.Children ?? new ChildElementCollection("children");
            _itemChanged = itemChanged;
            _itemFocus = itemFocus;
            // Only direct children whose local name ends in "Item" and that carry a propertyName
            // count, e.g. TextItem propertyName='Caption'. A repeated propertyName keeps the last
            // layout but adds a second combo entry.
            foreach (var item in layout.Elements().Where(e => e.Name.LocalName.EndsWith("Item") && e.Attribute("propertyName") != null))
            {
                _itemLayouts[(string)item.Attribute("propertyName")] = item;
                _kinds.Items.Add((string)item.Attribute("propertyName"));
            }
            // The first kind is preselected, so Add works without a choice; with no kinds, Add
            // does nothing.
            if (_kinds.Items.Count > 0) _kinds.SelectedIndex = 0;

            var root = new StackPanel { Margin = new Thickness(0, 4, 0, 4) };
            root.Children.Add(new TextBlock { Text = Caption, FontWeight = FontWeights.Bold });
            Header = new StackPanel();
            root.Children.Add(Header);
            root.Children.Add(_list);
            var buttons = new StackPanel { Orientation = Orientation.Horizontal, Margin = new Thickness(0, 2, 0, 0) };
            buttons.Children.Add(_kinds);
            buttons.Children.Add(MakeButton("Add", Add));
            buttons.Children.Add(MakeButton("Delete", Delete));
            buttons.Children.Add(MakeButton("Move Up", MoveUp));
            root.Children.Add(buttons);
            root.Children.Add(_itemPanel);
            Content = root;
            _list.SelectionChanged += (s, e) => ShowSelected();
            ShowItems();
        }

        public event DataChangedEventHandler DataChanged;
        public event PropertyFocusChangedEventHandler PropertyFocusChanged;

        public string PropertyName { get; }
        public string Caption { get; }
        public Storyboard Storyboard { get; }

        /// <summary>Room above the item list for what a subclass adds (the media file).</summary>
        protected StackPanel Header { get; }

        /// <summary>
        /// Children of kinds missing from the layout stay in _children but are left out of the list
        /// and of MoveUp's order. A null Name is checked as "" so the dictionary lookup does not
        /// throw.
        /// </summary>
        private List<ChildElement> Items => _children.Where(c => _itemLayouts.ContainsKey(c.Name ?? "")).ToList();

        /// <summary>
        /// Rebuilding clears the selection and the item panel. Setting SelectedItem by matching ID
        /// fires SelectionChanged, which rebuilds the item's editors; with no match nothing is
        /// selected.
        /// </summary>
        public void UpdateItem(ChildElement item)
        {
            ShowItems();
            _list.SelectedItem = _list.Items.Cast<ListBoxItem>().FirstOrDefault(i => ((ChildElement)i.Tag).ID == item?.ID);
        }

        protected void RaiseFocus(string propertyName, string contentType)
        {
            // Focus on a sequencer-level property is reported against the storyboard's own
            // properties, with no child element name.
            PropertyFocusChanged?.Invoke(this, new PropertyFocusChangedEventArgs(propertyName, Storyboard?.Properties, null, contentType));
        }

        protected void RaiseDataChanged(string propertyName, object newData, object oldData, DataChangeTypes changeType, PersistedPropertiesCollection modified)
        {
            // The children collection rides along as the changed list, and no parent sequencer is
            // given.
            DataChanged?.Invoke(this, new DataChangedEventArgs(propertyName, newData, oldData, changeType, modified, _children, null));
        }

        private static Button MakeButton(string text, System.Action action)
        {
            var button = new Button { Content = text, Margin = new Thickness(4, 0, 0, 0), Padding = new Thickness(6, 0, 6, 0) };
            button.Click += (s, e) => action();
            return button;
        }

        private void ShowItems()
        {
            _list.Items.Clear();
            // Entries are numbered from 1 and show the item layout's description, or else the
            // item's name, e.g. "2. Hotspot".
            int n = 1;
            foreach (var item in Items)
                _list.Items.Add(new ListBoxItem { Content = n++ + ". " + ((string)_itemLayouts[item.Name].Attribute("description") ?? item.Name), Tag = item });
            // The list entries are new objects, so the editors of the old selection are removed.
            _itemPanel.Children.Clear();
        }

        private ChildElement Selected => (_list.SelectedItem as ListBoxItem)?.Tag as ChildElement;

        private void ShowSelected()
        {
            _itemPanel.Children.Clear();
            var item = Selected;
            if (item == null) return;
            // A new generator is built on every selection, with the item itself as its data, so
            // the controls below edit that item's properties.
            var generator = new LayoutGenerator(_itemPanel) { ParentSequencer = this, ChildElementName = item.Name };
            generator.SetLayout(_itemLayouts[item.Name], item, _itemChanged, _itemFocus);
        }

        /// <summary>Applies a change to the item list and reports the list before and after it.</summary>
        private void Change(System.Action change, ChildElement item, DataChangeTypes changeType)
        {
            // The snapshots are taken before and after the edit, and they are reported as the old
            // and new lists.
            var before = Copy();
            change();
            ShowItems();
            RaiseDataChanged(PropertyName, Copy(), before, changeType, item);
            // After a delete no entry matches the removed item, so the list ends with nothing
            // selected.
            UpdateItem(item);
        }

        private ChildElementCollection Copy()
        {
            var copy = new ChildElementCollection(_children.Name);
            copy.AddRange(_children);
            return copy;
        }

        private void Add()
        {
            if (_kinds.SelectedItem == null) return;
            // The kind serves as both arguments of the new item, and a fresh GUID gives UpdateItem
            // an ID to find. The item is appended at the end of _children.
            var item = new ChildElement((string)_kinds.SelectedItem, (string)_kinds.SelectedItem) { ID = System.Guid.NewGuid().ToString() };
            Change(() => _children.Add(item), item, DataChangeTypes.InteractionAdd);
        }

        private void Delete()
        {
            var item = Selected;
            if (item != null)
                Change(() => _children.Remove(item), item, DataChangeTypes.InteractionDelete);
        }

        private void MoveUp()
        {
            var item = Selected;
            var items = Items;
            // The index is taken in the filtered list; a null selection gives -1 and returns
            // below.
            int index = items.IndexOf(item);
            if (item == null || index <= 0) return;
            // It takes the place of the item of its sequence before it.
            Change(() => { _children.Remove(item); _children.Insert(_children.IndexOf(items[index - 1]), item); }, item, DataChangeTypes.InteractionMoveUp);
        }
    }

    /// <summary>A sequencer whose items play against a media file held as an asset of the storyboard.</summary>
    public abstract class MediaSequencer : SequencerControl, IMediaSequencerControl
    {
        private readonly TextBox _file = new TextBox();
        private readonly string _fileProperty;

        protected MediaSequencer(XElement layout, Storyboard storyboard, DataChangedEventHandler itemChanged, PropertyFocusChangedEventHandler itemFocus, string defaultFileProperty, string contentType)
            : base(layout, storyboard, itemChanged, itemFocus)
        {
            // A missing or blank attribute falls back to the subclass default, AudioFile or
            // VideoFile.
            _fileProperty = ((string)layout.Attribute("fileNameProperty"))?.Trim();
            if (string.IsNullOrEmpty(_fileProperty)) _fileProperty = defaultFileProperty;
            Header.Children.Add(_file);
            _file.LostFocus += (s, e) => StoreFile();
            // Focus on the file box is reported as the file property with the media content type.
            _file.GotKeyboardFocus += (s, e) => RaiseFocus(_fileProperty, contentType);
            _file.Text = Source.Filename ?? "";
        }

        /// <summary>
        /// With no storyboard or no stored asset, this gives an empty asset, so Filename is read
        /// without a null check.
        /// </summary>
        private AssetData Source => Storyboard?.Properties.GetAsset(_fileProperty, null) ?? new AssetData("", "");

        /// <summary>Sets the media file (from undo or an assistant) and shows it.</summary>
        public void UpdateSource(AssetData source)
        {
            // Unlike StoreFile, this writes the asset and raises no DataChanged.
            Storyboard?.Properties.SetAsset(_fileProperty, source);
            _file.Text = source?.Filename ?? "";
        }

        private void StoreFile()
        {
            var old = Source;
            // Nothing is stored when there is no storyboard or when the typed name equals the
            // stored one.
            if (Storyboard == null || old.Filename == _file.Text) return;
            var value = (AssetData)old.Clone();
            value.Filename = _file.Text;
            Storyboard.Properties.SetAsset(_fileProperty, value);
            // The storyboard's properties are reported as the modified collection, not an item.
            RaiseDataChanged(_fileProperty, value.Clone(), old, DataChangeTypes.MediaSourceChange, Storyboard.Properties);
        }
    }

    public class AudioSequencer : MediaSequencer
    {
        /// <summary>
        /// Without a fileNameProperty in the layout, the audio file is kept under "AudioFile".
        /// </summary>
        public AudioSequencer(XElement layout, Storyboard storyboard, DataChangedEventHandler itemChanged, PropertyFocusChangedEventHandler itemFocus)
            : base(layout, storyboard, itemChanged, itemFocus, "AudioFile", "audio") { }
    }

    public class VideoSequencer : MediaSequencer
    {
        public VideoSequencer(XElement layout, Storyboard storyboard, DataChangedEventHandler itemChanged, PropertyFocusChangedEventHandler itemFocus)
            : base(layout, storyboard, itemChanged, itemFocus, "VideoFile", "video") { }
    }
}
