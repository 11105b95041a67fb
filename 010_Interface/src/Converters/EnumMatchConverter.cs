/*
 * Reports whether a bound value, such as an enum, matches a name given as the converter parameter,
 * and returns a boxed bool. As a markup extension it returns the object XAML created, and a static
 * Instance is also available for use from code.
 */
using System;
using System.Windows.Data;
using System.Windows.Markup;

namespace Interface.Converters
{
    public class EnumMatchConverter : MarkupExtension, IValueConverter
    {
        public static readonly IValueConverter Instance = new EnumMatchConverter();

        public EnumMatchConverter()
        {
        }

        //------------------------------------------------------
        //
        //  MarkupExtension Methods
        //
        //------------------------------------------------------

        #region MarkupExtension Methods

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            // No shared instance is cached here: each markup use supplies its own object as the
            // converter.
            return this;
        }

        #endregion


        //------------------------------------------------------
        //
        //  IValueConverter Methods
        //
        //------------------------------------------------------

        #region IValueConverter Methods

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            var match = false;
            // If either the value or the parameter is null, the result is false and nothing
            // throws.
            if ((value != null) && (parameter != null))
            {
                string enumValue = value.ToString();
                string targetValue = parameter.ToString();

                // Compares the ToString forms ignoring case in the current culture, so an enum
                // value Male matches the parameter "male".
                match = (String.Compare(enumValue, targetValue, true) == 0);
            }

            return match;
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        #endregion
    }
}
