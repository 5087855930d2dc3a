// Stands in for Xceed.Wpf.Toolkit.CheckComboBox (Extended.Wpf.Toolkit, not served here): a drop-down list of
// check boxes whose checked items are SelectedItems; checking or unchecking one raises ItemSelectionChanged.
using System.Collections;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using Xceed.Wpf.Toolkit.Primitives;

namespace Xceed.Wpf.Toolkit
{
    /// <summary>
    /// Derives straight from ItemsControl. It therefore lacks IsDropDownOpen and the SelectedValue,
    /// SelectedItem, Delimiter and member-path properties that Xceed's CheckComboBox gets through
    /// its Selector base.
    /// </summary>
    public class CheckComboBox : ItemsControl
    {
        public static readonly RoutedEvent ItemSelectionChangedEvent = EventManager.RegisterRoutedEvent(
            nameof(ItemSelectionChanged), RoutingStrategy.Bubble, typeof(ItemSelectionChangedEventHandler), typeof(CheckComboBox));

        public static readonly DependencyProperty TextProperty = DependencyProperty.Register(
            nameof(Text), typeof(string), typeof(CheckComboBox), new PropertyMetadata(string.Empty));

        private const string TemplateXaml =
            "<ControlTemplate xmlns='http://schemas.microsoft.com/winfx/2006/xaml/presentation' " +
            "xmlns:x='http://schemas.microsoft.com/winfx/2006/xaml'>" +
            "<Grid>" +
            "<ToggleButton x:Name='PART_Toggle' HorizontalContentAlignment='Left' Padding='4,2' " +
            "Content='{Binding Text, RelativeSource={RelativeSource TemplatedParent}}'/>" +
            "<Popup IsOpen='{Binding IsChecked, ElementName=PART_Toggle}' StaysOpen='False' Placement='Bottom' " +
            "MinWidth='{Binding ActualWidth, ElementName=PART_Toggle}'>" +
            "<Border Background='White' BorderBrush='Gray' BorderThickness='1'>" +
            "<ScrollViewer MaxHeight='240' VerticalScrollBarVisibility='Auto'><ItemsPresenter Margin='2'/></ScrollViewer>" +
            "</Border></Popup></Grid></ControlTemplate>";

        private readonly ObservableCollection<object> _selectedItems = new ObservableCollection<object>();
        private bool _syncing;

        static CheckComboBox()
        {
            TemplateProperty.OverrideMetadata(typeof(CheckComboBox),
                new FrameworkPropertyMetadata((ControlTemplate)XamlReader.Parse(TemplateXaml)));
        }

        public CheckComboBox()
        {
            _selectedItems.CollectionChanged += OnSelectedItemsChanged;
        }

        public event ItemSelectionChangedEventHandler ItemSelectionChanged
        {
            add { AddHandler(ItemSelectionChangedEvent, value); }
            remove { RemoveHandler(ItemSelectionChangedEvent, value); }
        }

        public IList SelectedItems
        {
            get { return _selectedItems; }
        }

        /// <summary>The checked items joined by ", ", shown on the closed drop-down.</summary>
        public string Text
        {
            get { return (string)GetValue(TextProperty); }
            set { SetValue(TextProperty, value); }
        }

        protected override bool IsItemItsOwnContainerOverride(object item)
        {
            return item is CheckBox;
        }

        protected override DependencyObject GetContainerForItemOverride()
        {
            return new CheckBox { Margin = new Thickness(2) };
        }

        protected override void PrepareContainerForItemOverride(DependencyObject element, object item)
        {
            base.PrepareContainerForItemOverride(element, item);
            var box = (CheckBox)element;
            box.IsChecked = _selectedItems.Contains(item);
            box.Checked -= OnItemChecked;
            box.Unchecked -= OnItemChecked;
            box.Checked += OnItemChecked;
            box.Unchecked += OnItemChecked;
        }

        private void OnItemChecked(object sender, RoutedEventArgs e)
        {
            if (_syncing)
            {
                return;
            }
            var box = (CheckBox)sender;
            object item = ItemContainerGenerator.ItemFromContainer(box);
            bool isSelected = box.IsChecked == true;
            _syncing = true;
            try
            {
                if (isSelected && !_selectedItems.Contains(item))
                {
                    _selectedItems.Add(item);
                }
                else if (!isSelected)
                {
                    _selectedItems.Remove(item);
                }
            }
            finally
            {
                _syncing = false;
            }
            RaiseEvent(new ItemSelectionChangedEventArgs(ItemSelectionChangedEvent, this, item, isSelected));
        }

        private void OnSelectedItemsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            // Text joins each item's ToString with ", " and ignores DisplayMemberPath, whereas
            // Xceed's control builds Text from the displayed member and its Delimiter property.
            Text = string.Join(", ", _selectedItems.Select(i => i?.ToString()));
            if (_syncing)
            {
                return;
            }
            _syncing = true;
            try
            {
                foreach (object item in Items)
                {
                    if (ItemContainerGenerator.ContainerFromItem(item) is CheckBox box)
                    {
                        box.IsChecked = _selectedItems.Contains(item);
                    }
                }
            }
            finally
            {
                _syncing = false;
            }
        }
    }
}
