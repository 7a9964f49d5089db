/*
 * Produces candidate dimension points for a plan view from exterior wall segments, using three
 * independent passes whose result lists the caller combines. The corner pass first clusters
 * perimeter walls with union-find over shared centerline endpoints. For each perpendicular pair
 * meeting at an endpoint, it emits up to two points at the crossing of their core lines, one per
 * wall side, unless another wall of the same cluster sits outside on that side. The T pass matches
 * the endpoints of non-perimeter segments against perimeter walls and emits a point on the
 * perimeter wall's core line. The opening pass emits one point per door or window hosted in a
 * perimeter wall whose insertion height falls inside the view's bottom-to-cut range.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;

/// <summary>
///     Orchestrates collection of all dimension-placement points for the perimeter-dims view.
///     Aggregates three heuristic collectors: (1) corner points shared by perpendicular walls,
///     (2) T-intersection points where one wall butts into another, (3) opening (door/window) centers.
/// </summary>
public class DimPointCollector
{
    // ── CORNER POINTS ──────────────────────────────────────────────────────

    /// <summary>
    ///     Finds perpendicular perimeter wall pairs that share an endpoint, groups them into buildings
    ///     via union-find, then places up to 2 corner dim points per corner (one per exterior side),
    ///     skipping any side that is blocked by another wall of the same building.
    /// </summary>
    public static List<DimPoint> CollectCornerPoints(List<ExtWallSeg> perimeterWalls)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(CollectCornerPoints)}");
        var dimPoints = new List<DimPoint>();
        var processedCorners = new HashSet<string>();
        // Clustering limits both the partner search and the blocking test to walls of the same
        // cluster, so a wall of a separate building never suppresses a corner here.
        Dictionary<ExtWallSeg, List<ExtWallSeg>> buildingMap = GroupIntoBuildings(perimeterWalls);

        foreach (ExtWallSeg ws in perimeterWalls)
        {
            List<ExtWallSeg> buildingWalls = buildingMap[ws];
            // Centerline endpoints, not core endpoints, are matched; both ends of every wall are
            // tried.
            for (var endpointIndex = 0; endpointIndex <= 1; endpointIndex++)
            {
                XYZ centerPt = endpointIndex == 0 ? ws.CenterP1 : ws.CenterP2;
                foreach (ExtWallSeg other in buildingWalls)
                {
                    // Every pairing, including the wall with itself, goes through the filters
                    // below, so the loop is quadratic in the cluster size.
                    AddCornerIfShared(ws, other, centerPt, endpointIndex, buildingWalls, processedCorners, dimPoints);
                }
            }
        }

        return dimPoints;
    }

    private static void AddCornerIfShared(ExtWallSeg ws, ExtWallSeg other, XYZ centerPt, int endpointIndex, List<ExtWallSeg> buildingWalls, HashSet<string> processedCorners, List<DimPoint> dimPoints)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(AddCornerIfShared)}");
        // The cheap rejections run before the set insert, so a key is only recorded for a
        // perpendicular pair that really meets at this endpoint.
        if (ReferenceEquals(other, ws)) { return; }
        if (other.IsHorz == ws.IsHorz) { return; }
        if (!SharesCornerEndpoint(centerPt, other)) { return; }
        if (!processedCorners.Add(CornerKey(ws, other, endpointIndex))) { return; }
        ExtWallSeg horzWall = ws.IsHorz ? ws : other;
        ExtWallSeg vertWall = ws.IsVert ? ws : other;
        // The X comes from the vertical wall's core and the Y from the horizontal wall's core; for
        // example, a vertical core at X=10 and a horizontal core at Y=4 give (10, 4).
        var cornerPt = new XYZ(vertWall.CoreP1.X, horzWall.CoreP1.Y, ws.CoreP1.Z);
        // Each wall's side is tested on its own, so one corner yields zero, one or two points.
        AddDimPointIfClear(cornerPt, horzWall.Side, buildingWalls, horzWall, vertWall, dimPoints);
        AddDimPointIfClear(cornerPt, vertWall.Side, buildingWalls, horzWall, vertWall, dimPoints);
    }

    private static string CornerKey(ExtWallSeg a, ExtWallSeg b, int endpointIndex)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(CornerKey)}");
        long idA = a.Wall.Id.Value;
        long idB = b.Wall.Id.Value;
        // Ordering the ids makes the key the same whichever wall is ws; ids 42 and 17 at endpoint
        // 1 both give "17-42-1".
        return Math.Min(idA, idB) + "-" + Math.Max(idA, idB) + "-" + endpointIndex;
    }

    private static void AddDimPointIfClear(XYZ cornerPt, string side, List<ExtWallSeg> perimeterWalls, ExtWallSeg horzWall, ExtWallSeg vertWall, List<DimPoint> dimPoints)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(AddDimPointIfClear)}");
        // The wall list passed in is the cluster, not all perimeter walls.
        if (!DimPointHelpers.IsOrientationBlocked(cornerPt, side, perimeterWalls, horzWall, vertWall))
        {
            dimPoints.Add(new DimPoint(cornerPt, side, true));
        }
    }

    private static bool SharesCornerEndpoint(XYZ centerPt, ExtWallSeg other)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(SharesCornerEndpoint)}");
        // The match is a 0.5-by-0.5 square test on X and Y separately, not a radius, and Z is
        // ignored.
        if (Math.Abs(other.CenterP1.X - centerPt.X) < 0.5 && Math.Abs(other.CenterP1.Y - centerPt.Y) < 0.5) { return true; }
        return Math.Abs(other.CenterP2.X - centerPt.X) < 0.5 && Math.Abs(other.CenterP2.Y - centerPt.Y) < 0.5;
    }

    // ── T-INTERSECTION POINTS ─────────────────────────────────────────────

    /// <summary>
    ///     Scans all non-perimeter (interior) wall segments to find those that butt into perimeter walls.
    ///     Places one dim point at the extended face of the perpendicular (perimeter) wall,
    ///     oriented to point outward from its exterior.
    /// </summary>
    public static List<DimPoint> CollectTConnectionPoints(List<ExtWallSeg> wallSegs, List<ExtWallSeg> perimeterWalls)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(CollectTConnectionPoints)}");
        var dimPoints = new List<DimPoint>();
        foreach (ExtWallSeg perpWall in wallSegs)
        {
            // Perimeter segments are skipped, so only the remaining segments are tried as the
            // butting wall.
            if (perimeterWalls.Contains(perpWall)) { continue; }
            foreach (XYZ centerEndPt in new[] { perpWall.CenterP1, perpWall.CenterP2 })
            {
                foreach (ExtWallSeg mainWall in perimeterWalls)
                {
                    // The 1.0 tolerance here is wider than the 0.5 used for corner matching.
                    AddTConnectionIfConnected(perpWall, mainWall, centerEndPt, 1.0, dimPoints);
                }
            }
        }

        return dimPoints;
    }

    private static void AddTConnectionIfConnected(ExtWallSeg perpWall, ExtWallSeg mainWall, XYZ centerEndPt, double tolerance, List<DimPoint> dimPoints)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(AddTConnectionIfConnected)}");
        if (ReferenceEquals(mainWall, perpWall)) { return; }
        // IsPointNearSegment only accepts axis-aligned segments, so this perpendicular check pairs
        // a horizontal wall with a vertical one.
        if (mainWall.IsHorz == perpWall.IsHorz) { return; }
        if (!DimPointHelpers.IsPointNearSegment(centerEndPt, mainWall.CenterP1, mainWall.CenterP2, tolerance)) { return; }
        // The endpoint is moved to a face of the butting wall, then projected onto the perimeter
        // wall's core line, which fixes the other coordinate.
        XYZ extPt = ExteriorFacePoint(perpWall, mainWall, centerEndPt);
        XYZ cornerPt = DimPointMerger.ProjectPointToCoreFace(extPt, mainWall);
        // The point takes the perimeter wall's side and is flagged like a corner point.
        dimPoints.Add(new DimPoint(cornerPt, mainWall.Side, true));
    }

    private static XYZ ExteriorFacePoint(ExtWallSeg perpWall, ExtWallSeg mainWall, XYZ centerEndPt)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(ExteriorFacePoint)}");
        // This uses the butting wall's core half width, not its full width.
        double halfWidth = CoreHalfWidth(perpWall.Wall);
        if (perpWall.IsHorz)
        {
            // The sign follows the perimeter wall's Y exterior component: negative shifts down,
            // zero or positive shifts up. For example, endpoint Y=20, half width 0.25 and ExtDirY
            // 0 give 20.25.
            double extFaceY = mainWall.ExtDirY < 0 ? centerEndPt.Y - halfWidth : centerEndPt.Y + halfWidth;
            return new XYZ(centerEndPt.X, extFaceY, centerEndPt.Z);
        }

        double extFaceX = mainWall.ExtDirX < 0 ? centerEndPt.X - halfWidth : centerEndPt.X + halfWidth;
        return new XYZ(extFaceX, centerEndPt.Y, centerEndPt.Z);
    }

    // ── OPENING POINTS (DOORS & WINDOWS) ───────────────────────────────────

    /// <summary>
    ///     Finds all door/window openings on perimeter walls within the current view's range.
    ///     Places one dim point per opening, oriented to the wall's exterior side.
    /// </summary>
    public static List<DimPoint> CollectOpeningPoints(Document doc, View view, List<ExtWallSeg> perimeterWalls)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(CollectOpeningPoints)}");
        var dimPoints = new List<DimPoint>();
        // With these unbounded defaults every opening passes the height filter when the range
        // cannot be read.
        double zMin = double.MinValue;
        double zMax = double.MaxValue;
        GetOpeningZRange(doc, view, ref zMin, ref zMax);
        foreach (ExtWallSeg ws in perimeterWalls)
        {
            // The arguments request rectangular openings, embedded walls and shared embedded
            // inserts, but not shadows; non-door, non-window results are dropped later.
            IList<ElementId> insertIds = ws.Wall.FindInserts(true, false, true, true);
            if (insertIds == null) { continue; }
            foreach (ElementId insertId in insertIds)
            {
                DimPoint? dp = TryGetOpeningPoint(doc, insertId, ws, zMin, zMax);
                if (dp != null) { dimPoints.Add(dp); }
            }
        }

        return dimPoints;
    }

    private static DimPoint? TryGetOpeningPoint(Document doc, ElementId insertId, ExtWallSeg ws, double zMin, double zMax)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(TryGetOpeningPoint)}");
        var insertElem = doc.GetElement(insertId) as FamilyInstance;
        if (insertElem == null) { return null; }
        if (!IsDoorOrWindow(insertElem)) { return null; }
        // Inserts placed by a curve rather than a point are skipped.
        if (!(insertElem.Location is LocationPoint insertPoint)) { return null; }
        // Each bound is widened by 0.1; zMin 0 and zMax 4 accept heights from -0.1 to 4.1.
        if (insertPoint.Point.Z < zMin - 0.1 || insertPoint.Point.Z > zMax + 0.1) { return null; }
        // The position along the wall is kept, and only the cross coordinate snaps to the host's
        // core line.
        XYZ cornerPt = DimPointMerger.ProjectPointToCoreFace(insertPoint.Point, ws);
        // The false flag marks this as an opening point, unlike the wall-derived corner and T
        // points.
        return new DimPoint(cornerPt, ws.Side, false);
    }

    private static bool IsDoorOrWindow(FamilyInstance insertElem)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(IsDoorOrWindow)}");
        Category cat = insertElem.Category;
        if (cat == null) { return false; }
        return (BuiltInCategory)cat.BuiltInCategory == BuiltInCategory.OST_Doors || (BuiltInCategory)cat.BuiltInCategory == BuiltInCategory.OST_Windows;
    }

    private static void GetOpeningZRange(Document doc, View view, ref double zMin, ref double zMax)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(GetOpeningZRange)}");
        var vp = view as ViewPlan;
        // Non-plan views, or plans without a level, leave the unbounded defaults in place.
        if (vp == null || vp.GenLevel == null) { return; }
        try
        {
            PlanViewRange vr = vp.GetViewRange();
            var botLvl = doc.GetElement(vr.GetLevelId(PlanViewPlane.BottomClipPlane)) as Level;
            var cutLvl = doc.GetElement(vr.GetLevelId(PlanViewPlane.CutPlane)) as Level;
            // If a plane's level is missing, the plane's offset is measured from the view's own
            // level.
            botLvl ??= vp.GenLevel;
            cutLvl ??= vp.GenLevel;
            // Absolute height is the level elevation plus the plane offset; a level at 10 with a
            // bottom offset of -1 gives zMin 9.
            zMin = botLvl.Elevation + vr.GetOffset(PlanViewPlane.BottomClipPlane);
            zMax = cutLvl.Elevation + vr.GetOffset(PlanViewPlane.CutPlane);
        }
        catch
        {
            Logger.LogWarning($"{nameof(DimPointCollector)}.{nameof(GetOpeningZRange)}: Failed to read view range for view {view.Id}. Using default min/max Z.");
        }
    }

    // ── BUILDING GROUPING ──────────────────────────────────────────────────

    /// <summary>
    ///     Groups perimeter walls into buildings using union-find. Two walls are unioned if they share
    ///     an endpoint. Isolated walls get singleton buildings.
    ///     Returns a map of each wall to its building walls list.
    /// </summary>
    private static Dictionary<ExtWallSeg, List<ExtWallSeg>> GroupIntoBuildings(List<ExtWallSeg> walls)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(GroupIntoBuildings)}");
        int n = walls.Count;
        var parent = new int[n];
        // Each wall starts as its own root.
        for (var i = 0; i <= n - 1; i++)
        {
            parent[i] = i;
        }

        // Any shared endpoint unions the two walls, perpendicular or not, so chains of walls merge
        // transitively into one cluster.
        for (var ai = 0; ai <= n - 1; ai++)
        {
            for (int bi = ai + 1; bi <= n - 1; bi++)
            {
                if (!WallsShareEndpoint(walls[ai], walls[bi])) { continue; }
                int rootA = FindRoot(parent, ai);
                int rootB = FindRoot(parent, bi);
                // The second root is attached under the first; no rank is kept, and FindRoot's
                // path compression keeps the chains short.
                if (rootA != rootB) { parent[rootB] = rootA; }
            }
        }

        // All walls of one cluster receive the same list instance, keyed by their root index.
        var buildingsById = new Dictionary<int, List<ExtWallSeg>>();
        var result = new Dictionary<ExtWallSeg, List<ExtWallSeg>>();
        for (var i = 0; i <= n - 1; i++)
        {
            int root = FindRoot(parent, i);
            if (!buildingsById.ContainsKey(root)) { buildingsById[root] = new List<ExtWallSeg>(); }
            buildingsById[root].Add(walls[i]);
        }

        for (var i = 0; i <= n - 1; i++)
        {
            // Roots are final after the pass above, so each wall maps to its cluster's shared
            // list.
            result[walls[i]] = buildingsById[FindRoot(parent, i)];
        }

        return result;
    }

    private static int FindRoot(int[] parent, int i)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(FindRoot)}");
        int root = i;
        // The first loop walks up to the root; the second repoints every node on that path
        // directly to it.
        while (parent[root] != root) { root = parent[root]; }

        int current = i;
        while (parent[current] != root)
        {
            int next = parent[current];
            parent[current] = root;
            current = next;
        }

        return root;
    }

    // ── SHARED FILTERING & GEOMETRIC HELPERS ───────────────────────────────

    private static double CoreHalfWidth(Wall w)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(CoreHalfWidth)}");
        // The half width is half the summed core layer widths. Layers of 0.5 and 0.3 give 0.4, and
        // the fallback is half the total width when there is no structure or the core sum is not
        // positive.
        CompoundStructure cs = w.WallType.GetCompoundStructure();
        if (cs == null) { return w.Width / 2.0; }
        double coreDist = 0;
        int i0 = cs.GetFirstCoreLayerIndex();
        int i1 = cs.GetLastCoreLayerIndex();
        for (int i = i0; i <= i1; i++) { coreDist += cs.GetLayerWidth(i); }
        if (coreDist <= 0) { return w.Width / 2.0; }
        return coreDist / 2.0;
    }

    /// <summary>Checks if two wall segments share an endpoint within 0.5 ft tolerance.</summary>
    private static bool WallsShareEndpoint(ExtWallSeg a, ExtWallSeg b)
    {
        Logger.LogDebug($"{nameof(DimPointCollector)}.{nameof(WallsShareEndpoint)}");
        foreach (XYZ ptA in new[] { a.CenterP1, a.CenterP2 })
        {
            foreach (XYZ ptB in new[] { b.CenterP1, b.CenterP2 })
            {
                // All four endpoint pairings are tried, using the same 0.5 per-axis square as
                // SharesCornerEndpoint.
                if (Math.Abs(ptA.X - ptB.X) < 0.5 && Math.Abs(ptA.Y - ptB.Y) < 0.5) { return true; }
            }
        }

        return false;
    }
}
