/*
 * Turns a configured browser width into a MaxWidth value, where null, zero or "auto" become
 * positive infinity, meaning no cap.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace ImpressionScribe.Converters
{
    /// <summary>
    /// Converts a configured browser pixel width into a WPF max width.
    /// 0 / blank / auto means no scribe-side browser width cap.
    /// </summary>
    public class BrowserWidthToMaxWidthConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (value == null)
                return double.PositiveInfinity;

            if (value is double d)
                return d == 0 ? double.PositiveInfinity : d;

            // The conditional mixes double and int, so the result is a double: 800 becomes 800.0.
            if (value is int i)
                return i == 0 ? double.PositiveInfinity : i;

            if (value is string s && !string.IsNullOrWhiteSpace(s))
            {
                s = s.Trim();

                if (string.Equals(s, "auto", StringComparison.OrdinalIgnoreCase))
                    return double.PositiveInfinity;

                // Parses with the invariant culture, so "1024.5" works in any locale, while
                // "1024,5" fails to parse.
                if (double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out double parsed))
                    return parsed == 0 ? double.PositiveInfinity : parsed;
            }

            // Blank or unparseable strings and other types, such as long, give UnsetValue, so the
            // binding falls back to its fallback or default value.
            return DependencyProperty.UnsetValue;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // Changes to the target are never written back to the source.
            return Binding.DoNothing;
        }
    }
}
