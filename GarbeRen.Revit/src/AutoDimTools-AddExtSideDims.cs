/*
 * Builds the exterior dimension strings for one side (front, back, left or right) of a plan view.
 * Wall markers for that side are sorted along the side and turned into references, and the side's
 * extent is found from the walls, opening markers and exterior openings. The strings are then
 * stacked outward from the outermost point in this order: setback/opening strings, interior wall
 * strings, the jog string and the overall string. Each tier's offset is built on the one inside it
 * and adds one spacing only when that inner tier exists. The results come back through the ref
 * parameters, and the interior guide detail lines are deleted once they have been used.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Selection;
using GarbeRen.Common;
using GarbeRen.Common.Models;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using ExtOpeningAutoDimCond = GarbeRen.Revit.Models.ExtOpeningAutoDimCond;

namespace GarbeRen.Revit;

public sealed partial class AutoDimTools
{
    /// <summary>
    /// Creates dimensions and deletes elements in doc, so the caller must already have a
    /// transaction open. Returns early with every output null when fewer than two distinct wall
    /// references can be made. Each output stays null unless its tier is actually built, except
    /// dmIntWalls, which becomes an empty list as soon as the interior tier is attempted.
    /// </summary>
    public static void AddExtSideDims(Document doc ,
        List<OptSel>? OptSels,
        ViewModel vm,
        Orientation ornt,
        List<AutoDimModel> AutoDims,
        List<ExtOpeningAutoDimCond> ExtOpgs,
        List<WallModel> IntWallModels,
        List<CurveElement> IntDimLines, // Interior Dim Lines only
        bool hideOverall,
        string hideOverallRule,
        bool useOldFamily,
        ref DimensionModel dmOverall,
        ref DimensionModel? dmJogs,
        ref List<DimensionModel>? dmOpgs,
        ref List<DimensionModel>? dmIntWalls
    )
    {
        Logger.LogDebug($"{nameof(AutoDimTools)}.{nameof(AddExtSideDims)}");

        // Reset Output
        dmOverall = null;
        // Every output starts as null, so the caller can tell which tiers were produced, and the
        // early return further down leaves all of them null.
        dmJogs = null;
        dmIntWalls = null;
        dmOpgs = null;
        // Each of the three user-entered hide lists is converted from display units to an inches
        // string and split on commas. The three arrays go to HideDimensionSegments for the
        // interior, jog and setback strings respectively; the overall string gets no hiding.
        var exteriorWallHideDims = ConverterUnit.FromDisplayToInchesString(
            vm.ExtWallAutoDimHideDims.UserInputTypeString, doc.DisplayUnitSystem,
            UnitTypeId.Millimeters
        ).Split(',');
        var exOpgHideDims = ConverterUnit.FromDisplayToInchesString(
            vm.ExtOpgAutoDimHideDims.UserInputTypeString, doc.DisplayUnitSystem,
            UnitTypeId.Millimeters
        ).Split(',');
        var intHideDims = ConverterUnit.FromDisplayToInchesString(
            vm.IntAutoDimHideDims.UserInputTypeString, doc.DisplayUnitSystem,
            UnitTypeId.Millimeters
        ).Split(',');
        // min/max hold the side's extent along X and fmin/fmax its extent along Y, all starting at
        // zero. Each side reads only the values it sets: Front uses min, max and fmin; Back uses
        // min, max and fmax; Left uses min, fmin and fmax; Right uses max, fmin and fmax.
        double min = 0;
        double max = 0;
        double fmin = 0;
        double fmax = 0;
        // start, end and line are shared by every tier below, and each tier overwrites them before
        // it creates its dimension.
        XYZ? start = null;
        XYZ? end = null;
        Line? line = null;
        // Rounding the along-side coordinate to six decimals lets markers that differ only by
        // floating noise tie, so they are then ordered by the perpendicular coordinate. For
        // example, X=10.0000001 and X=10.0000003 both round to 10.0 and fall back to ascending Y
        // on the front. Back and right break ties with the negated coordinate, so there the outer
        // marker comes first.
        List<AutoDimModel> order = null;
        // Configure Views
        if (ornt == Orientation.Front)
            order = AutoDims
                .Where(adm => adm.IsWall && adm.IsFront)
                .OrderBy(adm => Math.Round(adm.xyz!.X, 6))
                .ThenBy(adm => adm.xyz!.Y)
                .ToList();
        else if (ornt == Orientation.Back)
            order = AutoDims
                .Where(adm => adm.IsWall && adm.IsBack)
                .OrderBy(adm => Math.Round(adm.xyz!.X, 6))
                .ThenBy(adm => -adm.xyz!.Y)
                .ToList();
        else if (ornt == Orientation.Left)
            order = AutoDims
                .Where(adm => adm.IsWall && adm.IsLeft)
                .OrderBy(adm => Math.Round(adm.xyz!.Y, 6))
                .ThenBy(adm => adm.xyz!.X)
                .ToList();
        else if (ornt == Orientation.Right)
            order = AutoDims
                .Where(adm => adm.IsWall && adm.IsRight)
                .OrderBy(adm => Math.Round(adm.xyz!.Y, 6))
                .ThenBy(adm => -adm.xyz!.X)
                .ToList();

        // Add the dims
        if (order.Count > 1)
        {
            // Markers flagged IsOpening on this side, sorted along the side without rounding. They
            // push the extents outward and later supply the setback references.
            List<AutoDimModel> jog = null;
            if (ornt == Orientation.Front)
                jog = AutoDims
                    .Where(adm => adm.IsOpening && adm.IsFront)
                    .OrderBy(adm => adm.xyz.X)
                    .ToList();
            else if (ornt == Orientation.Back)
                jog = AutoDims
                    .Where(adm => adm.IsOpening && adm.IsBack)
                    .OrderBy(adm => adm.xyz.X)
                    .ToList();
            else if (ornt == Orientation.Left)
                jog = AutoDims
                    .Where(adm => adm.IsOpening && adm.IsLeft)
                    .OrderBy(adm => adm.xyz.Y)
                    .ToList();
            else if (ornt == Orientation.Right)
                jog = AutoDims
                    .Where(adm => adm.IsOpening && adm.IsRight)
                    .OrderBy(adm => adm.xyz.Y)
                    .ToList();

            // Dimension line offsets, from inches to feet
            double offset = ExteriorDimensionManager.GetOffset(vm, ornt);
            // Example: an offset of 24 inches and a spacing of 18 inches become 2 and 1.5 feet,
            // the model units used for the line coordinates.
            double spacing = ExteriorDimensionManager.GetSpacing(vm, ornt);
            offset /= 12;
            spacing /= 12;
            // Distances from the outermost point to each tier's dimension line; a tier that does
            // not exist keeps the offset of the tier inside it, so the next tier moves inward.
            double opgOffset = 0;
            double intOffset = 0;
            double jogOffset = 0;
            double overallOffset = 0;
            // The setback/opening tier takes the first row only when there are opening markers or
            // exterior openings; otherwise its offset is 0.
            if (jog.Count > 0 || ExtOpgs.Count > 0) opgOffset = offset;
            // Example with 2 ft offset and 1.5 ft spacing: with openings and interior guide lines,
            // opgOffset=2 and intOffset=3.5. With interior lines but no openings, intOffset=2.
            // With no interior lines, intOffset equals opgOffset.
            if (IntDimLines.Count > 0)
            {
                if (opgOffset > 0)
                    intOffset = opgOffset + spacing;
                else
                    intOffset = offset;
            }
            else
            {
                intOffset = opgOffset;
            }

            // Front and back markers use one reference index constant and left and right markers
            // use another.
            var refIndex = ornt == Orientation.Front || ornt == Orientation.Back ? FB_REF_INDEX : LR_REF_INDEX;
            // The tick-mark line style is only looked up for the old marker family; otherwise null
            // is passed on.
            GraphicsStyle? tgs = useOldFamily ? GetAutoDimTickMarkLineStyle(doc) : null;
            // refsToDim, wallPoints and wallRefs grow together, so the same index always refers to
            // the same accepted marker.
            var refsToDim = new ReferenceArray();
            var wallPoints = new List<XYZ>();
            var wallRefs = new List<Reference>();
            foreach (var wallAdm in order)
            {
                var wallPt = wallAdm.xyz;
                // A marker is compared only with the last accepted one, which works because order
                // is sorted along the side; a marker within COINCIDENT_TOL of the previous
                // position is dropped, so the string never gets two references at one position.
                if (refsToDim.Size > 0)
                {
                    // Skip walls that line up with the previous one
                    double prevC = ornt == Orientation.Front || ornt == Orientation.Back
                        ? wallPoints.Last().X
                        : wallPoints.Last().Y;
                    double curC = ornt == Orientation.Front || ornt == Orientation.Back
                        ? wallPt.X
                        : wallPt.Y;
                    if (Math.Abs(curC - prevC) < COINCIDENT_TOL) continue;
                }

                // When no reference can be obtained for a marker, it is skipped before anything is
                // appended, so the three lists stay aligned.
                var wallRef = GetExtAutoDimMarkerReference(doc, vm.View, ornt, refIndex, wallAdm, useOldFamily, tgs);
                if (wallRef == null) continue;
                refsToDim.Append(wallRef);
                wallPoints.Add(wallPt);
                wallRefs.Add(wallRef);
            }

            // A dimension needs at least two references, so with fewer the method ends here and
            // nothing is created.
            if (wallPoints.Count < 2) return;

            // Set the Min and Max Values, Account for Openings
            if (ornt == Orientation.Front)
            {
                // The along-side extent comes from the first and last entries of order, which
                // include markers dropped above as coincident or without a reference.
                min = order[0].xyz!.X;
                max = order[order.Count - 1].xyz!.X;
            }
            else if (ornt == Orientation.Back)
            {
                min = order[0].xyz!.X;
                max = order[order.Count - 1].xyz!.X;
            }
            else if (ornt == Orientation.Left)
            {
                fmin = order[0].xyz!.Y;
                fmax = order[order.Count - 1].xyz!.Y;
            }
            else if (ornt == Orientation.Right)
            {
                fmin = order[0].xyz!.Y;
                fmax = order[order.Count - 1].xyz!.Y;
            }

            // The perpendicular extreme is the outermost wall marker: the smallest Y on the front,
            // the largest Y on the back, the smallest X on the left and the largest X on the
            // right. Every dimension line is offset outward from that value.
            if (ornt == Orientation.Front)
                fmin = order.OrderBy(adm => adm.xyz.Y).ToList()[0].xyz.Y;
            else if (ornt == Orientation.Back)
                fmax = order.OrderByDescending(adm => adm.xyz.Y).ToList()[0].xyz.Y;
            else if (ornt == Orientation.Left)
                min = order.OrderBy(adm => adm.xyz.X).ToList()[0].xyz.X;
            else if (ornt == Orientation.Right)
                max = order.OrderByDescending(adm => adm.xyz.X).ToList()[0].xyz.X;

            // An opening marker lying further out than every wall moves the extreme. Example: if
            // the front walls' lowest Y is 5 and an opening marker sits at Y=3, fmin becomes 3 and
            // all front strings shift down by 2.
            if (jog.Count > 0)
            {
                if (ornt == Orientation.Front)
                {
                    // jog is non-empty here, so the first element exists and the closest marker is
                    // never null.
                    var closest = jog
                        .OrderBy(adm => adm.xyz.Y)
                        .ElementAtOrDefault(0);
                    var lm = closest.xyz.Y;
                    if (lm < fmin)
                        fmin = lm;
                }
                else if (ornt == Orientation.Back)
                {
                    var closest = jog.OrderByDescending(adm => adm.xyz.Y).ElementAtOrDefault(0);
                    var lm = closest.xyz.Y;
                    if (lm > fmax)
                        fmax = lm;
                }
                else if (ornt == Orientation.Left)
                {
                    var closest = jog
                        .OrderBy(adm => adm.xyz.X)
                        .ElementAtOrDefault(0);
                    var lm = closest.xyz.X;
                    if (lm < min)
                        min = lm;
                }
                else if (ornt == Orientation.Right)
                {
                    var closest = jog.OrderByDescending(adm => adm.xyz.X).ElementAtOrDefault(0);
                    var lm = closest.xyz.X;
                    if (lm > max)
                        max = lm;
                }
            }

            // Account for exterior openings
            if (ExtOpgs.Count > 0)
            {
                // Exterior openings can also push the perpendicular extreme outward, in the same
                // way as the opening markers.
                foreach (ExtOpeningAutoDimCond on in ExtOpgs)
                {
                    // Every exterior opening element must have a point location; any other
                    // Location type makes this cast throw and ends the method.
                    var point = (LocationPoint)on.ExtOpeningAutoDim.Elem.Location;
                    if (ornt == Orientation.Front)
                    {
                        if (point.Point.Y < fmin)
                            fmin = point.Point.Y;
                    }
                    else if (ornt == Orientation.Back)
                    {
                        if (point.Point.Y > fmax)
                            fmax = point.Point.Y;
                    }
                    else if (ornt == Orientation.Left)
                    {
                        if (point.Point.X < min)
                            min = point.Point.X;
                    }
                    else if (ornt == Orientation.Right)
                    {
                        if (point.Point.X > max)
                            max = point.Point.X;
                    }
                }
            }

            // Account for end condition dimensions
            if (IntDimLines.Count > 0 && IntWallModels.Count > 0)
            {
                // The project-level wall type settings are read once and reused for every wall
                // checked against every guide line.
                var wt = SettingTools.GetWallTypes(doc);
                dmIntWalls = [];
                // Every element in IntDimLines must be a DetailCurve. The cast happens in the
                // foreach, outside the try, so an element of any other type throws out of the
                // method.
                foreach (DetailCurve wbim in IntDimLines)
                {
                    // -- we do our own slice of the interior walls here, since we need additional data 
                    try
                    {

                        // Only walls running across the guide line can cross it: IsVert walls when
                        // IsHorizontal(ornt) is true, IsHorz walls otherwise.
                        var orderedWalls = new List<WallModel>();
                        if (IsHorizontal(ornt))
                        {
                            // The led lines are horizontal, so we need to find the vertical walls that intersect them
                            orderedWalls = IntWallModels.Where(wm => wm.IsVert).ToList();
                        }
                        else
                        {
                            // The led lines are vertical, so we need to find the horizontal walls that intersect them
                            orderedWalls = IntWallModels.Where(wm => wm.IsHorz).ToList();
                        }

                        List<WallFaceModel> wfms = [];
                        foreach (var owm in orderedWalls)
                        {
                            try
                            {
                                // The core mode starts from the view setting and is then replaced
                                // in order of rising precedence: project wall type setting,
                                // view-level wall type setting, and finally the per-wall override
                                // for this view. The last one that applies wins.
                                var wallmode = (IntAutoDimWallMode)vm.IntAutoDimWallMode.Value;
                                var line2 = owm.curve;
                                var lineStart = line2.GetEndPoint(0);
                                var lineEnd = line2.GetEndPoint(1);
                                var origin = wbim.GeometryCurve.GetEndPoint(0);
                                // The wall's curve is rebuilt at the guide line's height so that
                                // the two curves lie in the same plane and only their plan
                                // positions decide the crossing.
                                double z = origin.Z; // cleaner if we just copy the height, I think
                                // adjust the height for the line we're using for checking intersections
                                var p1 = new XYZ(lineStart.X, lineStart.Y, z);
                                var p2 = new XYZ(lineEnd.X, lineEnd.Y, z);
                                var l3 = Line.CreateBound(p1, p2);
                                bool intersects;
                                // Only an Overlap result counts as a crossing; a null or any other
                                // comparison result leaves the wall out of this guide line's
                                // string.
                                using (var intersect = wbim.GeometryCurve
                                           .Intersect(l3, CurveIntersectResultOption.Detailed))
                                {
                                    intersects = intersect != null
                                                 && intersect.Result == SetComparisonResult.Overlap;
                                }

                                if (intersects)
                                {
                                    // walls in this family override the project this time. Nobody can figure 
                                    // out the potential interactions otherwise.
                                    // Look at the interior autodim wall settings. If it's an int setting, match it.
                                    foreach (var typeSetting in wt)
                                    {
                                        // The project setting applies only when its value is not
                                        // negative and the view does not ignore project wall
                                        // types; the loop stops at the first matching type either
                                        // way.
                                        if (typeSetting.WallType.Id.Value == owm.wall.WallType.Id.Value)
                                        {
                                            if (typeSetting.IntAutoDimWallMode.Value >= 0
                                                && vm.IgnoreProjIntAutoDimWallTypes == false)
                                                wallmode = (IntAutoDimWallMode)typeSetting.IntAutoDimWallMode.Value;
                                            break;
                                        }
                                    }

                                    // Get the view-specific settings
                                    foreach (WallTypeModel wtm in vm.IntAutoDimWallTypes)
                                    {
                                        // A matching view-level type replaces the mode only when
                                        // IsCheckedViewLevel is set.
                                        if (wtm.WallType.Id.Value == owm.wall.WallType.Id.Value)
                                        {
                                            if (wtm.IsCheckedViewLevel)
                                                wallmode = (IntAutoDimWallMode)wtm.IntAutoDimWallMode.Value;

                                            break;
                                        }
                                    }

                                    // Check for override, again
                                    IntAutoDimWallOverride wo = GetIntAutoDimWallOverride(owm.wall);
                                    // The condition reduces to IsChecked being true for this view,
                                    // and the first such entry wins.
                                    foreach (var vmo in wo.Views)
                                    {
                                        if (vmo.IsChecked is null == false
                                            && vmo.IsChecked == true
                                            && vmo.View.Id.Value == vm.View.Id.Value
                                            && vmo.IsChecked != null)
                                        {
                                            wallmode = (IntAutoDimWallMode)vmo.IntAutoDimWallMode.Value;
                                            break;
                                        }
                                    }

                                    // BothCores adds two face references, InteriorCoreOnly and
                                    // ExteriorCoreOnly add one each, and any other mode adds
                                    // nothing, so that wall does not appear in the string.
                                    if (wallmode == IntAutoDimWallMode.BothCores
                                        || wallmode == IntAutoDimWallMode.InteriorCoreOnly)
                                    {
                                        // The face is used only later as the sort key. The
                                        // reference itself is parsed from the wall's UniqueId plus
                                        // a fixed suffix, and the interior and exterior cores use
                                        // different suffixes. If GetSideFaces returns no face, the
                                        // index throws, the catch below logs it and that wall is
                                        // skipped.
                                        var intCoreFace =
                                            HostObjectUtils.GetSideFaces(owm.wall, ShellLayerType.Interior)
                                                .ToList();
                                        wfms.Add(new WallFaceModel(doc, intCoreFace[0],
                                            Reference.ParseFromStableRepresentation(doc,
                                                owm.wall.UniqueId + ":-9999:3")));
                                    }

                                    if (wallmode == IntAutoDimWallMode.BothCores
                                        || wallmode == IntAutoDimWallMode.ExteriorCoreOnly)
                                    {
                                        var extCoreFace =
                                            HostObjectUtils.GetSideFaces(owm.wall, ShellLayerType.Exterior)
                                                .ToList();
                                        // Same pattern as the interior core, using the exterior
                                        // shell layer and the other suffix.
                                        wfms.Add(new WallFaceModel(doc, extCoreFace[0],
                                            Reference.ParseFromStableRepresentation(doc,
                                                owm.wall.UniqueId + ":-9999:2")));
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                // A failure on one wall is only logged, so the remaining walls are
                                // still checked against this guide line.
                                Logger.LogWarning(ex);
                            }
                        }

                        // Note: We must order the walls by intersect ASC - this is critical for accurate dimensioning
                        if (wfms.Count >= 2)
                        {
                            var properOrder = new List<WallFaceModel>();
                            if (IsHorizontal(ornt))
                            {
                                // The sort key is the start point of the first edge of the face's
                                // first edge loop, using X or Y to match the direction in which
                                // the walls are laid out.
                                properOrder = wfms
                                    .OrderBy(wfm => wfm.face.EdgeLoops.get_Item(0)
                                        .get_Item(0)
                                        .AsCurve().GetEndPoint(0).X)
                                    .ToList();
                            }
                            else
                            {
                                properOrder = wfms
                                    .OrderBy(wfm => wfm.face.EdgeLoops.get_Item(0)
                                        .get_Item(0)
                                        .AsCurve().GetEndPoint(0).Y)
                                    .ToList();
                            }

                            // The reference array is filled in the sorted order, because
                            // NewDimension keeps the order it is given.
                            var refsToDimCoreCond = new ReferenceArray();
                            foreach (var wfm in properOrder)
                            {
                                refsToDimCoreCond.Append(wfm.refCore);
                            }

                            // Each interior string spans the whole side extent at intOffset beyond
                            // the outermost point, so the strings from all guide lines share one
                            // row.
                            if (ornt == Orientation.Front)
                            {
                                start = new XYZ(min, fmin - intOffset, 0);
                                end = new XYZ(max, fmin - intOffset, 0);
                            }
                            else if (ornt == Orientation.Back)
                            {
                                start = new XYZ(min, fmax + intOffset, 0);
                                end = new XYZ(max, fmax + intOffset, 0);
                            }
                            else if (ornt == Orientation.Left)
                            {
                                start = new XYZ(min - intOffset, fmin, 0);
                                end = new XYZ(min - intOffset, fmax, 0);
                            }
                            else if (ornt == Orientation.Right)
                            {
                                start = new XYZ(max + intOffset, fmin, 0);
                                end = new XYZ(max + intOffset, fmax, 0);
                            }

                            line = Line.CreateBound(start, end);

                            // vm.View must be a ViewPlan, or these casts throw.
                            // HideDimensionSegments receives dm by ref, so the model added to the
                            // list is whatever that call leaves in dm.
                            var dm = new DimensionModel(doc, (ViewPlan)vm.View,
                                doc.Create.NewDimension(vm.View, line, refsToDimCoreCond, vm.AutoDimInteriorType),
                                IsHorizontal(ornt));
                            HideDimensionSegments(doc, (ViewPlan)vm.View, ref dm, intHideDims);
                            dmIntWalls.Add(dm);
                        }

                        // Delete the DetailLine
                        try
                        {
                            // The guide line is deleted after use whether or not it produced a
                            // dimension; a failed delete is only logged.
                            doc.Delete(wbim.Id);
                        }
                        catch (Exception ex)
                        {
                            Logger.LogWarning(ex);
                        }
                    }
                    catch (Exception ex)
                    {
                        // An exception before the delete step ends the work for this guide line
                        // and leaves it in the document; the other guide lines are still
                        // processed.
                        Logger.LogWarning(ex);
                    }
                }
            }
            // If we didn't add any interior dimensions... just reset the offset
            if (dmIntWalls is null || dmIntWalls.Count < 1) intOffset = opgOffset;

            // The jog tier gets its own row only when the side has more than two wall markers.
            // With exactly two, its offset equals intOffset, and since the jog string is then
            // skipped, the overall string takes the next row.
            if (order.Count > 2)
            {
                if (intOffset > 0)
                    jogOffset = intOffset + spacing;
                else
                    jogOffset = offset;
            }
            else
            {
                jogOffset = intOffset;
            }

            // Example: intOffset=3.5 and order with three markers gives jogOffset=5 and
            // overallOffset=6.5. With no openings, no interior string and two markers, every
            // earlier offset is 0, so overallOffset falls back to the base offset of 2.
            if (jogOffset > 0)
                overallOffset = jogOffset + spacing;
            else
                overallOffset = offset;

            // Now the jog dims
            if (((ornt == Orientation.Front || ornt == Orientation.Back)
                 && order.Count != 2
                 && max - min > doc.Application.ShortCurveTolerance)
                ||
                ((ornt == Orientation.Left || ornt == Orientation.Right)
                 && order.Count != 2
                 && fmax - fmin > doc.Application.ShortCurveTolerance))
            {
                if (ornt == Orientation.Front)
                {
                    start = new XYZ(min, fmin - jogOffset, 0);
                    end = new XYZ(max, fmin - jogOffset, 0);
                }
                else if (ornt == Orientation.Back)
                {
                    start = new XYZ(min, fmax + jogOffset, 0);
                    end = new XYZ(max, fmax + jogOffset, 0);
                }
                else if (ornt == Orientation.Left)
                {
                    start = new XYZ(min - jogOffset, fmin, 0);
                    end = new XYZ(min - jogOffset, fmax, 0);
                }
                else if (ornt == Orientation.Right)
                {
                    start = new XYZ(max + jogOffset, fmin, 0);
                    end = new XYZ(max + jogOffset, fmax, 0);
                }

                line = Line.CreateBound(start, end);
                // The jog string uses every accepted wall reference in refsToDim, in sorted order.
                dmJogs = new DimensionModel(doc, (ViewPlan)vm.View, doc.Create.NewDimension(vm.View, line, refsToDim, vm.AutoDimWallType), IsHorizontal(ornt));
                HideDimensionSegments(doc, (ViewPlan)vm.View, ref dmJogs, exteriorWallHideDims);
            }

            // Now the overall exterior dim
            if (((ornt == Orientation.Front || ornt == Orientation.Back)
                 && max - min > doc.Application.ShortCurveTolerance)
                ||
                ((ornt == Orientation.Left || ornt == Orientation.Right)
                 && fmax - fmin > doc.Application.ShortCurveTolerance))
            {
                // The overall string needs only the span check, so it is built even when the side
                // has exactly two wall markers.
                if (ornt == Orientation.Front)
                {
                    start = new XYZ(min, fmin - overallOffset, 0);
                    end = new XYZ(max, fmin - overallOffset, 0);
                }
                else if (ornt == Orientation.Back)
                {
                    start = new XYZ(min, fmax + overallOffset, 0);
                    end = new XYZ(max, fmax + overallOffset, 0);
                }
                else if (ornt == Orientation.Left)
                {
                    start = new XYZ(min - overallOffset, fmin, 0);
                    end = new XYZ(min - overallOffset, fmax, 0);
                }
                else if (ornt == Orientation.Right)
                {
                    start = new XYZ(max + overallOffset, fmin, 0);
                    end = new XYZ(max + overallOffset, fmax, 0);
                }

                // With hideOverall off, the string is always created. With it on, the string is
                // created only when a rule is given and SolveRule returns false for the selected
                // options, so hideOverall with an empty rule always hides it.
                if (hideOverall == false || (hideOverall && string.IsNullOrEmpty(hideOverallRule) == false &&
                                             OptionRule.SolveRule(OptSels, hideOverallRule) == false))
                {
                    // Only the first and last accepted wall references are used, which gives one
                    // segment across the whole side.
                    var overallRefs = new ReferenceArray();
                    overallRefs.Append(refsToDim[0]);
                    overallRefs.Append(refsToDim[refsToDim.Size - 1]);
                    line = Line.CreateBound(start, end);
                    dmOverall = new DimensionModel(doc, (ViewPlan)vm.View,
                        doc.Create.NewDimension(vm.View, line, overallRefs, vm.AutoDimWallType),
                        IsHorizontal(ornt));
                }
            }

            // Now go find the setback dims and add them
            if (jog.Count > 0 || ExtOpgs.Count > 0)
            {
                // This is the same condition that gave opgOffset its value, so the setback row is
                // never drawn at offset 0.
                List<XYZ> csc = [];
                List<Reference> ids = [];
                if (ornt == Orientation.Front || ornt == Orientation.Back)
                {
                    // The wall points are re-sorted by their plain coordinate, with each reference
                    // kept paired through its index, so csc and ids stay parallel and give
                    // consecutive wall segments.
                    var orderedRefs = wallPoints
                        .Select((x, i) => new { Pos = x, Ref = wallRefs[i] })
                        .OrderBy(x => x.Pos.X)
                        .ToList();

                    csc = orderedRefs
                        .Select(x => x.Pos)
                        .ToList();
                    ids = orderedRefs
                        .Select(x => x.Ref)
                        .ToList();
                }
                else if (ornt == Orientation.Left || ornt == Orientation.Right)
                {
                    var orderedRefs = wallPoints
                        .Select((x, i) => new { Pos = x, Ref = wallRefs[i] })
                        .OrderBy(x => x.Pos.Y)
                        .ToList();

                    csc = orderedRefs
                        .Select(x => x.Pos)
                        .ToList();
                    ids = orderedRefs
                        .Select(x => x.Ref)
                        .ToList();
                }

                bool k;
                List<XYZ> cleanSetbacks = [];
                var sbrefs = new List<Reference>();
                // Opening markers without an obtainable reference are skipped, which keeps
                // cleanSetbacks and sbrefs aligned.
                foreach (AutoDimModel adm in jog)
                {
                    var sbRef = GetExtAutoDimMarkerReference(doc, vm.View, ornt, refIndex, adm, useOldFamily, tgs);
                    if (sbRef == null) continue;
                    cleanSetbacks.Add(adm.xyz);
                    sbrefs.Add(sbRef);
                }

                // The kept opening markers are sorted along the side with their references, so the
                // duplicate check below only has to look at the last one kept.
                if (ornt == Orientation.Front || ornt == Orientation.Back)
                {
                    var orderedRefs = cleanSetbacks
                        .Select((x, i) => new { Pos = x, Ref = sbrefs[i] })
                        .OrderBy(x => x.Pos.X)
                        .ToList();

                    cleanSetbacks = orderedRefs
                        .Select(x => x.Pos)
                        .ToList();

                    sbrefs = orderedRefs
                        .Select(x => x.Ref)
                        .ToList();
                }
                else if (ornt == Orientation.Left || ornt == Orientation.Right)
                {
                    var orderedRefs = cleanSetbacks
                        .Select((x, i) => new { Pos = x, Ref = sbrefs[i] })
                        .OrderBy(x => x.Pos.Y)
                        .ToList();

                    cleanSetbacks = orderedRefs
                        .Select(x => x.Pos)
                        .ToList();

                    sbrefs = orderedRefs
                        .Select(x => x.Ref)
                        .ToList();
                }

                // k and h below both mean measuring along X for front and back and along Y for
                // left and right.
                k = ornt == Orientation.Front || ornt == Orientation.Back;
                var leds = new List<XYZ>();
                var leds2 = new List<Reference>();
                // An opening marker is dropped when it lies within COINCIDENT_TOL of any wall
                // point, because the wall string already has that position, or of the last kept
                // marker. Example: walls at 0 and 10 with markers at 0, 4 and 4.0000001 leave only
                // the marker at 4.
                for (int i = 0, loopTo = cleanSetbacks.Count - 1; i <= loopTo; i++)
                {
                    double C3 = k ? cleanSetbacks[i].X : cleanSetbacks[i].Y;
                    bool b = false;
                    foreach (XYZ pt in csc)
                    {
                        if (Math.Abs(C3 - (k ? pt.X : pt.Y)) < COINCIDENT_TOL)
                        {
                            b = true;
                            break;
                        }
                    }

                    // The comparison with the previous kept marker runs only when no wall point
                    // matched.
                    if (!b)
                        if (leds.Count > 0)
                        {
                            double prevC = k ? leds.Last().X : leds.Last().Y;
                            if (Math.Abs(C3 - prevC) < COINCIDENT_TOL) b = true;
                        }

                    if (b) continue;
                    leds.Add(cleanSetbacks[i]);
                    leds2.Add(sbrefs[i]);
                }

                cleanSetbacks = leds;
                sbrefs = leds2;
                // The loop walks consecutive wall segments csc[idx] to csc[idx+1], and each run of
                // adjacent segments that contain opening markers or openings becomes one reference
                // array. Example: walls at 0, 10, 20 and 30 with markers at 5 and 15 give one
                // array w0, 5, w10, 15, w20; the empty segment 20–30 then ends the run, and idx
                // reaching 3 stops the loop.
                var arrs = new List<ReferenceArray>();
                var idx = 0;
                var exL = false;
                while (!exL)
                {
                    var ra = new ReferenceArray();
                    var exI = false;
                    while (!exI)
                    {
                        // idx stays below csc.Count - 1 on every pass, because each branch ends
                        // the loops as soon as idx reaches it; csc holds at least two points here.
                        var xLo = csc[idx];
                        var xHi = csc[idx + 1];

                        var rLo = ids[idx];
                        var rHi = ids[idx + 1];

                        bool h = ornt == Orientation.Front || ornt == Orientation.Back;
                        List<Reference> filteredRefs = [];
                        List<double> value = [];
                        for (int j = 0, loopTo3 = cleanSetbacks.Count - 1; j <= loopTo3; j++)
                        {
                            double A = h ? cleanSetbacks[j].X : cleanSetbacks[j].Y;
                            double Lo = h ? xLo.X : xLo.Y;
                            double Hi = h ? xHi.X : xHi.Y;
                            // The comparison is strict, so a marker lying exactly on a wall end
                            // belongs to neither segment.
                            if (A > Lo && A < Hi)
                            {
                                filteredRefs.Add(sbrefs[j]);
                                value.Add(A);
                            }
                        }

                        // & Exterior Openings for both sides
                        List<double> opgValue = [];
                        // Exterior openings are assigned to segments by their location point, with
                        // the same strict bounds.
                        var opgsOnWall = new List<ExtOpeningAutoDimCond>();
                        foreach (var on in ExtOpgs)
                        {
                            var point = (LocationPoint)on.ExtOpeningAutoDim.Elem.Location;
                            double A = h ? point.Point.X : point.Point.Y;
                            double Lo = h ? xLo.X : xLo.Y;
                            double Hi = h ? xHi.X : xHi.Y;
                            if (A > Lo && A < Hi)
                            {
                                opgsOnWall.Add(on);
                                opgValue.Add(A);
                            }
                        }

                        if (filteredRefs.Count > 0 || opgsOnWall.Count > 0)
                        {
                            // The low wall reference is added only to an empty array, because in a
                            // run it is the previous segment's high reference, which is already in
                            // the array.
                            if (ra.Size < 1) ra.Append(rLo);
                            for (int j = 0, loopTo4 = filteredRefs.Count - 1; j <= loopTo4; j++)
                            {
                                // An opening marker within tolerance of an exterior opening in the
                                // same segment is left out, since the opening supplies its own
                                // references below.
                                bool a = false;
                                foreach (var opgValue1 in opgValue)
                                {
                                    if (Math.Abs(value[j] - opgValue1) < COINCIDENT_TOL)
                                    {
                                        a = true;
                                        break;
                                    }
                                }

                                if (a == false) ra.Append(filteredRefs[j]);
                            }


                            // ComputeReferences must be on so that the instance's geometry lines
                            // carry references whose stable form gives the index prefix.
                            Options opt = new Options();
                            opt.IncludeNonVisibleObjects = true;
                            opt.ComputeReferences = true; // this is important for getting back references
                            opt.View = vm.View;
                            foreach (var opg in opgsOnWall)
                            {
                                Element inst = opg.ExtOpeningAutoDim.Elem;
                                string extIndex = "";
                                // The break leaves only the inner loop, so a later
                                // GeometryInstance with a referenced line replaces extIndex. If no
                                // referenced line is found, extIndex stays empty when the
                                // references are composed.
                                foreach (var geom in inst.get_Geometry(opt))
                                {
                                    if (geom is GeometryInstance)
                                    {
                                        var gi = (GeometryInstance)geom;
                                        foreach (var go in gi.GetInstanceGeometry())
                                        {
                                            if (go is Line)
                                            {
                                                var li = (Line)go;
                                                if (li.Reference != null)
                                                {
                                                    var strRef = li.Reference.ConvertToStableRepresentation(doc);
                                                    // extIndex is everything before the first colon of
                                                    // the line's stable representation.
                                                    var j = strRef.IndexOf(":");
                                                    extIndex = strRef.Substring(0, j);
                                                    break;
                                                }
                                            }
                                        }
                                    }
                                }

                                // Each requested reference is parsed from the instance's UniqueId,
                                // INST_REF_INDEX, extIndex, a position index and a SURFACE suffix.
                                // Center uses index 1, left uses 0 and right uses 2, and they are
                                // appended in the order center, left, right.
                                if (opg.DimCenter)
                                {
                                    var tempRef = inst.UniqueId + INST_REF_INDEX + extIndex + ":1:SURFACE";
                                    ra.Append(Reference.ParseFromStableRepresentation(doc, tempRef));
                                }

                                if (opg.DimLeft)
                                {
                                    var tempRef = inst.UniqueId + INST_REF_INDEX + extIndex + ":0:SURFACE";
                                    ra.Append(Reference.ParseFromStableRepresentation(doc, tempRef));
                                }

                                if (opg.DimRight)
                                {
                                    var tempRef = inst.UniqueId + INST_REF_INDEX + extIndex + ":2:SURFACE";
                                    ra.Append(Reference.ParseFromStableRepresentation(doc, tempRef));
                                }
                            }

                            // The high wall reference closes the segment. Reaching the last
                            // segment ends the inner loop, and the outer check then ends the whole
                            // walk.
                            ra.Append(rHi);
                            idx += 1;
                            if (idx == csc.Count - 1) exI = true;
                        }
                        else
                        {
                            idx += 1;
                            exI = true;
                        }
                    }

                    // A populated array always holds at least both wall references, so this only
                    // drops arrays that received nothing.
                    if (ra.Size > 1) arrs.Add(ra);
                    if (idx == csc.Count - 1) exL = true;
                }

                // Setback and opening dims
                if (((ornt == Orientation.Front || ornt == Orientation.Back)
                     && max - min > doc.Application.ShortCurveTolerance)
                    ||
                    ((ornt == Orientation.Left || ornt == Orientation.Right)
                     && fmax - fmin > doc.Application.ShortCurveTolerance))
                {
                    // All setback arrays share one line at opgOffset that spans the full side.
                    // Each array becomes its own dimension, so gaps remain wherever a segment had
                    // nothing to dimension.
                    if (ornt == Orientation.Front)
                    {
                        start = new XYZ(min, fmin - opgOffset, 0);
                        end = new XYZ(max, fmin - opgOffset, 0);
                    }
                    else if (ornt == Orientation.Back)
                    {
                        start = new XYZ(min, fmax + opgOffset, 0);
                        end = new XYZ(max, fmax + opgOffset, 0);
                    }
                    else if (ornt == Orientation.Left)
                    {
                        start = new XYZ(min - opgOffset, fmin, 0);
                        end = new XYZ(min - opgOffset, fmax, 0);
                    }
                    else if (ornt == Orientation.Right)
                    {
                        start = new XYZ(max + opgOffset, fmin, 0);
                        end = new XYZ(max + opgOffset, fmax, 0);
                    }

                    line = Line.CreateBound(start, end);
                    // dmOpgs is created only when the span check passes; otherwise it stays null
                    // even though setback arrays were built.
                    dmOpgs = [];
                    foreach (var ra in arrs)
                    {
                        // Each string uses the opening dimension type, and its segments are hidden
                        // according to the exterior opening hide list.
                        var dim = new DimensionModel(doc, (ViewPlan)vm.View, doc.Create.NewDimension(vm.View, line, ra,
                                vm.AutoDimOpeningType),
                            IsHorizontal(ornt));
                        HideDimensionSegments(doc, (ViewPlan)vm.View, ref dim, exOpgHideDims);
                        dmOpgs.Add(dim);
                    }
                }
            }
        }
    }
}
