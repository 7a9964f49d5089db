/*
 * Turns interior auto-dimension detail lines in a plan view into wall dimensions. For each line,
 * ProcessInteriorAutoDimensionLines resolves its optional offset line and finds whether it runs
 * horizontally or vertically. It keeps only walls running across it, and gathers face references
 * from walls whose axis overlaps the line plus those coincident with it.
 * CreateAndProcessIntAutoDim builds one dimension through the sorted references, works out which
 * side its extents lean to, hides segments and, if enabled, relocates segment text. The helper
 * lines are deleted afterwards; the other public helpers prepare view-model settings and classify
 * lines.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit
{
    public class InteriorDimensionManager
    {
        public InteriorDimensionManager()
        {
        }

        /// <summary>
        /// Each line is handled in its own try block, so a failure is logged as a warning and the
        /// loop moves on; the line and its offset line are then left in place, because deletion is
        /// the last step inside the try.
        /// </summary>
        public static void ProcessInteriorAutoDimensionLines(Autodesk.Revit.DB.Document doc, ViewModel vm, Autodesk.Revit.DB.ViewPlan vp, List<Autodesk.Revit.DB.CurveElement> qIntAutoDimLines, List<GarbeRen.Revit.Models.WallModel> WallModels, List<GarbeRen.Revit.Models.WallTypeModel> WallTypeDimModes, string[] HideValues)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(ProcessInteriorAutoDimensionLines)}");
            foreach (CurveElement intAutoDimLine in qIntAutoDimLines)
            {
                try
                {
                    Element refLine = doc.GetElement(intAutoDimLine.Id);
                    IntAutoDimLine iadl = AutoDimTools.GetIntAutoDimLine(intAutoDimLine, false);

                    // Only lines with Orientation.None are dimensioned here; lines that carry an
                    // exterior orientation are skipped.
                    if (iadl.ExteriorOrientation != Orientation.None)
                    {
                        continue;
                    }

                    // GetOrientation reads a spline's direction from its offset line, so a spline
                    // with no offset line id is skipped.
                    if (IsSplineWithoutValidOffset(refLine as CurveElement, iadl))
                    {
                        continue;
                    }

                    var offsetLine = GetOffsetCurveElement(doc, iadl);
                    Autodesk.Revit.DB.Line dimLine = null;
                    // Without an offset line, the drawn line itself serves as the dimension line,
                    // the curve tested against walls and the element deleted at the end.
                    if (offsetLine == null)
                    {
                        dimLine = Autodesk.Revit.DB.Line.CreateBound(intAutoDimLine.GeometryCurve.GetEndPoint(0), intAutoDimLine.GeometryCurve.GetEndPoint(1));
                        offsetLine = intAutoDimLine;
                    }
                    else
                    {
                        dimLine = Autodesk.Revit.DB.Line.CreateBound(offsetLine.GeometryCurve.GetEndPoint(0), offsetLine.GeometryCurve.GetEndPoint(1));
                    }

                    (bool Horz, bool Vert) orientation = GetOrientation(refLine as CurveElement, offsetLine);

                    // A line that is neither horizontal nor vertical within Revit's tolerance, or
                    // that is neither a detail line nor a spline, gets no dimension.
                    if (!orientation.Horz && !orientation.Vert)
                    {
                        continue;
                    }

                    List<WallModel> filterWMs = new List<WallModel>();

                    // A horizontal dimension line measures across vertical walls and vice versa; a
                    // line from (0,5) to (20,5) keeps only walls whose IsVert is set. The filter
                    // returns a new list, so later removals leave WallModels untouched.
                    filterWMs = FilterWallModelsByOrientation(WallModels, orientation.Horz, orientation.Vert);

                    var wallFaceModels = new List<GarbeRen.Revit.Models.WallFaceModel>();
                    List<GarbeRen.Revit.Models.WallModel> removeWalls = new List<GarbeRen.Revit.Models.WallModel>();

                    // The Z of the drawn line's start point is the plane into which wall curves
                    // are projected for the overlap test and the coincident search.
                    double DimLineZ = intAutoDimLine.GeometryCurve.GetEndPoint(0).Z;
                    CollectIntersectingWallFaceModels(doc, offsetLine, filterWMs, WallTypeDimModes, vm, orientation.Horz, DimLineZ, ref wallFaceModels, ref removeWalls);
                    // Walls already turned into face models by the overlap test are dropped, so
                    // the coincident search does not visit them again.
                    removeWalls.ForEach(wm => filterWMs.Remove(wm));
                    var coincidentWallFaceModels = WallFaceModelManager.GetCoincidentWallFaceModels(doc, filterWMs, intAutoDimLine, WallTypeDimModes, vm, orientation.Horz, DimLineZ);
                    wallFaceModels.AddRange(coincidentWallFaceModels);

                    CreateAndProcessIntAutoDim(doc, vm, vp, dimLine, wallFaceModels, orientation.Horz, HideValues);

                    // Clean up
                    ProjectTools.SafeDeleteElements(doc, new Element[] { intAutoDimLine, offsetLine });
                }
                catch (Exception ex)
                {
                    Exception exLog = ex;
                    Logger.LogWarning(exLog);
                }
            }
        }

        /// <summary>
        /// Horizontal takes precedence when both flags are set; with neither set the result is
        /// empty.
        /// </summary>
        private static List<GarbeRen.Revit.Models.WallModel> FilterWallModelsByOrientation(List<GarbeRen.Revit.Models.WallModel> wallModels, bool horz, bool vert)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(FilterWallModelsByOrientation)}");
            if (horz)
            {
                return wallModels.Where(wm => wm.IsVert).ToList();
            }
            else if (vert)
            {
                return wallModels.Where(wm => wm.IsHorz).ToList();
            }
            else
            {
                return new List<GarbeRen.Revit.Models.WallModel>();
            }
        }

        /// <summary>
        /// Results come back through the two ref lists. A wall that throws is logged and skipped
        /// while the rest continue, and a null offset line adds nothing.
        /// </summary>
        private static void CollectIntersectingWallFaceModels(Autodesk.Revit.DB.Document doc, Autodesk.Revit.DB.CurveElement ceOffsetLine, List<GarbeRen.Revit.Models.WallModel> qWallModels, List<GarbeRen.Revit.Models.WallTypeModel> WallTypeDimModes, ViewModel vm, bool Horz, double DimLineZ, ref List<WallFaceModel> WallFaceModels, ref List<WallModel> RemoveWalls)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(CollectIntersectingWallFaceModels)}");

            if (ceOffsetLine == null) return;

            foreach (GarbeRen.Revit.Models.WallModel wm in qWallModels)
            {
                try
                {
                    var startPoint = wm.curve.GetEndPoint(0);
                    var endPoint = wm.curve.GetEndPoint(1);

                    // Both wall endpoints are moved to the dimension line's Z so the overlap test
                    // compares curves in one plane; a wall from (2,0,0) to (2,8,0) with DimLineZ 3
                    // becomes (2,0,3)-(2,8,3).
                    XYZ startXYZ = new XYZ(startPoint.X, startPoint.Y, DimLineZ);
                    XYZ endXYZ = new XYZ(endPoint.X, endPoint.Y, DimLineZ);
                    Autodesk.Revit.DB.Line line = Autodesk.Revit.DB.Line.CreateBound(startXYZ, endXYZ);

                    if (WallFaceModelManager.CurvesOverlap(ceOffsetLine.GeometryCurve, line))
                    {
                        // Each overlapping wall gets its own WallFaceModelManager, whose faces are
                        // appended to the shared result, and the wall is recorded for removal.
                        var wfm = new WallFaceModelManager(0);
                        wfm.AddWallFaceModels(doc, wm, WallTypeDimModes, vm, Horz);

                        lock (WallFaceModels)
                        {
                            WallFaceModels.AddRange(wfm.WallFaceModels);
                        }

                        lock (RemoveWalls)
                        {
                            RemoveWalls.Add(wm);
                        }
                    }
                }
                catch (Exception ex)
                {
                    Exception exLog = ex;
                    Logger.LogWarning(exLog);
                }
            }
        }

        private static void CreateAndProcessIntAutoDim(Autodesk.Revit.DB.Document doc, GarbeRen.Revit.Models.ViewModel vm, Autodesk.Revit.DB.ViewPlan vp, Autodesk.Revit.DB.Line dimLine, List<GarbeRen.Revit.Models.WallFaceModel> WallFaceModels, bool Horz, string[] HideValues)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(CreateAndProcessIntAutoDim)}");
            // A dimension needs at least two references, so with zero or one face nothing is
            // created.
            if (WallFaceModels.Count < 2) return;

            List<GarbeRen.Revit.Models.WallFaceModel> sortedWallFaceModels = new List<GarbeRen.Revit.Models.WallFaceModel>();
            // References are appended in the order SortWallFaceModelsByOrientation returns for
            // this orientation, which fixes the segment order of the new dimension.
            sortedWallFaceModels = WallFaceModelManager.SortWallFaceModelsByOrientation(WallFaceModels, Horz);
            ReferenceArray refArray = new Autodesk.Revit.DB.ReferenceArray();
            foreach (GarbeRen.Revit.Models.WallFaceModel wfm in sortedWallFaceModels)
                refArray.Append(wfm.refCore);

            var DimensionModel = new GarbeRen.Revit.Models.DimensionModel(doc, (Autodesk.Revit.DB.ViewPlan)vm.View, doc.Create.NewDimension(vp, dimLine, refArray, vm.AutoDimInteriorType), Horz);
            // The side is taken from the bounding box of the newly created dimension, before any
            // segments are hidden.
            Orientation ornt = GetOrientationFromBoundingBox(Horz, DimensionModel, dimLine, vm);
            AutoDimTools.HideDimensionSegments(doc, (Autodesk.Revit.DB.ViewPlan)vm.View, ref DimensionModel, HideValues);
            CleanupIntAutoDims(doc, vm, DimensionModel, ornt);
        }

        private static void CleanupIntAutoDims(Autodesk.Revit.DB.Document doc, ViewModel vm, DimensionModel dm, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(CleanupIntAutoDims)}");
            // Relocation runs only when the view model enables it.
            if (!vm.IntAutoDimRelocateDims) return;
            View view = vm.View;

            try
            {
                if (dm != null)
                {
                    List<DimensionSegmentModel> qDimSegs = null;

                    // Segments are ordered by text position along the dimension's axis, X for
                    // horizontal orientations and Y otherwise.
                    if (AutoDimTools.IsHorizontal(ornt))
                    {
                        qDimSegs = dm.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.X).ToList();
                    }
                    else
                    {
                        qDimSegs = dm.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.Y).ToList();
                    }

                    // The counter grows in both branches, so it always equals the index of the
                    // current segment, and neighbours are read by that index.
                    var hiddenCount = 0;

                    foreach (DimensionSegmentModel dmTmp in qDimSegs)
                    {
                        if (dmTmp.IsHidden)
                        {
                            hiddenCount++;
                        }
                        else
                        {
                            DimensionSegmentModel dmNext = null;
                            DimensionSegmentModel dmNextNext = null;

                            // For three segments, the middle one (index 1) gets qDimSegs[0] as
                            // dmNext and qDimSegs[2] as dmNextNext; the first gets no dmNext and
                            // the last no dmNextNext.
                            if (hiddenCount > 0)
                                dmNext = qDimSegs[hiddenCount - 1];

                            if (hiddenCount < qDimSegs.Count - 1)
                                dmNextNext = qDimSegs[hiddenCount + 1];

                            // The width factor is held as a string and converted with the Visual
                            // Basic runtime conversion, which throws on text it cannot parse; such
                            // an error lands in the catch below.
                            AutoDimTools.RelocateDimensionSegment(doc, vm, dm, dmTmp, dmNext, dmNextNext, null, null, Conversions.ToDouble(vm.IntAutoDimRelocateWidthFactor), ornt: ornt);

                            hiddenCount++;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Exception exLog = ex;
                // Unlike the per-line and per-wall warnings, a failure here shows an error dialog
                // and is logged at error level.
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("executing Cleanup IntAutoDims process");
                Logger.LogError("CleanupIntAutoDims", exLog);
            }
        }


        private static Orientation GetOrientationFromBoundingBox(bool Horz, GarbeRen.Revit.Models.DimensionModel dm, Autodesk.Revit.DB.Line dimLine, GarbeRen.Revit.Models.ViewModel vm)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(GetOrientationFromBoundingBox)}");
            var bb = dm.Dimension.get_BoundingBox(vm.View);
            Orientation ornmt = Orientation.None;

            if (Horz)
            {
                // The side with more extent wins: with the line at Y 10 and the box spanning 9 to
                // 13, 3 above beats 1 below, giving Front.
                if (bb.Max.Y - dimLine.GetEndPoint(0).Y > dimLine.GetEndPoint(0).Y - bb.Min.Y)
                    ornmt = Orientation.Front;
                else
                {
                    ornmt = Orientation.Back;
                }
            }
            else
            {
                // With the line at X 5 and the box spanning 2 to 6, 3 to the left beats 1 to the
                // right, giving Right.
                if ((dimLine.GetEndPoint(0).X - bb.Min.X) > (bb.Max.X - dimLine.GetEndPoint(0).X))
                    ornmt = Orientation.Right;
                else
                {
                    ornmt = Orientation.Left;
                }
            }

            return ornmt;
        }
        public static void EnsureInteriorAutoDimViewModelInitialized(Autodesk.Revit.DB.Document doc, ViewModel vm, DimensionType defaultAutoDimInteriorType, string intAutoDimHideDims, bool intAutoDimRelocateDims, string intAutoDimRelocateWidthFactor)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(EnsureInteriorAutoDimViewModelInitialized)}");
            if (vm == null) return;

            // Settings are loaded first; an existing interior dimension type marks the view as
            // checked, otherwise the passed default type is assigned.
            vm.GetAutoDimSettings(doc);

            if (vm.AutoDimInteriorType == null)
                vm.AutoDimInteriorType = defaultAutoDimInteriorType;
            else
            {
                vm.IsChecked = true;
            }

            // The passed values apply only when IsChecked is explicitly false: a null IsChecked
            // negates to null, which ?? turns into false.
            if ((!vm.IsChecked ?? false) == true)
            {
                vm.IntAutoDimHideDims.UserInputTypeString = intAutoDimHideDims;
                vm.IntAutoDimRelocateDims = intAutoDimRelocateDims;
                vm.IntAutoDimRelocateWidthFactor = intAutoDimRelocateWidthFactor;
            }
        }

        public static Autodesk.Revit.DB.CurveElement GetOffsetCurveElement(Autodesk.Revit.DB.Document doc, IntAutoDimLine iadl)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(GetOffsetCurveElement)}");
            if (doc == null) return null;

            // Null comes back when the document or line info is missing, when the offset id is
            // null or invalid, or when the element is not a CurveElement.
            if (iadl != null && iadl.OffsetLineId != null && iadl.OffsetLineId != Autodesk.Revit.DB.ElementId.InvalidElementId)
            {
                return doc.GetElement(iadl.OffsetLineId) as CurveElement;
            }

            return null;
        }

        public static bool IsSplineWithoutValidOffset(Autodesk.Revit.DB.CurveElement refLine, IntAutoDimLine iadl)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(IsSplineWithoutValidOffset)}");
            // True only for a detail spline whose offset line id is null or invalid; every other
            // curve type yields false.
            return refLine is Autodesk.Revit.DB.DetailNurbSpline && (iadl.OffsetLineId == null || iadl.OffsetLineId == Autodesk.Revit.DB.ElementId.InvalidElementId);
        }
        public static (bool Horz, bool Vert) GetOrientation(Autodesk.Revit.DB.CurveElement curve, Autodesk.Revit.DB.CurveElement offsetCurve = null)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(GetOrientation)}");
            XYZ p1, p2;
            // Detail lines use their own endpoints and splines those of their offset curve; any
            // other curve, or a spline without one, counts as neither direction.
            if (curve is DetailLine)
            {
                p1 = curve.GeometryCurve.GetEndPoint(0);
                p2 = curve.GeometryCurve.GetEndPoint(1);
            }
            else if (curve is DetailNurbSpline && offsetCurve != null)
            {
                p1 = offsetCurve.GeometryCurve.GetEndPoint(0);
                p2 = offsetCurve.GeometryCurve.GetEndPoint(1);
            }
            else
            {
                return (false, false);
            }

            // Equal Y within Revit's tolerance means horizontal, so (0,5,0)-(10,5,0) gives
            // (true,false); equal X means vertical. Y is tested first, so a zero-length line
            // reports horizontal.
            if (new XYZ(0, p1.Y, 0).IsAlmostEqualTo(new XYZ(0, p2.Y, 0)))
                return (true, false);
            else if (new XYZ(p1.X, 0, 0).IsAlmostEqualTo(new XYZ(p2.X, 0, 0)))
                return (false, true);
            else
                return (false, false);
        }
    }
}
