/*
 * Picks a background from a bound flag: true gives the string "#E6E6E6" and anything else gives
 * the Transparent brush, so the two results differ in type.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;

namespace GarbeRen.Revit.Converters
{
    public class TrueToGrayConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectEqual(value, true, false))
                return "#E6E6E6";
            return Brushes.Transparent;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
