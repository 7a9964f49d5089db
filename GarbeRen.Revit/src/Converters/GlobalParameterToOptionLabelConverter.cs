/*
 * Three one-way WPF converters over a Revit global parameter, each working from its current value.
 * One lists the parameter's option conditions, fetched through OptionTools, as "If <rule> Then
 * Value = <value>" clauses joined by " OR ". It formats each condition value to match the
 * parameter's value kind. Another reports whether any conditions exist, and the third returns the
 * stored value as plain text. Errors are logged as warnings and never reach the binding.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Globalization;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    /// <summary>
    /// Builds the option summary label. An empty string means there are no conditions, the input is
    /// of another type, or a failure came before the first clause.
    /// </summary>
    public class GlobalParameterToOptionLabelConverter : IValueConverter
    {
        public GlobalParameterToOptionLabelConverter() { }

        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            var optionSum = "";
            try
            {
                // Null input returns the boolean false rather than a string.
                if (value is null)
                    return false;
                if (value is GlobalParameter)
                {
                    var globalParam = (GlobalParameter)value;
                    var globalParamValue = globalParam.GetValue();

                    // Conditions are read from the option stored for this parameter in its
                    // document. The value kind tested below comes from the parameter's current
                    // value, not from each condition.
                    var globalParamOptions = OptionTools.GetGlobalParameterOption(globalParam.Document, globalParam);

                    foreach (var globalParamCondition in globalParamOptions.Conditions)
                    {
                        var condValueStr = "";

                        try
                        {
                            if (globalParamValue is StringParameterValue)
                            {
                                // For string parameters, the stored condition text is shown as it
                                // is.
                                condValueStr = globalParamCondition.OptValue;
                            }
                            else if (globalParamValue is IntegerParameterValue)
                            {
                                var intGlobalParamValue = (IntegerParameterValue)globalParamValue;

                                if (globalParam.GetDefinition().GetDataType() == SpecTypeId.Boolean.YesNo)
                                {
                                    // Yes/No parameters are integers: a stored condition value
                                    // greater than 0 shows "Yes", and 0 or less shows "No". For
                                    // example, "1" gives Yes.
                                    if (Conversions.ToInteger(globalParamCondition.OptValue) > 0)
                                        condValueStr = "Yes";
                                    else
                                    {
                                        condValueStr = "No";
                                    }
                                }
                                else
                                {
                                    condValueStr = globalParamCondition.OptValue;
                                }
                            }
                            else if (globalParamValue is DoubleParameterValue)
                            {
                                var doubleGlobalParamValue = (DoubleParameterValue)globalParamValue;

                                // The stored text is parsed as a number and formatted with the
                                // document's unit settings for the parameter's spec, so a length
                                // shows in project units rather than as the raw number.
                                condValueStr = UnitFormatUtils.Format(globalParam.Document.GetUnits(), globalParam.GetDefinition().GetDataType(), Conversions.ToDouble(globalParamCondition.OptValue), true);
                            }
                        }
                        catch (Exception ex)
                        {
                            // A value that can't be converted is logged and leaves condValueStr
                            // empty; the clause is still added with a blank value.
                            Logger.LogWarning(ex);
                        }

                        if (!string.IsNullOrEmpty(optionSum))
                            optionSum += " OR ";

                        // Example: two conditions on a Yes/No parameter with values "1" and "0"
                        // give "If <rule1> Then Value = Yes OR If <rule2> Then Value = No".
                        optionSum += "If " + globalParamCondition.Rule + " Then Value = " + condValueStr;
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            return optionSum;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }

    }

    /// <summary>
    /// Returns true only when the parameter's option has at least one condition. Null, other types
    /// and lookup failures give false.
    /// </summary>
    public class HasGlobalParameterOptionToBooleanConverter : IValueConverter
    {
        public HasGlobalParameterOptionToBooleanConverter() { }

        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if (value is null)
                    return false;
                if (value is GlobalParameter)
                {
                    var globalParam = (GlobalParameter)value;
                    var globalParamOptions = OptionTools.GetGlobalParameterOption(globalParam.Document, globalParam);

                    if (globalParamOptions.Conditions.Count > 0)
                        return true;
                    else
                        return false;
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            return false;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }

    }

    /// <summary>
    /// Returns the raw stored value as text with no unit formatting. Doubles come out in Revit's
    /// internal units and Yes/No values as 1 or 0. Value kinds other than string, integer and
    /// double give an empty string.
    /// </summary>
    public class GlobalParameterToStoredValueConverter : IValueConverter
    {
        public GlobalParameterToStoredValueConverter() { }

        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if (value is null)
                    return "";
                if (value is GlobalParameter)
                {
                    var globalParam = (GlobalParameter)value;
                    var globalParamValue = globalParam.GetValue();

                    if (globalParamValue is StringParameterValue)
                    {
                        var stringGlobalParamValue = (StringParameterValue)globalParamValue;
                        return stringGlobalParamValue.Value;
                    }
                    else if (globalParamValue is IntegerParameterValue)
                    {
                        var intGlobalParamValue = (IntegerParameterValue)globalParamValue;
                        return intGlobalParamValue.Value.ToString();
                    }
                    else if (globalParamValue is DoubleParameterValue)
                    {
                        var doubleGlobalParamValue = (DoubleParameterValue)globalParamValue;
                        // ToString without a culture uses the current thread culture, so the
                        // decimal separator follows the user's locale.
                        return doubleGlobalParamValue.Value.ToString();
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }

            return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            throw new NotSupportedException();
        }

    }
}
