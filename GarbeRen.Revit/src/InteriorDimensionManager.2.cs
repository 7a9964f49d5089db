/*
 * Turns each interior auto-dimension reference line into a Revit dimension across the walls it
 * crosses. For each line, it uses the linked offset line if there is one, works out whether the
 * line is horizontal or vertical, and keeps only the walls running the other way. It then gathers
 * face models from walls that overlap the line at its elevation, adds coincident face models from
 * the remaining walls, and builds a dimension through their core references. Afterwards it hides
 * segments and can move segment text, then deletes the reference and offset lines.
 * EnsureInteriorAutoDimViewModelInitialized separately fills in default interior settings on the
 * view model.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    public class InteriorDimensionManager
    {
        /// <summary>
        /// Each reference line is handled on its own: any exception is logged as a warning and the
        /// loop moves on. The shared WallModels list is only read, because every line works on its
        /// own filtered copy.
        /// </summary>
        public static void ProcessInteriorAutoDimensionLines(Document doc, ViewModel vm, ViewPlan vp, List<CurveElement> qIntAutoDimLines,
        List<WallModel> WallModels, List<WallTypeModel> WallTypeDimModes, string[] HideValues)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(ProcessInteriorAutoDimensionLines)}");
            foreach (CurveElement refLine in qIntAutoDimLines)
            {
                try
                {
                    var qWallModels = new List<WallModel>();
                    var refDetailLine = doc.GetElement(refLine.Id) as CurveElement;

                    //NOTE: IntAutoDimLine is just for being lazy and wanting to use the same methods as ExtAutoDims.
                    IntAutoDimLine iadl = AutoDimTools.GetIntAutoDimLine(refLine);
                    // Lines that carry an exterior orientation are left for exterior dimensioning.
                    if (iadl.ExteriorOrientation != Orientation.None) continue;
                    // A spline gives no straight run to measure along, so it is usable only
                    // through a valid offset line.
                    if (IsSplineWithoutValidOffset(refDetailLine, iadl)) continue;

                    // Determine which curve is used for dimensioning
                    CurveElement offsetLine = GetOffsetCurveElement(doc, iadl) ?? refLine;
                    // The dimension runs along the straight chord between the chosen curve's two
                    // endpoints.
                    Autodesk.Revit.DB.Line dimLine = Autodesk.Revit.DB.Line.CreateBound(offsetLine.GeometryCurve.GetEndPoint(0), offsetLine.GeometryCurve.GetEndPoint(1));

                    // Determine orientation
                    var (Horz, Vert) = GetOrientation(refDetailLine, offsetLine);
                    // Diagonal lines are skipped here, before cleanup, so their reference and
                    // offset lines are not deleted.
                    if (!Horz && !Vert) continue;

                    // Filter walls and build face models
                    qWallModels = FilterWallModelsByOrientation(WallModels, Horz, Vert);

                    var WallFaceModels = new List<WallFaceModel>();
                    var removeWalls = new List<WallModel>();
                    // The elevation comes from the reference line, even when the dimension itself
                    // is drawn along the offset line.
                    double dimLineZ = refLine.GeometryCurve.GetEndPoint(0).Z;

                    // Walls that contribute faces here are removed from qWallModels on the next
                    // line, so the coincident search below only looks at walls not already
                    // dimensioned.
                    CollectIntersectingWallFaceModels(doc, offsetLine, qWallModels, WallTypeDimModes, vm, Horz, dimLineZ, ref WallFaceModels, ref removeWalls);
                    removeWalls.ForEach(wm => qWallModels.Remove(wm));

                    // Merge coincident face models
                    var coincidentModels = WallFaceModelManager.GetCoincidentWallFaceModels(doc, qWallModels, refLine, WallTypeDimModes, vm, Horz, dimLineZ);
                    WallFaceModels.AddRange(coincidentModels);

                    // Create and process dimension
                    CreateAndProcessIntAutoDim(doc, vm, vp, dimLine, WallFaceModels, Horz, HideValues);
                    // Clean up
                    ProjectTools.SafeDeleteElements(doc, [refLine, offsetLine]);
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
        }

        private static List<WallModel> FilterWallModelsByOrientation(List<WallModel> wallModels, bool horz, bool vert)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(FilterWallModelsByOrientation)}");
            // Returns a new list, so removing items later does not change the caller's list.
            return horz ? wallModels.Where(wm => wm.IsVert).ToList() : vert ? wallModels.Where(wm => wm.IsHorz).ToList() : [];
        }

        private static void CollectIntersectingWallFaceModels(Document doc, CurveElement ceOffsetLine, List<WallModel> qWallModels,
        List<WallTypeModel> WallTypeDimModes, ViewModel vm, bool Horz, double DimLineZ, ref List<WallFaceModel> WallFaceModels, ref List<WallModel> RemoveWalls)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(CollectIntersectingWallFaceModels)}");
            if (ceOffsetLine == null) return;

            foreach (WallModel wallModel in qWallModels)
            {
                try
                {
                    XYZ start = wallModel.curve.GetEndPoint(0), end = wallModel.curve.GetEndPoint(1);
                    // Moves both wall endpoints to the dimension line's elevation so the overlap
                    // test compares curves in one plane. For example, a wall at Z=0 with
                    // DimLineZ=10 gives endpoints at Z=10. For a curved wall, only the chord
                    // between its ends is tested.
                    XYZ newStart = new XYZ(start.X, start.Y, DimLineZ), newEnd = new XYZ(end.X, end.Y, DimLineZ);
                    Autodesk.Revit.DB.Line line = Autodesk.Revit.DB.Line.CreateBound(newStart, newEnd);

                    if (WallFaceModelManager.CurvesOverlap(ceOffsetLine.GeometryCurve, line))
                    {
                        var wallFaceModelManager = new WallFaceModelManager(0);
                        wallFaceModelManager.AddWallFaceModels(doc, wallModel, WallTypeDimModes, vm, Horz);
                        lock (WallFaceModels)
                            WallFaceModels.AddRange(wallFaceModelManager.WallFaceModels);
                        lock (RemoveWalls)
                            RemoveWalls.Add(wallModel);
                    }
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }
        }

        private static void CreateAndProcessIntAutoDim(Document doc, ViewModel vm, ViewPlan vp, Autodesk.Revit.DB.Line dimLine,
        List<WallFaceModel> WallFaceModels, bool Horz, string[] HideValues)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(CreateAndProcessIntAutoDim)}");
            // A dimension needs at least two references; with fewer, no dimension is made, but the
            // caller still deletes the lines.
            if (WallFaceModels.Count < 2) return;

            var qWallFaceModels = new List<WallFaceModel>();
            // References are appended in the order this sort returns.
            qWallFaceModels = WallFaceModelManager.SortWallFaceModelsByOrientation(WallFaceModels, Horz);

            ReferenceArray refArray = new ReferenceArray();
            foreach (var wfm in qWallFaceModels)
                refArray.Append(wfm.refCore);

            // The dimension is created in vp, but the model and the later steps use vm.View, which
            // must be a ViewPlan or the cast throws.
            var value = new DimensionModel(doc, (ViewPlan)vm.View, doc.Create.NewDimension(vp, dimLine, refArray, vm.AutoDimInteriorType), Horz);
            // The side is read from the dimension's bounding box before any segments are hidden or
            // moved.
            var ornt = GetOrientationFromBoundingBox(Horz, value, dimLine, vm);

            AutoDimTools.HideDimensionSegments(doc, (ViewPlan)vm.View, ref value, HideValues);
            CleanupIntAutoDims(doc, vm, value, ornt);
        }

        private static void CleanupIntAutoDims(Document doc, ViewModel vm, DimensionModel dm, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(CleanupIntAutoDims)}");
            if (!vm.IntAutoDimRelocateDims) return;

            try
            {
                // This check is true only when dm is null.
                if (dm is not DimensionModel)
                    return;

                List<DimensionSegmentModel> qDimensionSegments = null;
                // Sorting by text position along the dimension's axis puts neighbouring segments
                // next to each other in the list.
                if (AutoDimTools.IsHorizontal(ornt))
                {
                    // Horizontal: Compare and check x values
                    qDimensionSegments = dm.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.X).ToList();
                }
                else
                {
                    // Vertical: Compare and check y values
                    qDimensionSegments = dm.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.Y).ToList();
                }

                // i follows the position in the sorted list, and hidden segments still advance it,
                // so a visible segment's neighbours may be hidden ones.
                var i = 0;
                foreach (var item in qDimensionSegments)
                {
                    if (item.IsHidden)
                    {
                        i++;
                        continue;
                    }

                    DimensionSegmentModel dsPrev = null, dsNext = null;
                    if (i > 0) dsPrev = qDimensionSegments[i - 1];
                    if (i < qDimensionSegments.Count - 1) dsNext = qDimensionSegments[i + 1];

                    AutoDimTools.RelocateDimensionSegment(doc, vm, dm, item, dsPrev, dsNext, null, null, Convert.ToDouble(vm.IntAutoDimRelocateWidthFactor), 0, 0, null, null, ornt);
                    i++;
                }
            }
            catch (Exception ex)
            {
                Logger.messageLogProvider.ShowErrorDialogWhenUnhandledExceptionWithErrorLevel("executing Cleanup IntAutoDims process");
                Logger.LogError($"{nameof(CleanupIntAutoDims)}", ex);
            }
        }

        private static Orientation GetOrientationFromBoundingBox(bool Horz, DimensionModel dm, Autodesk.Revit.DB.Line dimLine, ViewModel vm)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(GetOrientationFromBoundingBox)}");

            BoundingBoxXYZ dimBoundingBox = dm.Dimension.get_BoundingBox(vm.View);
            var orientation = Orientation.None;

            // For a horizontal line, the side with more of the box wins: with the line at Y=10 and
            // the box from Y=9 to Y=14, 4 > 1 gives Front. For a vertical line, more extent on the
            // left gives Right: with the line at X=5 and the box from X=1 to X=6, 4 > 1 gives
            // Right.
            if (Horz)
                if (dimBoundingBox.Max.Y - dimLine.GetEndPoint(0).Y > dimLine.GetEndPoint(0).Y - dimBoundingBox.Min.Y)
                    // Front
                    orientation = Orientation.Front;
                else
                    // Back
                    orientation = Orientation.Back;
            else if (dimLine.GetEndPoint(0).X - dimBoundingBox.Min.X > dimBoundingBox.Max.X - dimLine.GetEndPoint(0).X)
                // Right
                orientation = Orientation.Right;
            else
                // Left
                orientation = Orientation.Left;

            return orientation;
        }

        public static void EnsureInteriorAutoDimViewModelInitialized(Document doc, ViewModel vm, DimensionType defaultAutoDimInteriorType,
        string intAutoDimHideDims, bool intAutoDimRelocateDims, string intAutoDimRelocateWidthFactor)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(EnsureInteriorAutoDimViewModelInitialized)}");
            if (vm == null) return;

            vm.GetAutoDimSettings(doc);

            // A stored interior type marks the view as checked. Without one, the default type is
            // used and IsChecked keeps whatever GetAutoDimSettings set.
            if (vm.AutoDimInteriorType == null)
                vm.AutoDimInteriorType = defaultAutoDimInteriorType;
            else
                vm.IsChecked = true;

            // A null IsChecked makes this false, so the defaults below are applied only when
            // IsChecked is exactly false.
            if (!vm.IsChecked ?? false)
            {
                vm.IntAutoDimHideDims.UserInputTypeString = intAutoDimHideDims;
                vm.IntAutoDimRelocateDims = intAutoDimRelocateDims;
                vm.IntAutoDimRelocateWidthFactor = intAutoDimRelocateWidthFactor;
            }
        }

        public static CurveElement GetOffsetCurveElement(Document doc, IntAutoDimLine iadl)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(GetOffsetCurveElement)}");
            if (doc == null) return null;

            // A null or invalid offset id gives null, and so does an element that is not a
            // CurveElement.
            if (iadl is not null && iadl.OffsetLineId is not null && iadl.OffsetLineId != ElementId.InvalidElementId)
                return doc.GetElement(iadl.OffsetLineId) as CurveElement;

            return null;
        }

        public static bool IsSplineWithoutValidOffset(CurveElement refLine, IntAutoDimLine iadl)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(IsSplineWithoutValidOffset)}");
            // Unlike GetOffsetCurveElement, this reads iadl without a null check, so iadl must not
            // be null.
            return refLine is DetailNurbSpline && (iadl.OffsetLineId == null || iadl.OffsetLineId == ElementId.InvalidElementId);
        }

        public static (bool Horz, bool Vert) GetOrientation(CurveElement curve, CurveElement offsetCurve = null)
        {
            Logger.LogDebug($"{nameof(InteriorDimensionManager)}.{nameof(GetOrientation)}");
            XYZ start, end;

            // Any other curve element, or a spline without an offset curve, returns (false,
            // false).
            if (curve is DetailLine)
            {
                start = curve.GeometryCurve.GetEndPoint(0);
                end = curve.GeometryCurve.GetEndPoint(1);
            }
            else if (curve is DetailNurbSpline && offsetCurve != null)
            {
                start = offsetCurve.GeometryCurve.GetEndPoint(0);
                end = offsetCurve.GeometryCurve.GetEndPoint(1);
            }
            else
            {
                return (false, false);
            }

            // Only Y is compared, within IsAlmostEqualTo's default tolerance. For example, (0,5,0)
            // to (20,5,0) counts as horizontal. Horizontal is tested before vertical.
            if (new XYZ(0, start.Y, 0).IsAlmostEqualTo(new XYZ(0, end.Y, 0)))
                return (true, false);

            if (new XYZ(start.X, 0, 0).IsAlmostEqualTo(new XYZ(end.X, 0, 0)))
                return (false, true);

            return (false, false);
        }
    }
}
