/*
 * Shows an element only when the bound ExtOpeningAutoDim has at least one condition and the first
 * of them carries a ViewId. An empty Conditions list or a null ViewId gives Collapsed.
 */
using GarbeRen.Revit.Models;
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class ExtOpeningAutoDimToShowConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The bound value must be an ExtOpeningAutoDim; the direct cast throws for any other
            // type.
            var extOpeningAutoDim = (ExtOpeningAutoDim)value;
            if (extOpeningAutoDim.Conditions.Count > 0)
            {
                if (extOpeningAutoDim.Conditions[0].ViewId is null)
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
