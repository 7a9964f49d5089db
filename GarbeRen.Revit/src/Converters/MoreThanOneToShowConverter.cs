/*
 * Shows an element only when the bound value compares greater than 1. A count of 2 gives Visible,
 * while 1 or 0 gives Collapsed, the opposite of MoreThanOneToCollapseConverter.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class MoreThanOneToShowConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectGreater(value, 1, false))
                return Visibility.Visible;
            return Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
