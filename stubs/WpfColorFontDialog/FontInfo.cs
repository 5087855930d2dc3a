// Stands in for WpfColorFontDialog.FontInfo (the WpfColorFontDialog package, not served here): one font choice
// (family, size in points, style, stretch, weight, colour), as the report settings keep and save it.
using System.Windows;
using System.Windows.Media;

namespace WpfColorFontDialog
{
    public class FontInfo
    {
        // A new choice is Arial 12pt, regular, black. The WPF values are made on first read and kept in
        // reference-typed fields, so a settings object holding a FontInfo can be created and used where no
        // WPF runtime is loaded (the report settings' other values, tests).
        private FontFamily _family;
        private object _style;
        private object _stretch;
        private object _weight;
        private SolidColorBrush _brushColor;

        public FontInfo()
        {
            Size = 12;
        }

        public FontInfo(FontFamily fam, double sz, FontStyle style, FontStretch strc, FontWeight weight, SolidColorBrush c)
        {
            Family = fam;
            Size = sz;
            Style = style;
            Stretch = strc;
            Weight = weight;
            BrushColor = c;
        }

        public FontFamily Family
        {
            get { return _family ?? (_family = new FontFamily("Arial")); }
            set { _family = value; }
        }

        /// <summary>Size in points.</summary>
        public double Size { get; set; }

        public FontStyle Style
        {
            get { return _style is FontStyle style ? style : FontStyles.Normal; }
            set { _style = value; }
        }

        public FontStretch Stretch
        {
            get { return _stretch is FontStretch stretch ? stretch : FontStretches.Normal; }
            set { _stretch = value; }
        }

        public FontWeight Weight
        {
            get { return _weight is FontWeight weight ? weight : FontWeights.Normal; }
            set { _weight = value; }
        }

        public SolidColorBrush BrushColor
        {
            get { return _brushColor ?? Brushes.Black; }
            set { _brushColor = value; }
        }

        /// <summary>Size in WPF device-independent pixels (1/96 inch): points * 96 / 72.</summary>
        public double PixelSize
        {
            get { return Size * 96.0 / 72.0; }
        }
    }
}
