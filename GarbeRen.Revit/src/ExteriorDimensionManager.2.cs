using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic.CompilerServices;
using System.Collections.Generic;
using System.Linq;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Manages exterior dimension layout: OPG opening segments, interior wall segments and exterior wall segments.
    /// </summary>
    public class ExteriorDimensionManager
    {
        #region OPG Opening Segment Methods

        /// <summary>
        /// Relocates OPG opening dimension segments associated with an exterior wall.
        /// </summary>
        /// <param name="doc">The Revit document.</param>
        /// <param name="vm">The view model indicating current view.</param>
        /// <param name="dmOpgs">The opening dimension models to relocate.</param>
        /// <param name="dmJogs">The wall jog dimension model.</param>
        /// <param name="dmIntWalls">The interior wall dimension models.</param>
        /// <param name="dmOverall">The overall dimension model.</param>
        /// <param name="Spacing">The spacing between rows of dimensions.</param>
        /// <param name="ornt">The orientation of the dimensions.</param>
        public static void RelocateOpeningDimensionSegments(Document doc, ViewModel vm, List<DimensionModel> dmOpgs, DimensionModel dmJogs, List<DimensionModel> dmIntWalls, DimensionModel dmOverall, double Spacing, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(RelocateOpeningDimensionSegments)}");

            // Rows are ordered left to right or bottom to top so that index r matches neighbour
            // lookups by position.
            List<DimensionModel> sortedDimensionModels = GetSortedDimensions(dmOpgs, vm, ornt);
            int r = 0;

            foreach (DimensionModel dm in sortedDimensionModels)
            {
                // Segments are ordered by text position so that c-1 and c+1 are the visual
                // neighbours of the current segment.
                List<DimensionSegmentModel> DimSegs = SortDimensionSegments(dm, ornt);

                int c = 0;

                foreach (DimensionSegmentModel dsm in DimSegs)
                {
                    // Hidden segments are never moved but still advance c, so neighbour indices
                    // stay aligned with the sorted list and a hidden segment can still be a
                    // neighbour.
                    if (dsm.IsHidden)
                    {
                        checked { ++c; }
                    }
                    else
                    {
                        DimensionSegmentModel dsmLeft = null;
                        DimensionSegmentModel dsmRight = null;
                        DimensionModel dmAbove = null;
                        DimensionModel dmBelow = null;
                        DimensionModel dmLeft = null;
                        DimensionModel dmRight = null;

                        // Fills the adjacent segments, the adjacent opening rows and the rows
                        // above and below that this segment's text must stay clear of.
                        DetermineOpeningSegmentContext(c, r, DimSegs, sortedDimensionModels, ornt, dmIntWalls, dmJogs, dmOverall, ref dsmLeft, ref dsmRight, ref dmAbove, ref dmBelow, ref dmLeft, ref dmRight);

                        // The width factor is the opening factor and the height factor is the
                        // opening height factor; both are converted from the view model values and
                        // throw if those values are not numeric.
                        AutoDimTools.RelocateDimensionSegment(doc, vm, dm, dsm, dsmLeft, dsmRight, dmLeft, dmRight, Conversions.ToDouble(vm.ExtOpgAutoDimRelocateWidthFactor), Conversions.ToDouble(vm.ExtOpgAutoDimRelocateHeightFactor), Spacing, dmAbove, dmBelow, ornt);

                        checked { ++c; }
                    }
                }

                checked { ++r; }
            }
        }

        /// <summary>
        /// Determines the context of an OPG opening dimension segment for relocation.
        /// </summary>
        /// <param name="c">The current dimension segment index.</param>
        /// <param name="r">The dimension index.</param>
        /// <param name="DimSegs">The dimension segments.</param>
        /// <param name="Dims">The dimensions.</param>
        /// <param name="ornt">The orientation.</param>
        /// <param name="dmIntWalls">The interior wall dimensions.</param>
        /// <param name="dmJogs">The wall jog dimension.</param>
        /// <param name="dmOverall">The overall dimension.</param>
        /// <param name="dsmLeft">The left segment (output).</param>
        /// <param name="dsmRight">The right segment (output).</param>
        /// <param name="dmAbove">The dimension above (output).</param>
        /// <param name="dmBelow">The dimension below (output).</param>
        /// <param name="dmLeft">The left dimension (output).</param>
        /// <param name="dmRight">The right dimension (output).</param>
        private static void DetermineOpeningSegmentContext(int c, int r, List<DimensionSegmentModel> DimSegs, List<DimensionModel> Dims, Orientation ornt, List<DimensionModel> dmIntWalls, DimensionModel dmJogs, DimensionModel dmOverall, ref DimensionSegmentModel dsmLeft, ref DimensionSegmentModel dsmRight, ref DimensionModel dmAbove, ref DimensionModel dmBelow, ref DimensionModel dmLeft, ref DimensionModel dmRight)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(DetermineOpeningSegmentContext)}");

            // All outputs are reset so a missing neighbour is reported as null rather than left
            // from an earlier call.
            dsmLeft = null; dsmRight = null; dmAbove = null; dmBelow = null; dmLeft = null; dmRight = null;

            // The first segment has no left neighbour and the last has no right neighbour; a
            // single segment gets neither.
            if (c > 0)
                dsmLeft = DimSegs[checked(c - 1)];
            if (c < checked(DimSegs.Count - 1))
                dsmRight = DimSegs[checked(c + 1)];

            // For front and right the interior wall row is placed below the openings and the jog
            // or overall row above; for back and left it is the reverse.
            if (ornt == Orientation.Front || ornt == Orientation.Right)
                GetAboveBelowContext(preferFirstListAbove: false, dmIntWalls, dmJogs, dmOverall, ref dmAbove, ref dmBelow);
            else
                GetAboveBelowContext(preferFirstListAbove: true, dmIntWalls, dmJogs, dmOverall, ref dmAbove, ref dmBelow);

            // Neighbouring rows in the same set are found by position in the sorted list, as for
            // segments.
            if (r > 0)
                dmLeft = Dims[checked(r - 1)];
            if (r < checked(Dims.Count - 1))
                dmRight = Dims[checked(r + 1)];
        }

        #endregion

        #region Interior Wall Dimension Segment Methods

        /// <summary>
        /// Relocates interior wall dimension segments associated with an exterior wall dimension.
        /// </summary>
        /// <param name="doc">The Revit document.</param>
        /// <param name="vm">The view model indicating current view.</param>
        /// <param name="dmIntWalls">The interior wall dimension models to relocate.</param>
        /// <param name="dmJogs">The wall jog dimension model.</param>
        /// <param name="dmOpgs">The opening dimension models.</param>
        /// <param name="dmOverall">The overall dimension model.</param>
        /// <param name="Spacing">The spacing between rows of dimensions.</param>
        /// <param name="ornt">The orientation of the dimensions.</param>
        public static void RelocateInteriorWallDimensionSegments(Document doc, ViewModel vm, List<DimensionModel> dmIntWalls, DimensionModel dmJogs, List<DimensionModel> dmOpgs, DimensionModel dmOverall, double Spacing, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(RelocateInteriorWallDimensionSegments)}");

            // Same walk as for openings, but over the interior wall rows, with openings, jogs and
            // overall as the surrounding context.
            List<DimensionModel> sortedDimensionModels = GetSortedDimensions(dmIntWalls, vm, ornt);
            int r = 0;

            foreach (DimensionModel dm in sortedDimensionModels)
            {
                List<DimensionSegmentModel> DimSegs = SortDimensionSegments(dm, ornt);

                int c = 0;

                foreach (DimensionSegmentModel dsm in DimSegs)
                {
                    if (dsm.IsHidden)
                    {
                        checked { ++c; }
                    }
                    else
                    {
                        DimensionSegmentModel dsmLeft = null;
                        DimensionSegmentModel dsmRight = null;
                        DimensionModel dmAbove = null;
                        DimensionModel dmBelow = null;
                        DimensionModel dmLeft = null;
                        DimensionModel dmRight = null;

                        DetermineFullSegmentContext(c, r, DimSegs, sortedDimensionModels, ornt, dmOpgs, dmJogs, dmOverall, ref dsmLeft, ref dsmRight, ref dmAbove, ref dmBelow, ref dmLeft, ref dmRight);

                        // Uses the interior width factor together with the opening height factor.
                        AutoDimTools.RelocateDimensionSegment(doc, vm, dm, dsm, dsmLeft, dsmRight, dmLeft, dmRight, Conversions.ToDouble(vm.IntAutoDimRelocateWidthFactor), Conversions.ToDouble(vm.ExtOpgAutoDimRelocateHeightFactor), Spacing, dmAbove, dmBelow, ornt);

                        checked { ++c; }
                    }
                }

                checked { ++r; }
            }
        }

        /// <summary>
        /// Determines the context of an interior wall dimension segment for relocation.
        /// </summary>
        /// <param name="c">The current dimension segment index.</param>
        /// <param name="r">The dimension index.</param>
        /// <param name="DimSegs">The dimension segments.</param>
        /// <param name="Dims">The dimensions.</param>
        /// <param name="ornt">The orientation.</param>
        /// <param name="dmOpgs">The opening dimensions.</param>
        /// <param name="dmJogs">The wall jog dimension.</param>
        /// <param name="dmOverall">The overall dimension.</param>
        /// <param name="dsmLeft">The left segment (output).</param>
        /// <param name="dsmRight">The right segment (output).</param>
        /// <param name="dmAbove">The dimension above (output).</param>
        /// <param name="dmBelow">The dimension below (output).</param>
        /// <param name="dmLeft">The left dimension (output).</param>
        /// <param name="dmRight">The right dimension (output).</param>
        private static void DetermineFullSegmentContext(int c, int r, List<DimensionSegmentModel> DimSegs, List<DimensionModel> Dims, Orientation ornt, List<DimensionModel> dmOpgs, DimensionModel dmJogs, DimensionModel dmOverall, ref DimensionSegmentModel dsmLeft, ref DimensionSegmentModel dsmRight, ref DimensionModel dmAbove, ref DimensionModel dmBelow, ref DimensionModel dmLeft, ref DimensionModel dmRight)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(DetermineFullSegmentContext)}");

            dsmLeft = null; dsmRight = null; dmAbove = null; dmBelow = null; dmLeft = null; dmRight = null;

            if (c > 0)
                dsmLeft = DimSegs[checked(c - 1)];
            if (c < checked(DimSegs.Count - 1))
                dsmRight = DimSegs[checked(c + 1)];

            // The preference is the opposite of the opening case, so for a given orientation the
            // opening row and the interior wall row sit on opposite sides of each other.
            if (ornt == Orientation.Front || ornt == Orientation.Right)
                GetAboveBelowContext(preferFirstListAbove: true, dmOpgs, dmJogs, dmOverall, ref dmAbove, ref dmBelow);
            else
                GetAboveBelowContext(preferFirstListAbove: false, dmOpgs, dmJogs, dmOverall, ref dmAbove, ref dmBelow);

            if (r > 0)
                dmLeft = Dims[checked(r - 1)];
            if (r < checked(Dims.Count - 1))
                dmRight = Dims[checked(r + 1)];
        }

        #endregion

        #region Shared Context Helper

        /// <summary>
        /// Resolves the "above" and "below" dimension context from an ordered list vs. a single fallback model.
        /// </summary>
        /// <param name="preferFirstListAbove">When true, the first-list entry is placed "above" and the fallback model "below".</param>
        /// <param name="firstList">The prioritized dimension list (e.g. interior walls or OPGs).</param>
        /// <param name="secondModel">The single secondary model (e.g. jogs).</param>
        /// <param name="fallbackModel">The final fallback dimension (e.g. overall dimension).</param>
        /// <param name="dmAbove">The dimension above (output).</param>
        /// <param name="dmBelow">The dimension below (output).</param>
        private static void GetAboveBelowContext(bool preferFirstListAbove, List<DimensionModel> firstList, DimensionModel secondModel, DimensionModel fallbackModel, ref DimensionModel dmAbove, ref DimensionModel dmBelow)
        {
            // Only the first entry of the list is used, so for a list of several rows the one
            // sorted first stands for the whole row group.
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(GetAboveBelowContext)}");

            dmAbove = null;
            dmBelow = null;

            // On the side not taken by the list the jog dimension is used when present, otherwise
            // the overall dimension.
            if (preferFirstListAbove)
            {
                // A null or empty list leaves that side null, which means nothing bounds the
                // segment on that side.
                if (firstList != null && firstList.Count > 0)
                    dmAbove = firstList[0];
                if (secondModel != null)
                    dmBelow = secondModel;
                else
                    dmBelow = fallbackModel;
            }
            else
            {
                if (secondModel != null)
                    dmAbove = secondModel;
                else
                    dmAbove = fallbackModel;
                if (firstList != null && firstList.Count > 0)
                    dmBelow = firstList[0];
            }
        }

        #endregion

        #region Visible Dimension Segment Methods

        /// <summary>
        /// Relocates visible dimension segments for exterior walls.
        /// </summary>
        /// <param name="doc">The Revit document.</param>
        /// <param name="vm">The view model indicating current view.</param>
        /// <param name="dmJogs">The wall jog dimension model with segments to relocate.</param>
        /// <param name="dmOverall">The overall dimension model.</param>
        /// <param name="dmIntWalls">The interior wall dimension models.</param>
        /// <param name="dmOpgs">The opening dimension models.</param>
        /// <param name="Spacing">The spacing between rows of dimensions.</param>
        /// <param name="ornt">The orientation of the dimensions.</param>
        public static void RelocateVisibleDimensionSegments(Document doc, ViewModel vm, DimensionModel dmJogs, DimensionModel dmOverall, List<DimensionModel> dmIntWalls, List<DimensionModel> dmOpgs, double Spacing, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(RelocateVisibleDimensionSegments)}");

            // Only the jog dimension's own segments are moved here; there is one row, so no left
            // or right rows are passed.
            List<DimensionSegmentModel> DimSegs = SortDimensionSegments(dmJogs, ornt);
            int c = 0;

            foreach (DimensionSegmentModel dsm in DimSegs)
            {
                if (dsm.IsHidden)
                {
                    checked { ++c; }
                }
                else
                {
                    DimensionSegmentModel dsmLeft = null;
                    DimensionSegmentModel dsmRight = null;
                    DimensionModel dmAbove = null;
                    DimensionModel dmBelow = null;

                    DetermineSegmentContext(c, DimSegs, ornt, dmOverall, dmIntWalls, dmOpgs, ref dsmLeft, ref dsmRight, ref dmAbove, ref dmBelow);

                    // Null is passed for the left and right rows because the jog dimension has no
                    // sibling rows.
                    AutoDimTools.RelocateDimensionSegment(doc, vm, dmJogs, dsm, dsmLeft, dsmRight, null, null, Conversions.ToDouble(vm.ExtWallAutoDimRelocateWidthFactor), Conversions.ToDouble(vm.ExtWallAutoDimRelocateHeightFactor), Spacing, dmAbove, dmBelow, ornt);

                    checked { ++c; }
                }
            }
        }

        /// <summary>
        /// Determines the context of a visible dimension segment for relocation.
        /// </summary>
        /// <param name="c">The current segment index.</param>
        /// <param name="DimSegs">The dimension segments.</param>
        /// <param name="ornt">The orientation.</param>
        /// <param name="dmOverall">The overall dimension.</param>
        /// <param name="dmIntWalls">The interior wall dimensions.</param>
        /// <param name="dmOpgs">The opening dimensions.</param>
        /// <param name="dsmLeft">The left segment (output).</param>
        /// <param name="dsmRight">The right segment (output).</param>
        /// <param name="dmAbove">The dimension above (output).</param>
        /// <param name="dmBelow">The dimension below (output).</param>
        private static void DetermineSegmentContext(int c, List<DimensionSegmentModel> DimSegs, Orientation ornt, DimensionModel dmOverall, List<DimensionModel> dmIntWalls, List<DimensionModel> dmOpgs, ref DimensionSegmentModel dsmLeft, ref DimensionSegmentModel dsmRight, ref DimensionModel dmAbove, ref DimensionModel dmBelow)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(DetermineSegmentContext)}");

            dsmLeft = null; dsmRight = null; dmAbove = null; dmBelow = null;

            if (c > 0)
                dsmLeft = DimSegs[checked(c - 1)];
            if (c < checked(DimSegs.Count - 1))
                dsmRight = DimSegs[checked(c + 1)];

            // The overall dimension is always on the outer side: below for front and right, above
            // for back and left.
            if (ornt == Orientation.Front || ornt == Orientation.Right)
            {
                dmBelow = dmOverall;
                // Interior wall rows take precedence over opening rows as the inner neighbour;
                // openings are used only when there are no interior wall rows.
                if (dmIntWalls != null && dmIntWalls.Count > 0)
                    dmAbove = dmIntWalls[0];
                else if (dmOpgs != null && dmOpgs.Count > 0)
                    dmAbove = dmOpgs[0];
            }
            else
            {
                dmAbove = dmOverall;
                if (dmIntWalls != null && dmIntWalls.Count > 0)
                    dmBelow = dmIntWalls[0];
                else if (dmOpgs != null && dmOpgs.Count > 0)
                    dmBelow = dmOpgs[0];
            }
        }

        #endregion

        #region Shared Helper Methods

        /// <summary>
        /// Sorts the dimensions by their bounding box minimum in the view according to orientation.
        /// </summary>
        /// <param name="dms">The dimensions list.</param>
        /// <param name="vm">The view model whose view is used for the bounding boxes.</param>
        /// <param name="ornt">The orientation.</param>
        private static List<DimensionModel> GetSortedDimensions(List<DimensionModel> dms, ViewModel vm, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(SortDimensionSegments)}");

            // Sorting uses each dimension's bounding box in the current view; a dimension with no
            // box in that view would throw here.
            if (AutoDimTools.IsHorizontal(ornt))
                return dms.OrderBy(dmTmp => dmTmp.Dimension.get_BoundingBox(vm.View).Min.X).ToList();
            else
                return dms.OrderBy(dmTmp => dmTmp.Dimension.get_BoundingBox(vm.View).Min.Y).ToList();
        }

        /// <summary>
        /// Sorts the dimension segments within a dimension by their text position according to orientation.
        /// </summary>
        /// <param name="dm">The dimension model.</param>
        /// <param name="ornt">The orientation.</param>
        private static List<DimensionSegmentModel> SortDimensionSegments(DimensionModel dm, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(SortDimensionSegments)}");

            List<DimensionSegmentModel> result = null;
            // Horizontal orientations order by X and vertical ones by Y, matching the axis the
            // dimension string runs along.
            if (AutoDimTools.IsHorizontal(ornt))
                result = dm.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.X).ToList();
            else
                result = dm.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.Y).ToList();

            return result;
        }

        /// <summary>
        /// Gets the offset value for the given orientation from the view model.
        /// </summary>
        /// <param name="vm">The view model.</param>
        /// <param name="ornt">The orientation.</param>
        public static double GetOffset(ViewModel vm, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(GetOffset)}");

            // Any orientation other than the four sides yields zero offset.
            switch (ornt)
            {
                case Orientation.Front: return vm.AutoDimSpacing.FrontOffset.ValueInternalUnit;
                case Orientation.Back: return vm.AutoDimSpacing.BackOffset.ValueInternalUnit;
                case Orientation.Left: return vm.AutoDimSpacing.LeftOffset.ValueInternalUnit;
                case Orientation.Right: return vm.AutoDimSpacing.RightOffset.ValueInternalUnit;
                default: return 0.0;
            }
        }

        /// <summary>
        /// Gets the spacing value for the given orientation from the view model.
        /// </summary>
        /// <param name="vm">The view model.</param>
        /// <param name="ornt">The orientation.</param>
        public static double GetSpacing(ViewModel vm, Orientation ornt)
        {
            Logger.LogDebug($"{nameof(ExteriorDimensionManager)}.{nameof(GetSpacing)}");

            // Any orientation other than the four sides yields zero spacing.
            switch (ornt)
            {
                case Orientation.Front: return vm.AutoDimSpacing.FrontSpacing.ValueInternalUnit;
                case Orientation.Back: return vm.AutoDimSpacing.BackSpacing.ValueInternalUnit;
                case Orientation.Left: return vm.AutoDimSpacing.LeftSpacing.ValueInternalUnit;
                case Orientation.Right: return vm.AutoDimSpacing.RightSpacing.ValueInternalUnit;
                default: return 0.0;
            }
        }

        #endregion
    }
}
