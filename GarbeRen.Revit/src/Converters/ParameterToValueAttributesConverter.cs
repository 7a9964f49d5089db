/*
 * Builds a display suffix from a PropertyModel's parameter. Integer-stored parameters give their
 * raw integer in spaced parentheses, so 5 becomes " ( 5 )". Double and other storage types, null
 * and non-PropertyModel values all give an empty string.
 */
using System;
using System.Globalization;
using System.Windows.Data;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Converters;
public class ParameterToValueAttributesConverter : System.Windows.Data.IValueConverter
{

    #region IValueConverter Members

    object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
    {
        if (value != null && value is PropertyModel)
        {
            var propMod = (PropertyModel)value;
            // val starts empty, so any storage type that no branch appends to returns "".
            string val = "";
            if (propMod.Parameter.StorageType == StorageType.Integer)
                val = val + " ( " + propMod.Parameter.AsInteger() + " )";
            else if (propMod.Parameter.StorageType == StorageType.Double)
            {

            }
            return val;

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
