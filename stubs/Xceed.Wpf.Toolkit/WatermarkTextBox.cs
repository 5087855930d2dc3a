// Stands in for Xceed.Wpf.Toolkit.WatermarkTextBox (Extended.Wpf.Toolkit, not served here); written for 002 (scribe):
// a text box that shows its Watermark while it is empty and not focused.
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Xceed.Wpf.Toolkit
{
    public class WatermarkTextBox : TextBox
    {
        public static readonly DependencyProperty WatermarkProperty =
            DependencyProperty.Register(nameof(Watermark), typeof(object), typeof(WatermarkTextBox), new PropertyMetadata(null, (d, e) => ((WatermarkTextBox)d).UpdateWatermark()));

        private Brush _ownBackground;

        public object Watermark
        {
            get => GetValue(WatermarkProperty);
            set => SetValue(WatermarkProperty, value);
        }

        public WatermarkTextBox()
        {
            TextChanged += (s, e) => UpdateWatermark();
            GotKeyboardFocus += (s, e) => UpdateWatermark();
            LostKeyboardFocus += (s, e) => UpdateWatermark();
            Loaded += (s, e) => UpdateWatermark();
        }

        /// <summary>
        /// Paints the watermark as a VisualBrush Background. Xceed's WatermarkTextBox shows it
        /// through its template and also has WatermarkTemplate and KeepWatermarkOnGotFocus, which
        /// this stub lacks.
        /// </summary>
        private void UpdateWatermark()
        {
            bool show = string.IsNullOrEmpty(Text) && !IsKeyboardFocused && Watermark != null;
            if (show)
            {
                _ownBackground = _ownBackground ?? Background;
                var label = new TextBlock { Text = Watermark.ToString(), Foreground = Brushes.Gray, Margin = new Thickness(3, 1, 0, 0), FontStyle = FontStyles.Italic };
                Background = new VisualBrush(label) { Stretch = Stretch.None, AlignmentX = AlignmentX.Left, AlignmentY = AlignmentY.Top };
            }
            else if (_ownBackground != null)
            {
                Background = _ownBackground;
                _ownBackground = null;
            }
        }
    }
}
