/*
 * Writes one option condition's value into a built-in parameter of the option's element and
 * converts the value according to the parameter's storage type.
 * ApplyPropertyOptionConditionToElement first asks TryGetWritableParameter for the parameter. It
 * then writes an element id, an integer, a double (a plain value or an offset added to the current
 * value) or a string. Problems that stop a write are logged or added as FailureMessage entries to
 * the failure list on ExtApp.thisApp.sl.
 */
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using System;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit
{
    public class PropertyOptionService
    {
        public PropertyOptionService()
        {
       
        }

        public static void ApplyPropertyOptionConditionToElement(Document doc, PropertyOpt opt, PropertyOptCond cond)
        {
            Logger.LogDebug($"{nameof(PropertyOptionService)}.{nameof(ApplyPropertyOptionConditionToElement)}");
            
            // Null means the failure was already recorded, or that the parameter is read-only and
            // is skipped without a message.
            Parameter param = TryGetWritableParameter(opt, cond);
            if (param is null) return;

            // Parameters with any other storage type match no case and are left unchanged.
            switch (param.StorageType)
            {
                case StorageType.ElementId:

                    // The target id must be non-null and valid, and must still resolve to an
                    // element in doc. If the family or type is gone, the else branch runs and the
                    // parameter keeps its value.
                    if (cond.ElementId is not null &&
                        cond.ElementId != ElementId.InvalidElementId &&
                        doc.GetElement(cond.ElementId) is not null)
                    {
                        opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(cond.ElementId);
                    }
                    else
                    {
                        var errorDesc = $"Error solving property option for Element with Id = {opt.Elem.Id.Value} : Target Family or Type no longer exists in the document.";
                        Logger.LogWarning($"{nameof(PropertyOptionService)}.{nameof(ApplyPropertyOptionConditionToElement)}: {errorDesc}");
                        if (ExtApp.thisApp.sl is not null)
                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", errorDesc));
                    }

                    break;

                case StorageType.Integer:
                    
                    // Text such as "12" is written as 12. Text such as "1.5" or "abc" fails to
                    // parse and leaves the parameter unchanged.
                    if (int.TryParse(cond.OptValue, out int intValue))
                    {
                        opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(intValue);
                    }
                    else
                    {
                        Logger.LogWarning($"{nameof(PropertyOptionService)}.{nameof(ApplyPropertyOptionConditionToElement)}: Cannot convert OptValue '{cond.OptValue}' to Integer for Element {opt.Elem.Id.Value}, Parameter {cond.ParameterId.Value}. Skipping condition.");
                        if (ExtApp.thisApp.sl is not null)
                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", $"Error solving property option for Element with Id = {opt.Elem.Id.Value} : OptValue '{cond.OptValue}' is not a valid integer."));
                    }
                
                    break;

                case StorageType.Double:

                    // A leading @ marks a relative value. For example, if the parameter holds 3.0
                    // internal units and "@0.5" parses to 0.5 internal units, the code writes 0.5,
                    // reads it back and then sets 3.0 + 0.5 = 3.5.
                    if (cond.OptValue.StartsWith("@"))
                    {
                        double valOrig = opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).AsDouble(); //Value of Parameter Before updating wiith Offset
                        // The offset is parsed through the value-string path so its display units
                        // are converted to internal units. Text that does not parse leaves the
                        // value unchanged.
                        bool success = opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).SetValueString(cond.OptValue.Substring(1)); //Sets New Value of Parameter with Offset
                        if (!success) break;
                        doc.Regenerate(); //Forcing Revit to Recalculate Formula Parameters
                        double valOff = opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).AsDouble(); //Extracts Offset From Parameter
                        double valNew = valOrig + valOff; //Adding Offset To Original Value
                        opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(valNew); //Setting New Value WIthout Offset
                    }
                    else
                    {
                        // Without @, the text replaces the value, and SetValueString converts it
                        // from display units.
                        opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value)
                            .SetValueString(cond.OptValue);
                    }

                    break;

                case StorageType.String:
                   
                    // Views and levels are renamed through their Name property. Any other string
                    // parameter is set directly to the raw OptValue.
                    if (opt.Elem is View view && param.Id.Value == (long)BuiltInParameter.VIEW_NAME)
                    {
                        view.Name = cond.OptValue;
                    }
                    else if (opt.Elem is Level level && param.Id.Value == (long)BuiltInParameter.DATUM_TEXT)
                    {
                        level.Name = cond.OptValue;
                    }
                    else
                    {
                        opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(cond.OptValue);
                    }

                    break;
            }
        }

        /// <summary>
        /// Returns null when the id is missing or invalid, when the element has no such parameter,
        /// or when the parameter is read-only. Only the first two cases add a failure message.
        /// </summary>
        private static Parameter TryGetWritableParameter(PropertyOpt opt, PropertyOptCond cond)
        {
            Logger.LogDebug($"{nameof(PropertyOptionService)}.{nameof(TryGetWritableParameter)}");
           
            if (cond.ParameterId is null || cond.ParameterId == ElementId.InvalidElementId)
            {
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(
                    "",
                    $"Error solving property option for Element with Id = {opt.Elem.Id.Value} : Missing target property."));
                return null;
            }

            Parameter param = opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value);
            if (param is null)
            {
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(
                    "",
                    $"Error solving property option for Element with Id = {opt.Elem.Id.Value} : Missing target property."));
                return null;
            }

            if (param.IsReadOnly) return null;

            return param;
        }
    }
}
