using System;
using System.Globalization;
using System.Windows.Data;

namespace ImpressionScribe.Converters
{
    /// <summary>
    /// The enum converter.
    /// </summary>
    public class EnumConverter : IValueConverter
    {
        /// <summary>
        /// The convert.
        /// </summary>
        /// <param name="value">
        /// The value.
        /// </param>
        /// <param name="targetType">
        /// The target type.
        /// </param>
        /// <param name="parameter">
        /// The parameter.
        /// </param>
        /// <param name="culture">
        /// The culture.
        /// </param>
        /// <returns>
        /// The System.Object.
        /// </returns>
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            Enum myEnum = null;

            // Without a Type parameter this returns null. Enum.Parse takes a member name or a
            // numeric string, is case-sensitive, and throws on a null or unknown value.
            if (parameter as Type != null)
            {
                myEnum = (Enum)Enum.Parse((Type)parameter, value.ToString());
            }

            return myEnum;
        }

        /// <summary>
        /// The convert back.
        /// </summary>
        /// <param name="value">
        /// The value.
        /// </param>
        /// <param name="targetType">
        /// The target type.
        /// </param>
        /// <param name="parameter">
        /// The parameter.
        /// </param>
        /// <param name="culture">
        /// The culture.
        /// </param>
        /// <returns>
        /// The System.Object.
        /// </returns>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            int myInt = 0;

            if (parameter as Type != null)
            {
                // The unboxing cast works only for int-based enums. Other underlying types throw
                // InvalidCastException.
                myInt = (int)Enum.Parse((Type)parameter, value.ToString());
            }

            return myInt;
        }
    }
}
