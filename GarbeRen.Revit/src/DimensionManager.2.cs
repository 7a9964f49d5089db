/*
 * Works out where a Revit dimension segment's value text should go when it does not fit, and which
 * way to move it. ShouldShiftLeft and ShouldShiftRight check whether there is room beside a
 * segment, and ResolvePreferredShiftDirection narrows two set flags down to one.
 * CalculateRelocatePosition then either slides the text along the dimension line or moves it past
 * the extension line and up or down. Sizes read from dimension and arrowhead types are multiplied
 * by the view scale; the Get helpers log a warning and return 0 when reading fails.
 */
using System;
using System.Linq;

using Autodesk.Revit.DB;

using GarbeRen.Revit.Models;

namespace GarbeRen.Revit
{
    public class DimensionManager
    {

        /// <summary>
        /// Moves the text past one end of the segment and offsets it across the dimension line by
        /// UpDown. FlipShift picks the positive end. Because ds.Value is nullable, the sum is
        /// nullable and .Value throws when the segment has no value.
        /// </summary>
        static private void CalculateFlippedTextPosition(
            DimensionModel dm,
            DimensionSegment ds,
            DimensionSegmentModel dsm,
            double TickSize,
            bool FlipShift,
            double UpDown,
            ref double NewX,
            ref double NewY)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(CalculateFlippedTextPosition)}");

            // reposition the value text so that it is with the extension line and perpendicular to it
            if (dm.IsHorizontal)
            {
                // Example: text X 10, segment 2, tick 0.2, text width 0.6 gives 10 + 1 + 0.1 + 0.3
                // = 11.4 when flipped, or 8.6 otherwise.
                if (FlipShift)
                    NewX = (ds.TextPosition.X + ds.Value / 2 + TickSize / 2 + dsm.TextWidth / 2).Value;
                else
                    NewX = (ds.TextPosition.X - ds.Value / 2 - TickSize / 2 - dsm.TextWidth / 2).Value;
                NewY = ds.TextPosition.Y + UpDown;
            }
            else
            {
                // For a vertical dimension the across-the-line axis is X, and a positive UpDown
                // moves the text toward smaller X.
                NewX = ds.TextPosition.X - UpDown;
                if (FlipShift)
                    NewY = (ds.TextPosition.Y + ds.Value / 2 + TickSize / 2 + dsm.TextWidth / 2).Value;
                else
                    NewY = (ds.TextPosition.Y - ds.Value / 2 - TickSize / 2 - dsm.TextWidth / 2).Value;
            }
        }

        /// <summary>
        /// Slides the text along the dimension line to just outside the segment, using the same
        /// half-segment, half-tick and half-text-width distance as the flipped case, with no offset
        /// across the line.
        /// </summary>
        static private void CalculateShiftedTextPosition(
            DimensionModel dm,
            DimensionSegment ds,
            DimensionSegmentModel dsm,
            double TickSize,
            bool ShiftLeft,
            bool ShiftRight,
            ref double NewX,
            ref double NewY)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(CalculateShiftedTextPosition)}");

            // reposition the value text, move adjacent parallel to the text
            if (dm.IsHorizontal)
            {
                // If both flags are set, ShiftLeft wins. If neither is set, NewX and NewY keep the
                // values the caller passed in.
                if (ShiftLeft)
                {
                    NewX = (ds.TextPosition.X - ds.Value / 2 - TickSize / 2 - dsm.TextWidth / 2).Value;
                    NewY = ds.TextPosition.Y;
                }
                else if (ShiftRight)
                {
                    NewX = (ds.TextPosition.X + ds.Value / 2 + TickSize / 2 + dsm.TextWidth / 2).Value;
                    NewY = ds.TextPosition.Y;
                }
            }
            else
            {
                if (ShiftLeft)
                {
                    NewX = ds.TextPosition.X;
                    NewY = (ds.TextPosition.Y - ds.Value / 2 - TickSize / 2 - dsm.TextWidth / 2).Value;
                }
                else if (ShiftRight)
                {
                    NewX = ds.TextPosition.X;
                    NewY = (ds.TextPosition.Y + ds.Value / 2 + TickSize / 2 + dsm.TextWidth / 2).Value;
                }
            }
        }

        /// <summary>
        /// Finds the clearance a neighbouring dimension needs before text can be placed toward it.
        /// </summary>
        static private double CalculateMinSpacing(
            double baseTextOffset,
            DimensionSegmentModel dsm,
            DimensionModel dmRef,
            DimensionModel dmForArrow,
            Orientation ornt,
            ViewModel vm,
            Autodesk.Revit.DB.Document doc)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(CalculateMinSpacing)}");

            // Stays 0 when there is no neighbour, so any positive spacing passes the comparison in
            // CalculateVerticalTextOffset.
            double MinSpacing = default(double);

            if (dmRef is not null)
            {
                MinSpacing = baseTextOffset + dsm.TextHeight * 2;
                if (ornt == Orientation.Front || ornt == Orientation.Right)
                {
                    // Front and Right views add the neighbour's scaled extension line length.
                    // Other orientations add half of dmForArrow's scaled tick size instead, and
                    // add nothing if reading the arrowhead fails.
                    MinSpacing += dmRef.Dimension.DimensionType.get_Parameter(BuiltInParameter.EXT_LINE_LENGTH).AsDouble() * vm.View.Scale;
                }
                else
                {
                    try
                    {
                        // the other dimensions arrows might extend outside
                        Autodesk.Revit.DB.ElementType arrowHead = (Autodesk.Revit.DB.ElementType)doc.GetElement(dmForArrow.Dimension.DimensionType.get_Parameter(BuiltInParameter.LINE_TICK_MARK).AsElementId());
                        MinSpacing += arrowHead.get_Parameter(BuiltInParameter.TICK_SIZE).AsDouble() * vm.View.Scale / 2;
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                }
            }

            return MinSpacing;
        }

        /// <summary>
        /// Picks how far to move the text across the dimension line. Negative means below. Spacing
        /// divided by 12 and multiplied by HeightFactor is the room available. Example: Spacing 6
        /// and HeightFactor 2 give 1.0, which fits when MinSpacing is 0.8.
        /// </summary>
        static private double CalculateVerticalTextOffset(
            Orientation ornt,
            double dmTextOffset,
            DimensionSegmentModel dsm,
            double dmWitnessLineExt,
            double TickSize,
            double Spacing,
            double HeightFactor,
            double MinSpacing,
            double MinDownSpacing,
            DimensionModel dmAbove,
            DimensionModel dmBelow)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(CalculateVerticalTextOffset)}");

            // Front and Right views try below first, then above, and otherwise go Spacing/12 down.
            // Other views try above first, then below (using half the tick size instead of the
            // witness line extension), and otherwise go Spacing/12 up. A missing neighbour on a
            // side always counts as room on that side.
            if (ornt == Orientation.Front || ornt == Orientation.Right)
                if (dmBelow is null || Spacing / 12 * HeightFactor >= MinDownSpacing)
                    return -(dmTextOffset + dsm.TextHeight + dmWitnessLineExt);
                else if (dmAbove is null || Spacing / 12 * HeightFactor >= MinSpacing)
                    return dsm.TextHeight;
                else
                    return -(Spacing / 12);
            else
                if (dmAbove is null || Spacing / 12 * HeightFactor >= MinSpacing)
                    return dsm.TextHeight;
                else if (dmBelow is null || Spacing / 12 * HeightFactor >= MinDownSpacing)
                    return -(dmTextOffset + dsm.TextHeight + TickSize / 2);
                else
                    return Spacing / 12;
        }

        /// <summary>
        /// Returns the new text position and keeps the original Z. Sideways shift flags take
        /// priority over the up/down calculation.
        /// </summary>
        static public XYZ CalculateRelocatePosition(
            DimensionSegment ds,
            DimensionSegmentModel dsm,
            DimensionModel dm,
            double TickSize,
            DimensionSegment dsLeft,
            DimensionSegment dsRight,
            bool ShiftLeft,
            bool ShiftRight,
            double Spacing,
            double HeightFactor,
            DimensionModel dmAbove,
            DimensionModel dmBelow,
            Orientation ornt,
            ViewModel vm,
            Autodesk.Revit.DB.Document doc)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(CalculateRelocatePosition)}");

            double MinSpacing;
            double MinDownSpacing;
            double NewX = 0;
            double NewY = 0;
            double TextOffset = GetDimensionTextOffset(dm, vm);
            // When dmBelow is null, the property access throws inside the helper's try, so
            // DownTextOffset becomes 0 and a warning is logged.
            double DownTextOffset = GetDimensionTextOffset(dmBelow, vm);
            double WitnessLineExt = GetDimensionWitnessLineExtension(dm, vm);
            double NewZ = ds.TextPosition.Z;

            if (ShiftLeft || ShiftRight)
            { // if ShiftLeft or ShiftRight is TRUE, go right or left instead of up, so simply move the X or Y slightly

                CalculateShiftedTextPosition(
                    dm,
                    ds,
                    dsm,
                    TickSize,
                    ShiftLeft,
                    ShiftRight,
                    ref NewX,
                    ref NewY);
            }
            else
            { // ShiftLeft or ShiftRight is FALSE, so go directly up or down

                // Above, the clearance uses the upper dimension's own arrowheads. Below, it uses
                // this dimension's arrowheads, since those are what would reach toward the lower
                // neighbour.
                MinSpacing = CalculateMinSpacing(TextOffset, dsm, dmAbove, dmAbove, ornt, vm, doc);
                MinDownSpacing = CalculateMinSpacing(DownTextOffset, dsm, dmBelow, dm, ornt, vm, doc);

                bool FlipRight = false;
                double UpDown = CalculateVerticalTextOffset(
                    ornt,
                    TextOffset,
                    dsm,
                    WitnessLineExt,
                    TickSize,
                    Spacing,
                    HeightFactor,
                    MinSpacing,
                    MinDownSpacing,
                    dmAbove,
                    dmBelow);

                // With no segment to the right, the text is pushed past the positive end of the
                // segment. Otherwise it goes past the negative end.
                if (dsRight is null)
                    FlipRight = true;

                CalculateFlippedTextPosition(
                    dm,
                    ds,
                    dsm,
                    TickSize,
                    FlipRight,
                    UpDown,
                    ref NewX,
                    ref NewY);
            }

            return new XYZ(NewX, NewY, NewZ);
        }

        /// <summary>
        /// Only changes anything when both flags are true. A missing neighbour segment wins first:
        /// a null dsLeft keeps the left shift, a null dsRight keeps the right shift. Otherwise the
        /// text shifts toward the longer neighbour. Example: left 3.0 and right 2.0 keep the left
        /// shift. Equal lengths, or a null value, keep the right shift.
        /// </summary>
        static public void ResolvePreferredShiftDirection(
            DimensionSegment dsLeft,
            DimensionSegment dsRight,
            ref bool ShiftLeft,
            ref bool ShiftRight)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(ResolvePreferredShiftDirection)}");

            if (ShiftLeft && ShiftRight)
                // give preference to shift in a direction that has available space
                if (dsLeft is null || dsRight is null)
                    if (dsLeft is null)
                        ShiftRight = false;
                    else
                        ShiftLeft = false;
                else
                    // give preference to shift "outside":
                    //    shift left if the left segment is longer than the right segment, else shift right
                    if (dsLeft.Value is not null && dsRight.Value is not null &&
                        dsLeft.Value > dsRight.Value)
                    ShiftRight = false;
                else
                    ShiftLeft = false;
        }

        static public double GetDimensionWitnessLineExtension(DimensionModel dm, ViewModel vm)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(GetDimensionWitnessLineExtension)}");

            double WitnessLineExt;
            try
            {
                // Example: a type extension of 0.01 in a 1:100 view gives 1.0.
                WitnessLineExt = dm.Dimension.DimensionType.get_Parameter(BuiltInParameter.EXT_LINE_LENGTH).AsDouble() * vm.View.Scale;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                WitnessLineExt = 0;
            }
            return WitnessLineExt;
        }

        static public double GetDimensionTextOffset(DimensionModel dm, ViewModel vm)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(GetDimensionTextOffset)}");

            double TextOffset;
            try
            {
                // DIM_TEXT_DISPLACEMENT is the gap between text and dimension line on the type. It
                // is scaled the same way, and any failure, including a null dm, yields 0.
                TextOffset = dm.Dimension.DimensionType.get_Parameter(BuiltInParameter.DIM_TEXT_DISPLACEMENT).AsDouble() * vm.View.Scale;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                TextOffset = 0;
            }
            return TextOffset;
        }

        static public double GetDimensionTickSize(
            Autodesk.Revit.DB.Document doc,
            DimensionModel dm,
            ViewModel vm)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(GetDimensionTickSize)}");

            double TickSize;
            try
            {
                // The tick size sits on the arrowhead element type that the dimension type points
                // to, so it takes two lookups. A missing element makes the cast or parameter read
                // throw, which gives 0.
                Autodesk.Revit.DB.ElementType arrowHead = (Autodesk.Revit.DB.ElementType)doc.GetElement(dm.Dimension.DimensionType.get_Parameter(BuiltInParameter.LINE_TICK_MARK).AsElementId());
                TickSize = arrowHead.get_Parameter(BuiltInParameter.TICK_SIZE).AsDouble() * vm.View.Scale;
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
                TickSize = 0;
            }
            return TickSize;
        }

        /// <summary>
        /// True when the text can move left without colliding. A left segment in the same dimension
        /// is checked by its length. With only a separate dimension to the left, the check is the
        /// bounding-box gap.
        /// </summary>
        static public bool ShouldShiftLeft(
            DimensionSegmentModel dsmLeft,
            DimensionModel dmLeft,
            DimensionSegmentModel dsm,
            double TickSize,
            ViewModel vm,
            DimensionModel dm)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(ShouldShiftLeft)}");

            DimensionSegment dsLeft = null;

            if (dsmLeft is not null)
                dsLeft = dsmLeft.DimensionSegment;

            double MinSpacing = dsm.GetMinBetweenDims(TickSize);

            if (dsLeft is null) // assume that no adjacent dimensions means no interference
            {
                // Nothing on the left at all, so there is no possible collision.
                if (dmLeft is null) // no possibility of interference, return true
                    return true;

                // determine if it will interfere with any dimensions to the left
                double Diff;
                if (dm.IsHorizontal)
                {
                    // After sorting ascending, the last segment is the one of the left dimension
                    // nearest this one. An empty segment list makes the index -1 and throws.
                    DimensionSegmentModel dsModelLeft = dmLeft.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.X).ToList()[checked(dmLeft.DimensionSegments.Count - 1)];
                    DimensionSegment dsLeftDst = dsModelLeft.DimensionSegment;
                    // Only the part of that segment beyond its own centred text counts as free
                    // space.
                    double? LeftOffset = dsLeftDst.Value / 2 - dsModelLeft.TextWidth / 2;
                    // The free space is that margin plus the gap between this dimension's
                    // bounding-box minimum and the left dimension's bounding-box maximum.
                    Diff = (LeftOffset + (((Autodesk.Revit.DB.Element)dm.Dimension).get_BoundingBox(vm.View).Min.X - ((Autodesk.Revit.DB.Element)dmLeft.Dimension).get_BoundingBox(vm.View).Max.X)).Value;
                }
                else
                {
                    DimensionSegmentModel dsModelLeft = dmLeft.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.Y).ToList()[checked(dmLeft.DimensionSegments.Count - 1)];
                    var dsLeftDst = dsModelLeft.DimensionSegment;
                    double? LeftOffset = dsLeftDst.Value / 2 - dsModelLeft.TextWidth / 2;
                    Diff = (LeftOffset + (((Autodesk.Revit.DB.Element)dm.Dimension).get_BoundingBox(vm.View).Min.Y - ((Autodesk.Revit.DB.Element)dmLeft.Dimension).get_BoundingBox(vm.View).Max.Y)).Value;
                }
                return Diff > MinSpacing;
            }

            //Does the text for the dimension on the left exist and
            //make it difficult or impossible to place the text
            //in the optimal location for the middle dimension without overlap?
            double SingleSpace = TickSize + dsm.TextWidth * 2.5;

            // Example: tick 0.1, text width 0.4 and left text width 0.5 need a left segment longer
            // than 0.1 + 1.0 + 0.5 = 1.6. A null segment value compares false.
            return dsLeft.Value > SingleSpace + dsmLeft.TextWidth;
        }

        /// <summary>
        /// Mirrors ShouldShiftLeft for the right side, reading the right neighbour's first segment
        /// and the gap from this dimension's maximum to its minimum.
        /// </summary>
        static public bool ShouldShiftRight(
            DimensionSegmentModel dsmRight,
            DimensionModel dmRight,
            DimensionSegmentModel dsm,
            double TickSize,
            ViewModel vm,
            DimensionModel dm)
        {
            Logger.LogDebug($"{nameof(DimensionManager)}.{nameof(ShouldShiftRight)}");

            DimensionSegment dsRight = null;

            if (dsmRight is not null)
                dsRight = dsmRight.DimensionSegment;

            double MinSpacing = dsm.GetMinBetweenDims(TickSize);

            if (dsRight is null) // assume that no adjacent dimensions means no interference
            {
                if (dmRight is null) // no possibility of interference, return true
                    return true;

                // determine if it will interfere with any dimensions to the right
                double Diff;
                if (dm.IsHorizontal)
                {
                    // The first segment after sorting ascending is the one of the right dimension
                    // nearest this one.
                    DimensionSegmentModel dsModelRight = dmRight.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.X).ToList()[0];
                    DimensionSegment dsRightDst = dsModelRight.DimensionSegment;
                    double? RightOffset = dsRightDst.Value / 2 - dsModelRight.TextWidth / 2;
                    Diff = (RightOffset + (((Autodesk.Revit.DB.Element)dmRight.Dimension).get_BoundingBox(vm.View).Min.X - ((Autodesk.Revit.DB.Element)dm.Dimension).get_BoundingBox(vm.View).Max.X)).Value;
                }
                else
                {
                    DimensionSegmentModel dsModelRight = dmRight.DimensionSegments.OrderBy(dsmTmp => dsmTmp.DimensionSegment.TextPosition.Y).ToList()[0];
                    var dsRightDst = dsModelRight.DimensionSegment;
                    double? RightOffset = dsRightDst.Value / 2 - dsModelRight.TextWidth / 2;
                    Diff = (RightOffset + (((Autodesk.Revit.DB.Element)dmRight.Dimension).get_BoundingBox(vm.View).Min.Y - ((Autodesk.Revit.DB.Element)dm.Dimension).get_BoundingBox(vm.View).Max.Y)).Value;
                }
                return Diff > MinSpacing;
            }

            //Does the text for the dimension on the right exist and
            //make it difficult or impossible to place the text
            //in the optimal location for the middle dimension without overlap?
            double SingleSpace = TickSize + dsm.TextWidth * 2.5;

            // Same threshold as the left side: the tick plus 2.5 text widths, plus the neighbour's
            // own text width.
            if (dsRight.Value > SingleSpace + dsmRight.TextWidth)
                return true;

            return false;
        }
    }
}
