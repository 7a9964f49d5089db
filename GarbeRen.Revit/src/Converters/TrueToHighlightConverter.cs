/*
 * Returns the string "Black" when the bound value compares equal to true and an empty string
 * otherwise. Both results are strings, not brushes.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class TrueToHighlightConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectEqual(value, true, false))
                return "Black";
            return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
