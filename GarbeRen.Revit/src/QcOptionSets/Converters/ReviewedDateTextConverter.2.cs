/*
 * Completes ReviewedDateTextConverter with a ConvertBack that returns null, so bindings that use
 * it convert only from source to display.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.QcOptionSets.Converters
{
    public partial class ReviewedDateTextConverter : IValueConverter
    {
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
            => null;
    }
}
