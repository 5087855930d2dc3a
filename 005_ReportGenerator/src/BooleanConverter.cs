using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Data;

namespace ReportGenerator
{
    /// <summary>
    /// Maps true and false to two values of T, and back. Subclasses pick the pair, e.g.
    /// InverseBooleanToVisibilityConverter passes (Collapsed, Visible). Also compiled into 002
    /// (ImpressionScribe) as a linked file.
    /// </summary>
    public class BooleanConverter<T> : IValueConverter
    {
        private readonly T _trueValue;
        private readonly T _falseValue;

        public BooleanConverter(T trueValue, T falseValue)
        {
            _trueValue = trueValue;
            _falseValue = falseValue;
        }

        public virtual object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return value is bool b && b ? _trueValue : _falseValue;
        }

        public virtual object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return value is T t && EqualityComparer<T>.Default.Equals(t, _trueValue);
        }
    }
}
