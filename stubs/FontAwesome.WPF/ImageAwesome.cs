// Stand-in for FontAwesome.WPF (FontAwesomeIcon, ImageAwesome): the icon font is not to be had, so an icon
// is drawn as a plain symbol (or the first letter of its name) in the given brush (black on an ImageAwesome).
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Markup;
using System.Windows.Media;

[assembly: XmlnsDefinition("http://schemas.fontawesome.io/icons/", "FontAwesome.WPF")]
[assembly: XmlnsPrefix("http://schemas.fontawesome.io/icons/", "fa")]

namespace FontAwesome.WPF
{
    public enum FontAwesomeIcon
    {
        None,
        Eye,
        EyeSlash,
        FileTextOutline,
        Refresh,
        Search,
        TrashOutline
    }

    public class ImageAwesome : Image
    {
        public static readonly DependencyProperty IconProperty =
            DependencyProperty.Register(nameof(Icon), typeof(FontAwesomeIcon), typeof(ImageAwesome), new PropertyMetadata(FontAwesomeIcon.None, OnAppearanceChanged));

        public FontAwesomeIcon Icon
        {
            get => (FontAwesomeIcon)GetValue(IconProperty);
            set => SetValue(IconProperty, value);
        }

        private static void OnAppearanceChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            var image = (ImageAwesome)d;
            image.Source = CreateImageSource(image.Icon, Brushes.Black, 100.0);
        }

        private static string Symbol(FontAwesomeIcon icon)
        {
            switch (icon)
            {
                case FontAwesomeIcon.None: return string.Empty;
                case FontAwesomeIcon.Eye: return "\u25C9";
                case FontAwesomeIcon.EyeSlash: return "\u2298";
                case FontAwesomeIcon.Refresh: return "\u21BB";
                case FontAwesomeIcon.Search: return "\u2315";
                case FontAwesomeIcon.TrashOutline: return "\u2717";
                default: return icon.ToString().Substring(0, 1);
            }
        }

        public static ImageSource CreateImageSource(FontAwesomeIcon icon, Brush foregroundBrush, double emSize = 100)
        {
            var text = new FormattedText(Symbol(icon), CultureInfo.InvariantCulture, FlowDirection.LeftToRight,
                new Typeface("Segoe UI Symbol"), emSize, foregroundBrush ?? Brushes.Black, 1.0);
            var drawing = new GeometryDrawing(foregroundBrush ?? Brushes.Black, null, text.BuildGeometry(new Point(0, 0)));
            var image = new DrawingImage(drawing);
            image.Freeze();
            return image;
        }
    }
}
