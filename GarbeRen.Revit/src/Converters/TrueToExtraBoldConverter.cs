/*
 * Sets a font weight from a bound flag: true gives ExtraBold and anything else gives Normal, a
 * heavier variant of TrueToBoldConverter.
 */
using System;
using System.Globalization;
using System.Windows;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class TrueToExtraBoldConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            if (Microsoft.VisualBasic.CompilerServices.Operators.ConditionalCompareObjectEqual(value, true, false))
                return FontWeights.ExtraBold;
            return FontWeights.Normal;
        }

        /// <summary>
        /// ConvertBack returns null for every input.
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
