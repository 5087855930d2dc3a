/*
 * Supplies visuals for a lesson-map tree view. Four adorner classes each paint a colored wedge
 * joined to a 2-pixel horizontal bar, at a different place over the element they adorn. Three
 * one-way value converters serve bindings: they map a storyboard category name to an icon path, a
 * label style plus a parameter string to a Visibility, and a tree item to whether it is the first
 * top-level item. That last converter walks up the visual tree, falling back to logical parents,
 * to find the owning TreeView.
 */
using Impression.Editors.MapEditors;
using Impression.Persistence;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Media;

namespace ImpressionScribe {
    /// <summary>
    /// This is the base marker, drawn along the top edge of the adorned element. The subclasses
    /// override OnRender with the same shapes moved elsewhere and share only the brush field.
    /// </summary>
    public class TreeViewAdorner : Adorner {
        /// <summary>
        /// The field is protected so subclasses can replace it. The subclasses shown assign the
        /// same color.
        /// </summary>
        protected Brush brush = new SolidColorBrush(Color.FromRgb(185, 36, 110));

        public TreeViewAdorner(UIElement adornedElement)
            : base(adornedElement) {
        }

        /// <summary>
        /// The pen and geometry are new on each render and never modified. Freezing makes them
        /// read-only and cheaper for WPF to draw.
        /// </summary>
        protected override void OnRender(DrawingContext drawingContext) {
            var myPen = new System.Windows.Media.Pen() { Thickness = 2, Brush = brush };
            myPen.Freeze();

            // The marker then lets mouse input pass through to the elements beneath it.
            IsHitTestVisible = false;

            // The four points form a closed wedge from x 7 to x 12. Its right edge spans y 0 to 2,
            // the same thickness as the bar drawn next, so wedge and bar read as one arrow-headed
            // line.
            var triangle = new StreamGeometry();
            using (var ctx = triangle.Open()) {
                ctx.BeginFigure(new Point(7, -3), isFilled: true, isClosed: true);
                ctx.LineTo(new Point(12, 0), isStroked: true, isSmoothJoin: false);
                ctx.LineTo(new Point(12, 2), isStroked: true, isSmoothJoin: false);
                ctx.LineTo(new Point(7, 5), isStroked: true, isSmoothJoin: false);
            }

            triangle.Freeze();

            drawingContext.DrawGeometry(brush, myPen, triangle);
            // The bar starts at x 12, where the wedge ends, and its length equals the adorned
            // element's width.
            drawingContext.DrawRectangle(brush, null, new Rect(12, 0, ActualWidth, 2));
        }
    }

    /// <summary>
    /// The same shape is moved down 45 pixels, so the line sits at y 45 to 47 whatever the
    /// element's height.
    /// </summary>
    public class BottomTreeViewAdorner : TreeViewAdorner {
        public BottomTreeViewAdorner(UIElement adornedElement)
            : base(adornedElement) {
            brush = new SolidColorBrush(Color.FromRgb(185, 36, 110));
        }

        protected override void OnRender(DrawingContext drawingContext) {
            var myPen = new System.Windows.Media.Pen() { Thickness = 2, Brush = brush };
            myPen.Freeze();

            IsHitTestVisible = false;

            var triangle = new StreamGeometry();
            using (var ctx = triangle.Open()) {
                ctx.BeginFigure(new Point(7, 42), isFilled: true, isClosed: true);
                ctx.LineTo(new Point(12, 45), isStroked: true, isSmoothJoin: false);
                ctx.LineTo(new Point(12, 47), isStroked: true, isSmoothJoin: false);
                ctx.LineTo(new Point(7, 50), isStroked: true, isSmoothJoin: false);
            }

            triangle.Freeze();

            drawingContext.DrawGeometry(brush, myPen, triangle);
            drawingContext.DrawRectangle(brush, null, new Rect(12, 45, ActualWidth, 2));
        }
    }

    /// <summary>
    /// The same shape is shifted to x 0, with the bar at y 28 and starting at x 5.
    /// </summary>
    public class MapRootTreeViewAdorner : TreeViewAdorner {
        public MapRootTreeViewAdorner(UIElement adornedElement)
            : base(adornedElement) {
            brush = new SolidColorBrush(Color.FromRgb(185, 36, 110));
        }

        protected override void OnRender(DrawingContext drawingContext) {
            var myPen = new System.Windows.Media.Pen() { Thickness = 2, Brush = brush };
            myPen.Freeze();

            IsHitTestVisible = false;

            var triangle = new StreamGeometry();
            using (var ctx = triangle.Open()) {
                ctx.BeginFigure(new Point(0, 25), isFilled: true, isClosed: true);
                ctx.LineTo(new Point(5, 28), isStroked: true, isSmoothJoin: false);
                ctx.LineTo(new Point(5, 30), isStroked: true, isSmoothJoin: false);
                ctx.LineTo(new Point(0, 33), isStroked: true, isSmoothJoin: false);
            }

            triangle.Freeze();

            drawingContext.DrawGeometry(brush, myPen, triangle);
            drawingContext.DrawRectangle(brush, null, new Rect(5, 28, ActualWidth, 2));
        }
    }

    /// <summary>
    /// Unlike the fixed-position markers, this one follows the element's bottom edge and is
    /// indented to x 22.
    /// </summary>
    public class ChildTreeViewAdorner : TreeViewAdorner {
        public ChildTreeViewAdorner(UIElement adornedElement)
            : base(adornedElement) {
            brush = new SolidColorBrush(Color.FromRgb(185, 36, 110));
        }

        protected override void OnRender(DrawingContext drawingContext) {
            var myPen = new System.Windows.Media.Pen() { Thickness = 2, Brush = brush };
            myPen.Freeze();

            IsHitTestVisible = false;
            // The bar's top sits 2 pixels above the bottom edge but never above y 8. A height of
            // 30 gives y 28, and a height of 4 gives y 8.
            var y = Math.Max((ActualHeight - 2), 8);

            var triangle = new StreamGeometry();
            using (var ctx = triangle.Open()) {
                ctx.BeginFigure(new Point(22, y - 3), isFilled: true, isClosed: true);
                ctx.LineTo(new Point(27, y), isStroked: true, isSmoothJoin: false);
                ctx.LineTo(new Point(27, y + 2), isStroked: true, isSmoothJoin: false);
                ctx.LineTo(new Point(22, y + 5), isStroked: true, isSmoothJoin: false);
            }

            triangle.Freeze();

            drawingContext.DrawGeometry(brush, myPen, triangle);
            // The width is the element width minus the 27-pixel indent, with a floor of 20. A
            // width of 200 gives 173, and a width of 30 gives 20.
            drawingContext.DrawRectangle(brush, null, new Rect(27, y, Math.Max((ActualWidth - 27), 20), 2));
        }
    }

    /// <summary>
    /// Maps a storyboard category to a relative icon path. The value's text is lowercased and must
    /// then match an enum member name exactly, so "Menu" resolves to the menu icon. A numeric
    /// string or an unknown name yields an empty string. The value must be non-null, because
    /// ToString is called on it.
    /// </summary>
    class StoryboardIconConverter : IValueConverter {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            if (Enum.IsDefined(typeof(StoryboardCategories), value.ToString().ToLower())) {
                var category = (StoryboardCategories)Enum.Parse(typeof(StoryboardCategories), value.ToString().ToLower());
                switch (category) {
                    case StoryboardCategories.container:
                        return "Images/LessonMap/icon-container32.png";
                    case StoryboardCategories.layout:
                        return "Images/LessonMap/icon-layout32.png";
                    case StoryboardCategories.menu:
                        return "Images/LessonMap/icon-menu32.png";
                    case StoryboardCategories.other:
                        return "Images/LessonMap/icon-other32.png";
                    case StoryboardCategories.question:
                        return "Images/LessonMap/icon-question32.png";
                    case StoryboardCategories.presentation:
                        return "Images/LessonMap/icon-presentation32.png";
                    case StoryboardCategories.interaction:
                        return "Images/LessonMap/icon-interaction32.png";
                    case StoryboardCategories.simulation:
                        return "Images/LessonMap/icon-simulation32.png";
                    default:
                        return "";
                }
            }
            return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            // Only one-way binding is supported, and converting back throws.
            throw new Exception("The method or operation is not implemented.");
        }
    }

    /// <summary>
    /// Shows an element only when the bound style equals the style named by the parameter. Only
    /// "Identifier" and "Title" are recognised. Combined styles, any other parameter and a null
    /// parameter all give Collapsed.
    /// </summary>
    class LabelStyleVisibilityConverter : IValueConverter {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            // This is an unboxing cast, so the bound value must be a LabelStyles.
            var labelStyle = (LabelStyles)value;
            var targetStyle = parameter as string;

            if (targetStyle != null) {
                switch (targetStyle) {
                    case "Identifier":
                        return labelStyle == LabelStyles.Identifier ? Visibility.Visible : Visibility.Collapsed;
                    case "Title":
                        return labelStyle == LabelStyles.Title ? Visibility.Visible : Visibility.Collapsed;
                }
            }

            return Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            throw new Exception("The method or operation is not implemented.");
        }
    }

    /// <summary>
    /// Returns true only for the container of the tree's item at index 0. Nested items, items
    /// outside any TreeView and a first container that has not been generated yet
    /// (ContainerFromIndex gives null) all return false.
    /// </summary>
    class TreeViewFirstLineConverter : IValueConverter {
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            var item = (TreeViewItem)value;
            var treeview = this.ParentOfType<TreeView>(item);
            if (treeview == null)
                return false;

            var firstRootNode = (TreeViewItem)treeview.ItemContainerGenerator.ContainerFromIndex(0);
            return item == firstRootNode;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            throw new Exception("The method or operation is not implemented.");
        }

        /// <summary>
        /// FirstOrDefault stops the lazy walk at the nearest matching ancestor. The element itself
        /// is never tested.
        /// </summary>
        public T ParentOfType<T>(DependencyObject element) where T : DependencyObject {
            if (element == null)
                return null;
            var parents = GetParents(element);
            return parents.OfType<T>().FirstOrDefault();
        }

        /// <summary>
        /// Because this is an iterator, it runs, and throws on null, only when enumerated.
        /// ParentOfType checks for null before calling it.
        /// </summary>
        public IEnumerable<DependencyObject> GetParents(DependencyObject element) {
            if (element == null) throw new ArgumentNullException("element");
            while ((element = GetParent(element)) != null)
                yield return element;
        }

        /// <summary>
        /// The visual parent is tried first. If there is none, a FrameworkElement falls back to its
        /// logical parent, so the walk can continue past gaps in the visual tree. Any other element
        /// without a visual parent ends the walk.
        /// </summary>
        private DependencyObject GetParent(DependencyObject element) {
            var parent = VisualTreeHelper.GetParent(element);
            if (parent == null) {
                var frameworkElement = element as FrameworkElement;
                if (frameworkElement != null)
                    parent = frameworkElement.Parent;
            }
            return parent;
        }
    }
}
