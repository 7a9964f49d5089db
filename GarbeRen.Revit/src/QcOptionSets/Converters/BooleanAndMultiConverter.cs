/*
 * Combines several bound values into one flag: true only when every value is a boxed bool set to
 * true. ConvertBack returns null.
 */
using System;
using System.Globalization;
using System.Linq;
using System.Windows.Data;

namespace GarbeRen.Revit.QcOptionSets.Converters;

public class BooleanAndMultiConverter : IMultiValueConverter
{
    public BooleanAndMultiConverter()
    {
    }

    public object Convert(object[] values, Type targetType, object parameter, CultureInfo culture)
    {
        // An empty values array gives true, because All holds for no items; a null or non-bool
        // entry gives false.
        return values.All(v => v is bool && (bool)v);
    }

    public object[] ConvertBack(object value, Type[] targetTypes, object parameter, CultureInfo culture)
    {
        return null;
    }
}
