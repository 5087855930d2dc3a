/*
 * A XAML markup extension that takes an enum type, or a Nullable of one, and returns an array of
 * EnumerationMember objects, one per enum value. Each object pairs the value with the text of its
 * Description attribute, or with the value's name when the field has no such attribute.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Windows.Markup;

namespace ImpressionScribe.Dialogs
{
    public class EnumerationExtension : MarkupExtension
    {
        public EnumerationExtension(Type enumType)
        {
            if (enumType == null)
                throw new ArgumentNullException("enumType");

            EnumType = enumType;
        }

        public Type EnumType
        {
            get { return enumType; }
            private set
            {
                // The check runs only when the type changes. A Nullable type is unwrapped for the
                // enum check, but the type as given is what gets stored.
                if(  enumType  != value)
                {
                    Type enumType = Nullable.GetUnderlyingType(value) ?? value;

                    if (!enumType.IsEnum)
                        throw new ArgumentException("Type must be an Enum.");

                    this.enumType = value;
                }
            }
        }

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            // For a Nullable type this uses the underlying type; Enum.GetValues accepts only enum
            // types.
            var enumValues = Enum.GetValues(Nullable.GetUnderlyingType(EnumType) ?? EnumType);

            return ( from object enumValue in enumValues
              select new EnumerationMember{
                  Value = enumValue,
                  Description = GetDescription(enumValue)
              }).ToArray();
        }
 
 
        #region Data Members

        public class EnumerationMember
        {
            public string Description { get; set; }
            public object Value { get; set; }
        }
 
        #endregion
 
        /// <summary>
        /// The enum field is looked up by the value's name. For example, a field without a
        /// DescriptionAttribute yields null from FirstOrDefault, so the value's ToString text is
        /// returned.
        /// </summary>
        private string GetDescription(object enumValue)
        {
            return ((Nullable.GetUnderlyingType(EnumType) ?? EnumType)
                .GetField(enumValue.ToString())
                .GetCustomAttributes(typeof(DescriptionAttribute), false)
                    .FirstOrDefault() as DescriptionAttribute)?.Description ?? enumValue.ToString();
        }
 

        private Type enumType;

    }
}
