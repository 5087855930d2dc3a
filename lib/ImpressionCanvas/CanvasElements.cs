/*
 * Provides the WPF views that draw storyboard child elements on CanvasEditor's surface. Create
 * picks a subclass by the element's DisplayType. The base constructor and Refresh place and size
 * the view from the element's Dimensions and replace its content with the subclass's Draw result,
 * so every redraw builds new visuals from the element's current properties. Text, graphic, video
 * and shape views read their own properties, and fall back to the editor's canvas settings and
 * CanvasDefaults where the element sets none. Shared helpers turn System.Drawing colours into
 * brushes, find asset files and draw a grey placeholder box.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Windows.Shapes;
using Impression.DB;
using Impression.Persistence;
using DrawingColor = System.Drawing.Color;
using DrawingRectangle = System.Drawing.Rectangle;

namespace ImpressionCanvas
{
    /// <summary>
    /// The drawing of one canvas element (a child element of the storyboard with a DisplayType)
    /// at its Dimensions. Refresh draws it again from the element's properties.
    /// </summary>
    public abstract class CanvasElement : ContentControl, ICanvasElement
    {
        /// <summary>
        /// Refresh runs here, before any subclass constructor body, so a subclass's Draw can rely
        /// only on Canvas and Element.
        /// </summary>
        protected CanvasElement(CanvasEditor canvas, ChildElement element)
        {
            Canvas = canvas;
            Element = element;
            Refresh();
        }

        public CanvasEditor Canvas { get; }
        /// <summary>
        /// Settable so the editor can swap in a new instance with the same ID and redraw.
        /// </summary>
        public ChildElement Element { get; set; }

        /// <summary>The property an assistant fills for this element, and what kind of content it is.</summary>
        public abstract string ContentPropertyName { get; }
        public abstract string ContentType { get; }

        /// <summary>
        /// Read from the element on every use, so a view never holds an old rectangle; with none
        /// stored the element is 100 by 50 at the origin.
        /// </summary>
        public DrawingRectangle Dimensions => Element.GetRectangle("Dimensions", new DrawingRectangle(0, 0, 100, 50));

        public void Refresh()
        {
            var d = Dimensions;
            System.Windows.Controls.Canvas.SetLeft(this, d.X);
            System.Windows.Controls.Canvas.SetTop(this, d.Y);
            // Zero or negative sizes are drawn 1 unit wide or high; the position is used as
            // stored.
            Width = Math.Max(1, d.Width);
            Height = Math.Max(1, d.Height);
            Content = Draw();
        }

        protected abstract UIElement Draw();

        /// <summary>The view of an element by its DisplayType; null for elements that are not drawn.</summary>
        public static CanvasElement Create(CanvasEditor canvas, ChildElement element)
        {
            // Both text and html use CanvasText; a missing DisplayType reads as empty and, like
            // any other type, gives no view.
            switch (element.GetString("DisplayType", "").ToLowerInvariant())
            {
                case "text": return new CanvasText(canvas, element);
                case "html": return new CanvasText(canvas, element);
                case "graphic": return new CanvasGraphic(canvas, element);
                case "video": return new CanvasVideo(canvas, element);
                case "shape": return new CanvasShape(canvas, element);
                default: return null;
            }
        }

        /// <summary>
        /// Alpha is kept, so a transparent colour gives a transparent brush.
        /// </summary>
        internal static Brush ToBrush(DrawingColor color) => new SolidColorBrush(Color.FromArgb(color.A, color.R, color.G, color.B));

        /// <summary>The asset's file: as given when it exists, else beside the project database.</summary>
        internal static string ResolveFile(ContentDatabase database, string filename)
        {
            if (string.IsNullOrEmpty(filename)) return null;
            // An existing path is used as given; a relative one is checked against the current
            // directory.
            if (File.Exists(filename)) return filename;
            var folder = (database as MDBContentDatabase)?.DirectoryName;
            // Otherwise only an MDBContentDatabase's folder is tried; a file found nowhere gives
            // null, and the view draws a placeholder.
            return folder != null && File.Exists(System.IO.Path.Combine(folder, filename)) ? System.IO.Path.Combine(folder, filename) : null;
        }

        internal static UIElement Placeholder(string text) => new Border
        {
            BorderBrush = Brushes.Gray,
            BorderThickness = new Thickness(1),
            Background = Brushes.WhiteSmoke,
            Child = new TextBlock { Text = text, TextWrapping = TextWrapping.Wrap, Margin = new Thickness(4), Foreground = Brushes.DimGray }
        };
    }

    /// <summary>Text on the canvas: plain text in the element's custom font or the canvas default font, or HTML.</summary>
    public class CanvasText : CanvasElement
    {
        public CanvasText(CanvasEditor canvas, ChildElement element) : base(canvas, element) { }

        public override string ContentPropertyName => "Text";
        public override string ContentType => "text";

        /// <summary>
        /// HTML when the IsHtml flag is set or the DisplayType is html.
        /// </summary>
        private bool IsHtml => Element.GetBoolean("IsHtml", false) || Element.GetString("DisplayType", "").Equals("html", StringComparison.OrdinalIgnoreCase);

        /// <summary>The text as shown: HTML tags dropped and entities read.</summary>
        public string PlainText
        {
            get
            {
                string text = Element.GetString("Text", "");
                if (!IsHtml) return text;
                // Closing block tags and br become line breaks before all other tags are removed:
                // "<p>A</p><p>B</p>" becomes "A\nB" after the trim.
                text = Regex.Replace(text, @"<\s*(br|/p|/div|/li|/h[1-6])\b[^>]*>", "\n", RegexOptions.IgnoreCase);
                // Entities are decoded after tags are removed, so "&lt;b&gt;" ends up as the text
                // "<b>" and is not stripped.
                return System.Net.WebUtility.HtmlDecode(Regex.Replace(text, "<[^>]*>", "")).Trim();
            }
        }

        /// <summary>The custom font when the element uses one (plain text only), else the canvas default.</summary>
        public FontData Font => !IsHtml && Element.GetBoolean("UseCustomFont", false)
            ? Element.GetFont("CustomFont", null) ?? Canvas?.DefaultFontStyle ?? CanvasDefaults.FontStyle
            : Canvas?.DefaultFontStyle ?? CanvasDefaults.FontStyle;

        /// <summary>
        /// The height the text needs when wrapped at the given width, plus an allowance, rounded
        /// up to whole canvas units.
        /// </summary>
        public int MeasureRequiredTextHeight(double width, double allowance)
        {
            var font = Font;
            // Empty text is measured as a space so it still needs one line; the width is at least
            // 1, and a size of zero or less is taken as 12, as in Draw.
            var text = new FormattedText(PlainText.Length == 0 ? " " : PlainText, System.Globalization.CultureInfo.CurrentUICulture, FlowDirection.LeftToRight,
                Typeface(font), font.EmSize > 0 ? font.EmSize : 12, Brushes.Black, 1.0)
            { MaxTextWidth = Math.Max(1, width) };
            // A text 18.4 high with an allowance of 4 needs 23.
            return (int)Math.Ceiling(text.Height + allowance);
        }

        protected override UIElement Draw()
        {
            var font = Font;
            var typeface = Typeface(font);
            return new TextBlock
            {
                Text = PlainText,
                TextWrapping = TextWrapping.Wrap,
                FontFamily = typeface.FontFamily,
                FontSize = font.EmSize > 0 ? font.EmSize : 12,
                FontWeight = typeface.Weight,
                FontStyle = typeface.Style,
                TextDecorations = font.Underline ? TextDecorations.Underline : null,
                Foreground = font.FontColor != null ? ToBrush(font.FontColor.Color) : Brushes.Black
            };
        }

        private static Typeface Typeface(FontData font)
        {
            // A font without a family name is drawn in Arial.
            return new Typeface(new FontFamily(string.IsNullOrEmpty(font.FamilyName) ? "Arial" : font.FamilyName),
                font.Italic ? FontStyles.Italic : FontStyles.Normal,
                font.Bold ? FontWeights.Bold : FontWeights.Normal,
                FontStretches.Normal);
        }
    }

    /// <summary>A graphic: the asset's image when its file can be found, else its file name.</summary>
    public class CanvasGraphic : CanvasElement
    {
        public CanvasGraphic(CanvasEditor canvas, ChildElement element) : base(canvas, element) { }

        public override string ContentPropertyName => "Graphic";
        public override string ContentType => "graphic";

        protected override UIElement Draw()
        {
            var asset = Element.GetAsset("Graphic", null);
            string file = ResolveFile(Canvas?.Database, asset?.Filename);
            if (file == null)
                return Placeholder(string.IsNullOrEmpty(asset?.Filename) ? "[graphic]" : asset.Filename);
            var image = new BitmapImage();
            image.BeginInit();
            // OnLoad reads the whole image during EndInit, so the file is not kept open
            // afterwards.
            image.CacheOption = BitmapCacheOption.OnLoad;
            // GetFullPath makes a relative file absolute, which the file Uri needs.
            image.UriSource = new Uri(System.IO.Path.GetFullPath(file));
            image.EndInit();
            bool fit = Element.GetBoolean("AutosizeGraphic", false);
            return new Image
            {
                Source = image,
                Stretch = !fit ? Stretch.None : Element.GetBoolean("KeepAspectRation", false) ? Stretch.Uniform : Stretch.Fill
            };
        }
    }

    /// <summary>A video, shown by its file name.</summary>
    public class CanvasVideo : CanvasElement
    {
        public CanvasVideo(CanvasEditor canvas, ChildElement element) : base(canvas, element) { }

        public override string ContentPropertyName => "Video";
        public override string ContentType => "video";

        /// <summary>
        /// Only the file name is shown; with no asset the text reads "Video: ".
        /// </summary>
        protected override UIElement Draw() => Placeholder("Video: " + (Element.GetAsset("Video", null)?.Filename ?? ""));
    }

    /// <summary>A rectangle, ellipse, polygon (drawn as its bounds) or line, in its own or the project's stroke and fill.</summary>
    public class CanvasShape : CanvasElement
    {
        public CanvasShape(CanvasEditor canvas, ChildElement element) : base(canvas, element) { }

        /// <summary>
        /// Shapes have no content property; selecting one passes this empty name and null type in
        /// PropertyFocusChanged.
        /// </summary>
        public override string ContentPropertyName => "";
        public override string ContentType => null;

        protected override UIElement Draw()
        {
            // Without canvas settings a new "canvas" collection is read instead, so the shape
            // still draws.
            var props = Canvas?.CanvasProperties ?? new PersistedPropertiesCollection("canvas");
            // A missing ShapeType counts as a rectangle; any type other than line, ellipse or
            // circle draws a rectangle.
            string type = Element.GetString("ShapeType", "rectangle").ToLowerInvariant();
            bool line = type == "line";
            // Lines read LineColor and LineWidth from the project, other shapes ShapeStrokeColor
            // and ShapeStrokeWidth; a custom setting without a value falls back to the shape
            // defaults.
            var stroke = Element.GetBoolean("UseCustomColor", false)
                ? Element.GetColor("CustomColor", null)?.Color ?? CanvasDefaults.ShapeStrokeColor
                : props.GetColor(line ? "LineColor" : "ShapeStrokeColor", null)?.Color ?? (line ? CanvasDefaults.LineColor : CanvasDefaults.ShapeStrokeColor);
            int width = Element.GetBoolean("UseCustomWidth", false)
                ? Element.GetInt("CustomWidth", CanvasDefaults.ShapeStroke)
                : props.GetInt(line ? "LineWidth" : "ShapeStrokeWidth", line ? CanvasDefaults.LineStroke : CanvasDefaults.ShapeStroke);
            var fill = Element.GetBoolean("UseCustomFill", false)
                ? Element.GetColor("CustomFillColor", null)?.Color ?? CanvasDefaults.ShapeFillColor
                : props.GetColor("ShapeFillColor", null)?.Color ?? CanvasDefaults.ShapeFillColor;
            var d = Dimensions;
            // A line runs from the top-left to the bottom-right corner of its box, in the view's
            // own coordinates.
            Shape shape = line ? new Line { X1 = 0, Y1 = 0, X2 = d.Width, Y2 = d.Height }
                : type == "ellipse" || type == "circle" ? new Ellipse() : new Rectangle();
            shape.Stroke = ToBrush(stroke);
            shape.StrokeThickness = width;
            // Lines have no fill.
            if (!line) shape.Fill = ToBrush(fill);
            return shape;
        }
    }
}
