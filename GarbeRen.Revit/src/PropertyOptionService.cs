/*
 * Writes one property-option condition onto an element's built-in parameter and records problems
 * as failure messages. TryGetWritableParameter resolves the parameter from the condition's
 * ParameterId, and a null result ends the work. The value is then converted according to the
 * parameter's storage type: element ids are checked for existence, integers are parsed, doubles
 * are set from text or incremented with an "@" prefix, and strings are assigned. View and level
 * names are the exception, going through the element's Name property. Failures go to the logger
 * and to the shared failure-message list on ExtApp.thisApp.sl.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using System;
using System.Linq;

namespace GarbeRen.Revit
{
    public class PropertyOptionService
    {
        public PropertyOptionService()
        {

        }

        /// <summary>
        /// Writes to the document, so the caller must hold an open transaction.
        /// </summary>
        public static void ApplyPropertyOptionConditionToElement(Document doc, PropertyOpt opt, PropertyOptCond cond)
        {
            Logger.LogDebug($"{ nameof(PropertyOptionService)}.{ nameof(ApplyPropertyOptionConditionToElement)}");

            // Get parameter from element
            Parameter p = TryGetWritableParameter(opt, cond);
            // Null covers a missing id, a missing parameter and a read-only parameter. Only the
            // first two have already been reported.
            if (p == null) return;

            // Based on Parameter.StorageType (enum shown below)
            // * Integer = 1
            // * Double = 2
            // * String = 3
            // * ElementId = 4
            switch (p.StorageType)
            {
                // The id is written only when it still resolves to an element in the document.
                // Otherwise a failure is recorded and the parameter stays unchanged.
                case StorageType.ElementId:
                    // Check if target element still exists in document
                    if (cond.ElementId != null &&
                        cond.ElementId != ElementId.InvalidElementId &&
                        doc.GetElement(cond.ElementId) != null)
                        opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(cond.ElementId);
                    else
                    {
                        var msg = $"Error solving property option for Element with Id = {opt.Elem.Id.Value} : Target Family or Type no longer exists in the document.";
                        Logger.LogWarning($"{nameof(PropertyOptionService)}.{nameof(ApplyPropertyOptionConditionToElement)}: {msg}");
                        // Here the shared list is checked for null before adding, unlike in
                        // TryGetWritableParameter.
                        if (ExtApp.thisApp.sl != null)
                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new Common.Models.FailureMessage("", msg));
                    }
                    break;

                case StorageType.Integer:
                    // Uses int.TryParse, so "12" is set while "1.5" or "yes" is logged and
                    // reported instead.
                    if (int.TryParse(cond.OptValue, out int intValue))
                        opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(intValue);
                    else
                    {
                        Logger.LogWarning($"{nameof(PropertyOptionService)}.{nameof(ApplyPropertyOptionConditionToElement)}: Cannot convert OptValue '{cond.OptValue}' to Integer for Element {opt.Elem.Id.Value}, Parameter {cond.ParameterId.Value}. Skipping condition.");
                        if (ExtApp.thisApp.sl != null)
                            ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new Common.Models.FailureMessage("", $"Error solving property option for Element with Id = {opt.Elem.Id.Value} : OptValue '{cond.OptValue}' is not a valid integer."));
                    }
                    break;

                // An "@" prefix means add to the current value. The base is read first, and then
                // the remaining text is written with SetValueString so it is parsed in the
                // parameter's display units. After regenerating, the stored result is read back as
                // the increment in internal units and added to the base. Example: base 10.0 and
                // "@2" with matching units set the parameter to 2, read 2.0 and finally write
                // 12.0.
                case StorageType.Double:
                    // Check for plus/minus
                    if (cond.OptValue.Substring(0, 1) == "@")
                    {
                        // get base value
                        double baseValue = opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).AsDouble();

                        // get modification value
                        bool setValue = opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).SetValueString(cond.OptValue.Substring(1));
                        // When the text cannot be parsed the parameter still holds its base value,
                        // so breaking here leaves it unchanged.
                        if (!setValue)
                        {
                            Logger.LogWarning($"{nameof(PropertyOptionService)}.{nameof(ApplyPropertyOptionConditionToElement)}: Cannot convert OptValue '{cond.OptValue}' to a value for Element {opt.Elem.Id.Value}, Parameter {cond.ParameterId.Value}. Skipping condition.");
                            if (ExtApp.thisApp.sl != null)
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new Common.Models.FailureMessage("", $"Error solving property option for Element with Id = {opt.Elem.Id.Value} : OptValue '{cond.OptValue}' is not a valid value."));
                            break;
                        }
                        // Regenerates before AsDouble reads back the value that SetValueString
                        // just wrote.
                        doc.Regenerate();
                        double newValue = opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).AsDouble();

                        // set new value
                        double totalValue = baseValue + newValue;
                        opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(totalValue);
                    }
                    else
                    {
                        // Without a prefix the text replaces the value in display units, and the
                        // success flag is not checked.
                        opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).SetValueString(cond.OptValue);
                    }
                    break;

                // For these two ids the name is assigned through View.Name or Level.Name instead
                // of through the parameter.
                case StorageType.String:
                    // Set the primary name of views and levels through the element itself.
                    if (opt.Elem is View && p.Id.Value == -1005112) // -1005112 is id for View Name.
                    {
                        View view = (View)opt.Elem;
                        view.Name = cond.OptValue;
                    }
                    else if (opt.Elem is Level && p.Id.Value == -1008000) // -1008000 is id for Level Name.
                    {
                        Level level = (Level)opt.Elem;
                        level.Name = cond.OptValue;
                    }
                    else
                        opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(cond.OptValue);
                    break;
            }
        }

        /// <summary>
        /// Gets a writable parameter from the element, adding failure messages for a missing parameter.
        /// </summary>
        /// <param name="opt">The property option containing the element.</param>
        /// <param name="cond">The property option condition containing the parameter ID.</param>
        /// <returns>The writable Parameter, or null if the parameter is missing or read-only.</returns>
        private static Parameter TryGetWritableParameter(PropertyOpt opt, PropertyOptCond cond)
        {
            Logger.LogDebug($"{nameof(PropertyOptionService)}.{nameof(TryGetWritableParameter)}");

            // A null or invalid id counts as a missing property.
            if (cond.ParameterId == null || cond.ParameterId == ElementId.InvalidElementId)
            {
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new Common.Models.FailureMessage("", $"Error solving property option for Element with Id = {opt.Elem.Id.Value} : Missing target property."));
                return null;
            }

            // The id's numeric value is cast to BuiltInParameter, so only built-in parameters can
            // be found here. The switch above looks the parameter up again in the same way for
            // each write.
            Parameter p = opt.Elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value);

            if (p == null)
            {
                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new Common.Models.FailureMessage("", $"Error solving property option for Element with Id = {opt.Elem.Id.Value} : Missing target property."));
                return null;
            }

            // A read-only parameter is skipped without any failure message.
            if (p.IsReadOnly)
                return null;

            return p;
        }
    }
}
