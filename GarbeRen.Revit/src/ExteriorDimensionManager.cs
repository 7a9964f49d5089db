/*
 * Moves dimension segments along one exterior side of a plan view so that their text does not
 * collide. Each public entry point handles one group: opening strings, interior-wall strings, or
 * the single jog string. Each entry point sorts its strings and segments along the side's axis and
 * walks the visible segments in order. For each segment it gathers the neighbouring segments, the
 * neighbouring strings, and the strings lying above and below, then passes everything to
 * AutoDimTools.RelocateDimensionSegment. Which group counts as above or below flips between
 * Front/Right and Back/Left. GetOffset and GetSpacing supply per-side distances in internal units.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;

namespace GarbeRen.Revit
{
    public class ExteriorDimensionManager
    {
        public ExteriorDimensionManager()
        {
        }

        /// <summary>
        /// The index r tracks a string's position in sortedDims, and c tracks a segment's position
        /// in DimSegs. The context helpers look neighbours up by these indices, so both must
        /// advance in step with the loops.
        /// </summary>
        public static void RelocateOpeningDimensionSegments(Document doc, ViewModel vm, List<DimensionModel> dmOpgs, DimensionModel dmJogs, List<DimensionModel> dmIntWalls, DimensionModel dmOverall, double Spacing, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(RelocateOpeningDimensionSegments)}");
            List<DimensionModel> sortedDims = GetSortedDimensions(dmOpgs, vm, ornt);
            int r = 0; foreach (DimensionModel dmTmp in sortedDims)
            {
                List<DimensionSegmentModel> DimSegs = SortDimensionSegments(dmTmp, ornt);
                int c = 0; foreach (DimensionSegmentModel dsmTmp in DimSegs)
                {
                    // Hidden segments are not moved, but c still advances so it keeps matching the
                    // list index. A hidden segment can therefore still be reported as the left or
                    // right neighbour of a visible one.
                    if (dsmTmp.IsHidden) { c++; continue; }
                    
                    DimensionSegmentModel left = null, right = null;
                    DimensionModel above = null, below = null, leftDim = null, rightDim = null;

                    DetermineOpeningSegmentContext(c, r, DimSegs, sortedDims, ornt, dmIntWalls, dmJogs, dmOverall, out left, out right, out above, out below, out leftDim, out rightDim);

                    // Width and height factors both come from the exterior-opening settings.
                    // leftDim and rightDim are the adjacent opening strings in sorted order.
                    AutoDimTools.RelocateDimensionSegment(
                        doc, vm, dmTmp, dsmTmp,
                        left, right, leftDim, rightDim,
                        Convert.ToDouble(vm.ExtOpgAutoDimRelocateWidthFactor),
                        Convert.ToDouble(vm.ExtOpgAutoDimRelocateHeightFactor),
                        Spacing, above, below, ornt
                    );
                    c++;
                }
                r++;
            }
        }

        /// <summary>
        /// For Front and Right, the jog string sits above (the overall string if there are no jogs)
        /// and the first interior-wall string sits below. For Back and Left the two are swapped.
        /// </summary>
        private static void DetermineOpeningSegmentContext(int c, int r, List<DimensionSegmentModel> DimSegs, List<DimensionModel> Dims, Orientation ornt, List<DimensionModel> dmIntWalls, DimensionModel dmJogs, DimensionModel dmOverall, out DimensionSegmentModel dsmLeft, out DimensionSegmentModel dsmRight, out DimensionModel dmAbove, out DimensionModel dmBelow, out DimensionModel dmLeft, out DimensionModel dmRight)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(DetermineOpeningSegmentContext)}");
            dsmLeft = null; dsmRight = null; dmAbove = null; dmBelow = null; dmLeft = null; dmRight = null;

            // At either end of the string the missing neighbour stays null. With three segments,
            // c=0 gets only a right neighbour and c=2 gets only a left one.
            if (c > 0) dsmLeft = DimSegs[c - 1];
            if (c < DimSegs.Count - 1) dsmRight = DimSegs[c + 1];

            if (ornt == Orientation.Front || ornt == Orientation.Right)
                GetAboveBelowContext(false, dmIntWalls, dmJogs, dmOverall, out dmAbove, out dmBelow); // below
            else
                GetAboveBelowContext(true, dmIntWalls, dmJogs, dmOverall, out dmAbove, out dmBelow); // above

            // These are the neighbouring strings of the same group in sorted order, not segments.
            // With Dims of count 3 and r=0, dmLeft is null and dmRight is Dims[1].
            if (r > 0) dmLeft = Dims[r - 1];
            if (r < Dims.Count - 1) dmRight = Dims[r + 1];
        }

        /// <summary>
        /// Mirrors the opening pass for interior-wall strings. The width factor comes from the
        /// interior setting, and opening strings supply the above/below context.
        /// </summary>
        public static void RelocateInteriorWallDimensionSegments(Document doc, ViewModel vm, List<DimensionModel> dmIntWalls, DimensionModel dmJogs, List<DimensionModel> dmOpgs, DimensionModel dmOverall, double Spacing, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(RelocateInteriorWallDimensionSegments)}");
            List<DimensionModel> sortedDims = GetSortedDimensions(dmIntWalls, vm, ornt);
            int r = 0; foreach (DimensionModel dmTmp in sortedDims)
            {
                List<DimensionSegmentModel> DimSegs = SortDimensionSegments(dmTmp, ornt);
                int c = 0; foreach (DimensionSegmentModel dsmTmp in DimSegs)
                {
                    // The increment keeps c aligned with the segment's index in DimSegs.
                    if (dsmTmp.IsHidden) { c++; continue; }

                    DimensionSegmentModel left = null, right = null;
                    DimensionModel above = null, below = null, leftDim = null, rightDim = null;

                    DetermineFullSegmentContext(c, r, DimSegs, sortedDims, ornt, dmOpgs, dmJogs, dmOverall, out left, out right, out above, out below, out leftDim, out rightDim);

                    AutoDimTools.RelocateDimensionSegment(
                        doc, vm, dmTmp, dsmTmp,
                        left, right, leftDim, rightDim,
                        Convert.ToDouble(vm.IntAutoDimRelocateWidthFactor),
                        Convert.ToDouble(vm.ExtOpgAutoDimRelocateHeightFactor),
                        Spacing, above, below, ornt
                    );
                    c++;
                }
                r++;
            }
        }

        /// <summary>
        /// For Front and Right, the first opening string is above and the jog string (or overall
        /// string) is below. For Back and Left the two are swapped. This is the reverse of the
        /// opening pass.
        /// </summary>
        private static void DetermineFullSegmentContext(int c, int r, List<DimensionSegmentModel> DimSegs, List<DimensionModel> Dims, Orientation ornt, List<DimensionModel> dmOpgs, DimensionModel dmJogs, DimensionModel dmOverall, out DimensionSegmentModel dsmLeft, out DimensionSegmentModel dsmRight, out DimensionModel dmAbove, out DimensionModel dmBelow, out DimensionModel dmLeft, out DimensionModel dmRight)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(DetermineFullSegmentContext)}");
            dsmLeft = null; dsmRight = null; dmAbove = null; dmBelow = null; dmLeft = null; dmRight = null;

            if (c > 0) dsmLeft = DimSegs[c - 1];
            if (c < DimSegs.Count - 1) dsmRight = DimSegs[c + 1];

            if (ornt == Orientation.Front || ornt == Orientation.Right)
                GetAboveBelowContext(true, dmOpgs, dmJogs, dmOverall, out dmAbove, out dmBelow); // above
            else
                GetAboveBelowContext(false, dmOpgs, dmJogs, dmOverall, out dmAbove, out dmBelow); // below

            if (r > 0) dmLeft = Dims[r - 1];
            if (r < Dims.Count - 1) dmRight = Dims[r + 1];
        }

        /// <summary>
        /// Only element 0 of firstList is used, in the caller's order rather than sorted order. A
        /// null or empty list leaves its slot null. secondModel fills the other slot, with
        /// fallbackModel used when secondModel is null. For example, if preferFirstListAbove is
        /// false, secondModel is null and firstList holds A and B, the result is above =
        /// fallbackModel and below = A.
        /// </summary>
        private static void GetAboveBelowContext(bool preferFirstListAbove, List<DimensionModel> firstList, DimensionModel secondModel, DimensionModel fallbackModel, out DimensionModel dmAbove, out DimensionModel dmBelow)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(GetAboveBelowContext)}");
            dmAbove = null; dmBelow = null;
            if (preferFirstListAbove)
            {
                if (firstList != null && firstList.Count > 0) dmAbove = firstList[0];
                if (secondModel != null) dmBelow = secondModel;
                else { dmBelow = fallbackModel; }
            }
            else
            {
                if (secondModel != null) dmAbove = secondModel;
                else { dmAbove = fallbackModel; }
                if (firstList != null && firstList.Count > 0) dmBelow = firstList[0];
            }            
        }

        /// <summary>
        /// Only works on the jog string's segments. Adjacent strings are passed as null, and the
        /// exterior-wall factors are used.
        /// </summary>
        public static void RelocateVisibleDimensionSegments(Document doc, ViewModel vm, DimensionModel dmJogs, DimensionModel dmOverall, List<DimensionModel> dmIntWalls, List<DimensionModel> dmOpgs, double Spacing, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(RelocateVisibleDimensionSegments)}");
            List<DimensionSegmentModel> DimSegs = SortDimensionSegments(dmJogs, ornt);
            int c = 0; foreach (DimensionSegmentModel dsmTmp in DimSegs)
            {
                // The increment keeps c equal to the segment's index so the neighbour lookup stays
                // correct.
                if (dsmTmp.IsHidden) { c++; continue; }
                DimensionSegmentModel left = null, right = null;
                DimensionModel above = null, below = null;
                DetermineSegmentContext(c, DimSegs, ornt, dmOverall, dmIntWalls, dmOpgs, out left, out right, out above, out below);
                AutoDimTools.RelocateDimensionSegment(doc, vm, dmJogs, dsmTmp, left, right, null, null, Convert.ToDouble(vm.ExtWallAutoDimRelocateWidthFactor), Convert.ToDouble(vm.ExtWallAutoDimRelocateHeightFactor), Spacing, above, below, ornt);
                c++;
            }
        }

        /// <summary>
        /// For Front and Right, the overall string is below and the first interior-wall string is
        /// above, with the first opening string used when there are no interior-wall strings. For
        /// Back and Left the two are swapped.
        /// </summary>
        private static void DetermineSegmentContext(int c, List<DimensionSegmentModel> DimSegs, Orientation ornt, DimensionModel dmOverall, List<DimensionModel> dmIntWalls, List<DimensionModel> dmOpgs, out DimensionSegmentModel dsmLeft, out DimensionSegmentModel dsmRight, out DimensionModel dmAbove, out DimensionModel dmBelow)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(DetermineSegmentContext)}");
            dsmLeft = null; dsmRight = null; dmAbove = null; dmBelow = null;

            if (c > 0) dsmLeft = DimSegs[c - 1];
            if (c < DimSegs.Count - 1) dsmRight = DimSegs[c + 1];

            if (ornt == Orientation.Front || ornt == Orientation.Right)
            {
                dmBelow = dmOverall;
                if (dmIntWalls != null && dmIntWalls.Count > 0) dmAbove = dmIntWalls[0];
                else if (dmOpgs != null && dmOpgs.Count > 0) dmAbove = dmOpgs[0];
            }
            else
            {
                dmAbove = dmOverall;
                if (dmIntWalls != null && dmIntWalls.Count > 0) dmBelow = dmIntWalls[0];
                else if (dmOpgs != null && dmOpgs.Count > 0) dmBelow = dmOpgs[0];
            }
        }

        private static List<DimensionModel> GetSortedDimensions(List<DimensionModel> dms, ViewModel vm, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(SortDimensionSegments)}");
            // Horizontal sides order strings by their bounding box's minimum X in the view, and
            // other sides by minimum Y, so r runs left to right or bottom to top.
            if (AutoDimTools.IsHorizontal(ornt))
                return dms.OrderBy(dmTmp => dmTmp.Dimension.get_BoundingBox(vm.View).Min.X).ToList();
            else
            {
                return dms.OrderBy(dmTmp => dmTmp.Dimension.get_BoundingBox(vm.View).Min.Y).ToList();
            }
        }

        private static List<DimensionSegmentModel> SortDimensionSegments(DimensionModel dm, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(SortDimensionSegments)}");
            List<DimensionSegmentModel> DimSegs = null;
            // Segments are ordered by text position rather than by geometry, along X for
            // horizontal sides and along Y otherwise.
            if (AutoDimTools.IsHorizontal(ornt)) DimSegs = dm.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.X).ToList();
            else { DimSegs = dm.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.Y).ToList(); }
            return DimSegs;
        }

        /// <summary>
        /// Returns the configured offset for the side, in internal units. Any orientation other
        /// than the four sides gives 0.0.
        /// </summary>
        public static double GetOffset(ViewModel vm, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(GetOffset)}");
            switch (ornt)
            {
                case Orientation.Front:
                    return vm.AutoDimSpacing.FrontOffset.ValueInternalUnit;
                case Orientation.Back:
                    return vm.AutoDimSpacing.BackOffset.ValueInternalUnit;
                case Orientation.Left:
                    return vm.AutoDimSpacing.LeftOffset.ValueInternalUnit;
                case Orientation.Right:
                    return vm.AutoDimSpacing.RightOffset.ValueInternalUnit;
                default:
                    return 0.0;
            }
        }

        /// <summary>
        /// Returns the configured spacing for the side, in internal units. Any orientation other
        /// than the four sides gives 0.0.
        /// </summary>
        public static double GetSpacing(ViewModel vm, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(GetSpacing)}");
            switch (ornt)
            {
                case Orientation.Front:
                    return vm.AutoDimSpacing.FrontSpacing.ValueInternalUnit;
                case Orientation.Back:
                    return vm.AutoDimSpacing.BackSpacing.ValueInternalUnit;
                case Orientation.Left:
                    return vm.AutoDimSpacing.LeftSpacing.ValueInternalUnit;
                case Orientation.Right:
                    return vm.AutoDimSpacing.RightSpacing.ValueInternalUnit;
                default:
                    return 0.0;
            }
        }
    }
}
