/*
 * Hides an element once the bound PropertyOpt's first condition has a non-empty Rule. No
 * conditions, or an empty first Rule, keep it Visible, the exact opposite of
 * PropertyOptToShowConverter.
 */
using GarbeRen.Revit.Models;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class PropertyOptToHideConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var PropertyOpt = (PropertyOpt)value;
            if (PropertyOpt.Conditions.Count > 0)
            {
                // Only the first condition is read; later conditions never change the result.
                if (string.IsNullOrEmpty(PropertyOpt.Conditions[0].Rule))
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Collapsed;
                }

            }
            return Visibility.Visible;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
