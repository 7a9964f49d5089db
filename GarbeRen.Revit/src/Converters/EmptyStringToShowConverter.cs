/*
 * Shows an element only while there is no text. A null or empty string form gives Visible and any
 * other text gives Collapsed, the reverse of EmptyStringToHideConverter.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class EmptyStringToShowConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var text = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(value);
            if (string.IsNullOrEmpty(text))
                return Visibility.Visible;
            return Visibility.Collapsed;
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
