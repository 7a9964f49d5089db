/*
 * Moves, rotates, mirrors or copies elements according to the first condition of each transform
 * option whose rule holds. The steps always run in the order rotate, mirror, translate, on one
 * list of element ids. A copy made by an earlier step replaces that list, so later steps act on
 * the copy. Pinned elements and nested components are left alone, and an exception ends work on
 * that option only.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Revit.Helpers;
using OptionRule = GarbeRen.Common.OptionRule;

namespace GarbeRen.Revit;

/// <summary>
/// Solve methods for transform options.
/// </summary>
public sealed partial class SolveTools
    {
        /// <summary>
        /// Transform options.
        /// </summary>
        /// <param name="doc">The document.</param>
        /// <param name="OptSels">The option selection List.</param>
        /// <param name="tros">The transform options.</param>
        public static void SolveTransformOptions(Document doc, List<OptSel> OptSels, List<TransformOpt> tros)
        {
            Logger.LogDebug($"{nameof(SolveTools)}.{nameof(SolveTransformOptions)}");

            foreach (var tro in tros)
            {
                try
                {
                    if(!tro.Elem.IsValidObject) continue;

                    foreach (var troCond in tro.Conditions)
                    {
                        // Check if Rule True.
                        if (OptionRule.SolveRule(OptSels, troCond.Rule))
                        {
                            // These checks do not depend on the condition. For an element that is
                            // pinned or nested, every later matching condition also skips it, so
                            // the element is never transformed.
                            if (tro.Elem.Pinned || ProjectTools.GetSuperComponent(tro.Elem) != null) continue;

                            List<ElementId> ListAffectedElementId = new();
                            ListAffectedElementId.Add(tro.Elem.Id);

                            if (troCond.Rotate && troCond.RotateAngle != 0 && troCond.RotatePlane1 != null && troCond.RotatePlane2 != null)
                            {
                                // The vertical rotation axis passes through the point where the
                                // lines of the two reference planes cross. When they do not cross,
                                // both the rotation and its copy are skipped.
                                var pnt = ProjectTools.GetIntersect(ProjectTools.GetLineFromRefPlane(troCond.RotatePlane1), ProjectTools.GetLineFromRefPlane(troCond.RotatePlane2));

                                if (pnt != null)
                                {
                                    if (troCond.Copy)
                                    {
                                        ListAffectedElementId = ElementTransformUtils.CopyElements(doc, ListAffectedElementId, new XYZ(0, 0, 0)).ToList();
                                        // Clearing Copy keeps the mirror and translate steps from
                                        // copying again. It also changes the condition object
                                        // itself.
                                        troCond.Copy = false;
                                    }

                                    Line axis = Line.CreateUnbound(pnt, new XYZ(0, 0, 1));

                                    //revit wants angle in radian
                                    ElementTransformUtils.RotateElements(doc, ListAffectedElementId, axis, troCond.RotateAngle / 180 * Math.PI);
                                }

                            }

                            if (troCond.Mirror && troCond.MirrorPlane != null)
                            {
                                if (troCond.Copy)
                                {
                                    // With Copy set, the mirrored copies replace the id list, and
                                    // the originals stay where they are.
                                    ListAffectedElementId = ElementTransformUtils.MirrorElements(doc, ListAffectedElementId, troCond.MirrorPlane.GetPlane(), troCond.Copy).ToList();
                                    troCond.Copy = false;
                                }
                                else
                                {
                                    ElementTransformUtils.MirrorElements(doc, ListAffectedElementId, troCond.MirrorPlane.GetPlane(), troCond.Copy);
                                }
                            }

                            // Translation is skipped when all three offsets are zero.
                            if (troCond.Translate && !(troCond.X.UserInputTypeDouble == 0 && troCond.Y.UserInputTypeDouble == 0 && troCond.Z.UserInputTypeDouble == 0))
                            {
                                // Each offset is converted to inches and then divided by 12,
                                // giving feet, the internal length unit of Revit. For example, 12
                                // inches becomes 1.0.
                                var vect = new XYZ(
                                    ConverterUnit.FromDisplayToInchesDouble(troCond.X.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12.0,
                                    ConverterUnit.FromDisplayToInchesDouble(troCond.Y.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12.0,
                                    ConverterUnit.FromDisplayToInchesDouble(troCond.Z.UserInputTypeDouble, doc.DisplayUnitSystem, UnitTypeId.Millimeters) / 12.0);

                                // A copy here leaves the elements in place and places a shifted
                                // copy. The ids it returns are not kept.
                                if (troCond.Copy) ElementTransformUtils.CopyElements(doc, ListAffectedElementId, vect);

                                else ElementTransformUtils.MoveElements(doc, ListAffectedElementId, vect);
                            }
                            // Only the first condition whose rule holds is acted on for each
                            // transform option.
                            break;
                        }
                    }
                }
                catch (Exception e)
                {
                    ProjectData.SetProjectError(e);
                    // Transform errors are ignored silently
                    ProjectData.ClearProjectError();
                }
            }
        }
    }
