/*
 * Hides an element once the bound TextOpt's first condition has a non-empty Rule. No conditions,
 * or an empty Rule, leave it Visible, the opposite of TextOptToShowConverter.
 */
using GarbeRen.Revit.Models;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class TextOptToHideConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var textOpt = (TextOpt)value;
            if (textOpt.Conditions.Count > 0)
            {
                // Only Conditions[0] is checked, so a Rule on a later condition alone still leaves
                // the element Visible.
                if (string.IsNullOrEmpty(textOpt.Conditions[0].Rule))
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
