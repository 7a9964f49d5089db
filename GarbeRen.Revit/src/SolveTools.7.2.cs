/*
 * Applies a user's option selections to a Revit document. Each public Solve method takes one kind
 * of option (linked files, transforms, element properties, batch properties, text notes). It tests
 * each condition's rule against the selections with OptionRule.SolveRule and edits the document
 * for the conditions that hold. Failures go to Logger and, when ExtApp.thisApp.sl is set, are also
 * added to its GarbeRenFailureMessages list so they can be reported together. The methods create,
 * move and change elements, so they must run inside an open Revit transaction.
 */
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.DataIsolation.DataSchema;
using GarbeRen.DataIsolation.DTOs;
using GarbeRen.DataIsolation.Interfaces;
using GarbeRen.PostHog;
using GarbeRen.Revit;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Newtonsoft.Json;
using PCON.Pipeline.Helper;
using PCON.Pipeline.SharedLib.Common.Extensions;
using QlmLic;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;
using System.Xml.Linq;
using FailureMessage = GarbeRen.Common.Models.FailureMessage;

namespace GarbeRen.Revit {
    public sealed partial class SolveTools {
        /// <summary>
        /// Hands each linked file condition whose rule holds to
        /// LinkedFileOptionService.ProcessLinkedFileOption, with the solved project directory and
        /// the preview flag. Unlike the transform solver, it does not stop at the first matching
        /// condition, so every matching condition of an option is processed. Nothing is caught
        /// here, so an exception from the service ends the whole call.
        /// </summary>
        public static void SolveLinkedFileOptions(Document doc, List<OptSel> OptSels, string lspecfile, ObservableCollection<RevitLinkModel> RevitLinks, List<LinkedFileOpt> glfo, bool IsPreviewSolve, OptSet ost = null, bool isMirror = false, UIApplication uiApp = null) {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveLinkedFileOptions)}");

            foreach (var lfo in glfo) {
                foreach (var lfc in lfo.Conditions) {
                    string projectDir;
                    // It is called with the same arguments for every condition.
                    projectDir = GarbeRenDefaults.GetSolvedProjectDir(doc, ost:ost, isMirror: isMirror).ToString();
                    if (!OptionRule.SolveRule(OptSels, lfc.Rule)) {
                        continue;
                    }

                    // if the linked element is constrained to another element, skip it
                    // This is because the linked file option is likely to be in conflict with the constraint
                    Element superElement = ProjectTools.GetSuperComponent(lfo.Elem);
                    if (lfo.Elem.Pinned || superElement != null) {
                        continue;
                    }

                    // The service receives the element as a one-item id list.
                    var elems = new List<ElementId>();
                    elems.Add(lfo.Elem.Id);

                    LinkedFileOptionService.ProcessLinkedFileOption(doc, lfo, lfc, RevitLinks, elems, projectDir, IsPreviewSolve, uiApp);
                }
            }
        }

        /// <summary>
        /// Copies, rotates, mirrors or moves each option's element according to the first condition
        /// whose rule holds. The loop breaks after that condition, so later matching conditions are
        /// ignored. An exception is logged and the method goes on with the next option.
        /// </summary>
        public static void SolveTransformOptions(Document doc, List<OptSel> OptSels, List<TransformOpt> tros) {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveTransformOptions)}");

            foreach (var tro in tros) {
                try {
                    // Deleted elements are skipped before any API call is made on them.
                    if (!tro.Elem.IsValidObject) {
                        continue;
                    }

                    foreach (var trocond in tro.Conditions) {
                        if (OptionRule.SolveRule(OptSels, trocond.Rule)) {
                            // if the transform element is pinned or constrained, skip it
                            // This is because the transform is likely to be in conflict with the pin or constraint
                            Element superElement = ProjectTools.GetSuperComponent(tro.Elem);
                            // For a pinned or nested element this only moves on to the next
                            // condition, which meets the same check, so such an element is never
                            // transformed.
                            if (tro.Elem.Pinned || superElement != null) {
                                continue;
                            }

                            var elems = new List<ElementId>();
                            elems.Add(tro.Elem.Id);

                            // The rotation centre is where the two reference planes cross. A zero
                            // angle or a missing plane skips rotation, and so do planes that do
                            // not intersect.
                            if (trocond.Rotate && trocond.RotateAngle != 0d && trocond.RotatePlane1 != null && trocond.RotatePlane2 != null) {
                                var intersect = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(trocond.RotatePlane1), ProjectTools.GetLineFromRefPlane(trocond.RotatePlane2));
                                if (intersect != null) {
                                    // The copy is made in place with a zero offset and elems then
                                    // holds the copies. Copy is cleared on the condition itself,
                                    // so mirroring and translation act on those copies without
                                    // copying again. The cleared flag stays on the condition
                                    // object for any later use of it.
                                    if (trocond.Copy) {
                                        elems = (List<ElementId>)ElementTransformUtils.CopyElements(doc, elems, new XYZ(0d, 0d, 0d));
                                        trocond.Copy = false;
                                    }

                                    // The axis is vertical through the intersection point, so the
                                    // rotation happens in plan. The angle is stored in degrees, so
                                    // 90 becomes 90 / 180 × π = π/2 radians.
                                    var gLine = Line.CreateUnbound(intersect, new XYZ(0d, 0d, 1d));
                                    ElementTransformUtils.RotateElements(doc, elems, gLine, trocond.RotateAngle / 180.0 * Math.PI);
                                }
                            }

                            if (trocond.Mirror && trocond.MirrorPlane != null) {
                                // When no earlier step copied, mirroring makes the copy and elems
                                // switches to the mirrored copies, so translation moves them
                                // instead of copying again.
                                if (trocond.Copy) {
                                    elems = (List<ElementId>)ElementTransformUtils.MirrorElements(doc, elems, trocond.MirrorPlane.GetPlane(), trocond.Copy);
                                    trocond.Copy = false;
                                } else {
                                    // Otherwise the elements in elems, either the originals or the
                                    // copies from rotation, are mirrored in place.
                                    ElementTransformUtils.MirrorElements(doc, elems, trocond.MirrorPlane.GetPlane(), trocond.Copy);
                                }
                            }

                            if (trocond.Translate) {
                                // An all-zero offset skips translation, even when Copy is still
                                // set.
                                if (trocond.X.UserInputTypeDouble != 0d || trocond.Y.UserInputTypeDouble != 0d || trocond.Z.UserInputTypeDouble != 0d) {
                                    // Each component is converted from display units to inches by
                                    // ConverterUnit, then divided by 12 to give feet, the internal
                                    // length unit of the Revit API.
                                    var offset = new XYZ(ConverterUnit.FromDisplayToInchesDouble(trocond.X.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12d, ConverterUnit.FromDisplayToInchesDouble(trocond.Y.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12d, ConverterUnit.FromDisplayToInchesDouble(trocond.Z.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12d);
                                    // If Copy is still set here, no earlier step copied. The
                                    // copies are placed at the offset, the originals stay put, and
                                    // the new ids are not kept.
                                    if (trocond.Copy) {
                                        ElementTransformUtils.CopyElements(doc, elems, offset);
                                    } else {
                                        ElementTransformUtils.MoveElements(doc, elems, offset);
                                    }
                                }
                            }

                            break;
                        }
                    }
                } catch (Exception ex) {
                    Logger.LogError(nameof(SolveTransformOptions), ex);
                }
            }
        }

        /// <summary>
        /// Sets parameter values from property options stored on elements. Options are collected
        /// from the document by OptionTools.GetPropertyOptions, alternating between elements
        /// outside groups and elements inside groups. All conditions whose rule holds are applied
        /// to each element in order, so a later condition can overwrite what an earlier one set on
        /// the same parameter.
        /// </summary>
        public static void SolvePropertyOptions(Document doc, List<OptSel> OptSels, List<PropertyOpt> pos) {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolvePropertyOptions)}");

            // The schema identifies the stored property option data, and its entity is removed
            // from each element as that element is processed.
            var schema = SchemaProvider.PropertyOptionSchema();
            var mode = PropertyOptionCollectMode.ExcludeGroups;

            bool completed = false;
            // The loop alternates between elements outside groups and elements in groups, and
            // stops only when a pass over grouped elements collects no property options. It ends because every
            // processed element has its schema entity deleted, so it is not collected again on the
            // next pass.
            while (!completed) {
                var poLst = OptionTools.GetPropertyOptions(doc, mode);
                // An empty pass over ungrouped elements does not end the loop; it only switches
                // mode, so grouped elements are always visited at least once. With 3 ungrouped
                // options and no grouped ones, pass 1 handles the 3, pass 2 finds nothing, and the
                // loop ends.
                if (poLst.Count < 1 && mode == PropertyOptionCollectMode.GroupsOnly) {
                    completed = true;
                } else {
                    // Elements deleted since collection are skipped.
                    foreach (PropertyOpt po in poLst.Where((po) => po.Elem.IsValidObject).Select((po) => po)) {
                        try {
                            IElementDao eDao = ElementDaoFactory.Create(po.Elem);
                            IEntityDao entDao = eDao.GetEntity(schema);
                            // The entity is deleted before any condition is applied, so an element
                            // whose conditions fail is still not collected again.
                            if (entDao.IsValid())
                                eDao.DeleteEntity(schema);
                            List<PropertyOptCond> cs = po.Conditions.Where((pc) => OptionRule.SolveRule(OptSels, pc.Rule)).ToList();
                            cs.ForEach((pc) => {
                                var fromType = pc.FromType;
                                // When the parameter id is not a built-in parameter and the option
                                // sits on an element type, GetTargetElement is asked for the
                                // target with fromType false.
                                if (pc.ParameterId.TryToBuiltInParameter() == BuiltInParameter.INVALID_VALUE_BUILTINPARAMETER
                                    && po.Elem is ElementType) {
                                    fromType = false;
                                }

                                Element targetElem = pc.GetTargetElement(fromType, doc);

                                // A missing target only skips this condition. The return leaves
                                // the lambda, not the method, so the element's other conditions
                                // still run.
                                if (targetElem == null) {
                                    Logger.LogWarning($"{nameof(SolveTools)}.{nameof(SolvePropertyOptions)}: Type/Family or Element is not valid or not found for Element {po.Elem.Id.Value}, Parameter {pc.ParameterId}. Skipping condition.");

                                    if (ExtApp.thisApp.sl != null) {
                                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", $"Error solving property option for Element with Id = {po.Elem.Id.Value} : Target Family or Type no longer exists in the document."));
                                    }

                                    return;
                                }

                                try {

                                    long paramId = pc.ParameterId.Value;

                                    // The name marker id is not used directly; GetNameMarkerPid
                                    // supplies the id to look up on the target element.
                                    if (pc.ParameterId.Value == ParaInfo.Identifier.NameMarker) {
                                        paramId = GetNameMarkerPid(targetElem);
                                    }

                                    // Any exception from looking up or setting the parameter is
                                    // caught below and reported for this condition only.
                                    Parameter p = targetElem.GetParameterFromId(paramId);

                                    p.Set(pc.OptValue);
                                } catch (Exception ex) {
                                    Logger.LogWarning($"{nameof(SolveTools)}.{nameof(SolvePropertyOptions)}: Property option failed for Element {po.Elem.Id.Value}. Error: {ex.Message}");
                                    if (ExtApp.thisApp.sl != null) {
                                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, $"Error solving property option for Element with Id = {po.Elem.Id.Value} : {ex.Message}"));
                                    }
                                }
                            });


                        } catch (ArgumentException argEx) {
                            // Argument errors are logged as warnings and all other errors as
                            // errors. Both are added to the failure list, and the loop goes on
                            // with the next option.
                            if (ExtApp.thisApp.sl != null)
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(argEx.StackTrace, $"Error solving property option for Element with Id = {po.Elem.Id.Value} : {argEx.Message}"));
                            Logger.LogWarning($"{nameof(SolveTools)}.{nameof(SolvePropertyOptions)}: Property option failed for Element {po.Elem.Id.Value}. Error: {argEx.Message}");

                        } catch (Exception ex) {
                            if (ExtApp.thisApp.sl != null)
                                ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage(ex.StackTrace, $"Error solving property option for Element with Id = {po.Elem.Id.Value} : {ex.Message}"));
                            Logger.LogError(nameof(SolvePropertyOptions), ex);
                        }
                    }

                    // Switching mode after every pass that does not finish means ungrouped and
                    // grouped elements are collected in turn until a grouped pass finds nothing.
                    if (mode == PropertyOptionCollectMode.ExcludeGroups) {
                        mode = PropertyOptionCollectMode.GroupsOnly;
                    } else {
                        mode = PropertyOptionCollectMode.ExcludeGroups;
                    }
                }
            }
        }

        /// <summary>
        /// Applies each enabled batch option that has a condition that holds. The target set comes
        /// from GetAffectedElements plus the option's explicit include and exclude lists.
        /// Exceptions are not caught here, so one from ApplyPropertyOptionCondition ends the whole
        /// method.
        /// </summary>
        public static void SolveBatchPropertyOptions(Document doc, List<OptSel> OptSels, List<BatchPropertyOpt> bpos) {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveBatchPropertyOptions)}");
            foreach (BatchPropertyOpt bpo in bpos) {
                if (bpo.IsDisabled)
                    continue;

                // This first pass only decides whether any condition holds; the conditions are
                // evaluated again when values are applied.
                var activate = false;
                foreach (PropertyOptCond pc in bpo.PropertyOpt.Conditions) {
                    if (OptionRule.SolveRule(OptSels, pc.Rule)) {
                        activate = true;
                        break;
                    }
                }

                if (!activate)
                    continue;

                bpo.GetAffectedElements(doc, false);
                foreach (var ie in bpo.IncludedElems) {
                    if (!ie.IsValidObject)
                        continue;

                    // An included element is added only if no element with the same Id is already
                    // affected, so nothing is added twice.
                    var aes = bpo.AffectedElems.Where((ae) => ie.Id == ae.Id);
                    if (aes.Count() < 1)
                        bpo.AffectedElems.Add(ie);
                }

                // Exclusion runs after inclusion, so an element in both lists ends up excluded.
                foreach (var ee in bpo.ExcludedElems) {
                    if (!ee.IsValidObject)
                        continue;

                    // ToList takes a snapshot, because removing from AffectedElems while
                    // enumerating the lazy query over it would throw.
                    var aes = bpo.AffectedElems.Where((ae) => ee.Id == ae.Id);
                    foreach (var ae in aes.ToList())
                        bpo.AffectedElems.Remove(ae);
                }

                // Each condition that holds is applied to every affected element in turn. With two
                // matching conditions on the same parameter, the later one wins.
                foreach (PropertyOptCond pc in bpo.PropertyOpt.Conditions) {
                    if (OptionRule.SolveRule(OptSels, pc.Rule)) {
                        foreach (var affectedElem in bpo.AffectedElems) {
                            ApplyPropertyOptionCondition(affectedElem, pc);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Writes one condition's value into a parameter of elem, converting OptValue according to
        /// the parameter's storage type. The parameter is found by casting the condition's id to
        /// BuiltInParameter. A null or read-only parameter, or storage type None, leaves the
        /// element unchanged and adds no message.
        /// </summary>
        private static void ApplyPropertyOptionCondition(Element elem, PropertyOptCond cond) {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(ApplyPropertyOptionCondition)}");

            if (cond.ParameterId == null || cond.ParameterId == ElementId.InvalidElementId)
                return;

            Parameter par = elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value);
            if (par == null || par.IsReadOnly)
                return;

            Document doc = elem.Document;
            // If the parameter stores an element id but cond.ElementId is null, none of the
            // branches below matches and nothing is set.
            if (par.StorageType == StorageType.ElementId && cond.ElementId != null) {
                // The referenced element must still exist in the document; a deleted type or
                // family is reported instead of written.
                if (cond.ElementId != ElementId.InvalidElementId && doc.GetElement(cond.ElementId) != null) {
                    elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(cond.ElementId);
                } else {
                    Logger.LogWarning($"{nameof(SolveTools)}.{nameof(ApplyPropertyOptionCondition)}: Target element {cond.ElementId} no longer exists for Element {elem.Id.Value}, Parameter {cond.ParameterId.Value}. Skipping.");
                    if (ExtApp.thisApp.sl != null) {
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", $"Error solving property option for Element with Id = {elem.Id.Value} : Target Family or Type no longer exists in the document."));
                    }
                }
            } else if (par.StorageType == StorageType.Integer) {
                int intVal;
                // OptValue must be a plain integer string: "1" sets 1, while text such as "1.5" is
                // reported and skipped.
                if (int.TryParse(cond.OptValue, out intVal)) {
                    elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(intVal);
                } else {
                    Logger.LogWarning($"{nameof(SolveTools)}.{nameof(ApplyPropertyOptionCondition)}: Cannot convert OptValue '{cond.OptValue}' to Integer for Element {elem.Id.Value}, Parameter {cond.ParameterId.Value}. Skipping condition.");
                    if (ExtApp.thisApp.sl != null) {
                        ExtApp.thisApp.sl.GarbeRenFailureMessages.Add(new FailureMessage("", $"Error solving property option for Element with Id = {elem.Id.Value} : OptValue '{cond.OptValue}' is not a valid integer."));
                    }
                }
            } else if (par.StorageType == StorageType.Double) {
                // An OptValue starting with "@" is a relative change: the rest is parsed in
                // display units through SetValueString, read back in internal units, and added to
                // the value the parameter had before. For example, if the length was 10 ft and
                // OptValue is "@2'", the parameter ends at 12 ft. An empty OptValue is not
                // treated as relative.
                if (cond.OptValue.StartsWith("@", StringComparison.Ordinal)) {
                    var currVal = elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).AsDouble();
                    // SetValueString is used only to convert the text into internal units; the
                    // real value is written by the Set below, so the order of reading currVal
                    // first matters. Text that does not parse leaves the value unchanged.
                    if (!elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).SetValueString(cond.OptValue.Substring(1)))
                        return;
                    var newVal = elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).AsDouble();
                    var tgtVal = currVal + newVal;
                    elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(tgtVal);
                } else {
                    // Without "@", the text is parsed in display units and set directly. The
                    // result is not checked, so text that does not parse leaves the value as it
                    // was.
                    elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).SetValueString(cond.OptValue);
                }
            } else if (par.StorageType == StorageType.String) {
                // Revit has different parameter ids for renaming views or levels,
                // therefore using IDs here wouldn't work out
                // instead, we have to check if the given element is a View or Level, and the parameter is a "Name" property
                if (elem is View && par.Id.Value == ParaInfo.Identifier.ViewName) {
                    var v = (View)elem;
                    v.Name = cond.OptValue;
                } else if (elem is Level && par.Id.Value == ParaInfo.Identifier.LevelName) {
                    var lvl = (Level)elem;
                    lvl.Name = cond.OptValue;
                } else if (elem.IsFamilyInstance() && par.Id.Value == ParaInfo.Identifier.NameMarker) {
                    // For a family instance, the name marker is written on its family type, so
                    // every instance of that type shows the new value.
                    var instElem = (FamilyInstance)elem;
                    var famType = instElem.GetFamilyType();
                    famType.get_Parameter(ParaInfo.Identifier.NameMarker).Set(cond.OptValue);


                } else {
                    // Any other text parameter receives OptValue unchanged.
                    elem.get_Parameter((BuiltInParameter)cond.ParameterId.Value).Set(cond.OptValue);
                }
            }

        }

        /// <summary>
        /// Rewrites the text of text notes whose option conditions hold. The options are collected
        /// from the document by OptionTools.GetTextOptions. Every matching condition applies in
        /// order, each starting from the text the previous one left.
        /// </summary>
        public static void SolveTextOptions(Document doc, List<OptSel> OptSels, List<TextOpt> tos) {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveTextOptions)}");
            foreach (TextOpt to in OptionTools.GetTextOptions(doc)) {
                try {
                    if (!to.Elem.IsValidObject) {
                        continue;
                    }

                    foreach (TextOptCond cond in to.Conditions) {
                        if (OptionRule.SolveRule(OptSels, cond.Rule)) {
                            // An element that is not a TextNote makes this cast throw; the error
                            // is logged and that option is skipped.
                            var tn = (TextNote)to.Elem;
                            // Prefix "A-", ReplaceText false, Suffix "-B" and note text " 101 "
                            // give "A-101-B". With ReplaceText true and Text "X", the result is
                            // "A-X-B". A null or empty prefix or suffix adds nothing.
                            var s = "";
                            if (!string.IsNullOrEmpty(cond.Prefix))
                                s += cond.Prefix;
                            if (cond.ReplaceText)
                                s += cond.Text;
                            else
                                s += tn.Text.Trim();
                            if (!string.IsNullOrEmpty(cond.Suffix))
                                s += cond.Suffix;
                            tn.Text = s;
                        }
                    }
                } catch (Exception ex) {
                    // Errors are logged per option, and the loop continues with the next text
                    // option.
                    Logger.LogError(nameof(SolveTextOptions), ex);
                }
            }
        }
    }
}
