/*
 * Shows an element only when the bound PropertyOpt has a first condition with a non-empty Rule. An
 * empty Conditions list or an empty Rule gives Collapsed.
 */
using GarbeRen.Revit.Models;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class PropertyOptToShowConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The bound value must be a PropertyOpt; the direct cast throws for other types.
            var PropertyOpt = (PropertyOpt)value;
            if (PropertyOpt.Conditions.Count > 0)
            {
                if (string.IsNullOrEmpty(PropertyOpt.Conditions[0].Rule))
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
