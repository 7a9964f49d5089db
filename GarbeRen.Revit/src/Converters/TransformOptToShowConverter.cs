/*
 * Shows an element only when the bound TransformOpt has a first condition with a non-empty Rule.
 * An empty Conditions list or an empty Rule gives Collapsed.
 */
using GarbeRen.Revit.Models;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class TransformOptToShowConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The direct cast requires a TransformOpt and throws for any other bound type.
            var transformOpt = (TransformOpt)value;
            if (transformOpt.Conditions.Count > 0)
            {
                if (string.IsNullOrEmpty(transformOpt.Conditions[0].Rule))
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
