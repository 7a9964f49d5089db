/*
 * Collapses an element when the bound value compares greater than 1, for example a count of 2, and
 * keeps it Visible for 1, 0 or negatives.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class MoreThanOneToCollapseConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectGreater(value, 1, false))
                return Visibility.Collapsed;
            return Visibility.Visible;
        }

        /// <summary>
        /// ConvertBack always returns null.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
