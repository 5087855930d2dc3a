// Stand-in for Xceed AvalonDock's layout model (Xceed.Wpf.AvalonDock.Layout): a tree of panels, panes and
// contents that the DockingManager shows; hiding, showing and auto-hiding move a content inside the tree.
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

namespace Xceed.Wpf.AvalonDock.Layout
{
    public interface ILayoutElement
    {
        ILayoutContainer Parent { get; }
        LayoutRoot Root { get; }
    }

    public interface ILayoutContainer : ILayoutElement
    {
        IEnumerable<ILayoutElement> Children { get; }
        int ChildrenCount { get; }
        void RemoveChild(ILayoutElement element);
    }

    public interface ILayoutPositionableElement : ILayoutElement
    {
        GridLength DockWidth { get; set; }
        GridLength DockHeight { get; set; }
        double DockMinWidth { get; set; }
        double DockMinHeight { get; set; }
    }

    public abstract class LayoutElement : ILayoutElement, INotifyPropertyChanged
    {
        private ILayoutContainer _parent;

        public event PropertyChangedEventHandler PropertyChanged;

        public ILayoutContainer Parent
        {
            get => _parent;
            internal set { if (_parent != value) { _parent = value; RaisePropertyChanged(); } }
        }

        public LayoutRoot Root
        {
            get
            {
                ILayoutElement current = this;
                while (current.Parent != null) current = current.Parent;
                return current as LayoutRoot;
            }
        }

        protected void RaisePropertyChanged([CallerMemberName] string name = null)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(name));
        }

        protected bool Set<T>(ref T field, T value, [CallerMemberName] string name = null)
        {
            if (EqualityComparer<T>.Default.Equals(field, value)) return false;
            field = value;
            RaisePropertyChanged(name);
            return true;
        }

        /// <summary>Tells the root that the tree changed, so the manager shows it anew.</summary>
        protected void NotifyTreeChanged()
        {
            Root?.RaiseUpdated();
        }
    }

    /// <summary>An element with a place in a panel: its dock size.</summary>
    public abstract class LayoutGroup<T> : LayoutElement, ILayoutContainer, ILayoutPositionableElement where T : class, ILayoutElement
    {
        private GridLength _dockWidth = new GridLength(1, GridUnitType.Star);
        private GridLength _dockHeight = new GridLength(1, GridUnitType.Star);
        private double _dockMinWidth = 25;
        private double _dockMinHeight = 25;

        protected LayoutGroup()
        {
            Children = new ObservableCollection<T>();
            Children.CollectionChanged += OnChildrenChanged;
        }

        public ObservableCollection<T> Children { get; }

        IEnumerable<ILayoutElement> ILayoutContainer.Children => Children.Cast<ILayoutElement>();

        public int ChildrenCount => Children.Count;

        public GridLength DockWidth { get => _dockWidth; set => Set(ref _dockWidth, value); }
        public GridLength DockHeight { get => _dockHeight; set => Set(ref _dockHeight, value); }
        public double DockMinWidth { get => _dockMinWidth; set => Set(ref _dockMinWidth, value); }
        public double DockMinHeight { get => _dockMinHeight; set => Set(ref _dockMinHeight, value); }

        public void RemoveChild(ILayoutElement element)
        {
            if (element is T child) Children.Remove(child);
        }

        private void OnChildrenChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.OldItems != null)
                foreach (LayoutElement old in e.OldItems.OfType<LayoutElement>())
                    if (old.Parent == this) old.Parent = null;
            if (e.NewItems != null)
                foreach (LayoutElement added in e.NewItems.OfType<LayoutElement>())
                {
                    if (added.Parent != null && added.Parent != this) added.Parent.RemoveChild(added);
                    added.Parent = this;
                }
            RaisePropertyChanged(nameof(ChildrenCount));
            NotifyTreeChanged();
        }
    }

    [ContentProperty(nameof(Children))]
    public class LayoutPanel : LayoutGroup<ILayoutElement>
    {
        private Orientation _orientation;

        public LayoutPanel() { }

        public LayoutPanel(ILayoutElement firstChild)
        {
            Children.Add(firstChild);
        }

        public Orientation Orientation
        {
            get => _orientation;
            set { if (Set(ref _orientation, value)) NotifyTreeChanged(); }
        }
    }

    [ContentProperty(nameof(Children))]
    public class LayoutAnchorablePane : LayoutGroup<LayoutAnchorable>
    {
    }

    [ContentProperty(nameof(Children))]
    public class LayoutAnchorablePaneGroup : LayoutGroup<LayoutAnchorablePane>
    {
        public Orientation Orientation { get; set; } = Orientation.Vertical;
    }

    [ContentProperty(nameof(Children))]
    public class LayoutDocumentPane : LayoutGroup<LayoutContent>
    {
    }

    [ContentProperty(nameof(Children))]
    public class LayoutDocumentPaneGroup : LayoutGroup<LayoutDocumentPane>
    {
        public Orientation Orientation { get; set; } = Orientation.Horizontal;
    }

    /// <summary>One edge of the window, where auto-hidden anchorables wait.</summary>
    [ContentProperty(nameof(Children))]
    public class LayoutAnchorSide : LayoutGroup<LayoutAnchorGroup>
    {
    }

    [ContentProperty(nameof(Children))]
    public class LayoutAnchorGroup : LayoutGroup<LayoutAnchorable>
    {
    }

    /// <summary>The place of hidden anchorables.</summary>
    public class LayoutHiddenList : LayoutGroup<LayoutAnchorable>
    {
    }

    [ContentProperty(nameof(RootPanel))]
    public class LayoutRoot : LayoutElement, ILayoutContainer
    {
        private LayoutPanel _rootPanel;
        private LayoutAnchorSide _bottomSide;

        /// <summary>
        /// Unlike AvalonDock, whose root also creates its left, right, top and bottom anchor sides
        /// here, this stub has only BottomSide, and it stays null until ToggleAutoHide or
        /// Deserialize sets it.
        /// </summary>
        public LayoutRoot()
        {
            Hidden = new LayoutHiddenList();
            Hidden.Parent = this;
            RootPanel = new LayoutPanel(new LayoutDocumentPane());
        }

        /// <summary>Raised after any change of the tree below.</summary>
        public event EventHandler Updated;

        internal void RaiseUpdated() => Updated?.Invoke(this, EventArgs.Empty);

        public LayoutPanel RootPanel { get => _rootPanel; set => SetChild(ref _rootPanel, value); }
        public LayoutAnchorSide BottomSide { get => _bottomSide; set => SetChild(ref _bottomSide, value); }
        public LayoutHiddenList Hidden { get; }

        public IEnumerable<ILayoutElement> Children =>
            new ILayoutElement[] { RootPanel, BottomSide, Hidden }.Where(c => c != null);

        public int ChildrenCount => Children.Count();

        public void RemoveChild(ILayoutElement element)
        {
            if (element == RootPanel) RootPanel = null;
            else if (element == BottomSide) BottomSide = null;
        }

        private void SetChild<T>(ref T field, T value, [CallerMemberName] string name = null) where T : LayoutElement
        {
            if (field == value) return;
            if (field != null && field.Parent == this) field.Parent = null;
            if (value != null)
            {
                if (value.Parent != null && value.Parent != this) value.Parent.RemoveChild(value);
                value.Parent = this;
            }
            field = value;
            RaisePropertyChanged(name);
            RaiseUpdated();
        }

        /// <summary>Drops the containers left empty (all but the last document pane) and unwraps panels with one child.</summary>
        public void CollectGarbage()
        {
            bool changed = true;
            while (changed)
            {
                changed = false;
                foreach (ILayoutContainer container in this.Descendents().OfType<ILayoutContainer>().ToList())
                {
                    if (container == RootPanel || container is LayoutHiddenList || container is LayoutAnchorSide || container.Parent == null)
                        continue;
                    bool lastDocumentPane = container is LayoutDocumentPane && this.Descendents().OfType<LayoutDocumentPane>().Count() == 1;
                    if (container.ChildrenCount == 0 && !lastDocumentPane)
                    {
                        container.Parent.RemoveChild(container);
                        changed = true;
                    }
                }
            }
            RaiseUpdated();
        }
    }

    public static class Extensions
    {
        /// <summary>Every element below, depth first.</summary>
        public static IEnumerable<ILayoutElement> Descendents(this ILayoutElement element)
        {
            if (element is ILayoutContainer container)
                foreach (ILayoutElement child in container.Children.ToList())
                {
                    yield return child;
                    foreach (ILayoutElement below in child.Descendents())
                        yield return below;
                }
        }
    }

    /// <summary>A document or anchorable: a titled piece of content.</summary>
    [ContentProperty(nameof(Content))]
    public abstract class LayoutContent : LayoutElement
    {
        private object _content;
        private string _title, _contentId;
        private ImageSource _iconSource;
        private bool _canClose = true, _isActive, _isSelected, _isEnabled = true;
        private double _floatingWidth, _floatingHeight, _floatingLeft, _floatingTop;

        public event EventHandler Closed;

        public object Content { get => _content; set { if (Set(ref _content, value)) NotifyTreeChanged(); } }
        public string Title { get => _title; set { if (Set(ref _title, value)) NotifyTreeChanged(); } }
        public string ContentId { get => _contentId; set => Set(ref _contentId, value); }
        public ImageSource IconSource { get => _iconSource; set => Set(ref _iconSource, value); }
        public bool CanClose { get => _canClose; set => Set(ref _canClose, value); }
        public bool IsEnabled { get => _isEnabled; set { if (Set(ref _isEnabled, value)) NotifyTreeChanged(); } }
        public double FloatingWidth { get => _floatingWidth; set => Set(ref _floatingWidth, value); }
        public double FloatingHeight { get => _floatingHeight; set => Set(ref _floatingHeight, value); }
        public double FloatingLeft { get => _floatingLeft; set => Set(ref _floatingLeft, value); }
        public double FloatingTop { get => _floatingTop; set => Set(ref _floatingTop, value); }
        /// <summary>
        /// This is always false in this stub, which has no floating windows. In AvalonDock it is
        /// true while the content sits in a floating window.
        /// </summary>
        public bool IsFloating => false;

        public bool IsSelected
        {
            get => _isSelected;
            set
            {
                if (!Set(ref _isSelected, value) || !value || Parent == null) return;
                foreach (LayoutContent sibling in Parent.Children.OfType<LayoutContent>().Where(c => c != this))
                    sibling.IsSelected = false;
                NotifyTreeChanged();
            }
        }

        /// <summary>The active content is also the selected one of its pane; only one content of a layout is active.</summary>
        public bool IsActive
        {
            get => _isActive;
            set
            {
                // AvalonDock's root also keeps an ActiveContent property that follows this flag.
                // This stub's root has none and only clears the flag on every other content.
                if (!Set(ref _isActive, value) || !value) return;
                IsSelected = true;
                LayoutRoot root = Root;
                if (root != null)
                    foreach (LayoutContent other in root.Descendents().OfType<LayoutContent>().Where(c => c != this))
                        other.IsActive = false;
            }
        }

        /// <summary>Takes the content out of the layout for good.</summary>
        public void Close()
        {
            if (!CanClose) return;
            ILayoutContainer parent = Parent;
            LayoutRoot root = Root;
            parent?.RemoveChild(this);
            root?.CollectGarbage();
            Closed?.Invoke(this, EventArgs.Empty);
        }
    }

    public class LayoutDocument : LayoutContent
    {
    }

    public class LayoutAnchorable : LayoutContent
    {
        private bool _canHide = true, _canAutoHide = true;
        private double _autoHideWidth, _autoHideHeight;
        private ILayoutContainer _previousContainer;

        public event EventHandler IsVisibleChanged;

        public bool CanHide { get => _canHide; set => Set(ref _canHide, value); }
        public bool CanAutoHide { get => _canAutoHide; set => Set(ref _canAutoHide, value); }
        public double AutoHideWidth { get => _autoHideWidth; set => Set(ref _autoHideWidth, value); }
        public double AutoHideHeight { get => _autoHideHeight; set => Set(ref _autoHideHeight, value); }

        public bool IsHidden => Parent is LayoutHiddenList;
        public bool IsVisible => Parent != null && !IsHidden;
        public bool IsAutoHidden => Parent is LayoutAnchorGroup;

        /// <summary>Moves the anchorable to the root's hidden list; Show puts it back where it was.</summary>
        public void Hide(bool cancelable = true)
        {
            LayoutRoot root = Root;
            // Hiding raises no Hiding event here. In AvalonDock a handler of that event can cancel
            // a cancelable hide.
            if (root == null || IsHidden || (cancelable && !CanHide)) return;
            _previousContainer = Parent;
            MoveTo(root.Hidden);
        }

        public void Show()
        {
            LayoutRoot root = Root;
            if (root == null || !IsHidden) return;
            ILayoutContainer target = _previousContainer != null && _previousContainer.Root == root ? _previousContainer : null;
            if (target == null)
            {
                var pane = root.Descendents().OfType<LayoutAnchorablePane>().FirstOrDefault();
                if (pane == null)
                {
                    pane = new LayoutAnchorablePane();
                    root.RootPanel.Children.Add(pane);
                }
                target = pane;
            }
            MoveTo(target);
        }

        /// <summary>Docks an auto-hidden anchorable into a pane of the root panel, or sends a docked one to the bottom edge.</summary>
        public void ToggleAutoHide()
        {
            LayoutRoot root = Root;
            if (root == null || IsHidden) return;
            if (IsAutoHidden)
            {
                // This stub makes a new pane on every dock-back. AvalonDock puts the anchorable
                // back into its previous container while that container is still in the layout.
                var pane = new LayoutAnchorablePane();
                root.RootPanel.Children.Add(pane);
                MoveTo(pane);
            }
            else
            {
                // This stub always sends the anchorable to the bottom edge. AvalonDock picks the
                // side from where the anchorable is docked.
                if (root.BottomSide == null) root.BottomSide = new LayoutAnchorSide();
                var group = root.BottomSide.Children.FirstOrDefault();
                if (group == null)
                {
                    group = new LayoutAnchorGroup();
                    root.BottomSide.Children.Add(group);
                }
                MoveTo(group);
            }
            root.CollectGarbage();
        }

        private void MoveTo(ILayoutContainer target)
        {
            bool wasVisible = IsVisible, wasAutoHidden = IsAutoHidden;
            Parent?.RemoveChild(this);
            switch (target)
            {
                case LayoutHiddenList hidden: hidden.Children.Add(this); break;
                case LayoutAnchorablePane pane: pane.Children.Add(this); break;
                case LayoutAnchorGroup group: group.Children.Add(this); break;
                case LayoutDocumentPane documents: documents.Children.Add(this); break;
            }
            RaisePropertyChanged(nameof(IsHidden));
            RaisePropertyChanged(nameof(IsAutoHidden));
            RaisePropertyChanged(nameof(IsVisible));
            if (wasVisible != IsVisible || wasAutoHidden != IsAutoHidden)
                IsVisibleChanged?.Invoke(this, EventArgs.Empty);
        }
    }
}
