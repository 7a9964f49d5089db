/*
 * Places the text of one dimension segment so that it does not crowd its neighbours.
 * ShouldShiftLeft and ShouldShiftRight test whether there is room beside the segment, and
 * ResolvePreferredShiftDirection reduces two yes answers to one. CalculateRelocatePosition then
 * either moves the text sideways along the dimension line, or picks a vertical offset based on the
 * dimensions above and below and moves it sideways as well. Lengths read from the dimension type
 * and arrow type are multiplied by the view scale. Failed parameter lookups are logged and count
 * as zero.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    public class DimensionManager
    {
        /// <summary>
        /// Moves the text to the end of the segment and off the dimension line. For horizontal
        /// dimensions X moves by half the segment value plus half the tick plus half the text
        /// width, and UpDown is added to Y. For vertical dimensions the same shift goes to Y, and
        /// UpDown is subtracted from X. FlipShift true moves toward larger coordinates; false moves
        /// toward smaller ones. ds.Value is nullable, so the sum is unwrapped with .Value.
        /// </summary>
        private static void CalculateFlippedTextPosition(DimensionModel dm, DimensionSegment ds, DimensionSegmentModel dsm,
                                                         double TickSize, bool FlipShift, double UpDown, ref double NewX, ref double NewY)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(CalculateFlippedTextPosition)}");
            if (dm.IsHorizontal)
            {
                if (FlipShift)
                {
                    NewX = (ds.TextPosition.X + (ds.Value / 2) + (TickSize / 2) + (dsm.TextWidth / 2)).Value;
                }
                else
                {
                    NewX = (ds.TextPosition.X - (ds.Value / 2) - (TickSize / 2) - (dsm.TextWidth / 2)).Value;
                }
                NewY = ds.TextPosition.Y + UpDown;
            }
            else
            {
                NewX = ds.TextPosition.X - UpDown;
                if (FlipShift)
                {
                    NewY = (ds.TextPosition.Y + (ds.Value / 2) + (TickSize / 2) + (dsm.TextWidth / 2)).Value;
                }
                else
                {
                    NewY = (ds.TextPosition.Y - (ds.Value / 2) - (TickSize / 2) - (dsm.TextWidth / 2)).Value;
                }
            }
        }

        /// <summary>
        /// Uses the same sideways shift as CalculateFlippedTextPosition, with no offset across the
        /// line. ShiftLeft is checked first, so it wins when both flags are set. If neither flag is
        /// set, NewX and NewY keep the values the caller passed in.
        /// </summary>
        private static void CalculateShiftedTextPosition(DimensionModel dm, DimensionSegment ds, DimensionSegmentModel dsm,
                                                         double TickSize, bool ShiftLeft, bool ShiftRight, ref double NewX, ref double NewY)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(CalculateShiftedTextPosition)}");
            if (dm.IsHorizontal)
            {
                if (ShiftLeft)
                {
                    NewX = (ds.TextPosition.X - (ds.Value / 2) - (TickSize / 2) - (dsm.TextWidth / 2)).Value;
                    NewY = ds.TextPosition.Y;
                }
                else if (ShiftRight)
                {
                    NewX = (ds.TextPosition.X + (ds.Value / 2) + (TickSize / 2) + (dsm.TextWidth / 2)).Value;
                    NewY = ds.TextPosition.Y;
                }
            }
            else
            {
                if (ShiftLeft)
                {
                    NewX = ds.TextPosition.X;
                    NewY = (ds.TextPosition.Y - (ds.Value / 2) - (TickSize / 2) - (dsm.TextWidth / 2)).Value;
                }
                else if (ShiftRight)
                {
                    NewX = ds.TextPosition.X;
                    NewY = (ds.TextPosition.Y + (ds.Value / 2) + (TickSize / 2) + (dsm.TextWidth / 2)).Value;
                }
            }
        }

        /// <summary>
        /// Returns the smallest clearance needed next to dmRef, or 0 when dmRef is null. The
        /// clearance is the text offset plus twice the text height. Front and Right views add
        /// dmRef's scaled witness line extension; those lookups are not inside the try block. Other
        /// views add half the scaled arrow size of dmForArrow's arrow type, and if that lookup
        /// fails only the warning is logged.
        /// </summary>
        private static double CalculateMinSpacing(double baseTextOffset, DimensionSegmentModel dsm,
                                                  DimensionModel dmRef, DimensionModel dmForArrow, Orientation ornt, ViewModel vm, Document doc)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(CalculateMinSpacing)}");
            double result = 0;
            if (dmRef != null)
            {
                result = baseTextOffset + (dsm.TextHeight * 2);
                if (ornt == Orientation.Front || ornt == Orientation.Right)
                {
                    result += (dmRef.Dimension.DimensionType.get_Parameter(BuiltInParameter.DIM_LINE_EXTENSION).AsDouble() * vm.View.Scale);
                }
                else
                {
                    try
                    {
                        ElementType arrowType = (ElementType)doc.GetElement(dmForArrow.Dimension.DimensionType.get_Parameter(BuiltInParameter.DIM_ARROW_TYPE).AsElementId());
                        result += (arrowType.get_Parameter(BuiltInParameter.ARROW_SIZE).AsDouble() * vm.View.Scale / 2);
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                }
            }
            return result;
        }

        /// <summary>
        /// Picks the offset of the text across the dimension line. The room used is Spacing / 12 ×
        /// HeightFactor. Front and Right views try below first: a negative offset clearing the text
        /// offset, text height and witness extension. Next they try above (+TextHeight), and
        /// otherwise fall back to -(Spacing / 12). Other views try above first, then below (using
        /// half the tick instead of the witness extension), then +Spacing / 12. Example, Front
        /// view: Spacing 6 and HeightFactor 1 give 0.5. If MinDownSpacing is 0.4, the text goes
        /// below.
        /// </summary>
        private static double CalculateVerticalTextOffset(Orientation ornt, double dmTextOffset, DimensionSegmentModel dsm,
                                                          double dmWitnessLineExt, double TickSize, double Spacing, double HeightFactor,
                                                          double MinSpacing, double MinDownSpacing,
                                                          DimensionModel dmAbove, DimensionModel dmBelow)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(CalculateVerticalTextOffset)}");
            if (ornt == Orientation.Front || ornt == Orientation.Right)
            {
                if (dmBelow == null || (Spacing / 12 * HeightFactor) >= MinDownSpacing)
                {
                    return -(dmTextOffset + dsm.TextHeight + dmWitnessLineExt);
                }
                else
                {
                    if (dmAbove == null || (Spacing / 12 * HeightFactor) >= MinSpacing)
                    {
                        return dsm.TextHeight;
                    }
                    else
                    {
                        return -(Spacing / 12);
                    }
                }
            }
            else
            {
                if (dmAbove == null || (Spacing / 12 * HeightFactor) >= MinSpacing)
                {
                    return dsm.TextHeight;
                }
                else
                {
                    if (dmBelow == null || (Spacing / 12 * HeightFactor) >= MinDownSpacing)
                    {
                        return -(dmTextOffset + dsm.TextHeight + TickSize / 2);
                    }
                    else
                    {
                        return (Spacing / 12);
                    }
                }
            }
        }

        /// <summary>
        /// Computes the new text point for ds. Z is kept from the current text position.
        /// </summary>
        public static XYZ CalculateRelocatePosition(DimensionSegment ds, DimensionSegmentModel dsm, DimensionModel dm,
                                                    double TickSize, DimensionSegment dsLeft, DimensionSegment dsRight, bool ShiftLeft,
                                                    bool ShiftRight, double Spacing, double HeightFactor,
                                                    DimensionModel dmAbove, DimensionModel dmBelow, Orientation ornt, ViewModel vm, Document doc)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(CalculateRelocatePosition)}");
            double dmTextOffset = GetDimensionTextOffset(dm, vm);
            // dmBelow may be null. The resulting exception is caught inside
            // GetDimensionTextOffset, which then returns 0.
            double dmBelowTextOffset = GetDimensionTextOffset(dmBelow, vm);
            double dmWitnessLineExt = GetDimensionWitnessLineExtension(dm, vm);
            double NewX = 0;
            double NewY = 0;
            double NewZ = ds.TextPosition.Z;

            // Expects ResolvePreferredShiftDirection to have run already, so at most one flag
            // should be set here.
            if (ShiftLeft || ShiftRight)
            {
                CalculateShiftedTextPosition(dm, ds, dsm, TickSize, ShiftLeft, ShiftRight, ref NewX, ref NewY);
            }
            else
            {
                // The clearance above uses dmAbove for both the witness extension and the arrow
                // size. The clearance below takes the witness extension from dmBelow but the arrow
                // size from dm itself. Each value is 0 when its neighbour dimension is null.
                var vertOffForceDown = CalculateMinSpacing(dmTextOffset, dsm, dmAbove, dmAbove, ornt, vm, doc);
                var belowVertOffForceDown = CalculateMinSpacing(dmBelowTextOffset, dsm, dmBelow, dm, ornt, vm, doc);
                bool FlipShift = false;
                double tmpOffset = CalculateVerticalTextOffset(ornt, dmTextOffset, dsm, dmWitnessLineExt, TickSize, Spacing, HeightFactor,
                                                               vertOffForceDown, belowVertOffForceDown, dmAbove, dmBelow);
                // With no segment on the right, the text moves toward larger coordinates;
                // otherwise it moves toward smaller ones.
                if (dsRight == null) FlipShift = true;

                CalculateFlippedTextPosition(dm, ds, dsm, TickSize, FlipShift, tmpOffset, ref NewX, ref NewY);
            }
            return new XYZ(NewX, NewY, NewZ);
        }

        /// <summary>
        /// Changes the flags only when both are true, and leaves exactly one set. If a neighbour
        /// segment is missing, the text keeps the direction of the missing neighbour; if both are
        /// missing, left is kept. Otherwise the side with the larger neighbour Value is kept, so
        /// with left 3 and right 2 the text shifts left. On a tie, or if either Value is null, the
        /// lifted &gt; gives false and the text shifts right.
        /// </summary>
        public static void ResolvePreferredShiftDirection(DimensionSegment dsLeft, DimensionSegment dsRight, ref bool ShiftLeft, ref bool ShiftRight)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(ResolvePreferredShiftDirection)}");
            if (ShiftLeft && ShiftRight)
            {
                if (dsLeft == null || dsRight == null)
                {
                    if (dsLeft == null)
                    {
                        ShiftRight = false;
                    }
                    else
                    {
                        ShiftLeft = false;
                    }
                }
                else
                {
                    if (dsLeft.Value > dsRight.Value)
                    {
                        ShiftRight = false;
                    }
                    else
                    {
                        ShiftLeft = false;
                    }
                }
            }
        }

        /// <summary>
        /// Returns the type's witness line extension times the view scale. Any failure, including a
        /// null dm, returns 0.
        /// </summary>
        public static double GetDimensionWitnessLineExtension(DimensionModel dm, ViewModel vm)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(GetDimensionWitnessLineExtension)}");
            double result;
            try
            {
                result = dm.Dimension.DimensionType.get_Parameter(BuiltInParameter.DIM_LINE_EXTENSION).AsDouble() * vm.View.Scale;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                result = 0;
            }
            return result;
        }

        /// <summary>
        /// Returns the type's text offset times the view scale. Any failure, including a null dm,
        /// returns 0.
        /// </summary>
        public static double GetDimensionTextOffset(DimensionModel dm, ViewModel vm)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(GetDimensionTextOffset)}");
            double result;
            try
            {
                result = dm.Dimension.DimensionType.get_Parameter(BuiltInParameter.DIM_TEXT_OFFSET).AsDouble() * vm.View.Scale;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                result = 0;
            }
            return result;
        }

        /// <summary>
        /// Tick size is the full arrow size of the dimension type's arrow element, times the view
        /// scale. Any failure, including an arrow type that does not cast to ElementType, returns
        /// 0.
        /// </summary>
        public static double GetDimensionTickSize(Document doc, DimensionModel dm, ViewModel vm)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(GetDimensionTickSize)}");
            double result;
            try
            {
                ElementType tmp = (ElementType)doc.GetElement(dm.Dimension.DimensionType.get_Parameter(BuiltInParameter.DIM_ARROW_TYPE).AsElementId());
                result = tmp.get_Parameter(BuiltInParameter.ARROW_SIZE).AsDouble() * vm.View.Scale;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                result = 0;
            }
            return result;
        }

        /// <summary>
        /// Decides whether the text can move toward smaller coordinates. A neighbour segment on the
        /// same dimension takes priority over a neighbouring dimension, and having neither means
        /// there is room.
        /// </summary>
        public static bool ShouldShiftLeft(DimensionSegmentModel dsmLeft, DimensionModel dmLeft,
                                           DimensionSegmentModel dsm, double TickSize, ViewModel vm, DimensionModel dm)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(ShouldShiftLeft)}");
            DimensionSegment dsl = null;
            if (dsmLeft != null) dsl = dsmLeft.DimensionSegment;
            // The minimum gap is computed once here, but it is only used when a separate left
            // dimension has to be checked.
            var dimbtwn = dsm.GetMinBetweenDims(TickSize);
            if (dsl == null)
            {
                if (dmLeft == null)
                {
                    return true;
                }
                else
                {
                    List<DimensionSegmentModel> tmpdsmLeft;
                    double? tmpVal;
                    double offset;
                    if (dm.IsHorizontal)
                    {
                        // Takes the left dimension's segment with the largest text coordinate,
                        // which is its segment nearest to dm. The left dimension must have at
                        // least one segment, or the index -1 throws.
                        tmpdsmLeft = dmLeft.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.X).ToList();
                        dsmLeft = tmpdsmLeft[tmpdsmLeft.Count - 1];
                        tmpVal = (dsmLeft.DimensionSegment.Value / 2) - (dsmLeft.TextWidth / 2);
                        // Free room is half of that segment's spare length, plus the gap between
                        // dm's bounding box start and the left dimension's bounding box end. A
                        // null segment Value makes tmpVal null, and .Value then throws.
                        offset = dm.Dimension.get_BoundingBox(vm.View).Min.X - dmLeft.Dimension.get_BoundingBox(vm.View).Max.X;
                    }
                    else
                    {
                        tmpdsmLeft = dmLeft.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.Y).ToList();
                        dsmLeft = tmpdsmLeft[tmpdsmLeft.Count - 1];
                        tmpVal = (dsmLeft.DimensionSegment.Value / 2) - (dsmLeft.TextWidth / 2);
                        offset = dm.Dimension.get_BoundingBox(vm.View).Min.Y - dmLeft.Dimension.get_BoundingBox(vm.View).Max.Y;
                    }
                    tmpVal += offset;
                    return tmpVal.Value > dimbtwn;
                }
            }
            else
            {
                // The neighbour segment must be longer than tick + 2.5 × own text width + its text
                // width. Example: 0.1 + 2.5 × 0.4 + 0.3 = 1.4, so a Value of 1.5 returns true. A
                // null Value compares false.
                var tmp = TickSize + (dsm.TextWidth * 2.5) + dsmLeft.TextWidth;
                if (dsl.Value > tmp) return true;
            }
            return false;
        }

        /// <summary>
        /// Mirrors ShouldShiftLeft toward larger coordinates, with the same thresholds.
        /// </summary>
        public static bool ShouldShiftRight(DimensionSegmentModel dsmRight, DimensionModel dmRight,
                                            DimensionSegmentModel dsm, double TickSize, ViewModel vm, DimensionModel dm)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(ShouldShiftRight)}");
            DimensionSegment dsr = null;
            if (dsmRight != null) dsr = dsmRight.DimensionSegment;
            var dimbtwn = dsm.GetMinBetweenDims(TickSize);
            if (dsr == null)
            {
                if (dmRight == null)
                {
                    return true;
                }
                else
                {
                    List<DimensionSegmentModel> tmpdsmRight;
                    double? tmpVal;
                    double offset;
                    if (dm.IsHorizontal)
                    {
                        // Takes the right dimension's segment with the smallest text coordinate,
                        // which is the one nearest to dm. The list must not be empty.
                        tmpdsmRight = dmRight.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.X).ToList();
                        dsmRight = tmpdsmRight[0];
                        tmpVal = (dsmRight.DimensionSegment.Value / 2) - (dsmRight.TextWidth / 2);
                        // The gap is measured from dm's bounding box end to the right dimension's
                        // bounding box start.
                        offset = dmRight.Dimension.get_BoundingBox(vm.View).Min.X - dm.Dimension.get_BoundingBox(vm.View).Max.X;
                    }
                    else
                    {
                        tmpdsmRight = dmRight.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.Y).ToList();
                        dsmRight = tmpdsmRight[0];
                        tmpVal = (dsmRight.DimensionSegment.Value / 2) - (dsmRight.TextWidth / 2);
                        offset = dmRight.Dimension.get_BoundingBox(vm.View).Min.Y - dm.Dimension.get_BoundingBox(vm.View).Max.Y;
                    }
                    tmpVal += offset;
                    return tmpVal.Value > dimbtwn;
                }
            }
            else
            {
                // Same threshold as the left case, using the right neighbour's text width.
                var tmp = TickSize + (dsm.TextWidth * 2.5) + dsmRight.TextWidth;
                if (dsr.Value > tmp) return true;
            }
            return false;
        }
    }
}
