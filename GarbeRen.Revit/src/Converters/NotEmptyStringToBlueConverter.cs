/*
 * Picks a text brush from a bound value's string form, as produced by the Visual Basic runtime
 * conversion: black when null or empty, blue when it holds any text.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;

namespace GarbeRen.Revit.Converters
{
    public class NotEmptyStringToBlueConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            string val = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(value);
            if (string.IsNullOrEmpty(val))
                return Brushes.Black;
            return Brushes.Blue;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
