/*
 * Turns a name passed as the converter parameter into a WPF image of the matching Windows stock
 * icon. The bound value itself is ignored, and converting back is not supported.
 */
using System;
using System.Drawing;
using System.Windows;
using System.Windows.Data;
using System.Windows.Interop;
using System.Windows.Media.Imaging;

namespace ImpressionScribe.Dialogs.Converters
{
    [ValueConversion(typeof(string), typeof(BitmapSource))]
    public class SystemIconConverter : IValueConverter
    {
        public object Convert(object value, Type type, object parameter, System.Globalization.CultureInfo culture)
        {
            // Reflection looks up the public static SystemIcons property named by the parameter,
            // casts it to Icon and wraps its handle. A null parameter, or a name with no matching
            // property, throws instead of returning an image.
            return Imaging.CreateBitmapSourceFromHIcon(((Icon)typeof(SystemIcons).GetProperty(parameter.ToString(), System.Reflection.BindingFlags.Static | System.Reflection.BindingFlags.Public).GetValue(null, null)).Handle, Int32Rect.Empty, BitmapSizeOptions.FromEmptyOptions());
        }
        public object ConvertBack(object value, Type type, object parameter, System.Globalization.CultureInfo culture) { throw new NotSupportedException(); }
    }
}
