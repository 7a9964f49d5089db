/*
 * Returns false when the bound value is null or empty once the Visual Basic runtime converts it to
 * a string, and true otherwise.
 */
using System;
using System.Globalization;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class EmptyStringToFalseConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var text = Microsoft.VisualBasic.CompilerServices.Conversions.ToString(value);
            if (string.IsNullOrEmpty(text))
                return false;
            return true;
        }

        /// <summary>
        /// The converter works one way only; ConvertBack returns null.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
