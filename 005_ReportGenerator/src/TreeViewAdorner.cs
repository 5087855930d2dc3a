/*
 * Draws insertion markers on the adorner layer over a tree item. The base class paints a small
 * right-pointing wedge, with a 2-unit bar running right from its tip along the item's top edge.
 * Each subclass overrides OnRender to draw the same figure at other fixed offsets, or, in the
 * after-container variant, a ring with a curved arrow pointing down. Every class builds a frozen
 * pen and geometry on each render, sets IsHitTestVisible to false and paints in RGB 185, 36, 110.
 * Coordinates are fixed and never read ActualHeight; only the bar lengths follow ActualWidth.
 */
using System.Windows;
using System.Windows.Documents;
using System.Windows.Media;
using System.Windows.Shapes;
using RichTextBoxToolBar;

namespace ReportGenerator
{
    public class TreeViewAdorner : Adorner
    {
        /// <summary>
        /// Fill and stroke colour for every marker that reads this field; the subclasses that
        /// declare their own brush field use the same RGB values.
        /// </summary>
        protected Brush _brush = new SolidColorBrush(Color.FromRgb(185, 36, 110));

        public TreeViewAdorner(UIElement adornedElement)
            : base(adornedElement)
        {

        }

        protected override void OnRender(DrawingContext drawingContext)
        {
            // Freezing the pen, and the geometry below, makes them immutable so WPF need not track
            // changes to them; each OnRender call builds new ones.
            var renderPen = new Pen() { Thickness = 2, Brush = _brush };
            renderPen.Freeze();

            // Set on every render so the marker never takes mouse hits that belong to the adorned
            // element beneath it.
            this.IsHitTestVisible = false;

            //define the triangle to be used for the inser indicator
            StreamGeometry geometry = new StreamGeometry();
            using (StreamGeometryContext context = geometry.Open())
            {
                // Closed, filled wedge from (7, -3) to (12, 0), (12, 2) and back to (7, 5): its
                // tip is the 2-unit edge at x 12 where the bar starts, and it reaches 3 units
                // above the element's top.
                context.BeginFigure(new Point(7, -3), true, true);
                context.LineTo(new Point(12, 0), true, false);
                context.LineTo(new Point(12, 2), true, false);
                context.LineTo(new Point(7, 5), true, false);
            }
            geometry.Freeze();

            drawingContext.DrawGeometry(_brush, renderPen, geometry);
            // Bar 2 units high starting at x 12, with the element's full ActualWidth as its
            // length, so its right end lies at ActualWidth + 12.
            drawingContext.DrawRectangle(_brush, null, new Rect(12, 0, this.ActualWidth, 2));
        }
    }
    public class BottomTreeViewAdorner : TreeViewAdorner
    {
        public BottomTreeViewAdorner(UIElement adornedElement)
            : base(adornedElement)
        {

        }

        protected override void OnRender(DrawingContext drawingContext)
        {
            var renderPen = new Pen() { Thickness = 2, Brush = _brush };
            renderPen.Freeze();

            this.IsHitTestVisible = false;

            //define the triangle to be used for the inser indicator
            StreamGeometry geometry = new StreamGeometry();
            using (StreamGeometryContext context = geometry.Open())
            {
                // Same wedge as the base class moved down by 53, so its tip meets a bar drawn at y
                // 53 to 55 instead of at the top edge.
                context.BeginFigure(new Point(7, 50), true, true);
                context.LineTo(new Point(12, 53), true, false);
                context.LineTo(new Point(12, 55), true, false);
                context.LineTo(new Point(7, 58), true, false);
            }
            geometry.Freeze();

            drawingContext.DrawGeometry(_brush, renderPen, geometry);
            drawingContext.DrawRectangle(_brush, null, new Rect(12, 53, this.ActualWidth, 2));
        }
    }
    public class AfterContainerTreeViewAdorner : TreeViewAdorner
    {
        public AfterContainerTreeViewAdorner(UIElement adornedElement)
            : base(adornedElement)
        {

        }

        protected override void OnRender(DrawingContext drawingContext)
        {
            var renderPen = new Pen() { Thickness = 2, Brush = _brush };
            renderPen.Freeze();

            this.IsHitTestVisible = false;

            StreamGeometry geometry = new StreamGeometry();
            using (StreamGeometryContext context = geometry.Open())
            {
                double x = 22;
                // Ring centred at (22, 54) with radius 5, drawn as two clockwise half-circle arcs
                // between (27, 54) and (17, 54).
                double y = 54;
                double radius = 5;
                context.BeginFigure(new Point(x + radius, y), true, true);
                context.ArcTo(new Point(x - radius, y), new Size(radius, radius), 0.0, false,SweepDirection.Clockwise, true, true);
                context.ArcTo(new Point(x + radius, y), new Size(radius, radius), 0.0, false,SweepDirection.Clockwise, true, true);

                // Worked numbers: the stroked, unfilled curve starts at (17, 57) on the ring's
                // lower left and bends counter-clockwise with radius 20 down to (7, 74).
                double upLeftX = x - radius;
                double upLeftY = y + radius - 2;
                double downRightX = x - 15;
                double downRightY = y + 20;
                context.BeginFigure(new Point(upLeftX, upLeftY), false, false);
                context.ArcTo(new Point(downRightX, downRightY), new Size(20, 20), 0.0, false, SweepDirection.Counterclockwise, true, false);


                // Arrowhead at the end of the curve: points (3.5, 74), (7, 84) and (10.5, 74) form
                // a filled triangle pointing down, with its tip 10 units below the curve's end.
                double centerX = downRightX;
                double centerY = downRightY + 10;
                double up2LeftX = downRightX - 3.5;
                double up2RightX = downRightX + 3.5;
                context.BeginFigure(new Point(up2LeftX, downRightY), true, true);
                context.LineTo(new Point(up2LeftX, downRightY), true, false);
                context.LineTo(new Point(centerX, centerY), true, false);
                context.LineTo(new Point(up2RightX, downRightY), true, false);
                context.LineTo(new Point(downRightX, downRightY), true, false);
                context.Close();
            }
            // The fill rule must be set before Freeze, since a frozen geometry can no longer be
            // changed.
            geometry.FillRule = FillRule.Nonzero;
            geometry.Freeze();
            System.Windows.Shapes.Path path = new Path();
            path.Stroke = Brushes.Black;
            path.StrokeThickness = 2;
            path.Fill = Brushes.Black;
            path.Data = geometry;

            drawingContext.DrawGeometry(_brush, renderPen, geometry);
        }
    }
    public class ChildTreeViewAdorner : TreeViewAdorner
    {
        protected Brush brush = new SolidColorBrush(Color.FromRgb(185, 36, 110));
        public ChildTreeViewAdorner(UIElement adornedElement)
            : base(adornedElement)
        {

        }

        protected override void OnRender(DrawingContext drawingContext)
        {
            var renderPen = new Pen() { Thickness = 2, Brush = brush };
            renderPen.Freeze();
            this.IsHitTestVisible = false;

            //define the triangle to be used for the inser indicator
            StreamGeometry geometry = new StreamGeometry();
            using (StreamGeometryContext context = geometry.Open())
            {
                // The wedge and bar of BottomTreeViewAdorner shifted right by 10, so the tip is at
                // x 22 and the bar at y 53 to 55 starts there.
                context.BeginFigure(new Point(17, 50), true, true);
                context.LineTo(new Point(22, 53), true, false);
                context.LineTo(new Point(22, 55), true, false);
                context.LineTo(new Point(17, 58), true, false);
            }
            geometry.Freeze();

            drawingContext.DrawGeometry(brush, renderPen, geometry);
            drawingContext.DrawRectangle(brush, null, new Rect(22, 53, this.ActualWidth, 2));
        }
    }
    public class MapRootTreeViewAdorner : TreeViewAdorner
    {
        protected Brush brush = new SolidColorBrush(Color.FromRgb(185, 36, 110));
        public MapRootTreeViewAdorner(UIElement adornedElement)
            : base(adornedElement)
        {

        }

        protected override void OnRender(DrawingContext drawingContext)
        {
            var renderPen = new Pen() { Thickness = 2, Brush = brush };
            renderPen.Freeze();
            this.IsHitTestVisible = false;

            //define the triangle to be used for the inser indicator
            StreamGeometry geometry = new StreamGeometry();
            using (StreamGeometryContext context = geometry.Open())
            {
                // The wedge starts at x 0 with its tip at x 5, and the bar lies at y 28 to 30,
                // between the positions of the top and bottom markers.
                context.BeginFigure(new Point(0, 25), true, true);
                context.LineTo(new Point(5, 28), true, false);
                context.LineTo(new Point(5, 30), true, false);
                context.LineTo(new Point(0, 33), true, false);
            }
            geometry.Freeze();

            drawingContext.DrawGeometry(brush, renderPen, geometry);
            drawingContext.DrawRectangle(brush, null, new Rect(5, 28, this.ActualWidth, 2));
        }
    }
}
