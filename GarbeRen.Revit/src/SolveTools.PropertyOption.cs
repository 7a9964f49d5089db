/*
 * Applies rule-driven parameter values to Revit elements in two ways. SolvePropertyOptions
 * repeatedly collects per-element property options from the document, deletes each element's
 * stored property-option entity and applies every condition whose rule holds under the current
 * option selections. SolveBatchPropertyOptions builds a list of affected elements for each enabled
 * batch option, adjusts it with explicit include and exclude lists, and applies the matching
 * conditions to each element. Both end in ApplyPropertyOptionCondition, which writes one built-in
 * parameter according to its storage type and adds failures to the shared failure-message list.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using GarbeRen.DataIsolation;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using Microsoft.VisualBasic.CompilerServices;
using OptionRule = GarbeRen.Common.OptionRule;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit;

/// <summary>
/// Solve methods for property options.
/// </summary>
public sealed partial class SolveTools
    {
        /// <summary>
        /// Property options.
        /// </summary>
        /// <param name="doc">The document.</param>
        /// <param name="OptSels">The option selection List.</param>
        /// <param name="pos">The property options.</param>
        public static void SolvePropertyOptions(Document doc, List<OptSel> OptSels, List<PropertyOpt> pos)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolvePropertyOptions)}");

            // The schema identifies the property-option entity that is deleted from each element
            // before its conditions are applied.
            SchemaDto schema = SchemaProvider.PropertyOptionSchema();
            // Passes alternate between elements outside groups and elements inside groups,
            // collecting again each time. The loop ends only when a pass over groups comes back empty,
            // so each pass must leave the elements it handled out of the next one.
            var collectMode = PropertyOptionCollectMode.ExcludeGroups;
            bool finished = false;
            while (!finished)
            {
                List<PropertyOpt> poList = OptionTools.GetPropertyOptions(doc, collectMode);

                // An empty ExcludeGroups pass does not stop the loop; only an empty GroupsOnly
                // pass does. With data outside groups only, the passes run ExcludeGroups (work),
                // GroupsOnly (empty) and then stop.
                if (poList.Count < 1 && collectMode == PropertyOptionCollectMode.GroupsOnly)
                {
                    finished = true;
                    break;
                }

                // Elements deleted by earlier work in this solve are no longer valid objects and
                // are dropped here.
                IEnumerable<PropertyOpt> poOnlyValid = poList.Where(po => po.Elem.IsValidObject).Select(po => po);

                foreach (var po in poOnlyValid)
                {
                    try
                    {
                        IElementDao dao = ElementDaoFactory.Create(po.Elem);
                        // The entity is removed even when no condition matches, so an element
                        // loses its stored option data whether or not any parameter changes.
                        IEntityDao existing = dao.GetEntity(schema);
                        if (existing.IsValid())
                            dao.DeleteEntity(schema);

                        // Every condition whose rule holds is applied in list order. When two of
                        // them target the same parameter, the later one's value is the one that
                        // remains.
                        var conditions = po.Conditions.Where(pc => OptionRule.SolveRule(OptSels, pc.Rule)).ToList();
                        conditions.ForEach(pco => ApplyPropertyOptionCondition(po.Elem, pco));
                    }
                    catch (System.ArgumentException argEx)
                    {
                        // Both handlers record a failure message and let the loop continue with
                        // the next element. Argument errors are logged as warnings and all other
                        // errors as errors.
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(argEx.StackTrace, "Error solving property option for Element with Id = " + po.Elem.Id.Value + " : " + argEx.Message));
                        Logger.LogWarning($"{nameof(SolveTools)}.{nameof(SolvePropertyOptions)}: Property option failed for Element {po.Elem.Id.Value}. Error: {argEx.Message}");
                    }
                    catch (System.Exception e)
                    {
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(e.StackTrace, "Error solving property option for Element with Id = " + po.Elem.Id.Value + " : " + e.Message));
                        Logger.LogError(nameof(SolvePropertyOptions), e);
                    }
                }

                // Switching the mode after every pass is what produces the alternation between
                // ungrouped and grouped elements.
                collectMode = collectMode == PropertyOptionCollectMode.ExcludeGroups ? PropertyOptionCollectMode.GroupsOnly : PropertyOptionCollectMode.ExcludeGroups;
            }
        }

        /// <summary>
        /// Solve batch property options.
        /// </summary>
        /// <param name="doc">The document.</param>
        /// <param name="OptSels">The template option selection List.</param>
        /// <param name="bpos">The batch property options.</param>
        public static void SolveBatchPropertyOptions(Document doc, List<OptSel> OptSels, List<BatchPropertyOpt> bpos)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveBatchPropertyOptions)}");

            foreach (BatchPropertyOpt bpo in bpos)
            {
                // Disabled batch options are skipped before any rule is evaluated.
                if (bpo.IsDisabled) continue;

                // At least one condition must hold before the affected elements are gathered.
                // Otherwise the whole batch option is skipped.
                bool conditionMet = false;
                foreach (PropertyOptCond pc in bpo.PropertyOpt.Conditions)
                {
                    if (OptionRule.SolveRule(OptSels, pc.Rule))
                    {
                        conditionMet = true;
                        break;
                    }
                }
                if (!conditionMet) continue;

                // Already checked before
                bpo.GetAffectedElements(doc, false);

                // Add included elements
                foreach (Element e in bpo.IncludedElems)
                {
                    // Invalid elements are ignored. An element is added only when no affected
                    // element already has its id, so the list never gains a duplicate.
                    if (!e.IsValidObject) continue;
                    IEnumerable<Element> elem = bpo.AffectedElems.Where(aff => aff.Id == e.Id);
                    if (elem.Count() < 1)
                        bpo.AffectedElems.Add(e);
                }

                // Remove excluded elements
                foreach (Element e in bpo.ExcludedElems)
                {
                    // Exclusions run after inclusions, so an element in both lists ends up
                    // excluded. Only the first element with a matching id is removed.
                    if (!e.IsValidObject) continue;
                    IEnumerable<Element> elem = bpo.AffectedElems.Where(aff => aff.Id == e.Id);
                    if (elem.Count() > 0)
                        bpo.AffectedElems.Remove(elem.First());
                }

                // Apply property option for all filtered elements
                foreach (PropertyOptCond pc in bpo.PropertyOpt.Conditions)
                {
                    // Every matching condition is applied to every affected element, in condition
                    // order.
                    if (OptionRule.SolveRule(OptSels, pc.Rule))
                    {
                        foreach (Element elem in bpo.AffectedElems)
                            ApplyPropertyOptionCondition(elem, pc);
                    }
                }
            }
        }

        /// <summary>
        /// Apply a single property option condition to an element's parameter.
        /// </summary>
        /// <param name="elem">The element.</param>
        /// <param name="cond">The property option condition.</param>
        private static void ApplyPropertyOptionCondition(Element elem, PropertyOptCond cond)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ApplyPropertyOptionCondition)}");

            // A missing or invalid parameter id leaves the element unchanged.
            if (cond.ParameterId == null || cond.ParameterId == ElementId.InvalidElementId) return;

            // The stored id value is cast to a built-in parameter, so only built-in parameters are
            // reached this way.
            Parameter p = elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value);
            // Missing or read-only parameters are skipped silently, with no failure message.
            if (p == null || p.IsReadOnly) return;

            Document doc = elem.Document;

            // An ElementId parameter whose condition has a null target matches none of the
            // branches below and is left unchanged.
            if (p.StorageType == StorageType.ElementId && cond.ElementId != null)
            {
                // The target must still exist in the element's own document. Otherwise a warning
                // is logged and, when the failure list is available, a message is added.
                if (cond.ElementId != ElementId.InvalidElementId && doc.GetElement(cond.ElementId) != null)
                {
                    elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(cond.ElementId);
                }
                else
                {
                    Logger.LogWarning($"{nameof(SolveTools)}.{nameof(ApplyPropertyOptionCondition)}: Target element {cond.ElementId} no longer exists for Element {elem.Id.Value}, Parameter {cond.ParameterId.Value}. Skipping.");
                    if (ExtApp.thisApp.sl != null)
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", $"Error solving property option for Element with Id = {elem.Id.Value} : Target Family or Type no longer exists in the document."));
                }
            }
            else if (p.StorageType == StorageType.Integer)
            {
                // Text such as "3" sets 3, while "3.5" or an empty value fails to parse and is
                // reported instead.
                if (int.TryParse(cond.OptValue, out int intVal))
                    elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(intVal);
                else
                {
                    Logger.LogWarning($"{nameof(SolveTools)}.{nameof(ApplyPropertyOptionCondition)}: Cannot convert OptValue '{cond.OptValue}' to Integer for Element {elem.Id.Value}, Parameter {cond.ParameterId.Value}. Skipping condition.");
                    if (ExtApp.thisApp.sl != null)
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", $"Error solving property option for Element with Id = {elem.Id.Value} : OptValue '{cond.OptValue}' is not a valid integer."));
                }
            }
            else if (p.StorageType == StorageType.Double)
            {
                // A leading "@" makes the value relative, added to the current one. An empty
                // `OptValue` is not relative.
                if (cond.OptValue.StartsWith("@", System.StringComparison.Ordinal))
                {
                    // The parameter is briefly set to the user value so that `SetValueString`
                    // converts its text into internal units. For example, a stored value of 10.0
                    // plus a parsed value of 0.5 gives 10.5. Text that does not parse leaves the
                    // value unchanged.
                    double originalValue = elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).AsDouble();
                    if (!elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).SetValueString(cond.OptValue.Substring(1))) return;
                    double userValue = elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).AsDouble();
                    double result = originalValue + userValue;
                    elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(result);
                }
                else
                {
                    // Without the "@" prefix, the text is interpreted through SetValueString,
                    // which converts it from display to internal units. Its boolean result is not
                    // checked, so text that does not parse produces no message.
                    elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).SetValueString(cond.OptValue);
                }
            }
            else if (p.StorageType == StorageType.String)
            {
                // For a View or Level whose parameter id equals the given fixed value, the name is
                // changed through the element's Name property rather than the parameter. All other
                // string parameters are set directly.
                if (elem is View view && p.Id.Value == -1005112L)
                {
                    view.Name = cond.OptValue;
                }
                else if (elem is Level level && p.Id.Value == -1008000L)
                {
                    level.Name = cond.OptValue;
                }
                else
                {
                    elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(cond.OptValue);
                }
            }
        }
    }
