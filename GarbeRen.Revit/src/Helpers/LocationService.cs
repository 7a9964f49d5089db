using System;
using System.Collections.Generic;
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit.Helpers;

public class LocationService
{
    public LocationService() { }

    /// <summary>
    /// Returns (to - from) but snaps tiny differences to exact 0 to avoid inverted moves.
    /// </summary>
    public static double SignedDeltaAxis(double fromVal, double toVal)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(SignedDeltaAxis)}");
        double delta = toVal - fromVal;
        if (Math.Abs(delta) < 1e-12) // tolerance for float noise
            return 0.0;
        return delta;
    }

    /// <summary>
    /// Computes the displacement between the *true* origin and the *translation origin*,
    /// preserving native minus native with sign suppression at ~0.
    /// </summary>
    public static XYZ CalculateDisplacement(XYZ trueOrigin, XYZ translationFromOrigin)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(CalculateDisplacement)}");
        // The order of arguments matters: the result is translationFromOrigin minus trueOrigin,
        // not the other way round.
        double dX = SignedDeltaAxis(trueOrigin.X, translationFromOrigin.X);
        double dY = SignedDeltaAxis(trueOrigin.Y, translationFromOrigin.Y);

        // What you *apply* to the model = translation_origin - true_origin.
        return new XYZ(dX, dY, 0);
    }
    
    
    /// <summary>
    /// Computes a robust project origin by analyzing all Parent scope boxes' "to" positions.
    /// Strategy:
    /// 1. Collect (X, Y) from each parent's conditions.
    /// 2. Bucket by rounded coordinates to find the most frequent "anchor" point.
    /// 3. If more than one unique anchor, compute the L1-median (Manhattan distance center)
    ///    for more robust outliers rejection.
    /// </summary>
    /// <param name="doc">The Revit Document from which to source parent scope-box options.</param>
    /// <returns>
    /// An <see cref="XYZ"/> representing the chosen project origin.
    /// Retains the Z component of the chosen point.
    /// 
    /// If no valid points are found, falls back to (0,0,0).
    /// </returns>
    public XYZ GetProjectOrigin(Document doc)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(GetProjectOrigin)}");
        // 1. Pull all ScopeBoxOpt objects from the doc
        var scopeBoxOpts = OptionTools.GetScopeBoxOptions(doc);

        // 2. If null or no parents found, fallback to default (0,0,0).
        if (scopeBoxOpts == null || scopeBoxOpts.Count == 0)
        {
            Logger.LogWarning("No Scope Box options found. Returning default origin.");
            // Callers get (0,0,0) both when there are no options and when the points reduce to
            // nothing, so the two cases look the same.
            return new XYZ(0,0, 0);
        }

        // 3. Collect "to" points from parents only
        var allToPoints = new List<XYZ>();
        foreach (var sbOpt in scopeBoxOpts)
        {
            // Only parent options contribute; the conditions of non-parent options are never read.
            if (!sbOpt.isParent) continue; // skip non-parents
            // Collect (x,y,z) from each condition => keep Z so we can preserve if needed
            foreach (var cond in sbOpt.Conditions)
            {
                // Points are kept in option-then-condition order, and that order decides every tie
                // in the selection below.
                allToPoints.Add(cond.xyzTo);
            }
        }

        // 4. Use the common content (center) from the destination points
        var commonPoint = GetCommonContentFromScopeTo(allToPoints);

        // The result is always one of the collected points, never an averaged point, so its Z is
        // that point's own Z.
        return commonPoint;
    }
    
    /// <summary>
    /// Identifies the most relevant XY content from a list of translation points (the "to" positions in parent scope boxes).
    /// Behavior:
    /// - Sanitize: ignore null/NaN/∞ points.
    /// - If a single point → return it.
    /// - Bucket points by rounded (X,Y) to find the most frequent anchor.
    ///   * If the winning bucket has more than one hit → return an L1 (Manhattan) central point *within that bucket*.
    /// - Otherwise (no repetition) → compute the global L1-median across all points.
    ///
    /// Z policy: Z is that of the returned point.
    /// </summary>
    /// <param name="points">All "to" points (from parent translation conditions).</param>
    /// <returns>
    /// The most relevant XYZ among the navigation positions; falls back to (0,0,0).
    /// </returns>
    private static XYZ GetCommonContentFromScopeTo(IList<XYZ> points)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(GetCommonContentFromScopeTo)}");
        // Defensive: if there are no points, return the origin
        if (points == null || points.Count == 0)
            return new XYZ(0, 0, 0);

        // Single point → trivially that's the "most relevant"
        if (points.Count == 1)
            return points[0];

        // Sanitize: ignore null & non-finite coordinates early
        var clean = SanitizePoints(points);
        // Every point was null or non-finite.
        if (clean.Count == 0)
            return new XYZ(0, 0, 0);
        if (clean.Count == 1)
            return clean[0];

        // Bucket by rounded XY so near-duplicates land together
        var buckets = BuildBuckets(clean, 6); // 6 decimal places

        // Find the most frequent bucket (first one wins ties to preserve insertion order)
        string? winningKey = SelectMostFrequentKey(buckets);

        // If the winner has collisions (i.e., more than one hit), return the most central member of that bucket
        if (winningKey != null && buckets[winningKey].Count > 1)
            return PickL1CentralFromBucket(clean, buckets[winningKey]);

        // No meaningful repetition → global L1-median across the entire set
        return GlobalL1Central(clean);
    }

    // ===== Helper methods (SRP, readable, static) =====

    /// <summary>
    /// Filters out null entries and non-finite coordinates (NaN/∞).
    /// </summary>
    private static List<XYZ> SanitizePoints(IList<XYZ> points)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(SanitizePoints)}");
        // The list is sized to the input count because it can only shrink.
        var clean = new List<XYZ>(points.Count);
        foreach (var p in points)
        {
            if (p == null) continue;
            // Skip non-finite coordinates (NaN/±∞)
            if (double.IsNaN(p.X) || double.IsInfinity(p.X)) continue;
            if (double.IsNaN(p.Y) || double.IsInfinity(p.Y)) continue;
            clean.Add(p);
        }
        return clean;
    }

    /// <summary>
    /// Groups points into buckets by rounded XY (Z ignored for grouping decisions).
    /// Returns: Dictionary[roundedXKey|roundedYKey] → list of indices.
    /// </summary>
    private static Dictionary<string, List<int>> BuildBuckets(IList<XYZ> clean, int precision)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(BuildBuckets)}");
        var buckets = new Dictionary<string, List<int>>();
        // Buckets hold indices into the sanitized list, not into the caller's list, so they are
        // only valid alongside that list.
        for (int i = 0; i <= clean.Count - 1; i++)
        {
            double rx = Math.Round(clean[i].X, precision);
            double ry = Math.Round(clean[i].Y, precision);
            // G17 round-trips the rounded double, so two equal rounded values always give the same
            // key, and a different value gives a different key.
            var key = rx.ToString("G17") + "|" + ry.ToString("G17");
            // Within a bucket, indices are appended in increasing order, so idxs[0] is the
            // earliest member.
            if (!buckets.ContainsKey(key)) buckets[key] = new List<int>();
            buckets[key].Add(i);
        }
        return buckets;
    }

    /// <summary>
    /// Finds the key with the maximum bucket size. In ties, returns the first key encountered.
    /// </summary>
    private static string? SelectMostFrequentKey(Dictionary<string, List<int>> buckets)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(SelectMostFrequentKey)}");
        string? best = null;
        // Starting at 0 means any non-empty bucket beats the initial state; with an empty
        // dictionary the result is null.
        int bestCount = 0;
        foreach (var kv in buckets)
        {
            int c = kv.Value.Count;
            // The comparison is strict, so on equal counts the first key in the dictionary's
            // enumeration order is kept.
            if (c > bestCount) { bestCount = c; best = kv.Key; }
        }
        return best;
    }

    /// <summary>
    /// Computes the L1-central point *within a specific bucket* (O(n²) for small n).
    /// Tie-breaker: the earliest index (preserves input order).
    /// </summary>
    private static XYZ PickL1CentralFromBucket(IList<XYZ> clean, IList<int> idxs)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(PickL1CentralFromBucket)}");
        // Starts from the first member so a valid index is returned even if no cost beats
        // MaxValue.
        int bestIdx = idxs[0];
        double bestCost = double.MaxValue;

        // Each candidate is scored by summed Manhattan distance to the other members. Example:
        // (0,0), (1,0), (3,0) cost 4, 3 and 5, so (1,0) is chosen.
        for (int a = 0; a <= idxs.Count - 1; a++)
        {
            int i = idxs[a];
            var p = clean[i];

            double cost = 0;
            for (int k = 0; k <= idxs.Count - 1; k++)
            {
                if (a == k) continue;
                int j = idxs[k];
                var q = clean[j];
                cost += Math.Abs(p.X - q.X) + Math.Abs(p.Y - q.Y);
            }

            // The comparison is strict, so an equal cost found later never replaces an earlier
            // candidate.
            if (cost < bestCost)
            {
                bestCost = cost;
                bestIdx = i; // earliest wins on ties
            }
        }

        return clean[bestIdx];
    }

    /// <summary>
    /// Computes the global L1-median across the *entire* sanitized set (O(n²) for small n).
    /// Tie-breaker: the earliest index (preserves input order).
    /// </summary>
    private static XYZ GlobalL1Central(IList<XYZ> clean)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(GlobalL1Central)}");
        XYZ bestPoint = clean[0];
        double bestCost = double.MaxValue;

        // This has the same scoring as the bucket version but runs over every sanitized point, so
        // it costs n² distance sums for n points.
        for (int a = 0; a <= clean.Count - 1; a++)
        {
            var p = clean[a];
            double cost = 0;
            for (int b = 0; b <= clean.Count - 1; b++)
            {
                if (a == b) continue;
                var q = clean[b];
                cost += Math.Abs(p.X - q.X) + Math.Abs(p.Y - q.Y);
            }

            if (cost < bestCost)
            {
                bestCost = cost;
                // The chosen point is a member of the set, a medoid, not a coordinate-wise median
                // that might match no input point.
                bestPoint = p; // earliest wins (tie-break)
            }
        }

        return bestPoint;
    }

    
    
    /// <summary>
    /// Finds the two reference planes that (a) cross the specified ScopeBox (i.e. at least partially inside),
    /// and (b) pass as close as possible to the center of the scope box in X or Y.
    /// 
    /// In other words, returns the X-line and the Y-line that lie on (or
    /// closest to) the scope-box’s bounding-box center, among those that actually cross the scope box.
    /// 
    /// The returned reference planes can be used to recover the project origin then display alignment.
    /// </summary>
    /// <param name="doc">The Revit Document in which the ScopeBox and reference planes reside.</param>
    /// <param name="scopeBoxId">
    /// The ElementId of the ScopeBox whose bounding-box center should be used to locate which
    /// reference planes cross it. Must be a valid ScopeBox element.
    /// </param>
    /// <param name="view">The View context in which we look for reference planes crossing the scope box.</param>
    /// <returns>
    /// A list of the two nearest ReferencePlane objects to the ScopeBox’s center:
    /// 1) An X-aligned reference plane which must cross the scope box
    /// 2) A Y-aligned reference plane which must cross the scope box
    /// </returns>
    public static List<ReferencePlane> GetScopeBoxCenterPlanes(Document doc, ElementId scopeBoxId, View view)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(GetScopeBoxCenterPlanes)}");

        var result = new List<ReferencePlane>();
        // The result may hold zero, one or two planes; callers cannot assume both are present.
        if (doc == null || scopeBoxId == ElementId.InvalidElementId || view == null)
            return result;

        // 1) Get ScopeBox & bounding-box center
        Element? sbElem = doc.GetElement(scopeBoxId);
        if (sbElem == null)
            return result;

        // The null view argument asks for the model-space bounding box, so the center is in model
        // coordinates.
        var bb = sbElem.get_BoundingBox(null);
        if (bb == null)
            return result;
        var bbMin = bb.Min;
        var bbMax = bb.Max;
        // Example: Min (0,0,0) and Max (10,20,4) give a center of (5,10,2).
        var bbCenter = (bbMin + bbMax) * 0.5;

        // 2) Collect only reference planes that CROSS the scope box
        var crossingPlanes = GetRefPlanesCrossingScopeBoxInView(doc, view, sbElem);
        // Fewer than two crossing planes ends the search early, even if one of them would have
        // matched an axis.
        if (crossingPlanes == null || crossingPlanes.Count < 2)
            return result; // not enough crossing planes

        // 3) Find the best X-aligned plane (must cross) and best Y-aligned plane (must cross) 
        ReferencePlane? xAlignedPlane = null;
        ReferencePlane? yAlignedPlane = null;

        DetermineCenterPlanes(bbCenter, crossingPlanes, ref xAlignedPlane, ref yAlignedPlane);

        // When both are found the X-aligned plane comes first, then the Y-aligned one.
        if (xAlignedPlane != null) result.Add(xAlignedPlane);
        if (yAlignedPlane != null) result.Add(yAlignedPlane);

        return result;
    }
    
    /// <summary>
    /// Iterates over crossing reference planes to identify:
    /// 1) The X-aligned plane whose origin is closest to bbCenter along Y.
    /// 2) The Y-aligned plane whose origin is closest to bbCenter along X.
    /// </summary>
    private static void DetermineCenterPlanes(
        XYZ bbCenter, 
        List<ReferencePlane> crossingPlanes,
        ref ReferencePlane? xAlignedPlane,
        ref ReferencePlane? yAlignedPlane)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(DetermineCenterPlanes)}");
        if (crossingPlanes == null)
        {
            Logger.LogWarning("Crossing planes list is null. Cannot determine center planes.");
            return;
        }

        double bestXDist = double.MaxValue;
        double bestYDist = double.MaxValue;

        foreach (var rp in crossingPlanes)
        {
            var pl = rp.GetPlane();
            // Planes without geometry are ignored rather than counted against either axis.
            if (pl == null) continue;

            var planeNormal = pl.Normal;
            var absNx = Math.Abs(planeNormal.X);
            var absNy = Math.Abs(planeNormal.Y);

            // If normal is more Y-ish than X-ish => plane is treated as "X-line"
            if (absNy > absNx)
            {
                // bbCenter.Y is the coordinate for that X-line
                double diffX = Math.Abs(pl.Origin.Y - bbCenter.Y);
                // A strict comparison, so of two planes at equal distance the first one listed is
                // kept.
                if (diffX < bestXDist)
                {
                    bestXDist = diffX;
                    xAlignedPlane = rp;
                }
            }
            else
            {
                // Otherwise => plane is treated as "Y-line"
                double diffY = Math.Abs(pl.Origin.X - bbCenter.X);
                if (diffY < bestYDist)
                {
                    bestYDist = diffY;
                    yAlignedPlane = rp;
                }
            }
        }
    }

    /// <summary>
    /// Returns all ReferencePlanes in the doc that:
    /// (a) are definitely in the same view, and
    /// (b) actually *cross* the bounding box of the given ScopeBox in 3D (CROSS, not just "intersect" textually).
    /// </summary>
    private static List<ReferencePlane> GetRefPlanesCrossingScopeBoxInView(
        Document doc,
        View view,
        Element scopeBox)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(GetRefPlanesCrossingScopeBoxInView)}");
        var resultList = new List<ReferencePlane>();

        if (doc == null || view == null || scopeBox == null)
            return resultList;

        // 1) Get ScopeBox bounding box in the same 3D space as the planes
        var bb = scopeBox.get_BoundingBox(null);
        if (bb == null)
            return resultList; // can't check crossing

        // 2) Collect ALL reference planes in the view (using OfClass then cast)
        var allPlanesInView = new List<ReferencePlane>();
        // Restricting the collector to view.Id limits the candidates to elements the view
        // collects.
        var fec = new FilteredElementCollector(doc, view.Id);
        foreach (var el in fec.OfClass(typeof(ReferencePlane)))
        {
            if (el is ReferencePlane rp)
                allPlanesInView.Add(rp);
        }
        if (allPlanesInView.Count == 0)
            return resultList;

        // 3) Filter out only the planes that cross the scope box
        var inScopeBox = new List<ReferencePlane>();
        // Check 1 is the cheap 3D corner test; only its survivors reach the view-line test in
        // check 2.
        foreach (var rp in allPlanesInView)
        {
            if (PlaneIntersectsScopeBox(rp, bb))
                inScopeBox.Add(rp);
        }

        // If no plane crosses the scope box region, return empty
        if (inScopeBox.Count == 0)
            return resultList; // none cross

        // 4) Among those that are in scope box region, gather planes that truly cross
        foreach (var rp in inScopeBox)
        {
            if (PlaneLineCrossesScopeBoxInView(rp, bb, view))
                resultList.Add(rp);
        }

        return resultList;
    }
    
    // ---------------------------------------------------------
    // CHECK 1: (plane crosses)
    //    "Does the plane truly cross the box in 3D (there exists points of the box strictly on both sides of the plane)?."
    // ---------------------------------------------------------
    private static bool PlaneIntersectsScopeBox(ReferencePlane rp, BoundingBoxXYZ bb)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(PlaneIntersectsScopeBox)}");
        if (rp == null || bb == null) return false;
        var plane = rp.GetPlane();
        if (plane == null) return false;

        // We'll transform the bounding box corners into world coords
        // and see if the signed distances along the plane normal straddle zero.

        // (a) Plane normal & origin
        var n = plane.Normal;
        var p0 = plane.Origin;

        // (b) bounding box transform
        var T = bb.Transform; // from local ScopeBox coords -> world

        // (c) compute the distance range along the plane normal
        var corners = new List<XYZ>(8);
        // All 8 corners are needed because a plane can pass between any pair of them.
        BuildBoundingBoxCorners(bb, T, corners);

        bool foundNeg = false;
        bool foundPos = false;

        foreach (var c in corners)
        {
            // The sign depends on the normal's direction, but only a change of sign is tested, so
            // either orientation works.
            double dist = n.DotProduct(c - p0); // signed distance
            // The 1e-9 band means a plane that only touches a face or a corner, with all other
            // corners on one side, does not count as crossing.
            if (dist > 1e-9) foundPos = true;
            if (dist < -1e-9) foundNeg = true;

            // If we found a negative AND a positive distance => plane "crosses" the box in 3D
            if (foundNeg && foundPos)
                return true;
        }

        return false;
    }

    /// <summary>
    /// Gather the 8 corners of the bounding box in local space, transform them to world.
    /// </summary>
    private static void BuildBoundingBoxCorners(BoundingBoxXYZ bb, Transform T, List<XYZ> corners)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(BuildBoundingBoxCorners)}");

        // BoundingBoxXYZ has Min and Max in local coordinates,
        // we combine them to get 8 corners: (minX,minY,minZ), (minX, minY, maxZ), etc.
        for (int xi = 0; xi <= 1; xi++)
        {
            for (int yi = 0; yi <= 1; yi++)
            {
                for (int zi = 0; zi <= 1; zi++)
                {
                    // The three bits pick Min or Max on each axis, so the loops yield exactly 8
                    // corners, each once.
                    XYZ localPt = new XYZ(
                        xi == 0 ? bb.Min.X : bb.Max.X,
                        yi == 0 ? bb.Min.Y : bb.Max.Y,
                        zi == 0 ? bb.Min.Z : bb.Max.Z
                    );
                    // Corners are built in the box's local frame and then mapped by its Transform,
                    // so a rotated box keeps its true corners.
                    var worldPt = T.OfPoint(localPt);
                    corners.Add(worldPt);
                }
            }
        }
    }

    // ---------------------------------------------------------
    // CHECK 2: "Does the reference-plane line (truly) intersect/cross the ScopeBox’s rectangle in the given view?"
    // ---------------------------------------------------------
    
    /// <summary>
    /// In the given 'view', does this plane's 'in-view line' cross the ScopeBox region?
    /// This works by:
    ///  1) Converting the plane into a 'world line' by intersecting it with the view plane.
    ///  2) Projecting that line into the view’s coordinate system (flatten Z).
    ///  3) Converting the ScopeBox bounding box to 2D in the same coordinate space and checking intersection.
    ///
    /// NOTE: This is an approximate check for reference planes, because they lack a simple 2D parametric
    /// representation. We handle the typical 'crosses' case.
    /// </summary>
    private static bool PlaneLineCrossesScopeBoxInView(ReferencePlane rp, BoundingBoxXYZ bb, View view)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(PlaneLineCrossesScopeBoxInView)}");

        if (rp == null || bb == null || view == null)
            return false;

        // 1) Convert plane to a "world line" that might appear in the view
        var planeNullable = rp.GetPlane();
        if (planeNullable is not Plane rpPlane)
            return false;

        // Build a "world line" by intersecting the plane with the plane defined by the view’s ViewDirection-Origin.
        // So we'll treat the view as the plane (view.Origin, view.ViewDirection).
        Plane viewPlane = Plane.CreateByNormalAndOrigin(view.ViewDirection, view.Origin);
        // A reference plane parallel to the view plane has no line in the view and is rejected
        // here.
        if (!IntersectTwoPlanesToLineParams(rpPlane, viewPlane, out var p0World, out var dirWorld))
            return false; // parallel or no valid line => skip

        // 2) Convert the ScopeBox’s bounding box to the view’s 2D coordinate system
        //    (view.RightDirection = X, view.UpDirection = Y).
        var rect = ScopeBoxRectInView(bb, view); // returns (minX,maxX,minY,maxY)

        // 3) Test a long finite segment of that line against the rect.
        return RefLineCrossesSB(p0World, dirWorld, view, rect);
    }
    
    /// <summary>
    /// Intersects two planes (p1, p2) into a single line returning that line in param form (P(t)).
    /// Returns false if parallel/invalid. Otherwise:
    ///      p0  -> a point on the line
    ///      dir -> line direction
    /// </summary>
    private static bool IntersectTwoPlanesToLineParams(Plane p1, Plane p2, out XYZ p0, out XYZ dir)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(IntersectTwoPlanesToLineParams)}");
        p0 = null;
        dir = null;
        if (p1 == null || p2 == null) return false;

        // Solve for line:  N1 = p1.Normal, N2 = p2.Normal
        // direction = N1 x N2
        XYZ n1 = p1.Normal;
        XYZ n2 = p2.Normal;
        var n12 = n1.CrossProduct(n2);
        // A near-zero cross product means the normals are parallel, so the planes either coincide
        // or never meet.
        if (n12 == null || n12.GetLength() < 1e-12)
            return false; // they're parallel or nearly so

        // Solve for a point p0 that lies on both planes
        //  p0 = (d1 * (N2 x n12) + d2 * (n12 x N1)) / (N1·(N2 x n12))
        // where d1 = N1·p1.Origin, d2 = N2·p2.Origin
        double d1 = n1.DotProduct(p1.Origin);
        double d2 = n2.DotProduct(p2.Origin);
        var n2xn12 = n2.CrossProduct(n12);
        var n12n1 = n12.CrossProduct(n1);

        // This equals the squared length of n12, so it is only tiny when the check above would
        // already have failed; the guard keeps the division finite.
        double denom = n1.DotProduct(n2xn12);
        if (System.Math.Abs(denom) < 1e-12)
            return false; // no valid solution

        // p0 = [ d1*(n2 x n12) + d2*(n12 x n1) ] / denom
        p0 = (n2xn12.Multiply(d1) + n12n1.Multiply(d2)).Multiply(1.0 / denom);
        // The direction is normalized; its sign follows the order of the two planes and does not
        // affect the crossing tests.
        dir = n12.Normalize();
        return true;
    }
    
    /// <summary>
    /// Projects the scope box’s bounding corners into the view’s 2D coordinate system
    /// (X=view.RightDirection, Y=view.UpDirection) and returns (minX, maxX, minY, maxY).
    /// Z is dropped for the 2D check.
    /// </summary>
    private static (double minX, double maxX, double minY, double maxY) ScopeBoxRectInView(BoundingBoxXYZ bb, View view)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(ScopeBoxRectInView)}");
        // 1) Convert bb corners from model -> view coords
        // 2) Compute min/max of X,Y in view space.

        var T = bb.Transform; // local->world
        // Build a transform that maps from view local coords => world
        var Tview = Transform.Identity;
        Tview.BasisX = view.RightDirection;
        Tview.BasisY = view.UpDirection;
        Tview.BasisZ = view.ViewDirection;
        Tview.Origin = view.Origin;
        // We'll invert it so we can transform from world => view's coords
        var invV = Tview.Inverse;

        // Starting at the infinities lets the first corner set all four bounds.
        double minX = double.PositiveInfinity;
        double minY = double.PositiveInfinity;
        double maxX = double.NegativeInfinity;
        double maxY = double.NegativeInfinity;

        // For each corner in the bounding box (8 corners):
        ExtractX(bb, T, invV, ref minX, ref minY, ref maxX, ref maxY);

        return (minX, maxX, minY, maxY);
    }

    /// <summary>
    /// Walks the X side (min/max) of the bounding box corners.
    /// </summary>
    private static void ExtractX(BoundingBoxXYZ bb, Transform T, Transform invV, ref double minX, ref double minY, ref double maxX, ref double maxY)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(ExtractX)}");
        // The three nested helpers together visit the same 8 corners as BuildBoundingBoxCorners.
        for (int xi = 0; xi <= 1; xi++)
        {
            ExtractY(bb, T, invV, ref minX, ref minY, ref maxX, ref maxY, xi);
        }
    }

    /// <summary>
    /// Walks the Y side (min/max) of the bounding box corners for a given X side.
    /// </summary>
    private static void ExtractY(BoundingBoxXYZ bb, Transform T, Transform invV, ref double minX, ref double minY, ref double maxX, ref double maxY, int xi)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(ExtractY)}");
        for (int yi = 0; yi <= 1; yi++)
        {
            ExtractZ(bb, T, invV, ref minX, ref minY, ref maxX, ref maxY, xi, yi);
        }
    }

    /// <summary>
    /// Walks the Z side (min/max) of the bounding box corners and updates the view-space min/max.
    /// </summary>
    private static void ExtractZ(BoundingBoxXYZ bb, Transform T, Transform invV, ref double minX, ref double minY, ref double maxX, ref double maxY, int xi, int yi)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(ExtractZ)}");
        for (int zi = 0; zi <= 1; zi++)
        {
            // local corner in BB local
            var localPt = new XYZ(
                xi == 0 ? bb.Min.X : bb.Max.X,
                yi == 0 ? bb.Min.Y : bb.Max.Y,
                zi == 0 ? bb.Min.Z : bb.Max.Z
            );
            // world corner
            var worldPt = T.OfPoint(localPt);
            // now transform into view coords
            var viewPt = invV.OfPoint(worldPt);
            // update min/max
            if (viewPt.X < minX) minX = viewPt.X;
            if (viewPt.X > maxX) maxX = viewPt.X;
            if (viewPt.Y < minY) minY = viewPt.Y;
            if (viewPt.Y > maxY) maxY = viewPt.Y;
        }
    }
    
    /// <summary>
    /// Approximates the infinite param line P(t)= p0World + t*dirWorld by the segment t in [-1000..+1000],
    /// projects both ends into view 2D (world => view coords) and tests that segment against the box rect.
    ///
    /// Return true if crossing. Return false if the segment is fully outside.
    /// </summary>
    private static bool RefLineCrossesSB(XYZ p0World, XYZ dirWorld, View view, (double minX, double maxX, double minY, double maxY) rect)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(RefLineCrossesSB)}");
        if (p0World == null || dirWorld == null)
            return false;

        // Revit's internal length unit is the foot, so the test segment is 2000 feet long. A box
        // lying farther than 1000 feet along the line from p0World is treated as not crossed.
        const double halfLength = 1000;

        // Build the transform from world => view coords
        var Tview = Transform.Identity;
        Tview.BasisX = view.RightDirection;
        Tview.BasisY = view.UpDirection;
        Tview.BasisZ = view.ViewDirection;
        Tview.Origin = view.Origin;
        var invV = Tview.Inverse;

        // The direction is normalized again so halfLength is a true distance even if the caller
        // passed an unnormalized vector.
        var end3D = p0World.Add(dirWorld.Normalize().Multiply(halfLength));
        var start3D = p0World.Subtract(dirWorld.Normalize().Multiply(halfLength));
        var end2D = invV.OfPoint(end3D);
        var start2D = invV.OfPoint(start3D);

        // Trivial rejection: both endpoints on the same outer side of the rect
        if (end2D.X < rect.minX && start2D.X < rect.minX)
            return false; // entire segment is left of the rect
        if (end2D.X > rect.maxX && start2D.X > rect.maxX)
            return false; // entire segment is right of the rect
        if (end2D.Y < rect.minY && start2D.Y < rect.minY)
            return false; // entire segment is below the rect
        if (end2D.Y > rect.maxY && start2D.Y > rect.maxY)
            return false; // entire segment is above the rect

        // Point tests are inclusive, so an endpoint lying exactly on the rectangle's border counts
        // as inside.
        if (PointInSB(end2D.X, end2D.Y, rect) || PointInSB(start2D.X, start2D.Y, rect))
            return true; // endpoints inside

        // Does the segment cross the box's left/right lines or top/bottom lines?
        if (SegmentIntersectsVertical(end2D, start2D, rect.minX, rect.minY, rect.maxY))
            return true;
        if (SegmentIntersectsVertical(end2D, start2D, rect.maxX, rect.minY, rect.maxY))
            return true;
        if (SegmentIntersectsHorizontal(end2D, start2D, rect.minY, rect.minX, rect.maxX))
            return true;
        if (SegmentIntersectsHorizontal(end2D, start2D, rect.maxY, rect.minX, rect.maxX))
            return true;

        return false;
    }
    
    /// <summary>
    /// minimal point-in-rect
    /// </summary>
    private static bool PointInSB(double x, double y, (double minX, double maxX, double minY, double maxY) rect)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(PointInSB)}");
        return (x >= rect.minX && x <= rect.maxX && y >= rect.minY && y <= rect.maxY);
    }
    
    /// <summary>
    /// segment vs vertical line x=xEdge, test if there's intersection in y range [yMin..yMax]
    /// </summary>
    private static bool SegmentIntersectsVertical(XYZ a, XYZ b, double xEdge, double yMin, double yMax)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(SegmentIntersectsVertical)}");
        // If the segment is exactly vertical, we skip
        double dx = b.X - a.X;
        // A segment parallel to this edge is skipped here; the horizontal-edge tests still catch
        // it.
        if (System.Math.Abs(dx) < 1e-12) return false;
        // param t for the intersection
        double t = (xEdge - a.X) / dx;
        // t outside [0,1] means the edge line is met beyond the segment's ends.
        if (t < 0 || t > 1) return false;
        // compute intersection y
        double yInt = a.Y + t * (b.Y - a.Y);
        return (yInt >= yMin && yInt <= yMax);
    }

    /// <summary>
    /// segment vs horizontal line y=yEdge, test if there's intersection in x range [xMin..xMax]
    /// </summary>
    private static bool SegmentIntersectsHorizontal(XYZ a, XYZ b, double yEdge, double xMin, double xMax)
    {
        Logger.LogDebug($"{nameof(LocationService)}.{nameof(SegmentIntersectsHorizontal)}");
        double dy = b.Y - a.Y;
        // A horizontal segment is left to the vertical-edge tests, just as vertical ones are left
        // to these.
        if (System.Math.Abs(dy) < 1e-12) return false;
        double t = (yEdge - a.Y) / dy;
        if (t < 0 || t > 1) return false;
        double xInt = a.X + t * (b.X - a.X);
        return (xInt >= xMin && xInt <= xMax);
    }
}
