/*
 * Hides an element once the bound TransformOpt's first condition has a non-empty Rule. No
 * conditions, or an empty Rule, keep it Visible, the opposite of TransformOptToShowConverter.
 */
using GarbeRen.Revit.Models;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class TransformOptToHideConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var transformOpt = (TransformOpt)value;
            if (transformOpt.Conditions.Count > 0)
            {
                // Later conditions are ignored; a Rule set only on the second condition still
                // gives Visible.
                if (string.IsNullOrEmpty(transformOpt.Conditions[0].Rule))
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
