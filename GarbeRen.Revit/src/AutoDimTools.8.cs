/*
 * Builds, measures, hides and repositions automatic dimensions in Revit plan views. AddExtAutoDims
 * reads project-wide defaults once through GetExtAutoDimDefaults, creates dimensions in each
 * target view, then hides the AutoDim detail family instances found across all those views in a
 * single pass. HideDimensionSegments blanks segments whose values match user rules and rebuilds a
 * dimension when an end segment is blanked. GetTextWidthHeight and GetTextExtents measure segment
 * text, and RelocateExtAutoDims and RelocateDimensionSegment use such extents to move crowded
 * text. The methods that edit the document need a transaction already open by the caller.
 */
using Autodesk.Revit.Attributes;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.VisualBasic.CompilerServices;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit
{
    [StandardModule]
    public sealed partial class AutoDimTools
    {
        public const string LR_REF_INDEX = ":9:SURFACE";
        public const string FB_REF_INDEX = ":10:SURFACE";
        public const string INST_REF_INDEX = ":0:INSTANCE:";
        /// <summary>
        /// In Revit's internal feet this is 0.25 inch (5 / 240 × 12 = 0.25).
        /// </summary>
        public const double COINCIDENT_TOL = (double)(5d / 240d);
        static Dictionary<string, string> _nestedUidCache = new();

        public static bool IsHorizontal(Orientation ornt)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "AutoDimTools", "IsHorizontal"));
            // Only Front and Back count as horizontal; every other orientation returns false.
            if (ornt == Orientation.Front | ornt == Orientation.Back)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Detects a dimension whose segment values look unresolved and moves it out and straight
        /// back, so its final position is unchanged while it still goes through two edits.
        /// </summary>
        public static void NudgeDimensionIfNeeded(Document doc, Dimension d, bool isHorizontal)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "AutoDimTools", "NudgeDimensionIfNeeded"));
            const double tol = 1.0;
            bool needsNudge = false;

            // A dimension with no segments carries a single value on itself and is always nudged;
            // a multi-segment one is nudged only when some segment reports exactly -1.
            if (d.Segments.Size > 0)
            {
                foreach (DimensionSegment seg in d.Segments)
                {
                    if (seg.Value.HasValue && seg.Value.Value == -1.0)
                    {
                        needsNudge = true;
                        break;
                    }

                }
            }
            else
            {
                needsNudge = true;
            }

            if (!needsNudge)
                return;

            // The move is perpendicular to the dimension line: horizontal dimensions shift along
            // Y, vertical ones along X, by one foot each way.
            XYZ delta = isHorizontal
                ? new XYZ(0.0, tol, 0.0)
                : new XYZ(tol, 0.0, 0.0);

            ElementTransformUtils.MoveElement(doc, d.Id, delta);
            ElementTransformUtils.MoveElement(doc, d.Id, -delta);

        }

        /// <summary>
        /// Turns the measured text size into a box anchored at the text point tp. Horizontal text
        /// is centred on tp in X and rises h above it; vertical text is centred on tp in Y and
        /// extends h to the left. Example: w = 6 in and h = 3 in become 0.5 ft and 0.25 ft, so
        /// horizontal tp (10, 0) gives Min (9.75, 0) and Max (10.25, 0.25). If tp is null the box
        /// keeps its default corners; if measurement fails, w and h stay 0 and the box has no size.
        /// </summary>
        public static BoundingBoxXYZ GetTextExtents(Document doc, ViewPlan v, DimensionType dt, string txt, bool IsHorizontal, XYZ tp)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "AutoDimTools", "GetTextExtents"));
            double w = 0;
            double h = 0;
            GetTextWidthHeight(doc, v, dt, txt, ref w, ref h);
            // GetTextWidthHeight returns model inches, while Revit coordinates are in feet.
            w /= 12.0; // Needs to be in feet
            h /= 12.0; // Needs to be in feet

            BoundingBoxXYZ bb = new BoundingBoxXYZ();
            if (IsHorizontal)
            {
                if (tp is not null)
                {
                    bb.Min = new XYZ(tp.X - w / 2, tp.Y, tp.Z);
                    bb.Max = new XYZ(tp.X + w / 2, tp.Y + h, tp.Z);
                }

            }
            else
            {
                if (tp is not null)
                {
                    bb.Min = new XYZ(tp.X - h, tp.Y - w / 2, tp.Z);
                    bb.Max = new XYZ(tp.X, tp.Y + w / 2, tp.Z);
                }
            }

            return bb;
        }

        /// <summary>
        /// Measures text by placing a temporary text note styled like the dimension type, at the
        /// view origin, and reading its size. Width and Height are in paper feet, so they are
        /// multiplied by the view scale and by 12 to give model inches; e.g. 0.01 ft at scale 48
        /// gives 0.01 × 48 × 12 = 5.76 in. Any exception is logged and leaves w and h as the caller
        /// passed them.
        /// </summary>
        public static void GetTextWidthHeight(Document doc, ViewPlan v, DimensionType dt, string txt, ref double w, ref double h)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "AutoDimTools", "GetTextWidthHeight"));
            // 1) Create a text note type from the ElementType of the dimension type
            try
            {
                // The sub-transaction is disposed without Commit, so Revit rolls back the
                // duplicated type and the note and neither stays in the model. A SubTransaction
                // can only start inside an active Transaction.
                using (var trans = new SubTransaction(doc))
                {
                    trans.Start();
                    var textNoteType = (TextNoteType)doc.GetElement(doc.GetDefaultElementTypeId(ElementTypeGroup.TextNoteType));
                    // Two GUIDs make the type name unique, so Duplicate does not fail on a name
                    // that already exists.
                    var textNoteTypeUsed = (TextNoteType)textNoteType.Duplicate(Guid.NewGuid().ToString() + "-" + Guid.NewGuid().ToString());
                    // Font, size and width scale are copied from the dimension type so the note's
                    // text matches the dimension text.
                    textNoteTypeUsed.get_Parameter(BuiltInParameter.TEXT_FONT).Set(dt.get_Parameter(BuiltInParameter.TEXT_FONT).AsString());
                    textNoteTypeUsed.get_Parameter(BuiltInParameter.TEXT_SIZE).Set(dt.get_Parameter(BuiltInParameter.TEXT_SIZE).AsDouble());
                    textNoteTypeUsed.get_Parameter(BuiltInParameter.TEXT_WIDTH_SCALE).Set(dt.get_Parameter(BuiltInParameter.TEXT_WIDTH_SCALE).AsDouble());
                    textNoteTypeUsed.get_Parameter(BuiltInParameter.LEADER_LINE_WEIGHT).Set(0);

                    // 2) Create the text note
                    TextNoteOptions tno = new TextNoteOptions();
                    tno.HorizontalAlignment = HorizontalTextAlignment.Center;
                    tno.VerticalAlignment = VerticalTextAlignment.Middle;
                    tno.TypeId = textNoteTypeUsed.Id;

                    var tn = TextNote.Create(doc, v.Id, new XYZ(0, 0, 0), txt, tno);
                    // Regenerate before reading Width and Height so they reflect the newly created
                    // note.
                    doc.Regenerate();
                    w = tn.Width * v.Scale * 12.0;
                    h = tn.Height * v.Scale * 12.0;
                }


            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        #region "Hide Dimension Segments"

        /// <summary>
        /// Applies the hide rules to every segment, then tidies the dimension. When no segment
        /// stays visible the whole dimension is deleted. When the first or last segment is hidden,
        /// a new dimension is built on the same line and type without the outer reference of each
        /// hidden end, replaces dm through the ref parameter, and is checked again by recursion.
        /// Example: references A, B, C, D give three segments; if the first is hidden the new
        /// dimension uses B, C, D and has two segments.
        /// </summary>
        public static void HideDimensionSegments(Document doc, ViewPlan v, ref DimensionModel dm, string[] HideValues)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "AutoDimTools", "HideDimensionSegments"));
            try
            {
                if (dm.DimensionSegments is not null && dm.DimensionSegments.Count > 0)
                {
                    foreach (var dsm in dm.DimensionSegments)
                        HideDimensionSegment(dsm, HideValues, doc.DisplayUnitSystem);
                    try
                    {
                        var visibleDimSegments = dm.DimensionSegments.Where(dsmTmp => !dsmTmp.IsHidden);
                        if (visibleDimSegments.Count() < 1)
                            doc.Delete(dm.Dimension.Id);
                        else
                        {
                            // Hidden inner segments need no rebuild; they stay in place with blank
                            // text.
                            if (dm.DimensionSegments[0].IsHidden || dm.DimensionSegments[dm.DimensionSegments.Count - 1].IsHidden)
                            {
                                var refArray = new ReferenceArray();
                                int refPos = 0;
                                foreach (var refObj in dm.Dimension.References)
                                {
                                    // Segment i spans references i and i + 1, so dropping
                                    // reference 0 removes the first segment and dropping the last
                                    // reference removes the last one.
                                    if (refPos == 0) // For first segment
                                    {
                                        if (!dm.DimensionSegments[0].IsHidden) refArray.Append((Reference)refObj);
                                    }
                                    else if (refPos == dm.Dimension.References.Size - 1) // For last segment
                                    {
                                        if (!dm.DimensionSegments[dm.DimensionSegments.Count - 1].IsHidden)
                                            refArray.Append((Reference)refObj);
                                    }
                                    else
                                        refArray.Append((Reference)refObj);
                                    refPos += 1;
                                } // End For Each refObj In dm.Dimension.References
                                // A dimension needs at least two references; with one or none
                                // left, the original dimension is kept unchanged.
                                if (refArray.Size > 1)
                                {
                                    // The original is kept in a local because dm is overwritten,
                                    // and it is deleted only after its curve and references have
                                    // been used for the new dimension.
                                    var origDim = dm.Dimension;
                                    dm = new DimensionModel(doc, v, doc.Create.NewDimension((View)v, (Line)dm.Dimension.Curve, refArray, dm.Dimension.DimensionType), dm.IsHorizontal);
                                    doc.Delete(origDim.Id);
                                    // Re-do check using new dimension
                                    HideDimensionSegments(doc, v, ref dm, HideValues);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Logger.LogWarning(ex);
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// Tests one segment against each hide rule and stops at the first rule that matches.
        /// Tolerance is 0.00001 ft for imperial display and 0.5 mm in feet for metric.
        /// </summary>
        private static void HideDimensionSegment(DimensionSegmentModel dsm, string[] HideValues, DisplayUnit displayUnit)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "AutoDimTools", "HideDimensionSegment"));
            double defaultTol = 0.00001;
            if (displayUnit == DisplayUnit.METRIC)
                defaultTol = Autodesk.Revit.DB.UnitUtils.ConvertToInternalUnits(0.5, Autodesk.Revit.DB.UnitTypeId.Millimeters);

            GarbeRen.Common.Evaluator evaluator = new GarbeRen.Common.Evaluator();
            DimensionSegment ds = dsm.DimensionSegment;
            double dFromMm = 0;

            // Empty rules are skipped.
            for (int i = 0; i <= HideValues.Count() - 1; i++)
            {
                if (string.IsNullOrEmpty(HideValues[i]))
                {
                    continue;
                }

                // Rules are lower-cased and split on "and"; every part must hold for the rule to
                // match.
                var hideValArray = HideValues[i].ToLower().Split("and");
                // A rule is treated as a comparison when it has more than one part or its first
                // part contains <, > or =; otherwise it is a plain number.
                if (!(hideValArray.Count() <= 1 && !hideValArray[0].Contains("<") && !hideValArray[0].Contains(">")) || hideValArray[0].Contains("="))
                {
                    // Comparison, possibly combined with AND / AND NOT eg. x AND NOT y
                    bool hideConditionValid = true;

                    if (displayUnit == DisplayUnit.METRIC)
                    {
                        // For metric display the segment value is converted to whole millimetres
                        // once per rule, before the parts are tested. The cast throws when the
                        // segment has no value, and the calling method's catch logs it.
                        double ftVal = (double)ds.Value;
                        dFromMm = System.Math.Round(Autodesk.Revit.DB.UnitUtils.Convert(ftVal, Autodesk.Revit.DB.UnitTypeId.Feet, Autodesk.Revit.DB.UnitTypeId.Millimeters));
                    }

                    for (int k = 0; k <= hideValArray.Count() - 1; k++)
                    {
                        string hideValItem = hideValArray[k].Trim().ToLower();
                        // A part starting with "nd" has those two letters removed before
                        // evaluation.
                        if (hideValItem.StartsWith("nd")) // NOT AND Case
                            hideValItem = hideValItem.Remove(0, 2).Trim();

                        if (displayUnit == DisplayUnit.METRIC)
                        {
                            // Each part is appended to the value to form an expression such as
                            // "1200 > 900", and the Evaluator decides it; a false result fails the
                            // whole rule.
                            if (Operators.ConditionalCompareObjectEqual(evaluator.Eval(Conversions.ToString(dFromMm) + " " + Helpers.ConverterUnit.FromInchesToDisplayString(hideValItem, displayUnit, Autodesk.Revit.DB.UnitTypeId.Millimeters)), false, false))
                            {
                                hideConditionValid = false;
                                break;
                            }
                        }
                        else
                        {
                            // Floating point errors can cause an exact number to fall outside
                            if (Operators.ConditionalCompareObjectEqual(evaluator.Eval(ds.Value * 12 - defaultTol / 2d + " " + hideValItem), false, false)
                                && Operators.ConditionalCompareObjectEqual(evaluator.Eval(ds.Value * 12 + defaultTol / 2d + " " + hideValItem), false, false))
                            {
                                hideConditionValid = false;
                                break;
                            }
                        }
                    } // Next k

                    // Blanking the text with a single space and setting IsHidden lets
                    // HideDimensionSegments delete or rebuild the dimension afterwards.
                    if (hideConditionValid)
                    {
                        ds.ValueOverride = " ";
                        dsm.IsHidden = true;
                        break;
                    }
                }
                else
                {
                    // Just a single value
                    double dFrom = Conversions.ToDouble(HideValues[i]) / 12d;
                    if (Math.Abs((double)((double)ds.Value - dFrom)) <= defaultTol)
                    {
                        ds.ValueOverride = " ";
                        dsm.IsHidden = true;
                        break;
                    }
                }
            } // Next i
        }

        #endregion "Hide Dimension Segments"

        #region Relocate Dimensions

        /// <summary>
        /// Moves crowded text in the jog dimension, then the interior-wall dimensions, then the
        /// opening dimensions. Each pass runs only when its group exists and its view flag is set,
        /// and it receives the other groups as neighbours. An exception stops the remaining passes
        /// and is logged.
        /// </summary>
        private static void RelocateExtAutoDims(Document doc,
                                                ViewModel vm,
                                                DimensionModel? dmOverall,
                                                DimensionModel? dmJogs,
                                                List<DimensionModel>? dmOpgs,
                                                List<DimensionModel>? dmIntWalls, Orientation ornt)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "AutoDimTools", "RelocateExtAutoDims"));
            // One spacing value, taken from the view model and orientation, is shared by all three
            // passes.
            double Spacing = ExteriorDimensionManager.GetSpacing(vm, ornt);

            try
            {
                if (dmJogs is not null)
                {
                    if (vm.ExtWallAutoDimRelocateDims)
                        ExteriorDimensionManager.RelocateVisibleDimensionSegments(doc, vm, dmJogs, dmOverall, dmIntWalls, dmOpgs, Spacing, ornt);
                }

                if (dmIntWalls is not null && dmIntWalls.Count > 0)
                {
                    if (vm.IntAutoDimRelocateDims)
                        ExteriorDimensionManager.RelocateInteriorWallDimensionSegments(doc, vm, dmIntWalls, dmJogs, dmOpgs, dmOverall, Spacing, ornt);
                }

                if (dmOpgs is not null && dmOpgs.Count > 0)
                {
                    if (vm.ExtOpgAutoDimRelocateDims)
                        ExteriorDimensionManager.RelocateOpeningDimensionSegments(doc, vm, dmOpgs, dmJogs, dmIntWalls, dmOverall, Spacing, ornt);
                }


            }
            catch (Exception ex)
            {
                Logger.LogWarning(ex);
            }
        }

        /// <summary>
        /// Moves one segment's text off the segment when the text is too wide for it. Shift
        /// direction comes from the neighbouring segments and dimensions, and the new point may
        /// also use the dimensions above and below.
        /// </summary>
        public static void RelocateDimensionSegment(Document doc, ViewModel vm,
                                                    DimensionModel dm, DimensionSegmentModel dsm, DimensionSegmentModel? dsmLeft, DimensionSegmentModel? dsmRight,
                                                    DimensionModel? dmLeft, DimensionModel? dmRight,
                                                    double WidthFactor, double HeightFactor,
                                                    double Spacing, DimensionModel? dmAbove, DimensionModel? dmBelow, Orientation ornt)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "AutoDimTools", "RelocateDimensionSegment"));
            var ds = dsm.DimensionSegment;
            // Text is left in place when it fits, meaning TextWidth ≤ value × WidthFactor, or when
            // Revit does not allow moving it. Example: text 0.4 ft wide on a 0.3 ft segment with
            // factor 1 is relocated.
            if (dsm.TextWidth <= (double)ds.Value * WidthFactor || !ds.IsTextPositionAdjustable())
                return;

            double TickSize = DimensionManager.GetDimensionTickSize(doc, dm, vm);
            DimensionSegment? leftDimSeg = null, rightDimSeg = null;
            if (dsmLeft is not null) leftDimSeg = dsmLeft.DimensionSegment;
            if (dsmRight is not null) rightDimSeg = dsmRight.DimensionSegment;
            bool shiftLeft = false, shiftRight = false;

            double segmentRequiredWidth = dsm.TextWidth * 1.25 + TickSize / 2;
            shiftLeft = DimensionManager.ShouldShiftLeft(dsmLeft, dmLeft, dsm, TickSize, vm, dm);

            shiftRight = DimensionManager.ShouldShiftRight(dsmRight, dmRight, dsm, TickSize, vm, dm);

            // The two helper results may both be true; this call settles them into the direction
            // actually used.
            DimensionManager.ResolvePreferredShiftDirection(leftDimSeg, rightDimSeg, ref shiftLeft, ref shiftRight);

            XYZ newPos = DimensionManager.CalculateRelocatePosition(ds, dsm, dm, TickSize,
                                                                    leftDimSeg, rightDimSeg,
                                                                    shiftLeft, shiftRight,
                                                                    Spacing, HeightFactor,
                                                                    dmAbove, dmBelow, ornt, vm, doc);

            double Rx = newPos.X;
            double Ry = newPos.Y;
            double Rz = newPos.Z;
            // The stored text extents are shifted by the same offset as the text point, so later
            // overlap checks see the text where it now sits.
            double dx = Rx - ds.TextPosition.X;
            double dy = Ry - ds.TextPosition.Y;
            var bb = new BoundingBoxXYZ();
            bb.Min = new XYZ(dsm.TextExtents.Min.X + dx, dsm.TextExtents.Min.Y + dy, Rz);
            bb.Max = new XYZ(dsm.TextExtents.Max.X + dx, dsm.TextExtents.Max.Y + dy, Rz);
            dsm.TextExtents = bb;
            ds.TextPosition = new XYZ(Rx, Ry, Rz);
            // The IsRelocated flag marks that this segment's text has already been moved.
            dsm.IsRelocated = true;

        }

        #endregion

        #region Auto Dims

        /// <summary>
        /// Reads the project defaults once and creates dimensions in each target view, then runs
        /// one hide pass over the AutoDim family instances of all views together. Views that no
        /// longer exist are skipped.
        /// </summary>
        public static void AddExtAutoDims(Document doc, List<OptSel> OptSels, List<ViewPlan> _AutoDimViews)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "AutoDimTools", "AddExtAutoDims"));
            var defaults = GetExtAutoDimDefaults(doc);

            // Build dims for every target view.
            foreach (ViewPlan aDimVTmp_loopVariable in _AutoDimViews)
            {
                ViewPlan? aDimV = aDimVTmp_loopVariable;
                try
                {
                    // Views are fetched again by id because the list may hold stale elements; a
                    // view that is gone or fails to cast is logged or skipped.
                    aDimV = (ViewPlan)doc.GetElement(aDimV.Id);
                    if (aDimV is null)
                        continue;
                }
                catch (Exception ex)
                {
                    Logger.LogInfo(string.Format("Error when trying to retrieve view {0}. Error: {1}", aDimV.Id, ex.Message));
                    continue;
                }

                CreateExtAutoDimsForView(doc, aDimV, OptSels, defaults);
            }

            // Final hide pass over the AutoDim family instances placed in every target view.
            var allAutoDimInstIds = new List<ElementId>();
            foreach (ViewPlan aDimVTmp_loopVariable in _AutoDimViews)
            {
                ViewPlan? aDimV = aDimVTmp_loopVariable;
                // Using "as" here gives null instead of an exception when the element is not a
                // ViewPlan.
                aDimV = doc.GetElement(aDimV.Id) as ViewPlan;
                if (aDimV is null)
                    continue;
                foreach (FamilyInstance fi in new FilteredElementCollector(doc, aDimV.Id)
                        .OfCategory(BuiltInCategory.OST_DetailComponents)
                        .OfClass(typeof(FamilyInstance)).Cast<FamilyInstance>())
                {
                    // Only detail-component instances whose family name matches the literal
                    // exactly, with case counted, are collected.
                    if (fi.Symbol is not null && Operators.CompareString(fi.Symbol.Family.Name, "AutoDim(GarbeRen)", false) == 0)
                        allAutoDimInstIds.Add(fi.Id);
                }
            }
            Logger.LogDebug(string.Format("AddExtAutoDims: FINAL hide pass over {0} AutoDim family instance(s) across {1} view(s)",
                allAutoDimInstIds.Count, _AutoDimViews.Count));
            // Hiding runs after every view has been processed, so instances placed in any view are
            // included.
            HideAutoDimFamilies(doc, allAutoDimInstIds);
        }

        #endregion

        #region Create Exterior AutoDims

        /// <summary>
        /// Precomputed, per-project exterior auto-dim defaults.
        /// These are project-scoped settings, not view-scoped settings, so callers with many
        /// target views should compute once and pass the result to every per-view creation call.
        /// </summary>
        public class ExtAutoDimDefaults
        {
            /// <summary>
            /// Spacing is read once for the project and used for every view.
            /// </summary>
            public AutoDimSpacing Spacing;
            public DimensionType WallType;
            public DimensionType OpeningType;
            public DimensionType InteriorType;
            public string ExtOpgHideDims;
            public string ExtWallHideDims;
            public string IntHideDims;
            public bool ExtOpgRelocateDims;
            /// <summary>
            /// Relocation factors are kept as text, default "1", and are parsed by their consumers.
            /// </summary>
            public string ExtOpgRelocateWidthFactor;
            public string ExtOpgRelocateHeightFactor;
            public bool ExtWallRelocateDims;
            public string ExtWallRelocateWidthFactor;
            public string ExtWallRelocateHeightFactor;
            public bool IntRelocateDims;
            /// <summary>
            /// The raw interior relocation setting is kept whole as the width factor, or an empty
            /// string when unset.
            /// </summary>
            public string IntRelocateWidthFactor;
            public IntAutoDimWallMode IntWallMode;
        }

        /// <summary>
        /// Collects the project settings into one object. Each of the three dimension types falls
        /// back to the document's default linear dimension type when no setting is stored. A
        /// relocate setting that is present, whatever its value, turns relocation on, and its text
        /// "width,height" gives both factors.
        /// </summary>
        public static ExtAutoDimDefaults GetExtAutoDimDefaults(Document doc)
        {
            Logger.LogDebug(string.Format("{0}.{1}", "AutoDimTools", "GetExtAutoDimDefaults"));
            AutoDimSpacing theSpacing = SettingTools.GetProjectAutoDimSpacing(doc, true);
            var wallDimId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.AutoDimWallTypeSchema());
            // A null id means the setting is absent, so the default linear dimension type is used.
            if (wallDimId is null) wallDimId = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType);
            var wallDimType = (DimensionType)doc.GetElement(wallDimId);

            var opDimId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.AutoDimOpeningTypeSchema());
            if (opDimId is null) opDimId = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType);
            var opDimType = (DimensionType)doc.GetElement(opDimId);

            var intDimId = SettingTools.GetElemIdProjectSetting(doc, SchemaProvider.AutoDimIntTypeSchema());
            if (intDimId is null) intDimId = doc.GetDefaultElementTypeId(ElementTypeGroup.LinearDimensionType);
            var intDimType = (DimensionType)doc.GetElement(intDimId);

            // Hide rules are passed through the unit converter with the document's display units
            // before storage.
            string extOpgHide = Helpers.ConverterUnit.FromInchesToDisplayString(SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.ExtOpgAutoDimHideDimensionsSchema()), doc.DisplayUnitSystem, Autodesk.Revit.DB.UnitTypeId.Millimeters);
            string extWallHide = Helpers.ConverterUnit.FromInchesToDisplayString(SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.ExtWallAutoDimHideDimensionsSchema()), doc.DisplayUnitSystem, Autodesk.Revit.DB.UnitTypeId.Millimeters);
            string intHide = Helpers.ConverterUnit.FromInchesToDisplayString(SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.IntAutoDimHideDimensionsSchema()), doc.DisplayUnitSystem, Autodesk.Revit.DB.UnitTypeId.Millimeters);

            string extOpgWidth = "1", extOpgHeight = "1";
            var extOpgRelocRaw = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.ExtOpgAutoDimRelocateDimensionsSchema(), true);
            bool extOpgReloc = false;
            if (extOpgRelocRaw is not null)
            {
                extOpgReloc = true;
                try
                {
                    // Example: "1.5, 2" gives width "1.5" and height "2". With no comma, wh[1]
                    // throws; the width has already been taken, the height stays "1", and the
                    // exception is logged.
                    string[] wh = extOpgRelocRaw.Split(",");
                    extOpgWidth = wh[0].Trim(',').Trim();
                    extOpgHeight = wh[1].Trim(',').Trim();
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }

            string extWallWidth = "1", extWallHeight = "1";
            var extWallRelocRaw = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.ExtWallAutoDimRelocateDimensionsSchema(), true);
            bool extWallReloc = false;
            if (extWallRelocRaw is not null)
            {
                extWallReloc = true;
                try
                {
                    string[] wh = extWallRelocRaw.Split(",");
                    extWallWidth = wh[0].Trim(',').Trim();
                    extWallHeight = wh[1].Trim(',').Trim();
                }
                catch (Exception ex)
                {
                    Logger.LogWarning(ex);
                }
            }

            string intWidthRaw = SettingTools.GetGeneralProjectSetting(doc, SchemaProvider.IntAutoDimRelocateDimensionsSchema(), true);
            bool intReloc = false;
            if (intWidthRaw is null) intWidthRaw = ""; else intReloc = true;

            int intWallModeIndex = SettingTools.GetIntegerProjectSetting(doc, SchemaProvider.IntAutoDimWallModeSchema());
            // A negative index, treated here as no stored value, selects wall mode 1.
            if (intWallModeIndex < 0) intWallModeIndex = 1;
            var intWallMode = (IntAutoDimWallMode)intWallModeIndex;

            return new ExtAutoDimDefaults
            {
                Spacing = theSpacing,
                WallType = wallDimType,
                OpeningType = opDimType,
                InteriorType = intDimType,
                ExtOpgHideDims = extOpgHide,
                ExtWallHideDims = extWallHide,
                IntHideDims = intHide,
                ExtOpgRelocateDims = extOpgReloc,
                ExtOpgRelocateWidthFactor = extOpgWidth,
                ExtOpgRelocateHeightFactor = extOpgHeight,
                ExtWallRelocateDims = extWallReloc,
                ExtWallRelocateWidthFactor = extWallWidth,
                ExtWallRelocateHeightFactor = extWallHeight,
                IntRelocateDims = intReloc,
                IntRelocateWidthFactor = intWidthRaw,
                IntWallMode = intWallMode
            };
        }
        #endregion
    }
}
