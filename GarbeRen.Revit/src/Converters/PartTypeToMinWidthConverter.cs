/*
 * Returns a minimum width for a rule part by its RulePartType: 75 for Entity, 50 for Expression or
 * UserInput, and 25 for anything else.
 */
using GarbeRen.Common.Models;
using System;
using System.Globalization;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class PartTypeToMinWidthConverter : IValueConverter
    {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // An integer that matches none of the three members falls through to 25.
            var partType = (RulePart.RulePartType)Microsoft.VisualBasic.CompilerServices.Conversions.ToInteger(value);
            if (partType == RulePart.RulePartType.Entity) return 75;
            if (partType == RulePart.RulePartType.Expression) return 50;
            if (partType == RulePart.RulePartType.UserInput) return 50;

            return 25;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            return null;
        }
    }
}
