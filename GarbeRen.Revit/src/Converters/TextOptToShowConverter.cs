/*
 * Shows an element only when the bound TextOpt's first condition carries a non-empty Rule; with no
 * conditions or an empty Rule it is Collapsed.
 */
using GarbeRen.Revit.Models;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class TextOptToShowConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The value must be a TextOpt; the direct cast throws for any other type.
            var textOpt = (TextOpt)value;
            if (textOpt.Conditions.Count > 0)
            {
                if (string.IsNullOrEmpty(textOpt.Conditions[0].Rule))
                {
                    return Visibility.Collapsed;
                }
                else
                {
                    return Visibility.Visible;
                }

            }
            return Visibility.Collapsed;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
