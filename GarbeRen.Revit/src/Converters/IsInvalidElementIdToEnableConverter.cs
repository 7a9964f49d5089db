/*
 * Returns true only when the value equals InvalidElementId. Any value that is not an ElementId,
 * including null, gives false, and ConvertBack returns null.
 */
using Autodesk.Revit.DB;
using System;
using System.Globalization;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class IsInvalidElementIdToEnableConverter : IValueConverter
    {
        public IsInvalidElementIdToEnableConverter()
        {
        }

        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            // This type test also filters out null, since null is not an ElementId.
            if (!(value is ElementId))
            {
                return false;
            }
            else if (value == null || (ElementId)value == ElementId.InvalidElementId)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        public object? ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture)
        {
            return null;
        }
    }
}
