/*
 * Turns a batch property option filter into a one-line, SQL-like text for a WPF binding, such as
 * "WHERE Width = 10 AND Mark <> A". Each condition's parameter is resolved on the element of the
 * filter's owning option to get its name and storage type. Null input, other types and any
 * exception give an empty string, and the converter works one way only.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using System;
using System.Globalization;
using System.Windows.Data;

namespace GarbeRen.Revit.Converters
{
    public class BatchPropertyOptFilterToDisplayConverter : IValueConverter
    {
        public BatchPropertyOptFilterToDisplayConverter()
        {
        }

        object IValueConverter.Convert(object value, Type targetType, object parameter, CultureInfo culture)
        {
            try
            {
                if (value is null)
                    return "";
                if (value is BatchPropertyOptFilter)
                {
                    var batchPropOptFilter = (BatchPropertyOptFilter)value;

                    var s = "";

                    foreach (var condition in batchPropOptFilter.Conditions)
                    {
                        // The first condition adds "WHERE " and later ones add " AND ". This
                        // happens before the parameter check, so a condition without a valid
                        // parameter still adds its prefix but no other text.
                        if (string.IsNullOrEmpty(s))
                            s = "WHERE ";
                        else
                        {
                            s += " AND ";
                        }
                        if (condition.ParameterId is not null && condition.ParameterId != ElementId.InvalidElementId)
                        {
                            // The id is read as a built-in parameter and looked up on the element
                            // that owns the filter's options; project and shared parameters are found by id.
                            Parameter x = condition.BatchPropertyOptFilter.BatchPropertyOpt.PropertyOpt.Elem.get_Parameter((BuiltInParameter)condition.ParameterId.Value);
                            if (x is null)
                            {
                                // This is the fallback when the built-in lookup finds nothing: a
                                // linear scan of the element's parameters that compares ids and
                                // stops at the first match.
                                foreach (Parameter p in condition.BatchPropertyOptFilter.BatchPropertyOpt.PropertyOpt.Elem.Parameters)
                                {
                                    if (p.Id == condition.ParameterId)
                                    {
                                        x = p;
                                        break;
                                    }
                                }
                            }
                            s += x.Definition.Name;
                            if (condition.IsEqual)
                                s += " = ";
                            else
                            {
                                s += " <> ";
                            }
                            // Parameters that store an element id show a placeholder that points
                            // the user to the edit dialog, instead of the stored value.
                            if (x.StorageType == StorageType.ElementId)
                            {
                                s += "*See Edit Dialog*";
                            }
                            else
                            {
                                // Example: an equal condition on Width with OptValue "10",
                                // followed by a not-equal one on Mark with "A", gives "WHERE Width
                                // = 10 AND Mark <> A".
                                s += condition.OptValue;
                            }
                        }
                    }
                    return s;
                }
            }
            catch (Exception ex)
            {
                // Failures are logged as warnings, and the method falls through to the empty
                // string rather than throwing into the binding.
                Logger.LogWarning(ex);
            }
            return "";
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture)
        {
            // The converter is display only; writing back through the binding is not supported.
            throw new NotSupportedException();
        }
    }
}
