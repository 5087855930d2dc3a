// Stand-in for Fluent.Ribbon (RibbonWindow, Ribbon, tabs, groups, backstage, ribbon buttons, PopupService):
// plain WPF controls with the members the suite uses; the ribbon is a tab control with its menu (backstage) on top.
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;

[assembly: XmlnsDefinition("urn:fluent-ribbon", "Fluent")]
[assembly: XmlnsPrefix("urn:fluent-ribbon", "Fluent")]
[assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)]

namespace Fluent
{
    /// <summary>A window that hosts a ribbon.</summary>
    public class RibbonWindow : Window
    {
    }

    /// <summary>The ribbon: its tabs (RibbonTabItem), the application menu (a Backstage) and the quick access toolbar.</summary>
    public class Ribbon : TabControl
    {
        static Ribbon()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(Ribbon), new FrameworkPropertyMetadata(typeof(Ribbon)));
        }

        public static readonly DependencyProperty MenuProperty =
            DependencyProperty.Register(nameof(Menu), typeof(object), typeof(Ribbon), new PropertyMetadata(null));

        public static readonly DependencyProperty QuickAccessToolBarProperty =
            DependencyProperty.Register(nameof(QuickAccessToolBar), typeof(QuickAccessToolBar), typeof(Ribbon), new PropertyMetadata(null));

        /// <summary>The application menu, shown left of the tabs (normally a Backstage).</summary>
        public object Menu
        {
            get => GetValue(MenuProperty);
            set => SetValue(MenuProperty, value);
        }

        public QuickAccessToolBar QuickAccessToolBar
        {
            get => (QuickAccessToolBar)GetValue(QuickAccessToolBarProperty);
            set => SetValue(QuickAccessToolBarProperty, value);
        }

        public Ribbon()
        {
            QuickAccessToolBar = new QuickAccessToolBar();
        }
    }

    public class QuickAccessToolBar : ToolBar
    {
    }

    /// <summary>A ribbon tab: its groups side by side.</summary>
    [ContentProperty(nameof(Groups))]
    public class RibbonTabItem : TabItem
    {
        public RibbonTabItem()
        {
            var panel = new FrameworkElementFactory(typeof(StackPanel));
            panel.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal);
            Content = new ItemsControl { ItemsSource = Groups, ItemsPanel = new ItemsPanelTemplate(panel) };
        }

        public ObservableCollection<RibbonGroupBox> Groups { get; } = new ObservableCollection<RibbonGroupBox>();
    }

    /// <summary>A titled group of controls on a ribbon tab.</summary>
    public class RibbonGroupBox : HeaderedItemsControl
    {
        public RibbonGroupBox()
        {
            ItemsPanel = new ItemsPanelTemplate(new FrameworkElementFactory(typeof(WrapPanel)));
        }
    }

    /// <summary>
    /// The application menu: a button (Header) that opens its content (a BackstageTabControl) in a popup
    /// over the owning window (template in Themes/Generic.xaml); IsOpenChanged tells of each change.
    /// </summary>
    [ContentProperty(nameof(Content))]
    public class Backstage : Control
    {
        static Backstage()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(Backstage), new FrameworkPropertyMetadata(typeof(Backstage)));
        }

        public static readonly DependencyProperty IsOpenProperty =
            DependencyProperty.Register(nameof(IsOpen), typeof(bool), typeof(Backstage),
                new FrameworkPropertyMetadata(false, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, OnIsOpenPropertyChanged));

        public static readonly DependencyProperty HeaderProperty =
            DependencyProperty.Register(nameof(Header), typeof(object), typeof(Backstage), new PropertyMetadata("File"));

        public static readonly DependencyProperty ContentProperty =
            DependencyProperty.Register(nameof(Content), typeof(object), typeof(Backstage), new PropertyMetadata(null));

        public event DependencyPropertyChangedEventHandler IsOpenChanged;

        public bool IsOpen
        {
            get => (bool)GetValue(IsOpenProperty);
            set => SetValue(IsOpenProperty, value);
        }

        public object Header
        {
            get => GetValue(HeaderProperty);
            set => SetValue(HeaderProperty, value);
        }

        /// <summary>The backstage page, shown while the backstage is open.</summary>
        public object Content
        {
            get => GetValue(ContentProperty);
            set => SetValue(ContentProperty, value);
        }

        private static void OnIsOpenPropertyChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var backstage = (Backstage)d;
            backstage.IsOpenChanged?.Invoke(backstage, e);
        }
    }

    /// <summary>The pages of the backstage, with the page list on the left.</summary>
    public class BackstageTabControl : TabControl
    {
        public BackstageTabControl()
        {
            TabStripPlacement = Dock.Left;
        }
    }

    public class BackstageTabItem : TabItem
    {
    }

    /// <summary>Shared members of the ribbon buttons: a header and small/large icons (shown by the templates in Themes/Generic.xaml).</summary>
    internal static class RibbonControl
    {
        internal static readonly DependencyProperty HeaderProperty =
            DependencyProperty.RegisterAttached("Header", typeof(object), typeof(RibbonControl), new PropertyMetadata(null));

        internal static readonly DependencyProperty IconProperty =
            DependencyProperty.RegisterAttached("Icon", typeof(object), typeof(RibbonControl), new PropertyMetadata(null));

        internal static readonly DependencyProperty LargeIconProperty =
            DependencyProperty.RegisterAttached("LargeIcon", typeof(object), typeof(RibbonControl), new PropertyMetadata(null));
    }

    /// <summary>Shows a ribbon icon given as an element, an image source or a path (relative paths are the program's resources).</summary>
    public sealed class IconConverter : System.Windows.Data.IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            double size = parameter is string text && double.TryParse(text, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out double s) ? s : 32;
            switch (value)
            {
                case null: return null;
                case UIElement element: return element;
                case System.Windows.Media.ImageSource source: return new Image { Source = source, Width = size, Height = size };
                default:
                    string path = value.ToString();
                    if (!Uri.TryCreate(path, UriKind.Absolute, out Uri uri))
                        uri = new Uri("pack://application:,,,/" + path.TrimStart('/'), UriKind.Absolute);
                    try { return new Image { Source = new System.Windows.Media.Imaging.BitmapImage(uri), Width = size, Height = size }; }
                    catch (Exception) { return null; }
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) => throw new NotSupportedException();
    }

    public class Button : System.Windows.Controls.Button
    {
        static Button()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(Button), new FrameworkPropertyMetadata(typeof(Button)));
        }

        public static readonly DependencyProperty HeaderProperty = RibbonControl.HeaderProperty.AddOwner(typeof(Button));
        public static readonly DependencyProperty IconProperty = RibbonControl.IconProperty.AddOwner(typeof(Button));
        public static readonly DependencyProperty LargeIconProperty = RibbonControl.LargeIconProperty.AddOwner(typeof(Button));

        public object Header { get => GetValue(HeaderProperty); set => SetValue(HeaderProperty, value); }
        public object Icon { get => GetValue(IconProperty); set => SetValue(IconProperty, value); }
        public object LargeIcon { get => GetValue(LargeIconProperty); set => SetValue(LargeIconProperty, value); }
    }

    public class ToggleButton : System.Windows.Controls.Primitives.ToggleButton
    {
        static ToggleButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(ToggleButton), new FrameworkPropertyMetadata(typeof(ToggleButton)));
        }

        public static readonly DependencyProperty HeaderProperty = RibbonControl.HeaderProperty.AddOwner(typeof(ToggleButton));

        public object Header { get => GetValue(HeaderProperty); set => SetValue(HeaderProperty, value); }
    }

    public class RadioButton : System.Windows.Controls.RadioButton
    {
        static RadioButton()
        {
            DefaultStyleKeyProperty.OverrideMetadata(typeof(RadioButton), new FrameworkPropertyMetadata(typeof(RadioButton)));
        }

        public static readonly DependencyProperty HeaderProperty = RibbonControl.HeaderProperty.AddOwner(typeof(RadioButton));

        public object Header { get => GetValue(HeaderProperty); set => SetValue(HeaderProperty, value); }
    }

    public class MenuItem : System.Windows.Controls.MenuItem
    {
    }

    /// <summary>A ribbon button that drops down a list of MenuItems.</summary>
    public class DropDownButton : System.Windows.Controls.MenuItem
    {
    }

    /// <summary>
    /// This stub has only Always. Fluent.Ribbon also has MouseNotOver, which closes a popup only
    /// when the mouse is not over it.
    /// </summary>
    public enum DismissPopupMode
    {
        Always
    }

    public enum DismissPopupReason
    {
        Undefined
    }

    /// <summary>Asks the popups (drop-down buttons, backstage) around an element to close.</summary>
    public static class PopupService
    {
        public static readonly RoutedEvent DismissPopupEvent =
            EventManager.RegisterRoutedEvent("DismissPopup", RoutingStrategy.Bubble, typeof(RoutedEventHandler), typeof(PopupService));

        static PopupService()
        {
            EventManager.RegisterClassHandler(typeof(System.Windows.Controls.MenuItem), DismissPopupEvent, new RoutedEventHandler((s, e) => ((System.Windows.Controls.MenuItem)s).IsSubmenuOpen = false));
            EventManager.RegisterClassHandler(typeof(Backstage), DismissPopupEvent, new RoutedEventHandler((sender, e) => ((Backstage)sender).IsOpen = false));
        }

        /// <summary>
        /// Both mode and reason are ignored in this stub, unlike Fluent.Ribbon, which carries them
        /// to the handlers in its own event arguments. The plain RoutedEventArgs bubbles up from
        /// the sender, and the class handlers above close each MenuItem and Backstage on that
        /// route. A sender that is not a UIElement raises nothing.
        /// </summary>
        public static void RaiseDismissPopupEvent(object sender, DismissPopupMode mode, DismissPopupReason reason = DismissPopupReason.Undefined)
        {
            if (sender is UIElement element)
            {
                element.RaiseEvent(new RoutedEventArgs(DismissPopupEvent));
            }
        }
    }
}
