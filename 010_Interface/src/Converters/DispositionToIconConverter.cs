/*
 * Maps an integer disposition code to a vector image resource looked up from the FrameworkElement
 * passed with it in a multi-binding. Code 0 picks the empty image, codes 1 through 24 pick the
 * resource whose name ends in the same number, and anything else yields null. A Freezable result
 * is frozen, a wrong input type is logged as a warning, and any exception is logged as an error
 * instead of reaching the binding.
 */
using System;
using System.Text;
using System.Windows;
using System.Windows.Data;
using System.Windows.Markup;
using VelroTo.Common;


namespace Interface.Converters {
    public class DispositionToIconConverter : MarkupExtension, IMultiValueConverter {
        /// <summary>
        /// Lazily created single instance; every markup use of the extension returns this same
        /// object.
        /// </summary>
        private static DispositionToIconConverter converter;

        /// <summary>
        /// Single-value ConvertBack signature, not the IMultiValueConverter one; like the interface
        /// method, it throws.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Called by XAML for each markup use; the first call creates the shared converter.
        /// </summary>
        public override object ProvideValue(IServiceProvider serviceProvider) {
            if (converter == null) {
                converter = new DispositionToIconConverter();
            }
            return converter;
        }

        /// <summary>
        /// values[0] is the element whose resource scope is searched and values[1] is the code;
        /// e.g. {element, 7} returns the resource keyed VectorImageDisposition7 if one is found.
        /// </summary>
        object IMultiValueConverter.Convert(object[] values, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            object returnValue = null;
            try {
                // If values[0] is not a FrameworkElement, owner is null and a matching case throws
                // NullReferenceException; a values array shorter than two throws
                // IndexOutOfRangeException. The catch logs both.
                FrameworkElement owner = values[0] as FrameworkElement;
                // Only a boxed int passes; a long, a double or a numeric string such as "3" takes
                // the warning branch and returns null.
                if (values[1] is int) {
                    // Each code maps to exactly one resource key; codes outside 0 to 24 leave
                    // returnValue null.
                    switch ((int)values[1]) {
                        case 0:
                            // TryFindResource searches the element's resource tree and then
                            // application resources, and returns null instead of throwing when the
                            // key is absent.
                            returnValue = owner.TryFindResource("VectorImageDispositionEmpty");
                            break;

                        case 1:
                            returnValue = owner.TryFindResource("VectorImageDisposition1");
                            break;

                        case 2:
                            returnValue = owner.TryFindResource("VectorImageDisposition2");
                            break;

                        case 3:
                            returnValue = owner.TryFindResource("VectorImageDisposition3");
                            break;

                        case 4:
                            returnValue = owner.TryFindResource("VectorImageDisposition4");
                            break;

                        case 5:
                            returnValue = owner.TryFindResource("VectorImageDisposition5");
                            break;

                        case 6:
                            returnValue = owner.TryFindResource("VectorImageDisposition6");
                            break;

                        case 7:
                            returnValue = owner.TryFindResource("VectorImageDisposition7");
                            break;

                        case 8:
                            returnValue = owner.TryFindResource("VectorImageDisposition8");
                            break;

                        case 9:
                            returnValue = owner.TryFindResource("VectorImageDisposition9");
                            break;

                        case 10:
                            returnValue = owner.TryFindResource("VectorImageDisposition10");
                            break;

                        case 11:
                            returnValue = owner.TryFindResource("VectorImageDisposition11");
                            break;

                        case 12:
                            returnValue = owner.TryFindResource("VectorImageDisposition12");
                            break;

                        case 13:
                            returnValue = owner.TryFindResource("VectorImageDisposition13");
                            break;

                        case 14:
                            returnValue = owner.TryFindResource("VectorImageDisposition14");
                            break;

                        case 15:
                            returnValue = owner.TryFindResource("VectorImageDisposition15");
                            break;

                        case 16:
                            returnValue = owner.TryFindResource("VectorImageDisposition16");
                            break;

                        case 17:
                            returnValue = owner.TryFindResource("VectorImageDisposition17");
                            break;

                        case 18:
                            returnValue = owner.TryFindResource("VectorImageDisposition18");
                            break;

                        case 19:
                            returnValue = owner.TryFindResource("VectorImageDisposition19");
                            break;

                        case 20:
                            returnValue = owner.TryFindResource("VectorImageDisposition20");
                            break;

                        case 21:
                            returnValue = owner.TryFindResource("VectorImageDisposition21");
                            break;

                        case 22:
                            returnValue = owner.TryFindResource("VectorImageDisposition22");
                            break;

                        case 23:
                            returnValue = owner.TryFindResource("VectorImageDisposition23");
                            break;

                        case 24:
                            returnValue = owner.TryFindResource("VectorImageDisposition24");
                            break;
                    }
                    // Freezing makes the resource read-only so one object can be shared by many
                    // elements; Freeze throws when the object cannot be frozen, and the catch logs
                    // that.
                    if (returnValue is Freezable) {
                        (returnValue as Freezable).Freeze();
                    }
                } else {
                    // The offending value is appended to the message; a null values[1] appends
                    // nothing.
                    Log.General.WriteWarning("Disposition to icon value wasnt an int " + values[1]);
                }
            } catch (Exception ex) {
                // returnValue keeps whatever was set before the exception, so a resource that
                // failed to freeze is still returned unfrozen.
                VelroTo.Common.Log.General.WriteError(ex.ToString());
            }
            return returnValue;
        }

        /// <summary>
        /// Only one-way bindings are supported: converting back throws.
        /// </summary>
        object[] IMultiValueConverter.ConvertBack(object value, Type[] targetTypes, object parameter, System.Globalization.CultureInfo culture) {
            throw new NotImplementedException();
        }
    }
}
