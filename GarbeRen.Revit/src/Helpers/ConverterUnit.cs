/*
 * Converts length numbers between stored values and a Revit project's display units, both inside
 * free text and as single doubles. The two public string methods pass a direction flag to
 * ConvertString. ConvertString finds each optional comparison operator plus number with a regular
 * expression and converts the number with FromInchesToDisplayDouble or FromDisplayToInchesDouble.
 * The numeric methods convert only for imperial projects with a millimeter, centimeter or meter
 * unit type; otherwise values pass through unchanged.
 */
using System;
using System.Globalization;
using System.Text.RegularExpressions;
using DB = Autodesk.Revit.DB;


namespace GarbeRen.Revit.Helpers
{
    public sealed class ConverterUnit
    {
        // from inches to display units
        public static string FromInchesToDisplayString(string inputStr, DB.DisplayUnit unitProject, DB.ForgeTypeId unitType)
        {
            // Passing true selects the inches-to-display direction, which also turns on
            // whole-number rounding when the project is imperial.
            return ConvertString(inputStr, unitProject, unitType, true);
        }

        // from display units to inches
        public static string FromDisplayToInchesString(string inputStr, DB.DisplayUnit unitProject, DB.ForgeTypeId unitType)
        {
            // Passing false selects display to inches, where ConvertString does no rounding of its
            // own.
            return ConvertString(inputStr, unitProject, unitType, false);
        }

        /// <summary>
        /// Only the matched operator-and-number pieces are replaced; all other text is kept. For
        /// example, with an imperial project, centimeters and isFromStorage true, "Width &lt;= 10"
        /// becomes "Width &lt;=25", because 10 inches is 25.4 cm, which rounds to 25.
        /// </summary>
        private static string ConvertString(string inputStr, DB.DisplayUnit unitProject, DB.ForgeTypeId unitType, bool isFromStorage)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ConverterUnit", "ConvertString"));

            bool isFractional = unitProject == DB.DisplayUnit.IMPERIAL && isFromStorage;

            try
            {
                // Group 1 is an optional <, >, <=, >= or =, and group 2 is the number with an
                // optional minus sign and decimals. Digits inside words, as in "A2", also match.
                // The 250 ms timeout throws rather than stalling.
                return new Regex(@"([<>]=?|=)?\s*(-?\d+(\.\d+)?)", RegexOptions.None, TimeSpan.FromMilliseconds(250.0))
                    .Replace(inputStr, m =>
                    {
                        // When no operator is present this group is an empty string, so the number
                        // is written back with no prefix.
                        string inputSign = m.Groups[1].Value;
                        string inputNumber = m.Groups[2].Value;

                        // The parse uses the invariant culture, since the pattern only matches a dot
                        // as the decimal separator.
                        double intermediateData = double.Parse(inputNumber, CultureInfo.InvariantCulture);
                        double outputData;

                        if (isFromStorage)
                        {
                            outputData = FromInchesToDisplayDouble(intermediateData, unitProject, unitType);
                        }
                        else
                        {
                            outputData = FromDisplayToInchesDouble(intermediateData, unitProject, unitType);
                        }

                        // Math.Round defaults to rounding halves to the even neighbour, so 2.5
                        // gives 2 and 3.5 gives 4.
                        if (isFractional)
                        {
                            outputData = Math.Round(outputData);
                        }

                        // The number is written back with the invariant culture formatting. Any
                        // whitespace between the sign and the number is dropped.
                        return string.Format(CultureInfo.InvariantCulture, "{0}{1}", inputSign, outputData);
                    });
            }
            catch (Exception ex)
            {
                // Any failure, such as a regex timeout, is logged and the untouched input string
                // is returned. Because Replace builds its result in one call, no partly converted
                // text reaches the caller.
                Microsoft.VisualBasic.CompilerServices.ProjectData.SetProjectError(ex);
                Logger.LogWarning(ex);
                var outputStr = inputStr;
                Microsoft.VisualBasic.CompilerServices.ProjectData.ClearProjectError();
                return outputStr;
            }
        }

        /// <summary>
        /// For an imperial project, inches become the unit in unitType, rounded to whole numbers:
        /// 10 inches gives 254 mm, 25 cm, or 0 m, since 0.254 rounds down. Other unit types give 0,
        /// and non-imperial input is returned as is.
        /// </summary>
        public static double FromInchesToDisplayDouble(double inchesValue, DB.DisplayUnit unitProject, DB.ForgeTypeId unitType)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ConverterUnit", "FromInchesToDisplayDouble"));

            double displayValue = 0;

            if (unitProject == DB.DisplayUnit.IMPERIAL)
            {
                if (unitType == DB.UnitTypeId.Millimeters)
                    displayValue = Math.Round(DB.UnitUtils.Convert(inchesValue, DB.UnitTypeId.Inches, DB.UnitTypeId.Millimeters));
                else if (unitType == DB.UnitTypeId.Centimeters)
                    displayValue = Math.Round(DB.UnitUtils.Convert(inchesValue, DB.UnitTypeId.Inches, DB.UnitTypeId.Centimeters));
                else if (unitType == DB.UnitTypeId.Meters)
                    displayValue = Math.Round(DB.UnitUtils.Convert(inchesValue, DB.UnitTypeId.Inches, DB.UnitTypeId.Meters));
            }
            else
            {
                displayValue = inchesValue;
            }

            return displayValue;
        }

        /// <summary>
        /// Reverses the inches conversion without rounding: 254 mm gives 10 inches, and 25 cm gives
        /// about 9.84.
        /// </summary>
        public static double FromDisplayToInchesDouble(double displayValue, DB.DisplayUnit unitProject, DB.ForgeTypeId unitType)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ConverterUnit", "FromDisplayToInchesDouble"));

            double inchesValue = 0;

            if (unitProject == DB.DisplayUnit.IMPERIAL)
            {
                if (unitType == DB.UnitTypeId.Millimeters)
                    inchesValue = DB.UnitUtils.Convert(displayValue, DB.UnitTypeId.Millimeters, DB.UnitTypeId.Inches);
                else if (unitType == DB.UnitTypeId.Centimeters)
                    inchesValue = DB.UnitUtils.Convert(displayValue, DB.UnitTypeId.Centimeters, DB.UnitTypeId.Inches);
                else if (unitType == DB.UnitTypeId.Meters)
                    inchesValue = DB.UnitUtils.Convert(displayValue, DB.UnitTypeId.Meters, DB.UnitTypeId.Inches);
            }
            else
            {
                inchesValue = displayValue;
            }

            return inchesValue;
        }

        /// <summary>
        /// Same branching, but from feet and unrounded: 1 foot gives 304.8 mm or 0.3048 m.
        /// </summary>
        public static double FromFeetToDisplayDouble(double feetValue, DB.DisplayUnit unitProject, DB.ForgeTypeId unitType)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ConverterUnit", "FromFeetToDisplayDouble"));

            double displayValue = 0;

            if (unitProject == DB.DisplayUnit.IMPERIAL)
            {
                if (unitType == DB.UnitTypeId.Millimeters)
                    displayValue = DB.UnitUtils.Convert(feetValue, DB.UnitTypeId.Feet, DB.UnitTypeId.Millimeters);
                else if (unitType == DB.UnitTypeId.Centimeters)
                    displayValue = DB.UnitUtils.Convert(feetValue, DB.UnitTypeId.Feet, DB.UnitTypeId.Centimeters);
                else if (unitType == DB.UnitTypeId.Meters)
                    displayValue = DB.UnitUtils.Convert(feetValue, DB.UnitTypeId.Feet, DB.UnitTypeId.Meters);
            }
            else
            {
                displayValue = feetValue;
            }

            return displayValue;
        }

        /// <summary>
        /// Reverses it: 304.8 mm or 30.48 cm gives 1 foot.
        /// </summary>
        public static double FromDisplayToFeetDouble(double displayValue, DB.DisplayUnit unitProject, DB.ForgeTypeId unitType)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "ConverterUnit", "FromDisplayToFeetDouble"));

            double feetValue = 0;

            if (unitProject == DB.DisplayUnit.IMPERIAL)
            {
                if (unitType == DB.UnitTypeId.Millimeters)
                    feetValue = DB.UnitUtils.Convert(displayValue, DB.UnitTypeId.Millimeters, DB.UnitTypeId.Feet);
                else if (unitType == DB.UnitTypeId.Centimeters)
                    feetValue = DB.UnitUtils.Convert(displayValue, DB.UnitTypeId.Centimeters, DB.UnitTypeId.Feet);
                else if (unitType == DB.UnitTypeId.Meters)
                    feetValue = DB.UnitUtils.Convert(displayValue, DB.UnitTypeId.Meters, DB.UnitTypeId.Feet);
            }
            else
            {
                feetValue = displayValue;
            }

            return feetValue;
        }
    }
}
