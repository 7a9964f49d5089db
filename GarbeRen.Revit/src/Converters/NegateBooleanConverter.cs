/*
 * Inverts a bound flag: a value that compares equal to true gives false, and false or anything not
 * equal to true gives true.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class NegateBooleanConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectEqual(value, true, false))
                return false;
            return true;
        }

        /// <summary>
        /// ConvertBack returns null for every value.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
