// Stands in for Xceed.Wpf.Toolkit.ColorPicker (Extended.Wpf.Toolkit, not served here): a drop-down of the named
// WPF colours; picking one sets SelectedColor and closes the drop-down, which raises Closed.
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Media;

namespace Xceed.Wpf.Toolkit
{
    /// <summary>
    /// Offers only the named Colors, in one grid. Xceed's ColorPicker also has standard and recent
    /// colour lists, an advanced mode and a SelectedColorChanged event, none of which exist here.
    /// </summary>
    public class ColorPicker : ContentControl
    {
        public static readonly DependencyProperty SelectedColorProperty = DependencyProperty.Register(
            nameof(SelectedColor), typeof(Color?), typeof(ColorPicker),
            new FrameworkPropertyMetadata(null, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnSelectedColorChanged));

        public static readonly RoutedEvent ClosedEvent = EventManager.RegisterRoutedEvent(
            nameof(Closed), RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(ColorPicker));

        private readonly Border _swatch = new Border { Width = 40, Height = 14, BorderBrush = Brushes.Gray, BorderThickness = new Thickness(1) };
        private readonly ToggleButton _toggle = new ToggleButton { Padding = new Thickness(3), HorizontalAlignment = HorizontalAlignment.Left };
        private readonly Popup _popup = new Popup { StaysOpen = false, Placement = PlacementMode.Bottom };

        public ColorPicker()
        {
            _toggle.Content = _swatch;
            var palette = new UniformGrid { Columns = 12, Background = Brushes.White, Margin = new Thickness(2) };
            foreach (PropertyInfo named in typeof(Colors).GetProperties(BindingFlags.Public | BindingFlags.Static).Where(p => p.PropertyType == typeof(Color)))
            {
                var color = (Color)named.GetValue(null);
                var button = new Button
                {
                    Width = 18,
                    Height = 18,
                    Margin = new Thickness(1),
                    ToolTip = named.Name,
                    Background = new SolidColorBrush(color)
                };
                button.Click += (s, e) =>
                {
                    SelectedColor = color;
                    _popup.IsOpen = false;
                };
                palette.Children.Add(button);
            }
            _popup.Child = new Border { BorderBrush = Brushes.Gray, BorderThickness = new Thickness(1), Child = palette };
            _popup.PlacementTarget = _toggle;
            _toggle.Checked += (s, e) => _popup.IsOpen = true;
            _popup.Closed += (s, e) =>
            {
                _toggle.IsChecked = false;
                RaiseEvent(new RoutedEventArgs(ClosedEvent, this));
            };
            var panel = new Grid();
            panel.Children.Add(_toggle);
            panel.Children.Add(_popup);
            Content = panel;
        }

        public Color? SelectedColor
        {
            get { return (Color?)GetValue(SelectedColorProperty); }
            set { SetValue(SelectedColorProperty, value); }
        }

        public event RoutedEventHandler Closed
        {
            add { AddHandler(ClosedEvent, value); }
            remove { RemoveHandler(ClosedEvent, value); }
        }

        private static void OnSelectedColorChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var picker = (ColorPicker)d;
            picker._swatch.Background = picker.SelectedColor.HasValue ? new SolidColorBrush(picker.SelectedColor.Value) : Brushes.Transparent;
        }
    }
}
