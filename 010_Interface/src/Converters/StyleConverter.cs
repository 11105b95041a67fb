/*
 * Picks a Style for a multi-binding by using the string in values[1] as a resource key looked up
 * from the element in values[0]. A missing key falls back to the resource keyed
 * MyDefaultStyleName, and a non-string key returns null.
 */
using System;
using System.Globalization;
using Interface.ViewModel;
using System.Windows;
using System.Windows.Data;
using System.Windows.Markup;

namespace Interface.Converters {
    internal class StyleConverter : MarkupExtension, IMultiValueConverter {
        private static StyleConverter _converter;

        public object Convert(Object[] values, Type targetType, object parameter, CultureInfo culture) {
            FrameworkElement obj = values[0] as FrameworkElement;
            string inputString = values[1] as string;

            if (inputString == null) {
                return null;
            }

            var returnVal = (Style)obj.TryFindResource(inputString);
            
            // Reached when the key is not found; e.g. values[1] = "Missing" yields the default
            // style, or null if that is absent too.
            if (returnVal == null) {
                returnVal = (Style)obj.TryFindResource("MyDefaultStyleName");
            }
            return returnVal;
        }



        public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture) {
            throw new NotImplementedException();
        }


        public override object ProvideValue(IServiceProvider serviceProvider) {
            if (_converter == null) {
                _converter = new StyleConverter();
            }
            return _converter;
        }
    }
}
