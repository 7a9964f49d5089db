/*
 * Reads a global parameter's current value and turns it into display text according to the kind of
 * value. Strings come back as stored, and Yes/No integers become "Yes" or "No". Other integers
 * come back as the raw number. Doubles are formatted with the document's units and the parameter's
 * spec type. Null, non-parameter values, other value kinds and any exception give an empty string,
 * and exceptions are logged as warnings.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using Autodesk.Revit.DB;

namespace GarbeRen.Revit.Converters;
public class GlobalParameterToDisplayValueConverter : System.Windows.Data.IValueConverter
{


    #region IValueConverter Members

    object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        try
        {
            if (value == null)
                return "";

            if (value is GlobalParameter)
            {
                var gParam = (GlobalParameter)value;
                var paramValue = gParam.GetValue();
                if (paramValue is StringParameterValue)
                {
                    var gStr = (StringParameterValue)paramValue;
                    return gStr.Value;
                }
                else if (paramValue is IntegerParameterValue)
                {
                    var gInt = (IntegerParameterValue)paramValue;
                    if (gParam.GetDefinition().GetDataType() == SpecTypeId.Boolean.YesNo)
                    {
                        // Any positive stored integer counts as Yes; 0 and negative values give
                        // No.
                        if (gInt.Value > 0)
                            return "Yes";
                        else
                            return "No";
                    }
                    else
                        return gInt.Value;
                }
                else if (paramValue is DoubleParameterValue)
                {
                    var gDbl = (DoubleParameterValue)paramValue;
                    // The stored double is in Revit's internal units, and Format converts it to
                    // the document's display units; true requests the editing form of the text.
                    return UnitFormatUtils.Format(gParam.Document.GetUnits(),
                                                  gParam.GetDefinition().GetDataType(), gDbl.Value, true);
                }

            }

        }
        catch (Exception ex)
        {
            Logger.LogWarning(ex);
            return "";
        }

        return "";
    }

    public object ConvertBack(object value, Type targetType,
       object parameter,
       System.Globalization.CultureInfo culture)
    {
        return null;
    }

    #endregion
}
