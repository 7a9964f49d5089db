/*
 * Collapses an element when the bound value compares equal to true and leaves it Visible
 * otherwise, the inverse of TrueToVisibleConverter.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class TrueToHideConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectEqual(value, true, false))
                return Visibility.Collapsed;
            return Visibility.Visible;
        }

        /// <summary>
        /// ConvertBack returns null for every input.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
