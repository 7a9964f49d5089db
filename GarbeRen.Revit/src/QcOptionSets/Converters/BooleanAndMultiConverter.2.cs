/*
 * Folds several bound values into one bool for a WPF MultiBinding: the result is true only when
 * every value is a boxed true, so any null, non-bool or unset value gives false. ConvertBack
 * returns null, making it one-way.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Windows.Data;

namespace GarbeRen.Revit.QcOptionSets.Converters
{
    /// <summary>
    /// MultiBinding converter — AND of Boolean values.
    /// </summary>
    public class BooleanAndMultiConverter : IMultiValueConverter
    {
        public object Convert(object[] values, Type targetType,
            object parameter, CultureInfo culture)
        {
            // With an empty values array, All returns true.
            return values.All(v => v is bool b && b);
        }

        public object[] ConvertBack(object value, Type[] targetTypes,
            object parameter, CultureInfo culture) => null;
    }
}
