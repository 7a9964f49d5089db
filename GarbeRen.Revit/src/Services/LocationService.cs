using System;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Helpers;
using GarbeRen.Revit.Models;
using System.Collections.Generic;
using System.Linq;
using View = Autodesk.Revit.DB.View;

namespace GarbeRen.Revit.Services
{
    /// <summary>
    /// Only GetProjectOrigin needs an instance; every other member is static and holds no state.
    /// </summary>
    public class LocationService
    {
        public LocationService()
        {

        }

        /// <summary>
        /// Scalar difference for a single horizontal axis.
        /// Treats near-zero as exactly zero to avoid double-noise.
        /// </summary>
        /// <param name="fromVal">Starting axis value (e.g., trueOrigin.X)</param>
        /// <param name="toVal">Ending axis value (e.g., translationFromOrigin.X)</param>
        /// <returns>Signed delta: toVal - fromVal, possibly 0</returns>
        public static double SignedDeltaAxis(double fromVal, double toVal)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(SignedDeltaAxis)}", null);

            double d = toVal - fromVal;
            // Differences under 1e-12 internal units collapse to exactly 0. Example: 5.0 to
            // 5.0000000000001 gives about 1e-13, which is returned as 0.
            if (Math.Abs(d) < 1e-12)
                return 0.0;
            return d;
        }

        /// <summary>
        /// Calculates the signed movement (X/Y) of the translation-from-origin point,
        /// expressed in the project's **internal** coordinate system.
        ///
        /// Semantics:
        /// - If the translation point is NORTH of the project origin, ΔY is POSITIVE.
        /// - If the translation point is SOUTH of the project origin, ΔY is NEGATIVE.
        /// - If the translation point is EAST/WEST of the origin, ΔX is POSITIVE/NEGATIVE respectively.
        ///
        /// Internal coordinates are the raw X/Y/Z of Revit elements (model-independent).
        /// We generally compute movement in internal space to avoid survey/site transforms,
        /// then convert to Civil coordinates later if needed.
        /// </summary>
        /// <param name="trueOrigin">
        /// The underlying project origin (in internal XYZ).
        /// This is typically derived by removing the previous translation (inverse of +translation).
        /// </param>
        /// <param name="translationFromOrigin">
        /// The "moved origin" (in internal XYZ) produced by applying +translation to the project origin.
        /// </param>
        /// <returns>
        /// An XYZ where X and/or Y reflect the signed displacement in that axis.
        /// Z is always 0 since we only handle horizontal translation.
        /// </returns>
        public static XYZ CalculateDisplacement(XYZ trueOrigin, XYZ translationFromOrigin)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(CalculateDisplacement)}", null);

            // ΔX = toX - fromX (sign from X difference)
            double deltaX = SignedDeltaAxis(trueOrigin.X, translationFromOrigin.X);

            // ΔY = toY - fromY (sign from Y difference)
            //  - Positive ΔY => "moved above origin" (north) because increasing Y is north in Revit World.
            //  - Negative ΔY => "moved below origin" (south) because decreasing Y is south in Revit World.
            double deltaY = SignedDeltaAxis(trueOrigin.Y, translationFromOrigin.Y);

            // Z is forced to 0, so any vertical offset between the points is discarded.
            return new XYZ(deltaX, deltaY, 0.0);
        }

        /// <summary>
        /// Retrieves the true origin of the Revit project from the Scope Box options.
        /// The target points of the conditions of all parent Scope Box options are collected,
        /// and the most common of those points is taken as the true origin.
        /// </summary>
        /// <param name="doc">The active Revit document.</param>
        /// <returns>
        /// An XYZ point representing the true internal origin of the project.
        /// Returns {0,0,0} if no Scope Box options can be found.
        /// </returns>
        public XYZ GetProjectOrigin(Document doc)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(GetProjectOrigin)}", null);

            var scopeBoxOpts = OptionTools.GetScopeBoxOptions(doc, null, null, null, false, false);

            var optPts = new List<XYZ>();

            // When options exist but none is a parent, optPts stays empty. The helper then returns
            // (0,0,0) without this warning.
            if (scopeBoxOpts == null || scopeBoxOpts.Count == 0)
            {
                Logger.LogWarning("No Scope Box options found. Returning default origin.");
                return new XYZ(0, 0, 0);
            }

            foreach (var sbo in scopeBoxOpts)
            {
                // Only parent options contribute. Every condition's target is added, so an option
                // with several conditions casts several votes.
                if (!sbo.isParent) continue;

                foreach (var cond in sbo.Conditions)
                {
                    optPts.Add(cond.xyzTo);
                }
            }

            return GetCommonContentFromScopeTo(optPts);
        }

        /// <summary>
        /// Determines the most common XYZ coordinate (using X|Y rounding) in a collection.
        /// If no clear winner from frequency, returns the L1-median point.
        /// </summary>
        private static XYZ GetCommonContentFromScopeTo(IList<XYZ> points)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(GetCommonContentFromScopeTo)}", null);

            // Clean input (remove nulls / NaN / Infinity)
            if (points == null || points.Count == 0)
                return new XYZ(0, 0, 0);
            if (points.Count == 1)
                return points[0];

            var clean = SanitizePoints(points);
            if (clean.Count == 0)
                return new XYZ(0, 0, 0);
            // Once nulls and non-finite X or Y are dropped, zero or one remaining points skip the
            // L1 search.
            if (clean.Count == 1)
                return clean[0];

            // Bucket by rounded X|Y. Keep indices so we can recompute a representative point from a bucket.
            int precision = 6;
            // Keys round X and Y to 6 decimals of internal units and ignore Z. Example: X values
            // 1.0000001 and 1.0000004 both round to 1.0 and share a bucket. Yet 1.0000004 and
            // 1.0000006 round apart, although they are only 2e-7 apart.
            Dictionary<string, List<int>> buckets = BuildBuckets(clean, precision);

            // Find the bucket with the highest multiplicity.
            string bestKey = SelectMostFrequentKey(buckets);

            // If we have a bucket, recompute a "real XYZ" from that bucket (instead of parsing the rounded key).
            if (bestKey != null && buckets[bestKey].Count > 1)
            {
                // A winning bucket needs at least two members. When every bucket holds one point,
                // no two points agree and the global fallback runs instead. The result is a real
                // input point, not the rounded key.
                return PickL1CentralFromBucket(clean, buckets[bestKey]);
            }

            // No frequency winner → fall back to the L1-median across all sanitized points.
            var l1Pt = GlobalL1Central(clean);
            // Returns one of the input points, the one with the least summed distance to the
            // others, never an averaged position.
            return l1Pt;
        }

        /// <summary>
        /// Removes null and ill-defined XYZ points (NaN/Infinity).
        /// </summary>
        /// <param name="points"></param>
        /// <returns></returns>
        private static List<XYZ> SanitizePoints(IList<XYZ> points)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(SanitizePoints)}", null);

            var cleanList = new List<XYZ>(points.Count);
            foreach (var p in points)
            {
                if (p == null) continue;
                if (double.IsNaN(p.X) || double.IsInfinity(p.X)) continue;
                // Z is not checked because only X and Y are used downstream.
                if (double.IsNaN(p.Y) || double.IsInfinity(p.Y)) continue;
                cleanList.Add(p);
            }
            return cleanList;
        }

        /// <summary>
        /// Constructs frequency buckets keyed by rounded X|Y.
        /// 
        /// Rounding to 6 decimals (in Revit internal units) folds tiny solver noise into the same bucket,
        /// while still preserving genuinely different locations.
        /// </summary>
        /// <param name="clean"></param>
        /// <param name="precision"></param>
        /// <returns></returns>
        private static Dictionary<string, List<int>> BuildBuckets(IList<XYZ> clean, int precision)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(BuildBuckets)}", null);

            var buckets = new Dictionary<string, List<int>>();

            for (int idx = 0; idx < clean.Count; idx++)
            {
                double rx = Math.Round(clean[idx].X, precision);
                double ry = Math.Round(clean[idx].Y, precision);

                // G17 preserves double round-trip.
                var key = rx.ToString("G17") + "|" + ry.ToString("G17");

                if (!buckets.ContainsKey(key))
                    buckets[key] = new List<int>();

                // Indices into clean are stored so the representative is chosen from unrounded
                // points.
                buckets[key].Add(idx);
            }

            return buckets;
        }

        /// <summary>
        /// Selects the bucket key with the greatest count (i.e., multiplicity).
        /// If multiple have the same maximum count, the first encountered wins.
        /// </summary>
        /// <param name="buckets"></param>
        /// <returns></returns>
        private static string SelectMostFrequentKey(Dictionary<string, List<int>> buckets)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(SelectMostFrequentKey)}", null);

            string? bestKey = null;
            int bestCount = 0;

            foreach (var kv in buckets)
            {
                int c = kv.Value.Count;
                // Strict > keeps the first of equally large buckets in dictionary enumeration
                // order. An empty dictionary gives null.
                if (c > bestCount)
                {
                    bestCount = c;
                    bestKey = kv.Key;
                }
            }

            return bestKey;
        }

        /// <summary>
        /// When a bucket has multiplicity ≥ 2, we do not rely on the rounded key coordinates.
        /// Instead, we recompute a representative **actual** XYZ from the bucket points,
        /// specifically the point that minimizes the sum of L1 (Manhattan) distances to the others.
        /// L1 is robust to moderate noise despite the chosen precision.
        /// </summary>
        /// <param name="clean"></param>
        /// <param name="idxs"></param>
        /// <returns></returns>
        private static XYZ PickL1CentralFromBucket(IList<XYZ> clean, IList<int> idxs)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(PickL1CentralFromBucket)}", null);
            // The caller passes at least two indices, so idxs[0] exists. The strict < below keeps
            // the earliest index on ties. Cost grows with the square of the bucket size.
            int bestIndex = idxs[0];
            double bestScore = double.MaxValue;

            for (int a = 0; a < idxs.Count; a++)
            {
                int ia = idxs[a];
                var A = clean[ia];
                double sum = 0.0;

                for (int b = 0; b < idxs.Count; b++)
                {
                    if (a == b) continue;
                    int ib = idxs[b];
                    var B = clean[ib];
                    // Manhattan distance uses X and Y only. Example: for (0,0), (1,0) and (10,0)
                    // the sums are 11, 10 and 19, so (1,0) is chosen.
                    sum += Math.Abs(A.X - B.X) + Math.Abs(A.Y - B.Y);
                }

                if (sum < bestScore)
                {
                    bestScore = sum;
                    bestIndex = ia;
                }
            }

            return clean[bestIndex];
        }

        /// <summary>
        /// If nothing in the bucket(s) stands out as a frequency winner,
        /// compute the global L1-median over **all** sanitized points.
        /// </summary>
        /// <param name="clean"></param>
        /// <returns></returns>
        private static XYZ GlobalL1Central(IList<XYZ> clean)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(GlobalL1Central)}", null);
            // clean holds at least two points here, so clean[0] exists. Ties keep the earlier
            // point, and cost is quadratic in the point count.
            var bestPoint = clean[0];
            double minScore = double.MaxValue;

            for (int a = 0; a < clean.Count; a++)
            {
                var A = clean[a];
                double sum = 0.0;

                for (int b = 0; b < clean.Count; b++)
                {
                    if (a == b) continue;
                    var B = clean[b];
                    sum += Math.Abs(A.X - B.X) + Math.Abs(A.Y - B.Y);
                }

                if (sum < minScore)
                {
                    minScore = sum;
                    bestPoint = A;
                }
            }

            return bestPoint;
        }

        /// <summary>
        /// Finds the center planes of a Scope Box in the requested view: among the Reference Planes
        /// crossing the Scope Box, the one running along X and the one running along Y that lie
        /// closest to the Scope Box bounding-box center.
        /// </summary>
        /// <param name="doc"></param>
        /// <param name="scopeBoxId"></param>
        /// <param name="view"></param>
        /// <returns></returns>
        public static List<ReferencePlane> GetScopeBoxCenterPlanes(Document doc, ElementId scopeBoxId, View view)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(GetScopeBoxCenterPlanes)}", null);

            var centerPlanes = new List<ReferencePlane>();

            // Bad input returns an empty list, never null.
            if (doc == null || scopeBoxId == ElementId.InvalidElementId || view == null)
                return centerPlanes;

            Element scopeBox = doc.GetElement(scopeBoxId);
            if (scopeBox == null)
                return centerPlanes;

            // A null view asks for the model bounding box, independent of the view.
            BoundingBoxXYZ bb = scopeBox.get_BoundingBox(null);
            if (bb == null)
                return centerPlanes;

            XYZ bbCenter = (bb.Min + bb.Max) * 0.5;

            // Step 1: Get all Reference Planes that cross the Scope Box in the view
            List<ReferencePlane> crossingPlanes = GetRefPlanesCrossingScopeBoxInView(doc, view, scopeBox);
            // Fewer than two crossing planes gives an empty list, even when one plane does cross.
            if (crossingPlanes == null || crossingPlanes.Count < 2)
                return centerPlanes;

            // Step 2: Within crossing planes, find the ones most aligned with scopebox local axes (X and Y)
            ReferencePlane xAlignedPlane = null;
            ReferencePlane yAlignedPlane = null;

            DetermineCenterPlanes(bbCenter, crossingPlanes, ref xAlignedPlane, ref yAlignedPlane);

            // X-aligned comes first, then Y-aligned. The list holds one plane when all candidates
            // fall into one class.
            if (xAlignedPlane != null)
                centerPlanes.Add(xAlignedPlane);
            if (yAlignedPlane != null)
                centerPlanes.Add(yAlignedPlane);

            return centerPlanes;
        }

        /// <summary>
        /// Determines the two reference planes most closely aligned with the Scope Box's local X and Y axes.
        /// </summary>
        /// <param name="bbCenter">The center point of the Scope Box bounding box.</param>
        /// <param name="crossingPlanes">The list of planes that intersect with the Scope Box in the view.</param>
        /// <param name="xAlignedPlane">Output: The plane most aligned with the Scope Box's local X-axis.</param>
        /// <param name="yAlignedPlane">Output: The plane most aligned with the Scope Box's local Y-axis.</param>
        private static void DetermineCenterPlanes(XYZ bbCenter, List<ReferencePlane> crossingPlanes,
                                            ref ReferencePlane? xAlignedPlane, ref ReferencePlane? yAlignedPlane)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(DetermineCenterPlanes)}", null);

            if (crossingPlanes == null)
            {
                Logger.LogWarning("Crossing planes list is null. Cannot determine center planes.");
                return;
            }

            // Starting at MaxValue lets the first plane in each class win outright. Strict < keeps
            // the earlier plane when distances are equal.
            double bestXDist = double.MaxValue;
            double bestYDist = double.MaxValue;

            foreach (var rp in crossingPlanes)
            {
                Plane pl = rp.GetPlane();
                if (pl == null) continue;

                XYZ normal = pl.Normal;
                // A normal leaning more to Y than to X puts the plane in the X-aligned class,
                // ranked by the Y gap between plane origin and centre. Every other plane goes to
                // the Y class, ranked by the X gap; this includes a 45° normal and a normal along
                // Z.
                double absX = Math.Abs(normal.X);
                double absY = Math.Abs(normal.Y);

                // Step 2: Determine if the plane is more aligned with the Scope Box's local X or Y axis
                if (absY > absX)
                {
                    // Calculate the distance from the Scope Box center to the X-aligned plane
                    double dist = Math.Abs(pl.Origin.Y - bbCenter.Y);
                    if (dist < bestXDist)
                    {
                        bestXDist = dist;
                        xAlignedPlane = rp;
                    }
                }
                else
                {
                    // Calculate the distance from the Scope Box center to the Y-aligned plane
                    double dist = Math.Abs(pl.Origin.X - bbCenter.X);
                    if (dist < bestYDist)
                    {
                        bestYDist = dist;
                        yAlignedPlane = rp;
                    }
                }
            }
        }

        /// <summary>
        /// Gets all Reference Planes whose infinite line crosses the Scope Box
        /// bounding-box footprint in the given (PLAN) view.
        ///
        /// Approach:
        /// 1) Collect all ReferencePlanes in the view.
        /// 2) Reject planes that don't intersect the Scope Box's 3D bbox region at all.
        /// 3) For those remaining, intersect the plane with the view's working plane to get an infinite line.
        /// 4) Convert that line and the Scope Box bbox corners into view space.
        /// 5) Keep only lines that actually pass through the Scope Box footprint rectangle (2D).
        /// </summary>
        /// <param name="doc">Active document.</param>
        /// <param name="view">The target view (must be plan/ortho with a view direction).</param>
        /// <param name="scopeBox">The Scope Box element.</param>
        /// <returns>List of ReferencePlanes whose infinite lines cross the Scope Box footprint in the view.</returns>
        private static List<ReferencePlane> GetRefPlanesCrossingScopeBoxInView(Document doc, View view, Element scopeBox)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(GetRefPlanesCrossingScopeBoxInView)}", null);

            var result = new List<ReferencePlane>();
            if (doc == null || view == null || scopeBox == null)
                return result;

            // 1) Scope Box bbox (world)
            BoundingBoxXYZ sbBB = scopeBox.get_BoundingBox(null);
            if (sbBB == null) return result;

            // Collect all Reference Planes
            var allRefPlanes = new List<ReferencePlane>();
            // A view-scoped collector returns only elements visible in that view, so hidden
            // reference planes are never candidates.
            var collector = new FilteredElementCollector(doc, view.Id);
            foreach (var elem in collector.OfClass(typeof(ReferencePlane)))
            {
                if (elem is ReferencePlane rp)
                    allRefPlanes.Add(rp);
            }
            if (allRefPlanes.Count == 0) return result;

            // 2) Keep only planes that intersect the Scope Box region (3D vs 3D test)
            var refPlanesCrossingScopeBox = new List<ReferencePlane>();
            // The cheap 3D straddle test prunes planes before the per-view line test runs.
            foreach (var rp in allRefPlanes)
                if (PlaneIntersectsScopeBox(rp, sbBB)) refPlanesCrossingScopeBox.Add(rp);
            if (refPlanesCrossingScopeBox.Count == 0) return result;

            // 3 & 4 & 5) For each candidate plane, produce a precise, view-aware 2D line test
            foreach (var rp in refPlanesCrossingScopeBox)
                if (PlaneLineCrossesScopeBoxInView(rp, sbBB, view)) result.Add(rp);

            return result;
        }

        /// <summary>
        /// World-space plane vs transformed bounding box intersection.
        /// Returns true if the plane splits the Scope Box bbox footprint.    
        /// </summary>
        /// <param name="rp"></param>
        /// <param name="bb"></param>
        /// <returns></returns>
        private static bool PlaneIntersectsScopeBox(ReferencePlane rp, BoundingBoxXYZ bb)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(PlaneIntersectsScopeBox)}", null);

            if (rp == null || bb == null) return false;

            Plane pl = rp.GetPlane();
            if (pl == null) return false;

            // Evaluate against all 8 world-space box corners
            XYZ n = pl.Normal;
            XYZ o = pl.Origin;

            // World transform for local -> world conversion
            Transform T = bb.Transform;

            // Build 8 corners in local, transform to world
            var corners = new List<XYZ>(8);
            // bb.Transform maps Min and Max, stored in the box's local frame, to world
            // coordinates.
            BuildBoundingBoxCorners(bb, T, corners);

            // Straddle test, consider sides with small epsilon, determine if box corners are on both sides of the plane
            bool anyPos = false, anyNeg = false;
            foreach (var p in corners)
            {
                double side = n.DotProduct(p.Subtract(o));
                // Corners within 1e-9 of the plane count on neither side. A plane that only
                // touches a face or edge is therefore not a crossing.
                if (side > +1e-9) anyPos = true;
                if (side < -1e-9) anyNeg = true;
                if (anyPos && anyNeg) return true;
            }

            return false;
        }

        /// <summary>
        /// Builds the 8 world-space corners of the 3D Bounding Box.
        /// Transforms the local corners to world.
        /// </summary>
        /// <param name="bb"></param>
        /// <param name="T"></param>
        /// <param name="corners"></param>
        private static void BuildBoundingBoxCorners(BoundingBoxXYZ bb, Transform T, List<XYZ> corners)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(BuildBoundingBoxCorners)}", null);

            for (int xi = 0; xi <= 1; xi++)
                for (int yi = 0; yi <= 1; yi++)
                    for (int zi = 0; zi <= 1; zi++)
                    {
                        var local = new XYZ(
                            xi == 0 ? bb.Min.X : bb.Max.X,
                            yi == 0 ? bb.Min.Y : bb.Max.Y,
                            zi == 0 ? bb.Min.Z : bb.Max.Z);

                        // Local to World, assign, continue
                        var world = T.OfPoint(local);
                        corners.Add(world);
                    }
        }

        /// <summary>
        /// Converts extracted Reference Plane to a normalized (2D-like) view space.
        /// 
        /// We intersect planes to locate their collision point &amp; produce a direction vector for the resulting line.  
        /// Then we find where that intersection line sits (projected) within the Scope Box rectangular footprint.
        /// </summary>
        /// <param name="rp"></param>
        /// <param name="bb"></param>
        /// <param name="view"></param>
        /// <returns></returns>
        private static bool PlaneLineCrossesScopeBoxInView(ReferencePlane rp, BoundingBoxXYZ bb, View view)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(PlaneLineCrossesScopeBoxInView)}", null);

            if (rp == null || bb == null || view == null) return false;

            Plane pl = rp.GetPlane();
            if (pl == null) return false;

            // This plane passes through the view origin and faces the view direction. A reference
            // plane parallel to it has no intersection line and is rejected.
            Plane viewPlane = Plane.CreateByNormalAndOrigin(view.ViewDirection, view.Origin);
            if (!IntersectTwoPlanesToLineParams(pl, viewPlane, out XYZ p0World, out XYZ dirWorld)) return false;

            // Build view-space rectangle for the Scope Box bbox corners
            (double minX, double maxX, double minY, double maxY) =
                ScopeBoxRectInView(bb, view);

            // Do the refplane line convert to the normal form & does it pass through the SB rectangle?
            return RefLineCrossesSB(p0World, dirWorld, view, (minX, maxX, minY, maxY));
        }

        /// <summary>
        /// Plane vs plane -> infinite line
        /// </summary>
        /// <param name="p1"></param>
        /// <param name="p2"></param>
        /// <param name="p0"></param>
        /// <param name="dir"></param>
        /// <returns></returns>
        private static bool IntersectTwoPlanesToLineParams(Plane p1, Plane p2, out XYZ p0, out XYZ dir)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(IntersectTwoPlanesToLineParams)}", null);

            p0 = null;
            dir = null;
            if (p1 == null || p2 == null) return false;

            XYZ n1 = p1.Normal;
            XYZ n2 = p2.Normal;
            // n = n1 × n2 is the line direction. Its length shrinks toward zero as the planes
            // approach parallel.
            XYZ n = n1.CrossProduct(n2);

            // Parallel/degenerate
            if (n == null || n.GetLength() < 1e-12) return false;

            // Each plane is written as n·P = d, with d taken from the plane's origin.
            double d1 = n1.DotProduct(p1.Origin);
            double d2 = n2.DotProduct(p2.Origin);

            // Solve for the infinite line of intersection
            // Solve point-on-line via pseudoinverse-free formula
            XYZ n2Xn = n2.CrossProduct(n);       // n2 × n
            XYZ nXn1 = n.CrossProduct(n1);       // n  × n1
            double denom = n1.DotProduct(n2Xn);  // |n|^2 when planes are proper

            // Either one of the planes is malformed, or the inputs are flawed
            if (Math.Abs(denom) < 1e-12) return false;

            // This is the point on both planes, d1(n2×n) + d2(n×n1) divided by |n|². It is the
            // point of the line nearest the world origin. Example: plane x = 3 with plane z = 0
            // gives n = (0,-1,0), denom 1 and p0 = (3,0,0).
            XYZ p0t = (n2Xn.Multiply(d1)).Add(nXn1.Multiply(d2)).Multiply(1.0 / denom);
            p0 = p0t; // point on the line

            // Normalize direction
            dir = n.Normalize();
            return true;
        }

        /// <summary>
        /// Extents of the Scope Box footprint in the given view's UV space.
        /// </summary>
        /// <param name="bb"></param>
        /// <param name="view"></param>
        /// <returns></returns>
        private static (double minX, double maxX, double minY, double maxY) ScopeBoxRectInView(BoundingBoxXYZ bb, View view)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(ScopeBoxRectInView)}", null);

            Transform T = bb.Transform;

            var viewTransform = Transform.Identity;
            viewTransform.BasisX = view.RightDirection;
            viewTransform.BasisY = view.UpDirection;
            viewTransform.BasisZ = view.ViewDirection;
            viewTransform.Origin = view.Origin;

            // The inverse maps world points into view coordinates: X along RightDirection and Y
            // along UpDirection.
            var invV = viewTransform.Inverse;

            // Infinite seeds let the first corner set all four bounds.
            double minX = double.PositiveInfinity;
            double minY = double.PositiveInfinity;
            double maxX = double.NegativeInfinity;
            double maxY = double.NegativeInfinity;

            ExtractX(bb, T, invV, ref minX, ref minY, ref maxX, ref maxY);

            // The rectangle bounds all eight projected corners. For a box rotated against the
            // view, it is larger than the box's own outline.
            return (minX, maxX, minY, maxY);
        }

        /// <summary>
        /// ExtractX, ExtractY and ExtractZ together visit the 2×2×2 corner combinations, eight
        /// corners in all. All of them widen the same bounds.
        /// </summary>
        private static void ExtractX(BoundingBoxXYZ bb, Transform T, Transform invV, ref double minX, ref double minY, ref double maxX, ref double maxY)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(ExtractX)}", null);

            for (int xi = 0; xi <= 1; ++xi)
                ExtractY(bb, T, invV, ref minX, ref minY, ref maxX, ref maxY, xi);
        }

        private static void ExtractY(BoundingBoxXYZ bb, Transform T, Transform invV, ref double minX, ref double minY, ref double maxX, ref double maxY, int xi)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(ExtractY)}", null);

            for (int yi = 0; yi <= 1; ++yi)
                ExtractZ(bb, T, invV, ref minX, ref minY, ref maxX, ref maxY, xi, yi);
        }

        private static void ExtractZ(BoundingBoxXYZ bb, Transform T, Transform invV, ref double minX, ref double minY, ref double maxX, ref double maxY, int xi, int yi)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(ExtractZ)}", null);

            for (int zi = 0; zi <= 1; ++zi)
            {
                var local = new XYZ(
                    xi == 0 ? bb.Min.X : bb.Max.X,
                    yi == 0 ? bb.Min.Y : bb.Max.Y,
                    zi == 0 ? bb.Min.Z : bb.Max.Z);

                var world = T.OfPoint(local);
                // Only X and Y are kept, so depth along the view direction is ignored.
                var vs = invV.OfPoint(world);   // view space point
                if (vs.X < minX) minX = vs.X;
                if (vs.X > maxX) maxX = vs.X;
                if (vs.Y < minY) minY = vs.Y;
                if (vs.Y > maxY) maxY = vs.Y;
            }
        }

        /// <summary>
        /// In-plane normalized geometry:
        /// Converts the infinite (coordinated) 3D line into view-space (normalized form).
        /// Determines if the converted view space intersects the rectangular area of the scopebox geometry.
        /// 
        /// P(t) = p0(from the Reference Plane Intersection) + t*dir
        /// Casting between two points at extreme distances from each other (global space).
        /// </summary>
        /// <param name="p0World"></param>
        /// <param name="dirWorld"></param>
        /// <param name="view"></param>
        /// <param name="rect"></param>
        /// <returns></returns>
        private static bool RefLineCrossesSB(XYZ p0World, XYZ dirWorld, View view, (double minX, double maxX, double minY, double maxY) rect)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(RefLineCrossesSB)}", null);

            if (p0World == null || dirWorld == null) return false;

            // View-space transform
            Transform viewTransform = Transform.Identity;
            viewTransform.BasisX = view.RightDirection;
            viewTransform.BasisY = view.UpDirection;
            viewTransform.BasisZ = view.ViewDirection;
            viewTransform.Origin = view.Origin;
            Transform invV = viewTransform.Inverse;

            // Sample two points far apart along the infinite line 
            double L = 1000.0; // "feet" (internal units) — large enough to cross stuff
            // Only the stretch of line within 1000 internal units (feet) either side of p0 is
            // tested. A footprint lying farther than that from p0 along the line is not found.
            XYZ q0 = p0World.Add(dirWorld.Normalize().Multiply(+L));
            XYZ q1 = p0World.Subtract(dirWorld.Normalize().Multiply(+L));

            // To view space
            XYZ p0v = invV.OfPoint(q0);
            XYZ p1v = invV.OfPoint(q1);

            // Quick rejects: both out on same side of rectangle bounds?
            if (p0v.X < rect.minX && p1v.X < rect.minX) return false;
            if (p0v.X > rect.maxX && p1v.X > rect.maxX) return false;
            if (p0v.Y < rect.minY && p1v.Y < rect.minY) return false;
            if (p0v.Y > rect.maxY && p1v.Y > rect.maxY) return false;

            // Accept if any sampled end point lands inside the rect
            if (PointInSB(p0v.X, p0v.Y, rect)) return true;
            if (PointInSB(p1v.X, p1v.Y, rect)) return true;

            // Otherwise, test the segment against each rectangle edge in 2D view space:
            // parametrize P(t) = p0 + t*(p1-p0) and solve the intersection with each edge.
            // If any 0 <= t <= 1 produces a point within the edge bounds, intersection is confirmed.

            // Left (x = minX)
            if (SegmentIntersectsVertical(p0v, p1v, rect.minX, rect.minY, rect.maxY)) return true;
            // Right (x = maxX)
            if (SegmentIntersectsVertical(p0v, p1v, rect.maxX, rect.minY, rect.maxY)) return true;
            // Bottom (y = minY)
            if (SegmentIntersectsHorizontal(p0v, p1v, rect.minY, rect.minX, rect.maxX)) return true;
            // Top (y = maxY)
            if (SegmentIntersectsHorizontal(p0v, p1v, rect.maxY, rect.minX, rect.maxX)) return true;

            return false;
        }

        private static bool PointInSB(double x, double y, (double minX, double maxX, double minY, double maxY) rect)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(PointInSB)}", null);

            return x >= rect.minX && x <= rect.maxX
                && y >= rect.minY && y <= rect.maxY;
        }

        /// <summary>
        /// Parametrize P(t) = p0 + t*(p1-p0) and solve the intersection with a vertical rectangle edge.
        /// If a t within [0, 1] produces a point within the edge bounds, intersection is confirmed.
        /// </summary>
        /// <param name="a"></param>
        /// <param name="b"></param>
        /// <param name="xEdge"></param>
        /// <param name="yMin"></param>
        /// <param name="yMax"></param>
        /// <returns></returns>
        private static bool SegmentIntersectsVertical(XYZ a, XYZ b, double xEdge, double yMin, double yMax)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(SegmentIntersectsVertical)}", null);

            // Edge: x = xEdge, y in [yMin, yMax] (2D)
            double dx = b.X - a.X;
            // A segment parallel to this edge is skipped here. The horizontal-edge tests or the
            // end-point checks cover it.
            if (Math.Abs(dx) < 1e-12) return false;          // parallel to vertical edge

            double t = (xEdge - a.X) / dx;
            // A t outside [0, 1] lies beyond the sampled segment ends.
            if (t < 0.0 || t > 1.0) return false;            // intersection is outside the segment

            double y = a.Y + t * (b.Y - a.Y);
            return (y >= yMin && y <= yMax);
        }

        /// <summary>
        /// Horizontal edge check using intersect proxy 
        /// </summary>
        /// <param name="a"></param>
        /// <param name="b"></param>
        /// <param name="yEdge"></param>
        /// <param name="xMin"></param>
        /// <param name="xMax"></param>
        /// <returns></returns>
        private static bool SegmentIntersectsHorizontal(XYZ a, XYZ b, double yEdge, double xMin, double xMax)
        {
            Logger.LogDebug($"{nameof(LocationService)}.{nameof(SegmentIntersectsHorizontal)}", null);

            // Edge: y = yEdge, x in [xMin, xMax]
            double dy = b.Y - a.Y;
            if (Math.Abs(dy) < 1e-12) return false;          // parallel to horizontal edge

            double t = (yEdge - a.Y) / dy;
            if (t < 0.0 || t > 1.0) return false;

            double x = a.X + t * (b.X - a.X);
            return (x >= xMin && x <= xMax);
        }
    }
}
