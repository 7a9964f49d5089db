/*
 * Maps a bound value to a brush: a value that compares equal to false gives red, and true or
 * anything not equal to false gives blue.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;

namespace GarbeRen.Revit.Converters
{
    public class BooleanToColorConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectEqual(value, false, false))
                return Brushes.Red;
            return Brushes.Blue;
        }

        /// <summary>
        /// Only the forward direction exists; ConvertBack returns null for every input.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
