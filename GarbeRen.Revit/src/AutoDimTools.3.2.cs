/*
 * Builds the exterior plan dimensions along one side of a building in one view. It selects the
 * wall and opening markers for the requested orientation and turns them into dimension references.
 * It then stacks up to four dimension rings outward from the building edge: openings nearest, then
 * interior walls, then wall jogs, then the overall length. Each ring sits one spacing beyond the
 * nearest ring inside it that exists, or at the base offset if none does. Results come back
 * through the ref parameters, and the interior-wall guide lines are deleted from the document once
 * they have been used.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using GarbeRen.Common;
using GarbeRen.Common.Framework;
using GarbeRen.Common.Models;
using GarbeRen.Common.Properties;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit
{
    public static partial class AutoDimTools
    {
        /// <summary>Exterior side dimensions for one orientation: wall jogs, interior walls, overall and openings.</summary>
        public static void AddExtSideDims(
            Document doc,
            List<OptSel> OptSels,
            ViewModel vm,
            Orientation ornt,
            List<AutoDimModel> AutoDims,
            List<ExtOpeningAutoDimCond> ExtOpgs,
            List<WallModel> IntWallModels,
            List<CurveElement> IntDimLines,
            bool hideOverall,
            string hideOverallRule,
            bool useOldFamily,
            ref DimensionModel dmOverall,
            ref DimensionModel dmJogs,
            ref List<DimensionModel> dmOpgs,
            ref List<DimensionModel> dmIntWalls)
        {
            Logger.LogDebug($"{"AutoDimTools"}.{"AddExtSideDims"}", null);
            // The outputs are cleared first, so any early return leaves all four null and a caller
            // can test each one to see whether that string was created.
            dmOverall = null;
            dmJogs = null;
            dmIntWalls = null;
            dmOpgs = null;
            // Each user hide list is converted from display units to an inch string and split on
            // commas. Each array is later passed to HideDimensionSegments for its own kind of
            // string: openings, jogs or interior walls.
            string[] OpgHideDims = ConverterUnit.FromDisplayToInchesString(vm.ExtOpgAutoDimHideDims.UserInputTypeString, doc.DisplayUnitSystem, UnitTypeId.Millimeters).Split(",");
            string[] JogHideDims = ConverterUnit.FromDisplayToInchesString(vm.ExtWallAutoDimHideDims.UserInputTypeString, doc.DisplayUnitSystem, UnitTypeId.Millimeters).Split(",");
            string[] IntHideDims = ConverterUnit.FromDisplayToInchesString(vm.IntAutoDimHideDims.UserInputTypeString, doc.DisplayUnitSystem, UnitTypeId.Millimeters).Split(",");
            // Only two of these four extents matter for a given side: the pair along the side
            // (from the wall markers) and the one outer edge perpendicular to it. The other
            // perpendicular value stays 0 and is never read for that side.
            double xMin = 0;
            double xMax = 0;
            double yMin = 0;
            double yMax = 0;
            XYZ p1 = null;
            XYZ p2 = null;
            Line l = null;
            List<AutoDimModel> adms = null;
            // Wall markers are sorted along the side. The main key is rounded to 6 decimals so
            // markers at practically the same position, such as X 10.0000001 and 10.0, tie and are
            // then ordered by the perpendicular coordinate.
            if (ornt == Orientation.Front)
            {
                adms = AutoDims.Where((AutoDimModel adm) => adm.IsWall && adm.IsFront).OrderBy((AutoDimModel adm) => Math.Round(adm.xyz.X, 6)).ThenBy((AutoDimModel adm) => adm.xyz.Y).ToList();
            }
            else if (ornt == Orientation.Back)
            {
                // On Back and Right the tie-break is negated, so among markers at one position the
                // one farther out (higher Y or X) comes first.
                adms = AutoDims.Where((AutoDimModel adm) => adm.IsWall && adm.IsBack).OrderBy((AutoDimModel adm) => Math.Round(adm.xyz.X, 6)).ThenBy((AutoDimModel adm) => -adm.xyz.Y).ToList();
            }
            else if (ornt == Orientation.Left)
            {
                adms = AutoDims.Where((AutoDimModel adm) => adm.IsWall && adm.IsLeft).OrderBy((AutoDimModel adm) => Math.Round(adm.xyz.Y, 6)).ThenBy((AutoDimModel adm) => adm.xyz.X).ToList();
            }
            else if (ornt == Orientation.Right)
            {
                adms = AutoDims.Where((AutoDimModel adm) => adm.IsWall && adm.IsRight).OrderBy((AutoDimModel adm) => Math.Round(adm.xyz.Y, 6)).ThenBy((AutoDimModel adm) => -adm.xyz.X).ToList();
            }
            // At least two wall markers are needed to measure anything. With one or none the
            // method returns with every output still null.
            if (adms.Count <= 1)
                return;

            // Opening markers on the same side are sorted only along the side axis, with no
            // rounding or tie-break.
            List<AutoDimModel> tmpAdms = null;
            if (ornt == Orientation.Front)
                tmpAdms = AutoDims.Where((AutoDimModel adm) => adm.IsOpening && adm.IsFront).OrderBy((AutoDimModel adm) => adm.xyz.X).ToList();
            else if (ornt == Orientation.Back)
                tmpAdms = AutoDims.Where((AutoDimModel adm) => adm.IsOpening && adm.IsBack).OrderBy((AutoDimModel adm) => adm.xyz.X).ToList();
            else if (ornt == Orientation.Left)
                tmpAdms = AutoDims.Where((AutoDimModel adm) => adm.IsOpening && adm.IsLeft).OrderBy((AutoDimModel adm) => adm.xyz.Y).ToList();
            else if (ornt == Orientation.Right)
                tmpAdms = AutoDims.Where((AutoDimModel adm) => adm.IsOpening && adm.IsRight).OrderBy((AutoDimModel adm) => adm.xyz.Y).ToList();
            // Offset and spacing are read in inches and divided by 12 to get feet, Revit's
            // internal length unit. For example, a 24 in offset becomes 2.0 ft.
            double exOffset = ExteriorDimensionManager.GetOffset(vm, ornt);
            double spacing = ExteriorDimensionManager.GetSpacing(vm, ornt);
            exOffset /= 12.0;
            spacing /= 12.0;
            // One offset per ring; a value of 0 means that ring is not present, and the rings
            // further out fall back to the base offset.
            double extOpgOffset = 0;
            double intWallOffset = 0;
            double jogOffset = 0;
            double overallOffset = 0;
            // The opening ring is the innermost. It takes the base offset as soon as there is any
            // opening marker or any exterior opening condition.
            if (tmpAdms.Count > 0 || ExtOpgs.Count > 0)
                extOpgOffset = exOffset;
            // With exOffset 2 and spacing 1, an opening ring at 2 puts the interior ring at 3.
            // Without openings the interior ring takes 2 itself. With no guide lines it collapses
            // onto the opening offset, which may be 0.
            if (IntDimLines.Count > 0)
            {
                if (extOpgOffset > 0)
                    intWallOffset = extOpgOffset + spacing;
                else
                    intWallOffset = exOffset;
            }
            else
            {
                intWallOffset = extOpgOffset;
            }

            // Front/Back and Left/Right markers use different reference-index constants when their
            // references are resolved.
            string intermediate = ornt switch { Orientation.Front or Orientation.Back => FB_REF_INDEX, _ => LR_REF_INDEX, };
            // The tick-mark line style is only looked up when the older marker family is in use;
            // otherwise null is passed on.
            GraphicsStyle tickMarkLineStyle = useOldFamily ? GetAutoDimTickMarkLineStyle(doc) : null;
            // ra, lPos and wallRefs are filled together, so index i refers to the same accepted
            // marker in all three. ra feeds the jog and overall strings; lPos and wallRefs feed
            // the opening grouping.
            ReferenceArray ra = new ReferenceArray();
            List<XYZ> lPos = new List<XYZ>();
            List<Reference> wallRefs = new List<Reference>();
            Reference dimRef;
            foreach (AutoDimModel adm in adms)
            {
                XYZ pos = adm.xyz;
                // Because adms is sorted along the side, comparing only with the last accepted
                // marker is enough to drop every marker within COINCIDENT_TOL of an earlier one.
                if (ra.Size > 0)
                {
                    double lastCoord = ornt switch { Orientation.Front or Orientation.Back => lPos.Last().X, _ => lPos.Last().Y, };
                    double thisCoord = ornt switch { Orientation.Front or Orientation.Back => pos.X, _ => pos.Y, };
                    if (Math.Abs(thisCoord - lastCoord) < COINCIDENT_TOL)
                        continue;
                }
                // A marker whose reference can't be resolved is skipped and is recorded in none of
                // the three parallel lists.
                dimRef = GetExtAutoDimMarkerReference(doc, vm.View, ornt, intermediate, adm, useOldFamily, tickMarkLineStyle);
                if (dimRef == null) continue;
                ra.Append(dimRef);
                lPos.Add(pos);
                wallRefs.Add(dimRef);
            }

            // Two distinct resolved references are the minimum for any wall string. Nothing has
            // been created yet at this point, so returning here leaves the document unchanged.
            if (lPos.Count < 2)
                return;
            // The extent along the side comes from the first and last sorted markers, including
            // any that the coincidence check skipped.
            if (ornt == Orientation.Front || ornt == Orientation.Back)
            {
                xMin = adms[0].xyz.X;
                xMax = adms[adms.Count - 1].xyz.X;
            }
            else
            {
                yMin = adms[0].xyz.Y;
                yMax = adms[adms.Count - 1].xyz.Y;
            }

            // The outer edge is the outermost wall marker on that side: the lowest Y for Front,
            // highest Y for Back, lowest X for Left and highest X for Right.
            if (ornt == Orientation.Front)
                yMin = adms.OrderBy((AutoDimModel adm) => adm.xyz.Y).ToList()[0].xyz.Y;
            else if (ornt == Orientation.Back)
                yMax = adms.OrderByDescending((AutoDimModel adm) => adm.xyz.Y).ToList()[0].xyz.Y;
            else if (ornt == Orientation.Left)
                xMin = adms.OrderBy((AutoDimModel adm) => adm.xyz.X).ToList()[0].xyz.X;
            else if (ornt == Orientation.Right)
                xMax = adms.OrderByDescending((AutoDimModel adm) => adm.xyz.X).ToList()[0].xyz.X;
            double pX;
            double pY;
            // An opening marker lying farther out than the walls pushes the edge outward, so every
            // dimension line stays clear of it.
            if (tmpAdms.Count > 0)
            {
                if (ornt == Orientation.Front)
                {
                    // tmpAdms is known to be non-empty here, so ElementAtOrDefault(0) returns its
                    // first element.
                    pY = tmpAdms.OrderBy((AutoDimModel adm) => adm.xyz.Y).ToList().ElementAtOrDefault(0).xyz.Y;
                    if (pY < yMin)
                        yMin = pY;
                }
                else if (ornt == Orientation.Back)
                {
                    pY = tmpAdms.OrderByDescending((AutoDimModel adm) => adm.xyz.Y).ToList().ElementAtOrDefault(0).xyz.Y;
                    if (pY > yMax)
                        yMax = pY;
                }
                else if (ornt == Orientation.Left)
                {
                    pX = tmpAdms.OrderBy((AutoDimModel adm) => adm.xyz.X).ToList().ElementAtOrDefault(0).xyz.X;
                    if (pX < xMin)
                        xMin = pX;
                }
                else if (ornt == Orientation.Right)
                {
                    pX = tmpAdms.OrderByDescending((AutoDimModel adm) => adm.xyz.X).ToList().ElementAtOrDefault(0).xyz.X;
                    if (pX > xMax)
                        xMax = pX;
                }
            }
            // Exterior opening conditions push the edge the same way, using the element's
            // LocationPoint. That cast requires each of these elements to be point-located.
            if (ExtOpgs.Count > 0)
            {
                ExtOpeningAutoDimCond extOpg;
                LocationPoint locPt;
                foreach (ExtOpeningAutoDimCond eopg in ExtOpgs)
                {
                    extOpg = eopg; locPt = (LocationPoint)extOpg.ExtOpeningAutoDim.Elem.Location;
                    if (ornt == Orientation.Front)
                    {
                        if (locPt.Point.Y < yMin) yMin = locPt.Point.Y;
                    }
                    else if (ornt == Orientation.Back)
                    {
                        if (locPt.Point.Y > yMax) yMax = locPt.Point.Y;
                    }
                    else if (ornt == Orientation.Left)
                    {
                        if (locPt.Point.X < xMin) xMin = locPt.Point.X;
                    }
                    else if (ornt == Orientation.Right)
                    {
                        if (locPt.Point.X > xMax) xMax = locPt.Point.X;
                    }
                }
            }

            // Interior walls crossed by the guide lines
            if (IntDimLines.Count > 0 && IntWallModels.Count > 0)
            {
                // The project's wall types are loaded once, outside the loops, for the per-type
                // mode lookup below.
                List<WallTypeModel> wallTypes = SettingTools.GetWallTypes(doc);
                DetailCurve dc;
                List<WallModel> wallModels;
                List<WallFaceModel> wallFaceModels;
                ReferenceArray refArr;
                List<WallFaceModel> wallFaceModelsSorted;
                // dmIntWalls becomes a list only when both guide lines and interior walls exist.
                // Otherwise it stays null, and the check after the loop treats null and empty
                // alike.
                dmIntWalls = new List<DimensionModel>();
                foreach (DetailCurve detailCurve in IntDimLines)
                {
                    dc = (DetailCurve)detailCurve;
                    try
                    {
                        wallModels = new List<WallModel>();
                        // A horizontal side string runs along X, so only vertical interior walls
                        // can cross it, and horizontal walls are considered for vertical strings.
                        if (IsHorizontal(ornt))
                            wallModels = IntWallModels.Where((WallModel wm) => wm.IsVert).ToList();
                        else
                            wallModels = IntWallModels.Where((WallModel wm) => wm.IsHorz).ToList();
                        wallFaceModels = new List<WallFaceModel>();
                        foreach (WallModel wallModel in wallModels)
                        {
                            try
                            {
                                // The wall mode is settled in four steps, and each later one
                                // overrides the earlier: view default, then wall-type setting,
                                // then the view's checked wall-type list, then the wall's own
                                // override for this view.
                                IntAutoDimWallMode iadwm = (IntAutoDimWallMode)vm.IntAutoDimWallMode.Value;
                                XYZ p = wallModel.curve.GetEndPoint(0);
                                XYZ q = wallModel.curve.GetEndPoint(1);
                                // The wall's endpoints are moved to the guide line's elevation so
                                // that both curves lie in one plane for the intersection test.
                                double level = dc.GeometryCurve.GetEndPoint(0).Z;
                                XYZ p1WithLevel = new XYZ(p.X, p.Y, level);
                                XYZ p2WithLevel = new XYZ(q.X, q.Y, level);
                                Line tmpLine = Line.CreateBound(p1WithLevel, p2WithLevel);
                                bool isSameLevelAndWallIntersect = false;
                                // Only an Overlap result counts as a crossing. Walls that the
                                // guide line doesn't cross add no faces.
                                using (CurveIntersectResult cirs = dc.GeometryCurve.Intersect(tmpLine, CurveIntersectResultOption.Detailed))
                                    isSameLevelAndWallIntersect = cirs != null && cirs.Result == SetComparisonResult.Overlap;
                                if (!isSameLevelAndWallIntersect)
                                    continue;
                                foreach (WallTypeModel wtm in wallTypes)
                                {
                                    // A wall-type setting applies only if it is non-negative and
                                    // the view isn't set to ignore project wall types. The first
                                    // type with a matching Id ends the search.
                                    if (wtm.WallType.Id.Value == wallModel.wall.WallType.Id.Value)
                                    {
                                        if ((int)wtm.IntAutoDimWallMode.Value >= 0 && !vm.IgnoreProjIntAutoDimWallTypes)
                                            iadwm = (IntAutoDimWallMode)wtm.IntAutoDimWallMode.Value;
                                        break;
                                    }
                                }
                                foreach (WallTypeModel iawt in vm.IntAutoDimWallTypes)
                                {
                                    if (iawt.WallType.Id.Value == wallModel.wall.WallType.Id.Value)
                                    {
                                        if (iawt.IsCheckedViewLevel)
                                            iadwm = (IntAutoDimWallMode)iawt.IntAutoDimWallMode.Value;
                                        break;
                                    }
                                }
                                IntAutoDimWallOverride iadwo = GetIntAutoDimWallOverride(wallModel.wall);
                                foreach (ViewModel iadwovm in iadwo.Views)
                                {
                                    if (iadwovm.IsChecked == true && iadwovm.View.Id.Value == vm.View.Id.Value)
                                    {
                                        iadwm = (IntAutoDimWallMode)iadwovm.IntAutoDimWallMode.Value;
                                        break;
                                    }
                                }
                                // BothCores adds two face models for one wall and a single-core
                                // mode adds one. Each model pairs the first side face on that
                                // shell side with a reference parsed from the wall's UniqueId, and
                                // that reference is what the dimension uses.
                                if (iadwm == IntAutoDimWallMode.BothCores || iadwm == IntAutoDimWallMode.InteriorCoreOnly)
                                {
                                    IList<Reference> faces = HostObjectUtils.GetSideFaces(wallModel.wall, ShellLayerType.Interior);
                                    wallFaceModels.Add(new WallFaceModel(doc, faces[0], Reference.ParseFromStableRepresentation(doc, $"{wallModel.wall.UniqueId}:-9999:3")));
                                }
                                if (iadwm == IntAutoDimWallMode.BothCores || iadwm == IntAutoDimWallMode.ExteriorCoreOnly)
                                {
                                    IList<Reference> faces = HostObjectUtils.GetSideFaces(wallModel.wall, ShellLayerType.Exterior);
                                    wallFaceModels.Add(new WallFaceModel(doc, faces[0], Reference.ParseFromStableRepresentation(doc, $"{wallModel.wall.UniqueId}:-9999:2")));
                                }
                            }
                            catch (Exception ex) { Logger.LogWarning(ex); }
                        }
                        // A dimension needs at least two references, so a guide line that crosses
                        // only one wall face makes no string.
                        if (wallFaceModels.Count >= 2)
                        {
                            wallFaceModelsSorted = new List<WallFaceModel>();
                            // Faces are sorted by the start point of the first edge of their first
                            // loop along the string's axis, so the references run in order along
                            // the dimension line.
                            if (IsHorizontal(ornt))
                                wallFaceModelsSorted = wallFaceModels.OrderBy((WallFaceModel wfm) => wfm.face.EdgeLoops[0][0].AsCurve().GetEndPoint(0).X).ToList();
                            else
                                wallFaceModelsSorted = wallFaceModels.OrderBy((WallFaceModel wfm) => wfm.face.EdgeLoops[0][0].AsCurve().GetEndPoint(0).Y).ToList();
                            refArr = new ReferenceArray();
                            foreach (WallFaceModel wallFaceModel in wallFaceModelsSorted)
                                refArr.Append(wallFaceModel.refCore);
                            // For example, on Front with yMin 0 and intWallOffset 3, the line runs
                            // at Y = -3 from xMin to xMax. Every guide line shares this same
                            // position.
                            if (ornt == Orientation.Front) {
                                p1 = new XYZ(xMin, yMin - intWallOffset, 0);
                                p2 = new XYZ(xMax, yMin - intWallOffset, 0);
                            } else if (ornt == Orientation.Back) {
                                p1 = new XYZ(xMin, yMax + intWallOffset, 0);
                                p2 = new XYZ(xMax, yMax + intWallOffset, 0);
                            } else if (ornt == Orientation.Left) {
                                p1 = new XYZ(xMin - intWallOffset, yMin, 0);
                                p2 = new XYZ(xMin - intWallOffset, yMax, 0);
                            } else if (ornt == Orientation.Right) {
                                p1 = new XYZ(xMax + intWallOffset, yMin, 0);
                                p2 = new XYZ(xMax + intWallOffset, yMax, 0);
                            }
                            l = Line.CreateBound(p1, p2);
                            DimensionModel iadm = new DimensionModel(doc, (ViewPlan)vm.View, doc.Create.NewDimension(vm.View, l, refArr, vm.AutoDimInteriorType), IsHorizontal(ornt));
                            HideDimensionSegments(doc, (ViewPlan)vm.View, ref iadm, IntHideDims);
                            dmIntWalls.Add(iadm);
                        }
                        // The guide line is deleted whether or not a dimension was made. If an
                        // earlier step in this try throws, the outer catch logs it and the line is
                        // not deleted.
                        try { doc.Delete(dc.Id); } catch (Exception ex) { Logger.LogWarning(ex); }
                    }
                    catch (Exception ex) { Logger.LogWarning(ex); }
                }
            }
            // If no interior string came out, the interior ring collapses onto the opening ring,
            // so the jogs don't leave an empty gap.
            if (dmIntWalls == null || dmIntWalls.Count < 1)
                intWallOffset = extOpgOffset;

            // Jogs take their own slot only with more than two wall markers, since two markers
            // would just repeat the overall. With exOffset 2, spacing 1 and all rings present:
            // openings 2, interior 3, jogs 4, overall 5. With only walls and more than two
            // markers: jogs 2, overall 3.
            if (adms.Count > 2)
            {
                if (intWallOffset > 0)
                    jogOffset = intWallOffset + spacing;
                else
                    jogOffset = exOffset;
            }
            else
            {
                jogOffset = intWallOffset;
            }
            // The overall ring sits one spacing past the jogs, or at the base offset when every
            // inner ring is absent.
            if (jogOffset > 0)
                overallOffset = jogOffset + spacing;
            else
                overallOffset = exOffset;

            // Jogs (exterior wall segments) dimension
            if ((ornt == Orientation.Front || ornt == Orientation.Back) && adms.Count != 2 && xMax - xMin > doc.Application.ShortCurveTolerance || ((ornt == Orientation.Left || ornt == Orientation.Right) && adms.Count != 2 && yMax - yMin > doc.Application.ShortCurveTolerance))
            {
                if (ornt == Orientation.Front)
                {
                    p1 = new XYZ(xMin, yMin - jogOffset, 0);
                    p2 = new XYZ(xMax, yMin - jogOffset, 0);
                }
                else if (ornt == Orientation.Back)
                {
                    p1 = new XYZ(xMin, yMax + jogOffset, 0);
                    p2 = new XYZ(xMax, yMax + jogOffset, 0);
                }
                else if (ornt == Orientation.Left)
                {
                    p1 = new XYZ(xMin - jogOffset, yMin, 0);
                    p2 = new XYZ(xMin - jogOffset, yMax, 0);
                }
                else if (ornt == Orientation.Right)
                {
                    p1 = new XYZ(xMax + jogOffset, yMin, 0);
                    p2 = new XYZ(xMax + jogOffset, yMax, 0);
                }
                l = Line.CreateBound(p1, p2);
                // The jog string chains every distinct wall reference in ra, in order along the
                // side.
                dmJogs = new DimensionModel(doc, (ViewPlan)vm.View, doc.Create.NewDimension(vm.View, l, ra, vm.AutoDimWallType), IsHorizontal(ornt));
                HideDimensionSegments(doc, (ViewPlan)vm.View, ref dmJogs, JogHideDims);
            }

            // Overall dimension
            if ((ornt == Orientation.Front || ornt == Orientation.Back) && xMax - xMin > doc.Application.ShortCurveTolerance || ((ornt == Orientation.Left || ornt == Orientation.Right) && yMax - yMin > doc.Application.ShortCurveTolerance))
            {
                if (ornt == Orientation.Front)
                {
                    p1 = new XYZ(xMin, yMin - overallOffset, 0);
                    p2 = new XYZ(xMax, yMin - overallOffset, 0);
                }
                else if (ornt == Orientation.Back)
                {
                    p1 = new XYZ(xMin, yMax + overallOffset, 0);
                    p2 = new XYZ(xMax, yMax + overallOffset, 0);
                }
                else if (ornt == Orientation.Left)
                {
                    p1 = new XYZ(xMin - overallOffset, yMin, 0);
                    p2 = new XYZ(xMin - overallOffset, yMax, 0);
                }
                else if (ornt == Orientation.Right)
                {
                    p1 = new XYZ(xMax + overallOffset, yMin, 0);
                    p2 = new XYZ(xMax + overallOffset, yMax, 0);
                }
                // The overall is skipped when hideOverall is set and either no rule is given or
                // the rule solves true. For example, hideOverall with a rule that evaluates false
                // still draws it.
                if (!hideOverall || (hideOverall && !string.IsNullOrEmpty(hideOverallRule) && !OptionRule.SolveRule(OptSels, hideOverallRule)))
                {
                    ReferenceArray overallRa = new ReferenceArray();
                    // The overall measures only the first and last wall references, end to end.
                    overallRa.Append(ra[0]);
                    overallRa.Append(ra[(int)(ra.Size - 1)]);
                    l = Line.CreateBound(p1, p2);
                    dmOverall = new DimensionModel(doc, (ViewPlan)vm.View, doc.Create.NewDimension(vm.View, l, overallRa, vm.AutoDimWallType), IsHorizontal(ornt));
                }
            }

            // Opening dimensions between wall markers
            if (tmpAdms.Count > 0 || ExtOpgs.Count > 0)
            {
                List<XYZ> subPosFront = new List<XYZ>();
                List<Reference> subRefFront = new List<Reference>();
                if (ornt == Orientation.Front || ornt == Orientation.Back)
                {
                    // Wall positions and references are re-sorted as pairs along the side axis,
                    // this time without rounding, so the two lists stay aligned by index.
                    var sortedWalls = lPos.Select((x, index) => new { Pos = x, Ref = wallRefs[index] }).OrderBy((x) => x.Pos.X).ToList();
                    subPosFront = sortedWalls.Select((x) => x.Pos).ToList();
                    subRefFront = sortedWalls.Select((x) => x.Ref).ToList();
                }
                else if (ornt == Orientation.Left || ornt == Orientation.Right)
                {
                    var sortedWalls = lPos.Select((x, index) => new { Pos = x, Ref = wallRefs[index] }).OrderBy((x) => x.Pos.Y).ToList();
                    subPosFront = sortedWalls.Select((x) => x.Pos).ToList();
                    subRefFront = sortedWalls.Select((x) => x.Ref).ToList();
                }

                List<Reference> dimOpgs = new List<Reference>();
                List<XYZ> dimPos = new List<XYZ>();
                // Opening references are resolved the same way as wall markers. Any that fail are
                // dropped before their positions are recorded.
                foreach (AutoDimModel tmptmpAdm in tmpAdms)
                {
                    AutoDimModel tmptmpAdm2 = tmptmpAdm;
                    Reference tmpDimRef = GetExtAutoDimMarkerReference(doc, vm.View, ornt, intermediate, tmptmpAdm2, useOldFamily, tickMarkLineStyle);
                    if (tmpDimRef != null)
                    {
                        dimPos.Add(tmptmpAdm2.xyz);
                        dimOpgs.Add(tmpDimRef);
                    }
                }
                if (ornt == Orientation.Front || ornt == Orientation.Back)
                {
                    var sortedOpgs = dimPos.Select((x, index) => new { Pos = x, Ref = dimOpgs[index] }).OrderBy((x) => x.Pos.X).ToList();
                    dimPos = sortedOpgs.Select((x) => x.Pos).ToList();
                    dimOpgs = sortedOpgs.Select((x) => x.Ref).ToList();
                }
                else if (ornt == Orientation.Left || ornt == Orientation.Right)
                {
                    var sortedOpgs = dimPos.Select((x, index) => new { Pos = x, Ref = dimOpgs[index] }).OrderBy((x) => x.Pos.Y).ToList();
                    dimPos = sortedOpgs.Select((x) => x.Pos).ToList();
                    dimOpgs = sortedOpgs.Select((x) => x.Ref).ToList();
                }

                // flip is true when the side runs along X. Positions are then compared by X,
                // otherwise by Y.
                bool flip = ornt == Orientation.Front || ornt == Orientation.Back;
                List<XYZ> dedupPosItems = new List<XYZ>();
                List<Reference> dedupRefItems = new List<Reference>();
                // An opening is dropped if it lies within COINCIDENT_TOL of any wall marker, or of
                // the previously kept opening, because a repeated reference would give a
                // zero-length segment.
                for (int ti = 0; ti < dimPos.Count; ti++)
                {
                    double coord = flip ? dimPos[ti].X : dimPos[ti].Y;
                    bool coincident = false;
                    foreach (var ep in subPosFront) { double ec = flip ? ep.X : ep.Y; if (Math.Abs(coord - ec) < COINCIDENT_TOL) { coincident = true; break; } }
                    if (!coincident && dedupPosItems.Count > 0)
                    {
                        double last = flip ? dedupPosItems.Last().X : dedupPosItems.Last().Y;
                        if (Math.Abs(coord - last) < COINCIDENT_TOL) coincident = true;
                    }
                    if (!coincident) { dedupPosItems.Add(dimPos[ti]); dedupRefItems.Add(dimOpgs[ti]); }
                }
                dimPos = dedupPosItems;
                dimOpgs = dedupRefItems;

                // Consecutive wall bays are walked in order. A run of adjacent bays that all
                // contain openings becomes one chained string, and a bay without openings closes
                // the group. For example, walls at 0, 10, 20 and 30 with openings at 5 and 25 give
                // the groups [0, 5, 10] and [20, 25, 30].
                List<ReferenceArray> refGroups = new List<ReferenceArray>();
                int wallIndex = 0;
                bool allDone = false;
                while (!allDone)
                {
                    ReferenceArray splitRefs = new ReferenceArray();
                    bool groupDone = false;
                    while (!groupDone)
                    {
                        // The bay is the pair of walls at wallIndex and wallIndex + 1. At least
                        // two wall positions are guaranteed by the earlier return.
                        XYZ startPos = subPosFront[wallIndex];
                        XYZ endPos = subPosFront[wallIndex + 1];
                        Reference startRef = subRefFront[wallIndex];
                        Reference endRef = subRefFront[wallIndex + 1];
                        List<Reference> innerRefs = new List<Reference>();
                        List<double> innerCoords = new List<double>();
                        for (int oi = 0; oi < dimPos.Count; oi++)
                        {
                            double xc = flip ? dimPos[oi].X : dimPos[oi].Y,
                                    xp = flip ? startPos.X : startPos.Y,
                                    xn = flip ? endPos.X : endPos.Y;
                            // Only openings strictly between the two walls belong to the bay. Ones
                            // at a wall coordinate were already removed.
                            if (xc > xp && xc < xn)
                            {
                                innerRefs.Add(dimOpgs[oi]);
                                innerCoords.Add(xc);
                            }
                        }

                        List<ExtOpeningAutoDimCond> splitEoAdm = new List<ExtOpeningAutoDimCond>();
                        List<double> splitX = new List<double>();
                        // Exterior opening conditions are assigned to bays in the same way, by
                        // their location point strictly inside the bay.
                        foreach (ExtOpeningAutoDimCond eoadm in ExtOpgs)
                        {
                            LocationPoint lp = (LocationPoint)eoadm.ExtOpeningAutoDim.Elem.Location;
                            double xc = flip ? lp.Point.X : lp.Point.Y,
                                    xp = flip ? startPos.X : startPos.Y,
                                    xn = flip ? endPos.X : endPos.Y;
                            if (xc > xp && xc < xn)
                            {
                                splitEoAdm.Add(eoadm);
                                splitX.Add(xc);
                            }
                        }
                        if (innerRefs.Count > 0 || splitEoAdm.Count > 0)
                        {
                            // The start wall is added only when a group opens. Later bays in the
                            // same group begin at the previous bay's end wall, which is already in
                            // the array.
                            if (splitRefs.Size < 1)
                                splitRefs.Append(startRef);
                            for (int ri = 0; ri < innerRefs.Count; ri++)
                            {
                                // A marker that coincides with an exterior opening condition in
                                // the bay is left out, because that opening adds its own
                                // references below.
                                bool atExtOpg = false;
                                foreach (double sx in splitX)
                                {
                                    if (Math.Abs(innerCoords[ri] - sx) < COINCIDENT_TOL)
                                    {
                                        atExtOpg = true;
                                        break;
                                    }
                                }
                                if (!atExtOpg)
                                    splitRefs.Append(innerRefs[ri]);
                            }
                            // ComputeReferences makes the returned curves carry references, and
                            // setting View returns the geometry as seen in this view, including
                            // non-visible objects.
                            Options opts = new Options();
                            opts.IncludeNonVisibleObjects = true;
                            opts.ComputeReferences = true;
                            opts.View = vm.View;
                            foreach (ExtOpeningAutoDimCond eoadm in splitEoAdm)
                            {
                                Element elem = eoadm.ExtOpeningAutoDim.Elem;
                                string refElemStr = "";
                                // refElemStr becomes the part before the first ':' of the stable
                                // representation of a referenced line in the instance geometry.
                                // The break leaves only the inner loop, so a later geometry
                                // instance can overwrite the value.
                                foreach (GeometryObject go in elem.get_Geometry(opts))
                                {
                                    if (go is GeometryInstance)
                                    {
                                        GeometryInstance gInst = (GeometryInstance)go;
                                        foreach (GeometryObject go2 in gInst.GetInstanceGeometry())
                                        {
                                            if (go2 is Line)
                                            {
                                                Curve gLine = (Curve)(Line)go2;
                                                if (gLine.Reference != null)
                                                {
                                                    int index = gLine.Reference.ConvertToStableRepresentation(doc).IndexOf(":");
                                                    refElemStr = gLine.Reference.ConvertToStableRepresentation(doc).Substring(0, index);
                                                    break;
                                                }
                                            }
                                        }
                                    }
                                }
                                // Each enabled flag adds one reference built from the element's
                                // UniqueId, the index constant and refElemStr. They are appended
                                // in the order center, left, right.
                                if (eoadm.DimCenter)
                                    splitRefs.Append(Reference.ParseFromStableRepresentation(doc, $"{elem.UniqueId}{INST_REF_INDEX}{refElemStr}:1:SURFACE"));
                                if (eoadm.DimLeft)
                                    splitRefs.Append(Reference.ParseFromStableRepresentation(doc, $"{elem.UniqueId}{INST_REF_INDEX}{refElemStr}:0:SURFACE"));
                                if (eoadm.DimRight)
                                    splitRefs.Append(Reference.ParseFromStableRepresentation(doc, $"{elem.UniqueId}{INST_REF_INDEX}{refElemStr}:2:SURFACE"));
                            }
                            // The end wall closes the bay. Reaching the last bay also ends the
                            // group, so wallIndex + 1 never runs past the list.
                            splitRefs.Append(endRef);
                            wallIndex++;
                            if (wallIndex == subPosFront.Count - 1)
                                groupDone = true;
                        }
                        else
                        {
                            wallIndex++;
                            groupDone = true;
                        }
                    }
                    // A group that found no openings in its first bay stays empty and is
                    // discarded. Any group that was started has at least a start and an end wall.
                    if (splitRefs.Size > 1)
                        refGroups.Add(splitRefs);
                    if (wallIndex == subPosFront.Count - 1)
                        allDone = true;
                }

                // The same minimum-length guard as the other rings keeps Line.CreateBound from
                // receiving a degenerate line.
                if ((ornt == Orientation.Front || ornt == Orientation.Back) && xMax - xMin > doc.Application.ShortCurveTolerance || ((ornt == Orientation.Left || ornt == Orientation.Right) && yMax - yMin > doc.Application.ShortCurveTolerance))
                {
                    // Openings use the innermost offset, extOpgOffset.
                    if (ornt == Orientation.Front)
                    {
                        p1 = new XYZ(xMin, yMin - extOpgOffset, 0);
                        p2 = new XYZ(xMax, yMin - extOpgOffset, 0);
                    }
                    else if (ornt == Orientation.Back)
                    {
                        p1 = new XYZ(xMin, yMax + extOpgOffset, 0);
                        p2 = new XYZ(xMax, yMax + extOpgOffset, 0);
                    }
                    else if (ornt == Orientation.Left)
                    {
                        p1 = new XYZ(xMin - extOpgOffset, yMin, 0);
                        p2 = new XYZ(xMin - extOpgOffset, yMax, 0);
                    }
                    else if (ornt == Orientation.Right)
                    {
                        p1 = new XYZ(xMax + extOpgOffset, yMin, 0);
                        p2 = new XYZ(xMax + extOpgOffset, yMax, 0);
                    }
                    l = Line.CreateBound(p1, p2);
                    // dmOpgs is only created here, so it stays null when the guard fails. Every
                    // group is placed on the same line l, and groups cover separate runs of bays
                    // so they don't overlap.
                    dmOpgs = new List<DimensionModel>();
                    foreach (ReferenceArray refGroup in refGroups)
                    {
                        DimensionModel dmOpg = new DimensionModel(doc, (ViewPlan)vm.View, doc.Create.NewDimension(vm.View, l, refGroup, vm.AutoDimOpeningType), IsHorizontal(ornt));
                        // Opening strings get their own hide list, converted at the start of the
                        // method.
                        HideDimensionSegments(doc, (ViewPlan)vm.View, ref dmOpg, OpgHideDims);
                        dmOpgs.Add(dmOpg);
                    }
                }
            }
        }
    }
}
