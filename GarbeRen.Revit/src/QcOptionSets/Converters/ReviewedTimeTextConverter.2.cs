/*
 * Gives ReviewedTimeTextConverter and ReviewedDateSetToVisibleConverter each a ConvertBack that
 * returns null, so both converters serve only one-way bindings from source to display.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace GarbeRen.Revit.QcOptionSets.Converters
{
    public partial class ReviewedTimeTextConverter : IValueConverter
    {
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
            => null;
    }

    public partial class ReviewedDateSetToVisibleConverter : IValueConverter
    {
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
            => null;
    }
}
