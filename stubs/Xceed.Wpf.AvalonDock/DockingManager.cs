// Stand-in for Xceed AvalonDock's DockingManager and pane controls: shows a LayoutRoot as nested grids
// (panels, with splitters), tab controls (panes) and a strip of buttons at the bottom (auto-hidden anchorables).
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Markup;
using Xceed.Wpf.AvalonDock.Controls;
using Xceed.Wpf.AvalonDock.Layout;

[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/avalondock", "Xceed.Wpf.AvalonDock")]
[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/avalondock", "Xceed.Wpf.AvalonDock.Layout")]
[assembly: XmlnsDefinition("http://schemas.xceed.com/wpf/xaml/avalondock", "Xceed.Wpf.AvalonDock.Controls")]
[assembly: XmlnsPrefix("http://schemas.xceed.com/wpf/xaml/avalondock", "xcad")]

namespace Xceed.Wpf.AvalonDock
{
    [ContentProperty(nameof(Layout))]
    public class DockingManager : Control
    {
        public static readonly DependencyProperty LayoutProperty =
            DependencyProperty.Register(nameof(Layout), typeof(LayoutRoot), typeof(DockingManager), new PropertyMetadata(null, OnLayoutChanged));

        public static readonly DependencyProperty DocumentPaneControlStyleProperty =
            DependencyProperty.Register(nameof(DocumentPaneControlStyle), typeof(Style), typeof(DockingManager), new PropertyMetadata(null, (d, e) => ((DockingManager)d).Rebuild()));

        private readonly ContentPresenter _host = new ContentPresenter();
        private bool _rebuildQueued;

        public DockingManager()
        {
            Template = new ControlTemplate(typeof(DockingManager)) { VisualTree = new FrameworkElementFactory(typeof(ContentPresenter), "PART_Host") };
            Layout = new LayoutRoot();
        }

        public LayoutRoot Layout
        {
            get => (LayoutRoot)GetValue(LayoutProperty);
            set => SetValue(LayoutProperty, value);
        }

        public Style DocumentPaneControlStyle
        {
            get => (Style)GetValue(DocumentPaneControlStyleProperty);
            set => SetValue(DocumentPaneControlStyleProperty, value);
        }

        public override void OnApplyTemplate()
        {
            base.OnApplyTemplate();
            if (GetTemplateChild("PART_Host") is ContentPresenter presenter)
                presenter.Content = _host;
            Rebuild();
        }

        private static void OnLayoutChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var manager = (DockingManager)d;
            if (e.OldValue is LayoutRoot oldRoot) oldRoot.Updated -= manager.OnLayoutUpdated;
            if (e.NewValue is LayoutRoot newRoot) newRoot.Updated += manager.OnLayoutUpdated;
            manager.Rebuild();
        }

        // Changes come in bursts (a whole tree is moved); the view is made once they are done.
        private void OnLayoutUpdated(object sender, EventArgs e)
        {
            if (_rebuildQueued) return;
            _rebuildQueued = true;
            Dispatcher.BeginInvoke(new Action(() => { _rebuildQueued = false; Rebuild(); }));
        }

        private void Rebuild()
        {
            ReleaseContents(_host.Content as DependencyObject);
            LayoutRoot root = Layout;
            if (root == null)
            {
                _host.Content = null;
                return;
            }

            var dock = new DockPanel();
            AddBottomSide(dock, root.BottomSide);
            if (root.RootPanel != null) dock.Children.Add(Build(root.RootPanel));
            _host.Content = dock;
        }

        // Contents are the program's own controls: they leave the old view before the new one takes them.
        private static void ReleaseContents(DependencyObject element)
        {
            if (element == null) return;
            if (element is TabItem tab) { tab.Content = null; return; }
            foreach (object child in LogicalTreeHelper.GetChildren(element).OfType<DependencyObject>().ToList())
                ReleaseContents((DependencyObject)child);
        }

        private void AddBottomSide(DockPanel dock, LayoutAnchorSide side)
        {
            if (side == null) return;
            var strip = new StackPanel { Orientation = Orientation.Horizontal };
            foreach (LayoutAnchorable anchorable in side.Children.SelectMany(g => g.Children))
            {
                var button = new Button { Content = anchorable.Title, Margin = new Thickness(2) };
                button.Click += (s, e) => anchorable.ToggleAutoHide();
                strip.Children.Add(button);
            }
            DockPanel.SetDock(strip, Dock.Bottom);
            dock.Children.Add(strip);
        }

        private UIElement Build(ILayoutElement element)
        {
            switch (element)
            {
                case LayoutPanel panel: return BuildGrid(panel.Orientation, panel.Children.ToList());
                case LayoutDocumentPaneGroup group: return BuildGrid(group.Orientation, group.Children.Cast<ILayoutElement>().ToList());
                case LayoutAnchorablePaneGroup group: return BuildGrid(group.Orientation, group.Children.Cast<ILayoutElement>().ToList());
                case LayoutDocumentPane pane: return BuildPane(new LayoutDocumentPaneControl { Style = DocumentPaneControlStyle }, pane.Children.ToList());
                case LayoutAnchorablePane pane: return BuildPane(new TabControl { TabStripPlacement = Dock.Bottom }, pane.Children.Cast<LayoutContent>().ToList());
                default: return new Grid();
            }
        }

        private UIElement BuildGrid(Orientation orientation, System.Collections.Generic.List<ILayoutElement> children)
        {
            var grid = new Grid();
            bool horizontal = orientation == Orientation.Horizontal;
            for (int i = 0; i < children.Count; i++)
            {
                if (i > 0)
                {
                    var splitter = new GridSplitter { ResizeBehavior = GridResizeBehavior.PreviousAndNext, HorizontalAlignment = HorizontalAlignment.Stretch, VerticalAlignment = VerticalAlignment.Stretch };
                    AddCell(grid, horizontal, new GridLength(4), 0, splitter);
                }
                GridLength size = horizontal ? SizeOf(children[i], true) : SizeOf(children[i], false);
                double min = children[i] is ILayoutContainer ? MinOf(children[i], horizontal) : 0;
                AddCell(grid, horizontal, size, min, Build(children[i]));
            }
            return grid;
        }

        private static void AddCell(Grid grid, bool horizontal, GridLength size, double min, UIElement child)
        {
            if (horizontal)
            {
                grid.ColumnDefinitions.Add(new ColumnDefinition { Width = size, MinWidth = min });
                Grid.SetColumn(child, grid.ColumnDefinitions.Count - 1);
            }
            else
            {
                grid.RowDefinitions.Add(new RowDefinition { Height = size, MinHeight = min });
                Grid.SetRow(child, grid.RowDefinitions.Count - 1);
            }
            grid.Children.Add(child);
        }

        private static GridLength SizeOf(ILayoutElement element, bool width)
        {
            if (element is ILayoutPositionableElement sized) return width ? sized.DockWidth : sized.DockHeight;
            return new GridLength(1, GridUnitType.Star);
        }

        private static double MinOf(ILayoutElement element, bool width)
        {
            if (element is ILayoutPositionableElement sized) return width ? sized.DockMinWidth : sized.DockMinHeight;
            return 0;
        }

        private static UIElement BuildPane(TabControl control, System.Collections.Generic.List<LayoutContent> contents)
        {
            foreach (LayoutContent content in contents)
            {
                var tab = new TabItem { Header = content.Title, Content = content.Content, IsEnabled = content.IsEnabled, Tag = content };
                if (content.IsSelected) tab.IsSelected = true;
                tab.GotFocus += (s, e) => content.IsActive = true;
                control.Items.Add(tab);
            }
            control.SelectionChanged += (s, e) =>
            {
                if (e.OriginalSource == control && control.SelectedItem is TabItem selected && selected.Tag is LayoutContent content)
                    content.IsSelected = true;
            };
            return control;
        }
    }
}

namespace Xceed.Wpf.AvalonDock.Controls
{
    /// <summary>The tab control that shows a LayoutDocumentPane.</summary>
    public class LayoutDocumentPaneControl : TabControl
    {
    }
}
