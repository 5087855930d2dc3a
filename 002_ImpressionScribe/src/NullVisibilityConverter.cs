using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace ImpressionScribe
{
    /// <summary>
    /// Shows what is bound to something and hides it (Collapsed) while the source is null; used for
    /// the Connect buttons that appear only while a lesson is open.
    /// </summary>
    public sealed class NullVisibilityConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return value == null ? Visibility.Collapsed : Visibility.Visible;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Visibility says nothing about which object to put back.
            return Binding.DoNothing;
        }
    }
}
