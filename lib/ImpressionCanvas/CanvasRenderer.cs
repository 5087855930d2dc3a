/*
 * Renders a storyboard canvas to a PNG by building a CanvasEditor off screen, laying its surface
 * out at the project's canvas size and painting it, scaled, into a bitmap.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using Impression.DB;
using Impression.Persistence;

namespace ImpressionCanvas
{
    /// <summary>Draws a storyboard's canvas off screen into a PNG file.</summary>
    public static class CanvasRenderer
    {
        /// <summary>
        /// Renders the canvas at scale percent (100 = the project's canvas size) to path and
        /// returns the path.
        /// </summary>
        public static string Render(Storyboard storyboard, Lesson lesson, ContentDatabase database, PersistedPropertiesCollection projectProps, string path, int scale)
        {
            // Storyboard is set last, so the final redraw sees the project, database and lesson.
            var editor = new CanvasEditor { ProjectProps = projectProps, Database = database, Lesson = lesson, Storyboard = storyboard };
            var surface = editor.Surface;
            // A scale of zero or less counts as 100; 50 gives a factor of 0.5.
            double width = surface.Width, height = surface.Height, factor = (scale > 0 ? scale : 100) / 100.0;
            // The surface is in no window, so it must be measured and arranged by hand before it
            // can be drawn.
            surface.Measure(new System.Windows.Size(width, height));
            surface.Arrange(new Rect(0, 0, width, height));

            var visual = new DrawingVisual();
            using (var dc = visual.RenderOpen())
                dc.DrawRectangle(new VisualBrush(surface), null, new Rect(0, 0, width * factor, height * factor));
            // At 96 DPI one pixel is one canvas unit: 1024 by 768 at 50 percent gives 512 by 384,
            // and at least 1 by 1.
            var bitmap = new RenderTargetBitmap(Math.Max(1, (int)Math.Round(width * factor)), Math.Max(1, (int)Math.Round(height * factor)), 96, 96, PixelFormats.Pbgra32);
            bitmap.Render(visual);

            // Creates the target folder if needed; File.Create replaces an existing file.
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(path)));
            var encoder = new PngBitmapEncoder();
            encoder.Frames.Add(BitmapFrame.Create(bitmap));
            using (var file = File.Create(path))
                encoder.Save(file);
            return path;
        }
    }
}
