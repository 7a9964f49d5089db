/*
 * Hides an element when there is no text. A bound value whose string form is null or empty gives
 * Collapsed, which also frees its layout space, and any other text gives Visible.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class EmptyStringToHideConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var text = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(value);
            if (string.IsNullOrEmpty(text))
                return Visibility.Collapsed;
            return Visibility.Visible;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
