/*
 * Builds, hides and repositions automatic dimensions in Revit plan views. AddExtAutoDims reads the
 * project settings once through GetExtAutoDimDefaults and runs CreateExtAutoDimsForView for every
 * view that still resolves in the document. It then gathers the annotation instances of the
 * "AutoDim(GarbeRen)" family from all those views and hands them to HideAutoDimFamilies in one
 * final pass. HideDimensionSegments marks segments through HideDimensionSegment and rebuilds or
 * deletes dimensions whose outer or all segments are hidden, while RelocateExtAutoDims and
 * RelocateDimensionSegment move text that does not fit. GetTextWidthHeight measures text with a
 * temporary text note, and the methods that edit the model need an open Revit transaction.
 */
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Autodesk.Revit.DB;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic.CompilerServices;
using Operators = Microsoft.VisualBasic.CompilerServices.Operators;
using ProjectData = Microsoft.VisualBasic.CompilerServices.ProjectData;

namespace GarbeRen.Revit
{
    [StandardModule]
    public sealed partial class AutoDimTools
    {
        public const string LR_REF_INDEX = ":9:SURFACE";

        public const string FB_REF_INDEX = ":10:SURFACE";

        public const string INST_REF_INDEX = ":0:INSTANCE:";

        public const double COINCIDENT_TOL = 0.020833333333333332;

        private static Dictionary<string, string> _nestedUidCache = new Dictionary<string, string>();

        /// <summary>
        /// Determines if the dimension orientation is horizontal based on input Orientation
        /// </summary>
        /// <param name="ornt">Input Orientation</param>
        public static bool IsHorizontal(Orientation ornt)
        {
            Logger.LogDebug($"{"AutoDimTools"}.{"IsHorizontal"}");
            // Front and Back give true; Left, Right and any other orientation give false.
            var flag2 = ornt == Orientation.Front || ornt == Orientation.Back;
            bool result;
            if (flag2)
                result = true;
            else
                result = false;
            return result;
        }

        /// <summary>
        /// Nudge the text position of a dimension up and down to force the dimension text to refresh
        /// </summary>
        /// <param name="doc">Input document</param>
        /// <param name="d">Input dimension</param>
        /// <param name="isHorizontal">Used to determine where to nudge</param>
        public static void NudgeDimensionIfNeeded(Document doc, Autodesk.Revit.DB.Dimension d, bool isHorizontal)
        {
            Logger.LogDebug($"{"AutoDimTools"}.{"NudgeDimensionIfNeeded"}");
            // Becomes true when the dimension needs the refresh move; only then are the two moves
            // below made.
            bool flag = false;
            // A dimension with an empty Segments collection is always nudged, because there are no
            // segment values to inspect.
            bool flag2 = d.Segments.Size > 0;
            if (flag2)
            {
                IEnumerator enumerator = default;
                try
                {
                    enumerator = d.Segments.GetEnumerator();
                    while (enumerator.MoveNext() )
                    {
                        DimensionSegment dimensionSegment = (DimensionSegment)enumerator.Current;
                        // The first segment whose Value is exactly -1.0 triggers the nudge and
                        // ends the scan; a null Value never does.
                        bool flag3 = dimensionSegment.Value.HasValue && dimensionSegment.Value.Value == -1.0;
                        if (flag3)
                        {
                            flag = true;
                            break;
                        }
                    }
                }
                finally
                {
                    // The non-generic enumerator is disposed by hand, since it is walked with
                    // MoveNext instead of foreach.
                    if (enumerator is IDisposable)
                        (enumerator as IDisposable).Dispose();
                }
            }
            else
            {
                flag = true;
            }
            bool flag4 = !flag;
            if (!flag4)
            {
                // The move is one internal unit across the dimension: along Y for horizontal
                // dimensions and along X for vertical ones.
                XYZ xyz = isHorizontal ? new XYZ(0.0, 1.0, 0.0) : new XYZ(1.0, 0.0, 0.0);
                // Moving out and straight back leaves the dimension where it was, while the two
                // edits make Revit regenerate its text; both moves must run, or the dimension
                // stays displaced.
                ElementTransformUtils.MoveElement(doc, d.Id, xyz);
                ElementTransformUtils.MoveElement(doc, d.Id, -xyz);
            }
        }

        /// <summary>
        /// Calculates the width and height of dimension text
        /// </summary>
        /// <param name="doc">Input document</param>
        /// <param name="v">Input view</param>
        /// <param name="dt">Dimension type to use for the dimension text</param>
        /// <param name="txt">Text to measure</param>
        /// <param name="IsHorizontal">Whether the dimension is horizontal or vertical</param>
        /// <param name="tp">Dimension text position</param>
        public static BoundingBoxXYZ GetTextExtents(Document doc, ViewPlan v, DimensionType dt, string txt, bool IsHorizontal, XYZ tp)
        {
            Logger.LogDebug($"{"AutoDimTools"}.{"GetTextExtents"}", null);
            double num = 0.0;
            double num2 = 0.0;
            // Both values stay 0 if the measurement fails, which gives a zero-size box at the text
            // position.
            GetTextWidthHeight(doc, v, dt, txt, ref num, ref num2);
            // The helper multiplies the note size by the view scale and by 12, so dividing by 12
            // leaves size times scale; for a Width of 0.05 at scale 48, w is 28.8 and num becomes
            // 2.4.
            num /= 12.0;
            num2 /= 12.0;
            BoundingBoxXYZ boundingBoxXYZ = new BoundingBoxXYZ();
            // Horizontal text gets a box centred on tp in X that rises by the height above tp;
            // vertical text gets a box centred on tp in Y that extends the height to the left of
            // tp.
            bool flag3 = IsHorizontal;
            if (flag3)
            {
                // With a null tp the box keeps its default Min and Max.
                bool flag4 = tp != null;
                if (flag4)
                {
                    boundingBoxXYZ.Min = new XYZ(tp.X - num / 2.0, tp.Y, tp.Z);
                    boundingBoxXYZ.Max = new XYZ(tp.X + num / 2.0, tp.Y + num2, tp.Z);
                }
            }
            else
            {
                bool flag5 = tp != null;
                if (flag5)
                {
                    boundingBoxXYZ.Min = new XYZ(tp.X - num2, tp.Y - num / 2.0, tp.Z);
                    boundingBoxXYZ.Max = new XYZ(tp.X, tp.Y + num / 2.0, tp.Z);
                }
            }
            return boundingBoxXYZ;
        }

        /// <summary>
        /// Calculates the width and height of dimension text
        /// </summary>
        /// <param name="doc">Input document</param>
        /// <param name="v">Input view</param>
        /// <param name="dt">Dimension type to use for the dimension text</param>
        /// <param name="txt">Text to measure</param>
        /// <param name="w">Text width</param>
        /// <param name="h">Text height</param>
        public static void GetTextWidthHeight(Document doc, ViewPlan v, DimensionType dt, string txt, ref double w, ref double h)
        {
            Logger.LogDebug($"{"AutoDimTools"}.{"GetTextWidthHeight"}", null);
            try
            {
                // The subtransaction is never committed, so disposing it rolls back the duplicated
                // type and the temporary note; it needs an enclosing open transaction.
                using (SubTransaction subTransaction = new SubTransaction(doc))
                {
                    subTransaction.Start();
                    TextNoteType textNoteType = (TextNoteType)doc.GetElement(doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType));
                    // A GUID name keeps the duplicate from colliding with an existing text type
                    // name.
                    TextNoteType textNoteType2 = (TextNoteType)textNoteType.Duplicate(Guid.NewGuid().ToString());
                    // Font, size and width scale are copied from the dimension type, so the note
                    // is measured with the same text settings as the dimension.
                    textNoteType2.get_Parameter(BuiltInParameter.TEXT_FONT).Set(dt.get_Parameter(BuiltInParameter.TEXT_FONT).AsString());
                    textNoteType2.get_Parameter(BuiltInParameter.TEXT_SIZE).Set(dt.get_Parameter(BuiltInParameter.TEXT_SIZE).AsDouble());
                    textNoteType2.get_Parameter(BuiltInParameter.TEXT_WIDTH_SCALE).Set(dt.get_Parameter(BuiltInParameter.TEXT_WIDTH_SCALE).AsDouble());
                    textNoteType2.get_Parameter(BuiltInParameter.TEXT_BACKGROUND).Set(0);
                    TextNoteOptions textNoteOptions = new TextNoteOptions();
                    textNoteOptions.HorizontalAlignment = HorizontalTextAlignment.Center;
                    textNoteOptions.VerticalAlignment = VerticalTextAlignment.Top;
                    textNoteOptions.TypeId = textNoteType2.Id;
                    TextNote textNote = TextNote.Create(doc, v.Id, new XYZ(0.0, 0.0, 0.0), txt, textNoteOptions);
                    // Regeneration runs before Width and Height are read, so the values belong to
                    // the newly created note.
                    doc.Regenerate();
                    // Results are multiplied by the view scale and by 12; GetTextExtents divides
                    // by 12 again.
                    w = textNote.Width * v.Scale * 12.0;
                    h = textNote.Height * v.Scale * 12.0;
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Hides dimension segments
        /// </summary>
        /// <param name="doc">Input document</param>
        /// <param name="v">Input view</param>
        /// <param name="dm">Overall dimension</param>
        /// <param name="HideValues">Segment values to hide</param>
        public static void HideDimensionSegments(Document doc, ViewPlan v, ref DimensionModel dm, string[] HideValues)
        {
            // dm is passed by ref because it can be replaced by a model of a newly created
            // dimension.
            Logger.LogDebug($"{"AutoDimTools"}.{"HideDimensionSegments"}", null);
            try
            {
                bool flag = dm.DimensionSegments != null && dm.DimensionSegments.Count > 0;
                if (flag)
                {
                    using (IEnumerator<DimensionSegmentModel> enumerator = dm.DimensionSegments.GetEnumerator())
                    {
                        while (enumerator.MoveNext())
                        {
                            DimensionSegmentModel dsm = enumerator.Current;
                            // Every segment is checked first; a match sets IsHidden and blanks the
                            // segment text with a single-space override.
                            HideDimensionSegment(dsm, HideValues, doc.DisplayUnitSystem);
                        }
                    }
                    try
                    {
                        IEnumerable<DimensionSegmentModel> source = from dsmTmp in dm.DimensionSegments
                                                                    where dsmTmp.IsHidden == false
                                                                    select dsmTmp;
                        // When no visible segment remains, the whole dimension is deleted; dm
                        // still points at the deleted element afterwards.
                        bool flag3 = source.Count<DimensionSegmentModel>() < 1;
                        if (flag3)
                        {
                            doc.Delete(dm.Dimension.Id);
                        }
                        else
                        {
                            // The dimension is rebuilt only when the first or last segment is
                            // hidden; a hidden inner segment just keeps its blank override.
                            bool flag4 = dm.DimensionSegments[0].IsHidden || dm.DimensionSegments[dm.DimensionSegments.Count - 1].IsHidden;
                            if (flag4)
                            {
                                ReferenceArray referenceArray = new ReferenceArray();
                                int num = 0;
                                // A dimension with n segments has n + 1 references, so dropping
                                // reference 0 removes the first segment and dropping the last
                                // removes the last segment. Example: 4 references, 3 segments,
                                // first hidden: references 1 to 3 are kept and the new dimension
                                // has 2 segments.
                                foreach (object obj in dm.Dimension.References)
                                {
                                    bool flag5 = num == 0;
                                    if (flag5)
                                    {
                                        bool flag6 = !dm.DimensionSegments[0].IsHidden;
                                        if (flag6)
                                            referenceArray.Append((Reference)obj);
                                    }
                                    else
                                    {
                                        bool flag7 = num == dm.Dimension.References.Size - 1;
                                        if (flag7)
                                        {
                                            bool flag8 = !dm.DimensionSegments[dm.DimensionSegments.Count - 1].IsHidden;
                                            if (flag8)
                                                referenceArray.Append((Reference)obj);
                                        }
                                        else
                                        {
                                            referenceArray.Append((Reference)obj);
                                        }
                                    }
                                    num = checked(num + 1);
                                }
                                // A dimension needs at least two references; with fewer, the
                                // original dimension is left as it is.
                                bool flag9 = referenceArray.Size > 1;
                                if (flag9)
                                {
                                    Autodesk.Revit.DB.Dimension dimension = dm.Dimension;
                                    // The new dimension reuses the old line and dimension type, so
                                    // the old one is deleted only after it has been created.
                                    dm = new DimensionModel(doc, v, doc.Create.NewDimension(v, (Autodesk.Revit.DB.Line)dm.Dimension.Curve, referenceArray, dm.Dimension.DimensionType), dm.IsHorizontal);
                                    doc.Delete(dimension.Id);
                                    // The new segments start without overrides, so the hide rules
                                    // run again; each round drops at least one reference, so the
                                    // recursion ends.
                                    HideDimensionSegments(doc, v, ref dm, HideValues);
                                }
                            }
                        }
                    }
                    catch (Exception ex4)
                    {
                        ProjectData.SetProjectError(ex4);
                        Logger.LogWarning(ex4);
                        ProjectData.ClearProjectError();
                    }
                }
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                Logger.LogWarning(ex2);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Hides the dimension segment if the value is in the list of values to hide
        /// </summary>
        /// <param name="dsm">Input dimension segment model</param>
        /// <param name="HideValues">Values to hide</param>
        /// <param name="displayUnit">Display unit</param>
        private static void HideDimensionSegment(DimensionSegmentModel dsm, string[] HideValues, DisplayUnit displayUnit)
        {
            Logger.LogDebug($"{"AutoDimTools"}.{"HideDimensionSegment"}", null);
            // The match tolerance is 1E-05 internal units for imperial documents and 0.5 mm,
            // converted to internal units, for metric ones.
            double num = 1E-05;
            bool flag = displayUnit == DisplayUnit.METRIC;
            if (flag)
                num = UnitUtils.ConvertToInternalUnits(0.5, UnitTypeId.Millimeters);
            Evaluator evaluator = new Evaluator();
            DimensionSegment dimensionSegment = dsm.DimensionSegment;
            int upperBound = HideValues.Count<string>() - 1;
            int num2 = 0;
            // Rules are tried in order, and the first rule that matches hides the segment and ends
            // the loop; empty rules are skipped.
            while (num2 <= upperBound)
            {
                bool flag2 = string.IsNullOrEmpty(HideValues[num2]);
                if (!flag2)
                {
                    // Rules are lower-cased and split on "and", so ">12 and <24" becomes the parts
                    // ">12 " and " <24", and each part must hold.
                    string[] array = HideValues[num2].ToLower().Split(new[] { "and" }, StringSplitOptions.None);
                    // One part with no <, > or = is an exact length in inches: "36" becomes 3.0
                    // internal units and matches when the segment value is within the tolerance of
                    // it.
                    bool flag3 = array.Count<string>() <= 1 && array[0].Contains("<") == false && array[0].Contains(">") == false && array[0].Contains("=") == false;
                    if (flag3)
                    {
                        double? value = dimensionSegment.Value;
                        double num3 = Conversions.ToDouble(HideValues[num2]) / 12.0;
                        double? num5;
                        if (value == null)
                        {
                            double? num4 = null;
                            num5 = num4;
                        }
                        else
                        {
                            num5 = new double?(value.GetValueOrDefault() - num3);
                        }
                        value = num5;
                        double value2 = value.Value;
                        bool flag5 = Math.Abs(value2) <= num;
                        if (flag5)
                        {
                            // A single-space override blanks the displayed value while the segment
                            // and its references stay.
                            dimensionSegment.ValueOverride = " ";
                            dsm.IsHidden = true;
                            break;
                        }
                    }
                    else
                    {
                        // Stays true only while every part of the rule holds; the first part that
                        // evaluates to false clears it.
                        bool flag6 = true;
                        bool flag7 = displayUnit == DisplayUnit.METRIC;
                        double num2cm = 0;
                        if (flag7)
                        {
                            double? value = dimensionSegment.Value;
                            // Metric values are compared as whole millimetres: a segment of 3.0
                            // internal units gives 914.
                            num2cm = Math.Round(UnitUtils.Convert(value.Value, UnitTypeId.Feet, UnitTypeId.Millimeters));
                        }
                        int upperBound2 = array.Count<string>() - 1;
                        for (int i = 0; i <= upperBound2; i = checked(i + 1))
                        {
                            string text = array[i].Trim().ToLower();
                            bool flag8 = text.StartsWith("nd");
                            if (flag8)
                                text = text.Remove(0, 2).Trim();
                            bool flag9 = displayUnit == DisplayUnit.METRIC;
                            if (flag9)
                            {
                                // The segment value in millimetres is joined with the part
                                // converted to display units and passed to Evaluator; a false
                                // result means the rule does not match.
                                bool flag10 = Operators.ConditionalCompareObjectEqual(evaluator.Eval(Conversions.ToString(num2cm) + " " + ConverterUnit.FromInchesToDisplayString(text, displayUnit, UnitTypeId.Millimeters)), false, false);
                                if (flag10)
                                {
                                    flag6 = false;
                                    break;
                                }
                            }
                            else
                            {
                                // The imperial value is tested in inches at the value minus and
                                // plus half the tolerance, and the part fails only when both tests
                                // are false, so a value right at a boundary can still pass.
                                bool flag11 = Operators.ConditionalCompareObjectEqual(evaluator.Eval(Conversions.ToString(dimensionSegment.Value * 12.0 - num / 2.0) + " " + text), false, false) && Operators.ConditionalCompareObjectEqual(evaluator.Eval(Conversions.ToString(dimensionSegment.Value * 12.0 + num / 2.0) + " " + text), false, false);
                                if (flag11)
                                {
                                    flag6 = false;
                                    break;
                                }
                            }
                        }
                        bool flag12 = flag6;
                        if (flag12)
                        {
                            dimensionSegment.ValueOverride = " ";
                            dsm.IsHidden = true;
                            break;
                        }
                    }
                }
                num2 = checked(num2 + 1);
            }
        }

        /// <summary>
        /// Relocate both overall and building separation auto dims
        /// </summary>
        /// <param name="doc">Input document</param>
        /// <param name="vm">Input view model</param>
        /// <param name="dmOverall">Overall dimension</param>
        /// <param name="dmJogs">Jog dimension</param>
        /// <param name="dmOpgs">Opening dimensions</param>
        /// <param name="dmIntWalls">Interior wall dimensions</param>
        /// <param name="ornt">Orientation (front, back, left, or right)</param>
        private static void RelocateExtAutoDims(Document doc, ViewModel vm, DimensionModel dmOverall, DimensionModel dmJogs, List<DimensionModel> dmOpgs, List<DimensionModel> dmIntWalls, Orientation ornt)
        {
            Logger.LogDebug($"{"AutoDimTools"}.{"RelocateExtAutoDims"}", null);
            // One spacing value, taken from the view model and orientation, is shared by all three
            // relocation passes.
            var Spacing = ExteriorDimensionManager.GetSpacing(vm, ornt);
            try
            {
                // Jog segments are handled first, then interior walls, then openings; each pass
                // receives the other dimension groups together with the overall dimension.
                if (dmJogs != null && vm.ExtWallAutoDimRelocateDims == true)
                {
                    ExteriorDimensionManager.RelocateVisibleDimensionSegments(doc, vm, dmJogs, dmOverall, dmIntWalls, dmOpgs, Spacing, ornt);
                }
                bool relocateIntWalls = (dmIntWalls != null && dmIntWalls.Count > 0) && vm.IntAutoDimRelocateDims == true;
                if (relocateIntWalls)
                {
                    ExteriorDimensionManager.RelocateInteriorWallDimensionSegments(doc, vm, dmIntWalls, dmJogs, dmOpgs, dmOverall, Spacing, ornt);
                }
                if (dmOpgs != null && dmOpgs.Count > 0 && vm.ExtOpgAutoDimRelocateDims == true)
                {
                    ExteriorDimensionManager.RelocateOpeningDimensionSegments(doc, vm, dmOpgs, dmJogs, dmIntWalls, dmOverall, Spacing, ornt);
                }
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                Logger.LogWarning(ex);
                ProjectData.ClearProjectError();
            }
        }

        /// <summary>
        /// Repositions the text of a dimension segment (to try to guarantee visibility)
        /// </summary>
        /// <param name="doc">Input document</param>
        /// <param name="vm">Input ViewModel</param>
        /// <param name="dm">Input dimension</param>
        /// <param name="dsm">Dimension segment to reposition</param>
        /// <param name="dsmLeft">Dimension segment to the left</param>
        /// <param name="dsmRight">Dimension segment to the right</param>
        /// <param name="dmLeft">Dimension which dsmLeft resides on</param>
        /// <param name="dmRight">Dimension which dsmRight resides on</param>
        /// <param name="WidthFactor">Factor by which to multiple the width</param>
        /// <param name="HeightFactor">Factor by which to multiple the spacing</param>
        /// <param name="Spacing">Distance which to offset the dimension by</param>
        /// <param name="dmAbove">Dimension above</param>
        /// <param name="dmBelow">Dimension below</param>
        /// <param name="ornt">Orientation (front, back, left, or right)</param>
        public static void RelocateDimensionSegment(Document doc, ViewModel vm, DimensionModel dm, DimensionSegmentModel dsm, DimensionSegmentModel dsmLeft, DimensionSegmentModel dsmRight, DimensionModel dmLeft, DimensionModel dmRight, double WidthFactor, double HeightFactor, double Spacing, DimensionModel dmAbove, DimensionModel dmBelow, Orientation ornt)
        {
            Logger.LogDebug($"{"AutoDimTools"}.{"RelocateDimensionSegment"}", null);
            DimensionSegment dimensionSegment = dsm.DimensionSegment;
            double textWidth = dsm.TextWidth;
            // The segment value is scaled by WidthFactor and compared with the cached text width.
            // Example: a value of 2.0 with factor 0.8 gives 1.6, and a text width of 1.7 makes the
            // text too wide.
            double? value = dimensionSegment.Value;
            double? num;
            if (value == null)
            {
                num = null;
            }
            else
            {
                num = new double?(value.GetValueOrDefault() * WidthFactor);
            }
            double? scaledValue = num;
            bool? flag;
            if (scaledValue == null)
            {
                flag = null;
            }
            else
            {
                flag = new bool?(textWidth > scaledValue.GetValueOrDefault());
            }
            bool? textTooWide = flag;
            bool? shouldRelocate;
            // Text that fits is never moved, and neither is text whose position Revit reports as
            // not adjustable.
            if (textTooWide.HasValue && !textTooWide.GetValueOrDefault())
            {
                shouldRelocate = new bool?(false);
            }
            else if (!dimensionSegment.IsTextPositionAdjustable())
            {
                shouldRelocate = new bool?(false);
            }
            else
            {
                // When Value is null the result stays null, and the check below treats null as
                // "relocate", so an adjustable segment with no value is moved.
                shouldRelocate = textTooWide;
            }
            var flag2 = shouldRelocate;
            bool? flag3;
            if (flag2 == null)
            {
                flag3 = null;
            }
            else
            {
                flag3 = new bool?(!flag2.GetValueOrDefault());
            }
            // The block runs when shouldRelocate is true or null and is skipped when it is false.
            if (!flag3.GetValueOrDefault())
            {
                double dimensionTickSize = DimensionManager.GetDimensionTickSize(doc, dm, vm);
                DimensionSegment dimensionSegmentLeft = null;
                if (dsmLeft != null)
                    dimensionSegmentLeft = dsmLeft.DimensionSegment;
                DimensionSegment dimensionSegmentRight = null;
                if (dsmRight != null)
                    dimensionSegmentRight = dsmRight.DimensionSegment;
                bool shiftLeft = false;
                bool shiftRight = false;
                // Each side is judged against its own neighbour segment and that neighbour's
                // dimension; ResolvePreferredShiftDirection then settles the two flags before the
                // target position is computed.
                shiftLeft = DimensionManager.ShouldShiftLeft(dsmLeft, dmLeft, dsm, dimensionTickSize, vm, dm);
                shiftRight = DimensionManager.ShouldShiftRight(dsmRight, dmRight, dsm, dimensionTickSize, vm, dm);
                DimensionManager.ResolvePreferredShiftDirection(dimensionSegmentLeft, dimensionSegmentRight, ref shiftLeft, ref shiftRight);
                XYZ xyz = DimensionManager.CalculateRelocatePosition(dimensionSegment, dsm, dm, dimensionTickSize, dimensionSegmentLeft, dimensionSegmentRight, shiftLeft, shiftRight, Spacing, HeightFactor, dmAbove, dmBelow, ornt, vm, doc);
                double x = xyz.X;
                double y = xyz.Y;
                double z = xyz.Z;
                // The offset between the new and old text positions is also applied to the cached
                // TextExtents, so later overlap checks see the moved text without measuring it
                // again.
                double num3 = x - dimensionSegment.TextPosition.X;
                double num4 = y - dimensionSegment.TextPosition.Y;
                BoundingBoxXYZ textExtents = new BoundingBoxXYZ();
                textExtents.Min = new XYZ(dsm.TextExtents.Min.X + num3, dsm.TextExtents.Min.Y + num4, z);
                textExtents.Max = new XYZ(dsm.TextExtents.Max.X + num3, dsm.TextExtents.Max.Y + num4, z);
                dsm.TextExtents = textExtents;
                dimensionSegment.TextPosition = new XYZ(x, y, z);
                // IsRelocated marks the segment as moved for code that reads the model later.
                dsm.IsRelocated = true;
            }
        }

        /// <summary>
        /// Converts all plan dims to AutoDim families
        /// </summary>
        /// <param name="doc">Input document</param>
        /// <param name="OptSels">List of room names and types to extract</param>
        /// <param name="_AutoDimViews">List of plan views</param>
        public static void AddExtAutoDims(Document doc, List<OptSel> OptSels, List<ViewPlan> _AutoDimViews)
        {
            Logger.LogDebug($"{"AutoDimTools"}.{"AddExtAutoDims"}", null);
            // Defaults are read once and shared by every view in the run.
            ExtAutoDimDefaults extAutoDimDefaults = GetExtAutoDimDefaults(doc);

            foreach (ViewPlan autoDimView in _AutoDimViews)
            {
                ViewPlan viewPlan = autoDimView;
                try
                {
                    // Each view is looked up again by Id, and views that no longer resolve are
                    // skipped.
                    viewPlan = (ViewPlan)doc.GetElement(viewPlan.Id);
                    bool flag = viewPlan == null;
                    if (flag)
                    {
                        continue;
                    }
                }
                catch (Exception ex)
                {
                    ProjectData.SetProjectError(ex);
                    Logger.LogInfo(string.Format("Error when trying to retrieve view {0}. Error: {1}", viewPlan.Id, ex.Message));
                    ProjectData.ClearProjectError();
                    continue;
                }
                GarbeRen.Revit.AutoDimTools.CreateExtAutoDimsForView(doc, viewPlan, OptSels, extAutoDimDefaults, false);
            }

            // The hide pass runs only after every view has been processed, so it covers instances
            // created in all of them.
            var autoDimFamilyIds = new List<ElementId>();
            foreach (ViewPlan viewPlan2 in _AutoDimViews)
            {
                ViewPlan viewPlan3 = doc.GetElement(viewPlan2.Id) as ViewPlan;
                if (viewPlan3 == null)
                {
                    continue;
                }
                // The collector is limited to the view and keeps only generic-annotation family
                // instances.
                IList<Element> autoDimFamilies = new FilteredElementCollector(doc, viewPlan3.Id)
                    .OfCategory(BuiltInCategory.OST_GenericAnnotation)
                    .OfClass(typeof(FamilyInstance))
                    .ToList<Element>();
                foreach (FamilyInstance familyInstance in autoDimFamilies.Cast<FamilyInstance>())
                {
                    // The family name must match exactly, with a case-sensitive binary comparison;
                    // instances without a symbol are skipped.
                    bool flag2 = familyInstance.Symbol != null && Operators.CompareString(familyInstance.Symbol.Family.Name, "AutoDim(GarbeRen)", false) == 0;
                    if (flag2)
                        autoDimFamilyIds.Add(familyInstance.Id);
                }
            }

            Logger.LogDebug(
                string.Format(
                    "AddExtAutoDims: FINAL hide pass over {0} AutoDim family instance(s) across {1} view(s)",
                    autoDimFamilyIds.Count, _AutoDimViews.Count),
                null);
            // All collected ids go to HideAutoDimFamilies in a single call.
            HideAutoDimFamilies(doc, autoDimFamilyIds);
        }

        /// <summary>
        /// Gets dimension settings from Revit's project info
        /// </summary>
        /// <param name="doc">Input document</param>
        /// <returns>Dimension settings</returns>
        public static ExtAutoDimDefaults GetExtAutoDimDefaults(Document doc)
        {
            Logger.LogDebug($"{"AutoDimTools"}.{"GetExtAutoDimDefaults"}", null);

            // Each dimension type setting below falls back to the document's default linear
            // dimension type when the project setting returns null.
            AutoDimSpacing Spacing = SettingTools.GetProjectAutoDimSpacing(doc, true);

            ElementId ExtWallTypeElemId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.AutoDimWallTypeSchema());
            if (ExtWallTypeElemId == null)
                ExtWallTypeElemId = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType);
            // The element is cast straight to DimensionType, so the stored id must refer to one.
            var DimType = (DimensionType)doc.GetElement(ExtWallTypeElemId);

            ElementId ExtOpenTypeElemId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.AutoDimOpeningTypeSchema());
            if (ExtOpenTypeElemId == null)
                ExtOpenTypeElemId = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType);
            var OpeningType = (DimensionType)doc.GetElement(ExtOpenTypeElemId);

            ElementId IntTypeElemId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.AutoDimIntTypeSchema());
            if (IntTypeElemId == null)
                IntTypeElemId = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType);
            var InteriorType = (DimensionType)doc.GetElement(IntTypeElemId);

            var ExtOpgHideDims = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.ExtOpgAutoDimHideDimensionsSchema(), false);
            // Each hide-rule string is passed through ConverterUnit.FromInchesToDisplayString with
            // the document's unit system before it is stored.
            ExtOpgHideDims = ConverterUnit.FromInchesToDisplayString(ExtOpgHideDims, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            var ExtWallHideDims = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.ExtWallAutoDimHideDimensionsSchema(), false);
            ExtWallHideDims = ConverterUnit.FromInchesToDisplayString(ExtWallHideDims, doc.DisplayUnitSystem, UnitTypeId.Millimeters);
            var IntHideDims = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.IntAutoDimHideDimensionsSchema(), false);
            IntHideDims = ConverterUnit.FromInchesToDisplayString(IntHideDims, doc.DisplayUnitSystem, UnitTypeId.Millimeters);

            var ExtOpgRelocateWidthFactor = "1";
            var ExtOpgRelocateHeightFactor = "1";
            var ExtOpgRelocateDims = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema(), true);
            var DimExtOpgRelocate = false;
            // A null setting switches relocation off and keeps both factors at "1"; any other
            // value switches it on.
            if (ExtOpgRelocateDims != null)
            {
                DimExtOpgRelocate = true;
                try
                {
                    // The setting is "width,height": "0.8, 1.5" gives "0.8" and "1.5". With only
                    // "0.8" the second index throws, the warning is logged, the width is already
                    // set and the height stays "1".
                    var extOPGFactors = ExtOpgRelocateDims.Split(',');
                    ExtOpgRelocateWidthFactor = extOPGFactors[0].Trim(',').Trim();
                    ExtOpgRelocateHeightFactor = extOPGFactors[1].Trim(',').Trim();
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }

            var ExtWallRelocateWidthFactor = "1";
            var ExtWallRelocateHeightFactor = "1";
            var ExtWallRelocateDims = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.ExtWallAutoDimRelocateDimensionsSchema(), true);
            var DimExtWallRelocate = false;
            if (ExtWallRelocateDims != null)
            {
                DimExtWallRelocate = true;
                try
                {
                    var extWallFactors = ExtWallRelocateDims.Split(',');
                    ExtWallRelocateWidthFactor = extWallFactors[0].Trim(',').Trim();
                    ExtWallRelocateHeightFactor = extWallFactors[1].Trim(',').Trim();
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }

            // Interior walls store a single factor string, and the missing setting becomes an
            // empty string with relocation off.
            var IntWallRelocateWidthFactor = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.IntAutoDimRelocateDimensionsSchema(), true);
            var DimIntWallRelocate = false;
            if (IntWallRelocateWidthFactor == null)
                IntWallRelocateWidthFactor = "";
            else
                DimIntWallRelocate = true;

            var wallModeInt = SettingTools.GetIntegerProjectSetting(
                doc, SchemaProvider.IntAutoDimWallModeSchema());
            // A negative stored value is replaced by 1 before it is cast to IntAutoDimWallMode.
            if (wallModeInt < 0)
                wallModeInt = 1;
            var IntWallMode = (IntAutoDimWallMode)wallModeInt;

            return new ExtAutoDimDefaults
            {
                Spacing = Spacing,
                WallType = DimType,
                OpeningType = OpeningType,
                InteriorType = InteriorType,
                ExtOpgHideDims = ExtOpgHideDims,
                ExtWallHideDims = ExtWallHideDims,
                IntHideDims = IntHideDims,
                ExtOpgRelocateDims = DimExtOpgRelocate,
                ExtOpgRelocateWidthFactor = ExtOpgRelocateWidthFactor,
                ExtOpgRelocateHeightFactor = ExtOpgRelocateHeightFactor,
                ExtWallRelocateDims = DimExtWallRelocate,
                ExtWallRelocateWidthFactor = ExtWallRelocateWidthFactor,
                ExtWallRelocateHeightFactor = ExtWallRelocateHeightFactor,
                IntRelocateDims = DimIntWallRelocate,
                IntRelocateWidthFactor = IntWallRelocateWidthFactor,
                IntWallMode = IntWallMode
            };
        }
    }
}
