using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using System;
using System.Globalization;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class PropertyOptCondToDisplayConverter : IValueConverter
    {
        public PropertyOptCondToDisplayConverter()
        {
        }

        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if (value is null)
                    return "";
                if (value is PropertyOptCond)
                {
                    var propValue = (PropertyOptCond)value;

                    var s = "";
                    s = "IF " + propValue.Rule + " THEN ";
                    // Without a valid parameter id, the text stops after "THEN ", for example "IF
                    // Rule THEN ".
                    if (propValue.ParameterId is not null && propValue.ParameterId != ElementId.InvalidElementId)
                    {
                        // The stored id is read as a built-in parameter number and looked up on
                        // the option's element; project and shared parameters are found by id.
                        Parameter x = propValue.PropertyOpt.Elem.get_Parameter((BuiltInParameter)propValue.ParameterId.Value);
                        if (x is null)
                        {
                            // The fallback scan takes the first parameter whose id equals the
                            // stored one.
                            foreach (Parameter p in propValue.PropertyOpt.Elem.Parameters)
                            {
                                if (p.Id == propValue.ParameterId)
                                {
                                    x = p;
                                    break;
                                }
                            }
                        }
                        s += x.Definition.Name + " = ";
                        // Parameters that store an element id show a placeholder that points to
                        // the edit dialog, instead of the stored value.
                        if (x.StorageType == StorageType.ElementId)
                        {
                            s += "*See Edit Dialog*";
                        }
                        else
                        {
                            s += propValue.OptValue;
                        }
                    }
                    return s;
                }
            }
            catch (Exception ex)
            {
                // Any failure is logged and the empty string is returned, so the binding never
                // sees an exception.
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
