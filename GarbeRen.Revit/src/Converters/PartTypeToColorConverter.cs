/*
 * Colors a rule part by its RulePartType: Entity gives blue, and every other type gives black.
 */
using GarbeRen.Common.Models;
using System;
using System.Globalization;
using System.Windows.Data;
using System.Windows.Media;

namespace GarbeRen.Revit.Converters
{
    public class PartTypeToColorConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The value is converted to an integer and then cast, so a number with no named enum
            // member still passes and ends in the default black.
            var partType = (RulePart.RulePartType)Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(value);
            if (partType == RulePart.RulePartType.Entity) return Brushes.Blue;
            if (partType == RulePart.RulePartType.Expression) return Brushes.Black;
            if (partType == RulePart.RulePartType.UserInput) return Brushes.Black;

            return Brushes.Black;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
