/*
 * Hosts a WPF editor for a storyboard's canvas. Setting any of the four dependency properties
 * rebuilds the surface through Refresh, which sizes and colours it from the project's canvas
 * settings and creates one view per drawable child element. Mouse input on the surface selects and
 * drags views, and the resize Thumb grows the selected one; both write straight into the element's
 * Dimensions while the gesture runs, and EndChange then raises one DataChanged carrying the start
 * and end rectangles. Selecting also fills the side panel through LayoutGenerator with an XML
 * layout chosen by DisplayType, and edits made there go out through the same DataChanged path.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Input;
using System.Windows.Media;
using System.Xml.Linq;
using Impression.Components;
using Impression.DB;
using Impression.Editors.DataEditors;
using Impression.Persistence;
using DrawingRectangle = System.Drawing.Rectangle;

namespace ImpressionCanvas
{
    /// <summary>
    /// Edits a storyboard's canvas: its child elements are drawn at their dimensions on a
    /// surface of the project's canvas size. A click selects an element (and reports its
    /// content property), dragging moves it, the corner handle resizes it, and the panel beside
    /// the surface edits its properties. Every change is written to the element and reported
    /// through DataChanged.
    /// </summary>
    public class CanvasEditor : UserControl, ICanvasContainer
    {
        /// <summary>
        /// Each of these redraws the whole canvas whenever its value changes, so setting them one
        /// after another redraws several times and only the last Refresh sees them all.
        /// </summary>
        public static readonly DependencyProperty StoryboardProperty = Register(nameof(Storyboard), typeof(Storyboard));
        public static readonly DependencyProperty DatabaseProperty = Register(nameof(Database), typeof(ContentDatabase));
        public static readonly DependencyProperty ProjectPropsProperty = Register(nameof(ProjectProps), typeof(PersistedPropertiesCollection));
        public static readonly DependencyProperty LessonProperty = Register(nameof(Lesson), typeof(Lesson));

        /// <summary>
        /// Panel layouts keyed by lower-cased DisplayType, the same keys CanvasElement.Create
        /// draws; each propertyName must match the name the view reads, spelling included, such as
        /// KeepAspectRation.
        /// </summary>
        private static readonly Dictionary<string, string> PropertyLayouts = new Dictionary<string, string>
        {
            ["text"] = "<Layout><Rectangle propertyName='Dimensions' caption='Dimensions'/><TextField propertyName='Text' caption='Text' lines='4'/><Checkbox propertyName='IsHtml' caption='HTML'/><Checkbox propertyName='UseCustomFont' caption='Custom font'/><Font propertyName='CustomFont' caption='Font'/></Layout>",
            ["html"] = "<Layout><Rectangle propertyName='Dimensions' caption='Dimensions'/><TextField propertyName='Text' caption='HTML' lines='6'/></Layout>",
            ["graphic"] = "<Layout><Rectangle propertyName='Dimensions' caption='Dimensions'/><Graphic propertyName='Graphic' caption='Graphic'/><Checkbox propertyName='AutosizeGraphic' caption='Fit to size'/><Checkbox propertyName='KeepAspectRation' caption='Keep aspect ratio'/></Layout>",
            ["video"] = "<Layout><Rectangle propertyName='Dimensions' caption='Dimensions'/><Video propertyName='Video' caption='Video'/></Layout>",
            ["shape"] = "<Layout><Rectangle propertyName='Dimensions' caption='Dimensions'/><Checkbox propertyName='UseCustomColor' caption='Custom stroke'/><Color propertyName='CustomColor' caption='Stroke colour'/><Checkbox propertyName='UseCustomWidth' caption='Custom width'/><Number propertyName='CustomWidth' caption='Stroke width'/><Checkbox propertyName='UseCustomFill' caption='Fill'/><Color propertyName='CustomFillColor' caption='Fill colour'/></Layout>",
        };

        /// <summary>
        /// ClipToBounds keeps an element dragged past the edge from drawing outside the canvas.
        /// </summary>
        private readonly Canvas _surface = new Canvas { ClipToBounds = true };
        private readonly StackPanel _properties = new StackPanel { Margin = new Thickness(8) };
        private readonly LayoutGenerator _propertyGenerator;
        /// <summary>
        /// One handle serves every element; Refresh adds it back after clearing the surface, and
        /// PlaceHandle moves it to the selected element's corner.
        /// </summary>
        private readonly Thumb _resizeHandle = new Thumb { Width = 10, Height = 10, Cursor = Cursors.SizeNWSE, Visibility = Visibility.Collapsed };
        private readonly List<CanvasElement> _elements = new List<CanvasElement>();
        private CanvasElement _selected;
        /// <summary>
        /// Non-null only while a move or resize is in progress; EndChange clears it.
        /// </summary>
        private Point? _dragStart;
        /// <summary>
        /// The selected element's Dimensions when the gesture began: the base for moves and the old
        /// value in the change report.
        /// </summary>
        private DrawingRectangle _dragOriginal;

        public CanvasEditor()
        {
            _propertyGenerator = new LayoutGenerator(_properties);
            var propertyScroller = new ScrollViewer { Content = _properties, Width = 320, VerticalScrollBarVisibility = ScrollBarVisibility.Auto };
            DockPanel.SetDock(propertyScroller, Dock.Right);
            var root = new DockPanel();
            root.Children.Add(propertyScroller);
            root.Children.Add(new ScrollViewer { Content = _surface, HorizontalScrollBarVisibility = ScrollBarVisibility.Auto, VerticalScrollBarVisibility = ScrollBarVisibility.Auto });
            Content = root;
            // Keeps the handle above every element view so it stays reachable over overlapping
            // elements.
            Panel.SetZIndex(_resizeHandle, int.MaxValue);
            _resizeHandle.DragDelta += OnResizeDelta;
            // A resize ends through the same EndChange as a move, so both report the same way.
            _resizeHandle.DragCompleted += (s, e) => EndChange();
            _surface.MouseLeftButtonDown += OnSurfaceMouseDown;
            _surface.MouseMove += OnSurfaceMouseMove;
            // Also runs after a plain click; EndChange then reports nothing, because the
            // dimensions still equal _dragOriginal.
            _surface.MouseLeftButtonUp += (s, e) => { _surface.ReleaseMouseCapture(); EndChange(); };
            // These commands only raise events; saving and undoing are left to whoever listens.
            CommandBindings.Add(new CommandBinding(ApplicationCommands.Save, (s, e) => SaveRequest?.Invoke(this, EventArgs.Empty)));
            CommandBindings.Add(new CommandBinding(ApplicationCommands.Undo, (s, e) => UndoExecuted?.Invoke(this, e)));
            CommandBindings.Add(new CommandBinding(ApplicationCommands.Redo, (s, e) => RedoExecuted?.Invoke(this, e)));
        }

        public event DataChangedEventHandler DataChanged;
        public event PropertyFocusChangedEventHandler PropertyFocusChanged;
        public event EventHandler SaveRequest;
        public event ExecutedRoutedEventHandler UndoExecuted;
        public event ExecutedRoutedEventHandler RedoExecuted;

        public Storyboard Storyboard { get => (Storyboard)GetValue(StoryboardProperty); set => SetValue(StoryboardProperty, value); }
        public ContentDatabase Database { get => (ContentDatabase)GetValue(DatabaseProperty); set => SetValue(DatabaseProperty, value); }
        public PersistedPropertiesCollection ProjectProps { get => (PersistedPropertiesCollection)GetValue(ProjectPropsProperty); set => SetValue(ProjectPropsProperty, value); }
        public Lesson Lesson { get => (Lesson)GetValue(LessonProperty); set => SetValue(LessonProperty, value); }

        /// <summary>The font of canvas text that sets none of its own.</summary>
        public FontData DefaultFontStyle { get; set; } = CanvasDefaults.FontStyle;

        /// <summary>The project's canvas settings (size, colours, strokes); null without project properties.</summary>
        public PersistedPropertiesCollection CanvasProperties => ProjectProps?.GetPPC("canvas");

        /// <summary>The drawing surface, sized to the project's canvas.</summary>
        internal Canvas Surface => _surface;

        /// <summary>
        /// Every dependency property here defaults to null and redraws the whole canvas on change.
        /// </summary>
        private static DependencyProperty Register(string name, Type type) =>
            DependencyProperty.Register(name, type, typeof(CanvasEditor), new PropertyMetadata(null, (d, e) => ((CanvasEditor)d).Refresh()));

        /// <summary>Draws the canvas anew from the storyboard, keeping the selected element.</summary>
        public void Refresh()
        {
            // Kept by ID because Refresh discards all views; afterwards the view with the same ID
            // is selected again without raising PropertyFocusChanged.
            string selectedID = _selected?.Element.ID;
            var props = CanvasProperties;
            // Without canvas settings the previous DefaultFontStyle is kept, including one a
            // caller set.
            if (props != null)
                DefaultFontStyle = props.GetFont("DefaultFont", DefaultFontStyle);
            // With no project properties the surface falls back to CanvasDefaults: 1024 by 768 on
            // white.
            _surface.Width = props?.GetInt("CanvasWidth", CanvasDefaults.BackgroundWidth) ?? CanvasDefaults.BackgroundWidth;
            _surface.Height = props?.GetInt("CanvasHeight", CanvasDefaults.BackgroundHeight) ?? CanvasDefaults.BackgroundHeight;
            _surface.Background = CanvasElement.ToBrush(props?.GetColor("CanvasBackgroundColor", null)?.Color ?? CanvasDefaults.BackgroundColor);
            _surface.Children.Clear();
            _elements.Clear();
            _selected = null;
            // A null storyboard gives an empty canvas; elements whose DisplayType Create does not
            // know get no view and cannot be selected.
            foreach (var element in Storyboard?.Children ?? Enumerable.Empty<ChildElement>())
            {
                var view = CanvasElement.Create(this, element);
                if (view == null) continue;
                _elements.Add(view);
                _surface.Children.Add(view);
            }
            // Added back last because Children.Clear removed it along with the views.
            _surface.Children.Add(_resizeHandle);
            // The null check stops elements without an ID from being selected when nothing was
            // selected before.
            Select(_elements.FirstOrDefault(v => v.Element.ID == selectedID && selectedID != null), false);
        }

        /// <summary>Draws one element again (its data may be a new instance with the same id).</summary>
        public void UpdateElement(ChildElement element)
        {
            // Matches by ID because the caller may pass a new instance; when no view matches, the
            // whole canvas is rebuilt instead.
            var view = _elements.FirstOrDefault(v => v.Element.ID == element?.ID);
            if (view == null) { Refresh(); return; }
            view.Element = element;
            view.Refresh();
            // Selecting again rebinds the property panel to the new instance, so later edits go to
            // it.
            if (view == _selected) Select(view, false);
        }

        /// <summary>Shows an element's properties again after they changed elsewhere.</summary>
        public void UpdateElementProperty(ChildElement element) => UpdateElement(element);

        /// <summary>
        /// report is true only for mouse clicks, so reselecting from code raises no
        /// PropertyFocusChanged.
        /// </summary>
        private void Select(CanvasElement view, bool report)
        {
            _selected = view;
            _resizeHandle.Visibility = view == null ? Visibility.Collapsed : Visibility.Visible;
            PlaceHandle();
            if (view == null)
            {
                // The casts pick the SetLayout overload; null arguments clear the panel.
                _propertyGenerator.SetLayout((XElement)null, (PersistedPropertiesCollection)null, null, null);
                return;
            }
            // An unknown DisplayType leaves layout null, which reaches SetLayout as a null layout.
            PropertyLayouts.TryGetValue(view.Element.GetString("DisplayType", "").ToLowerInvariant(), out string layout);
            // The element itself is the property collection the panel edits, and focus changes
            // inside the panel are passed on with the view as sender.
            _propertyGenerator.SetLayout(layout == null ? null : XElement.Parse(layout), view.Element, OnPropertyChanged, (s, e) => PropertyFocusChanged?.Invoke(view, e));
            if (report)
                PropertyFocusChanged?.Invoke(view, new PropertyFocusChangedEventArgs(view.ContentPropertyName, view.Element, view.Element.Name, view.ContentType));
        }

        private void PlaceHandle()
        {
            if (_selected == null) return;
            var d = _selected.Dimensions;
            // Centres the 10-pixel handle on the bottom-right corner: an element at (50, 40) sized
            // 200 by 100 puts the handle's top-left at (245, 135).
            Canvas.SetLeft(_resizeHandle, d.Right - 5);
            Canvas.SetTop(_resizeHandle, d.Bottom - 5);
        }

        private void OnPropertyChanged(object sender, DataChangedEventArgs e)
        {
            // The panel may have changed Dimensions, so the view is redrawn and the handle moved
            // before the change is reported with the element.
            var view = _selected;
            view?.Refresh();
            PlaceHandle();
            Report(e.PropertyName, e.NewData, e.OldData, view?.Element);
        }

        private void Report(string propertyName, object newData, object oldData, ChildElement element)
        {
            // Every report carries the storyboard's children along with the changed element.
            DataChanged?.Invoke(this, new DataChangedEventArgs(propertyName, newData, oldData, DataChangeTypes.Default, element, Storyboard?.Children));
        }

        private void OnSurfaceMouseDown(object sender, MouseButtonEventArgs e)
        {
            var source = e.OriginalSource as Visual;
            // Presses on the handle are left to the Thumb, so a resize neither starts a move nor
            // changes the selection.
            if (source == null || source == _resizeHandle || _resizeHandle.IsAncestorOf(source)) return;
            // LastOrDefault picks the topmost view, since views added later are drawn above
            // earlier ones; a press on empty surface selects nothing.
            var view = _elements.LastOrDefault(v => v == source || v.IsAncestorOf(source));
            Select(view, true);
            if (view == null) return;
            _dragStart = e.GetPosition(_surface);
            _dragOriginal = view.Dimensions;
            // Capture keeps MouseMove and MouseLeftButtonUp arriving when the pointer leaves the
            // surface mid-drag.
            _surface.CaptureMouse();
        }

        private void OnSurfaceMouseMove(object sender, MouseEventArgs e)
        {
            // Moves only during a drag begun on an element and only while the left button is still
            // held.
            if (_dragStart == null || _selected == null || e.LeftButton != MouseButtonState.Pressed) return;
            var delta = e.GetPosition(_surface) - _dragStart.Value;
            // The offset is measured from the start point and added to the original rectangle, not
            // the last one, so truncation does not pile up: from (50, 40), a pointer moved by
            // (12.6, -3.2) gives (62, 37).
            _selected.Element.SetRectangle("Dimensions", new DrawingRectangle(_dragOriginal.X + (int)delta.X, _dragOriginal.Y + (int)delta.Y, _dragOriginal.Width, _dragOriginal.Height));
            // The element's data changes on every move, but nothing is reported until EndChange.
            _selected.Refresh();
            PlaceHandle();
        }

        private void OnResizeDelta(object sender, DragDeltaEventArgs e)
        {
            if (_selected == null) return;
            // A Thumb drag has no start point of its own; an empty Point only marks a change in
            // progress, and the starting rectangle is recorded once for EndChange.
            if (_dragStart == null)
            {
                _dragStart = new Point();
                _dragOriginal = _selected.Dimensions;
            }
            var d = _selected.Dimensions;
            // Each change is added to the current size, which never drops below 4: width 10 with a
            // change of -8 gives 4.
            _selected.Element.SetRectangle("Dimensions", new DrawingRectangle(d.X, d.Y, Math.Max(4, d.Width + (int)e.HorizontalChange), Math.Max(4, d.Height + (int)e.VerticalChange)));
            _selected.Refresh();
            PlaceHandle();
        }

        /// <summary>Ends a move or resize: reports the element's new dimensions when they changed.</summary>
        private void EndChange()
        {
            // Clears the drag even when nothing is selected, so a later mouse move cannot resume
            // it.
            if (_dragStart == null || _selected == null) { _dragStart = null; return; }
            _dragStart = null;
            var changed = _selected.Dimensions;
            // A press that moved nothing reports nothing.
            if (changed == _dragOriginal) return;
            // Selecting again rebuilds the panel so its Dimensions field shows the new rectangle.
            Select(_selected, false);
            Report("Dimensions", changed, _dragOriginal, _selected.Element);
        }
    }
}
