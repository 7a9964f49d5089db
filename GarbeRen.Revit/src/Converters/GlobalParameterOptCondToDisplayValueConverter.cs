/*
 * Formats the value stored in a GlobalParameterOptCond for display, choosing the format by the
 * kind of value its linked global parameter currently holds. For string and integer parameters,
 * OptValue is returned as stored. For double parameters, OptValue is parsed to a number and
 * formatted with the document's units and the parameter's spec type. Null, other value kinds and
 * any failure give an empty string, and failures are logged as warnings.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;

namespace GarbeRen.Revit.Converters;
public class GlobalParameterOptCondToDisplayValueConverter : System.Windows.Data.IValueConverter
{


    #region IValueConverter Members

    object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        try
        {
            if (value == null)
                return "";

            if (value is GlobalParameterOptCond)
            {
                var gOpt = (GlobalParameterOptCond)value;
                var gParam = (GlobalParameter)gOpt.GlobalParameterOpt.Elem;
                var paramValue = gParam.GetValue();
                if (paramValue is StringParameterValue)
                    return gOpt.OptValue;
                else if (paramValue is IntegerParameterValue)
                    return gOpt.OptValue;
                else if (paramValue is DoubleParameterValue)
                {
                    var gDbl = (DoubleParameterValue)paramValue;
                    return UnitFormatUtils.Format(gParam.Document.GetUnits(),
                                                  gParam.GetDefinition().GetDataType(), Conversions.ToDouble(gOpt.OptValue), true);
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
