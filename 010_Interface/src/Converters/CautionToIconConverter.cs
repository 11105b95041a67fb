/*
 * Turns an integer caution code plus a FrameworkElement into a vector image resource for a
 * multi-binding. The element is the lookup root, codes 0 to 4 each pick one named resource, and
 * the found object is frozen before it is returned. Every markup use gets one shared instance, and
 * any failure is logged and yields null instead of reaching the binding.
 */
using System;
using System.Text;
using System.Windows;
using System.Windows.Data;
using System.Windows.Markup;
using VelroTo.Common;
using VelroTo.VX;

namespace Interface.Converters {
    public class CautionToIconConverter : MarkupExtension, IMultiValueConverter {
        /// <summary>
        /// Created on the first ProvideValue call and returned from then on.
        /// </summary>
        private static CautionToIconConverter converter;

        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            throw new NotImplementedException();
        }

        public override object ProvideValue(IServiceProvider serviceProvider) {
            if (converter == null) {
                converter = new CautionToIconConverter();
            }
            return converter;
        }

        /// <summary>
        /// Expects values[0] as the element and values[1] as a boxed int; e.g. {element, 2} looks
        /// up the ban image, while 5 or -1 match no case and return null.
        /// </summary>
        object IMultiValueConverter.Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            object returnValue = null;
            try {
                FrameworkElement owner = values[0] as FrameworkElement;
                if (values[1] is int) {
                    switch ((int)values[1]) {
                        case 0:
                            returnValue = owner.TryFindResource("VectorImageCautionEmpty");
                            break;

                        case 1:
                            returnValue = owner.TryFindResource("VectorImageCautionWarn");
                            break;

                        case 2:
                            returnValue = owner.TryFindResource("VectorImageCautionBan");
                            break;

                        case 3:
                            returnValue = owner.TryFindResource("VectorImageCautionPrizeWinner");
                            break;
                        case 4:
                            returnValue = owner.TryFindResource("VectorImageCautionRepeatCaller");
                            break;
                    }
                    // Freezing makes the shared resource read-only; Freeze throws if the object
                    // cannot be frozen, which the catch below logs.
                    if (returnValue is Freezable) {
                        (returnValue as Freezable).Freeze();
                    }
                } else {
                    Log.General.WriteWarning("Caution to icon value wasnt an int " + values[1]);
                }
            } catch (Exception ex) {
                Log.General.WriteError(ex.ToString());
            }
            return returnValue;
        }

        object[] IMultiValueConverter.ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture) {
            throw new NotImplementedException();
        }
    }
}
