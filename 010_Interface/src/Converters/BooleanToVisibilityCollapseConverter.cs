/*
 * Maps a bound bool to Visible or Collapsed, and the converter parameter can invert that mapping.
 * As a XAML markup extension it hands out one shared instance.
 */
using System;
using System.Windows;
using System.Windows.Data;
using System.Windows.Markup;

namespace Interface.Converters
{
    public class BooleanToVisibilityCollapseConverter : MarkupExtension, IValueConverter
    {
        private static BooleanToVisibilityCollapseConverter _converter;

        public BooleanToVisibilityCollapseConverter()
        {
        }

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            // The instance is created on the first markup use and kept in the static field, so
            // every later use returns that same object.
            if (_converter == null)
            {
                _converter = new BooleanToVisibilityCollapseConverter();
            }
            return _converter;
        }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // With no parameter, true gives Visible and false gives Collapsed. The cast throws if
            // value is null or is not a boxed bool.
            if (parameter == null)
            {
                return ((bool)value == true) ? Visibility.Visible : Visibility.Collapsed;
            }
            else
            {
                // bool.Parse ignores case and surrounding spaces, and it throws if the parameter
                // text is not a bool. "True" inverts the mapping, so a true value gives Collapsed.
                var param = bool.Parse(parameter.ToString());
                if (param == true)
                {
                    return ((bool)value == true) ? Visibility.Collapsed : Visibility.Visible;
                }
                else
                {
                    return ((bool)value == true) ? Visibility.Visible : Visibility.Collapsed;
                }
            }
        }

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }
    }
}
