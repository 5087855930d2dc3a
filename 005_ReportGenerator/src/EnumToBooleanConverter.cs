using System;
using System.Globalization;
using System.Windows.Data;

namespace ReportGenerator
{
    /// <summary>
    /// Lets a radio button stand for one value of an enum property: checked when the property has
    /// the value named by ConverterParameter, and checking it sets that value.
    /// </summary>
    public class EnumToBooleanConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return value != null && parameter != null && string.Equals(value.ToString(), parameter.ToString(), StringComparison.Ordinal);
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return value is bool isChecked && isChecked && parameter != null
                ? Enum.Parse(targetType, parameter.ToString())
                : Binding.DoNothing;
        }
    }
}
