/*
 * Picks a gender icon resource for a multi-binding. values[0] is the element used for resource
 * lookup and values[1] is an int code. Codes 0, 1 and 2 select the empty, male and female vector
 * images, and the chosen resource is frozen before it is returned. Any failure is logged and gives
 * a null result instead of an exception. As a markup extension it hands out one shared instance.
 */
using System;
using System.Text;
using System.Windows;
using System.Windows.Data;
using System.Windows.Markup;

namespace Interface.Converters
{
    public class GenderToIconConverter : MarkupExtension, IMultiValueConverter
    {
        private static GenderToIconConverter converter;

        public GenderToIconConverter()
        {
        }

        /// <summary>
        /// Not part of IMultiValueConverter: that interface's ConvertBack is implemented explicitly
        /// further down.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        //------------------------------------------------------
        //
        //  MarkupExtension Methods
        //
        //------------------------------------------------------

        #region MarkupExtension Methods

        public override object ProvideValue(IServiceProvider serviceProvider)
        {
            if (converter == null)
            {
                converter = new GenderToIconConverter();
            }
            return converter;
        }

        object IMultiValueConverter.Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            object retVal = null;
            try
            {
                // If values[0] is not a FrameworkElement, thisObj is null. The lookup for codes 0
                // to 2 then throws, and the catch below logs it.
                var thisObj = values[0] as FrameworkElement;

                // This will be called when the combo box is hiden and the collection is cleared
                if ((values[1] is int))
                {
                    // Any other int, such as 3, leaves retVal null, so no icon is shown and
                    // nothing is logged.
                    switch ((int)values[1])
                    {
                        case 0:
                            retVal = thisObj.TryFindResource("vectorImageGenderEmpty");
                            break;
                        case 1:
                            retVal = thisObj.TryFindResource("vectorImageGenderMale");
                            break;
                        case 2:
                            retVal = thisObj.TryFindResource("vectorImageGenderFemale");
                            break;
                        default:
                            break;
                    }

                    // TryFindResource gives null for a missing key, which skips the freeze. Freeze
                    // throws on a resource that cannot be frozen, and the catch logs that. Once
                    // frozen, the resource is read-only for every user of it.
                    if (retVal is Freezable)
                    {
                        // For performance you want to be able to reuse the resouce....
                        ((Freezable)retVal).Freeze();
                    }
                }
                else
                {
                    // A non-int code is only logged and gives null. This includes null and a boxed
                    // long.
                    VelroTo.Common.Log.General.WriteWarning("Gender to icon value wasnt an int " + values[1]);
                }
            }
            catch (Exception e)
            {
                // Also catches indexing errors, such as a values array with fewer than two items.
                VelroTo.Common.Log.General.WriteError(e.ToString());
            }
            return retVal;
        }

        object[] IMultiValueConverter.ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture)
        {
            throw new NotImplementedException();
        }

        #endregion
    }
}
