using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;

/// <summary>
///     Merges and deduplicates DimPoints into MergedDimPoints.
///     Multiple sources (corners, opening centers, T-intersections) often produce the same point.
///     This class consolidates them: points within 0.5 ft are merged; orientation lists are union'd;
///     wall flags are OR'd. Points where perpendicular orientations meet are repositioned
///     via TrueCornerPoint.
/// </summary>
public class DimPointMerger
{
// ── COORDINATE PROJECTION ──────────────────────────────────────────────────

    /// <summary>
    ///     Projects a point to lie exactly on the core line of the specified segment.
    ///     For horizontal walls, snaps Y to the core line; for vertical walls, snaps X to the core line.
    ///     Other walls leave the point unchanged.
    /// </summary>
    public static XYZ ProjectPointToCoreFace(XYZ pt, ExtWallSeg ws)
    {
        Logger.LogDebug($"{nameof(DimPointMerger)}.{nameof(ProjectPointToCoreFace)}");
        // Uses CoreP1 only, so this assumes CoreP1 lies on the core line at the same Y or X as the
        // rest of the wall.
        if (ws.IsHorz) { return new XYZ(pt.X, ws.CoreP1.Y, pt.Z); }
        if (ws.IsVert) { return new XYZ(ws.CoreP1.X, pt.Y, pt.Z); }
        // Walls that are neither horizontal nor vertical pass the point through unchanged.
        return pt;
    }

    // ── DEDUPE & AGGREGATION ───────────────────────────────────────────────

    /// <summary>
    ///     Merges close DimPoints into a deduplicated list of MergedDimPoints.
    ///     Aggregates orientations and wall flag for each spatial location.
    /// </summary>
    public static List<MergedDimPoint> MergeDimPoints(List<DimPoint> points)
    {
        Logger.LogDebug($"{nameof(DimPointMerger)}.{nameof(MergeDimPoints)}");
        var result = new List<MergedDimPoint>();
        foreach (DimPoint dp in points)
        {
            // The first merged point within range takes the new point, so the result depends on
            // input order. Merged points can also drift as they absorb others.
            if (!TryMergeIntoExisting(dp, result))
            {
                result.Add(new MergedDimPoint(dp.Point, new List<string> { dp.Orientation }, dp.IsWall));
            }
        }

        return result;
    }

    /// <summary>
    ///     Tries to merge a DimPoint into an existing MergedDimPoint if close enough (within 0.5 ft).
    ///     Returns true if merged; false if it should be added as a new merged point.
    /// </summary>
    private static bool TryMergeIntoExisting(DimPoint dp, List<MergedDimPoint> existing)
    {
        Logger.LogDebug($"{nameof(DimPointMerger)}.{nameof(TryMergeIntoExisting)}");
        foreach (MergedDimPoint mp in existing)
        {
            // Same 0.5 ft box test as the endpoint match; Z is ignored.
            if (Math.Abs(mp.Point.X - dp.Point.X) < 0.5 && Math.Abs(mp.Point.Y - dp.Point.Y) < 0.5)
            {
                MergeInto(mp, dp);
                return true;
            }
        }

        return false;
    }

    /// <summary>
    ///     Combines a single DimPoint into an existing MergedDimPoint.
    ///     Adds orientation if not already present, OR's the wall flag,
    ///     and repositions point to the true corner if orientations are perpendicular.
    /// </summary>
    private static void MergeInto(MergedDimPoint mp, DimPoint dp)
    {
        Logger.LogDebug($"{nameof(DimPointMerger)}.{nameof(MergeInto)}");
        // Side names are kept unique; a repeated side only merges position and flag.
        if (!mp.Orientations.Contains(dp.Orientation)) { mp.Orientations.Add(dp.Orientation); }

        if (dp.IsWall) { mp.IsWall = true; }

        // Orientations are added first, so the check below sees the newcomer's side on the merged
        // point too. A Left point joining a Front point keeps X from the Left point and Y from the
        // Front point.
        mp.Point = TrueCornerPoint(mp, dp);
    }

    /// <summary>
    ///     Determines the true corner position for a merged point.
    ///     If the merged point already has a Front/Back orientation and the incoming point is Left/Right
    ///     (or the reverse), the X comes from the Left/Right point and the Y from the Front/Back point.
    ///     Otherwise the merged point is left where it is.
    /// </summary>
    private static XYZ TrueCornerPoint(MergedDimPoint mp, DimPoint dp)
    {
        Logger.LogDebug($"{nameof(DimPointMerger)}.{nameof(TrueCornerPoint)}");
        bool hasHorz = mp.Orientations.Any(IsHorzOrientation);
        bool hasVert = mp.Orientations.Any(IsVertOrientation);
        // Front/Back points sit on a horizontal core line, so their Y is exact; Left/Right points
        // sit on a vertical core line, so their X is exact.
        if (hasHorz && IsVertOrientation(dp.Orientation)) { return new XYZ(dp.Point.X, mp.Point.Y, mp.Point.Z); }

        if (hasVert && IsHorzOrientation(dp.Orientation)) { return new XYZ(mp.Point.X, dp.Point.Y, mp.Point.Z); }

        return mp.Point;
    }

    private static bool IsHorzOrientation(string o)
    {
        Logger.LogDebug($"{nameof(DimPointMerger)}.{nameof(IsHorzOrientation)}");
        return o == "Front" || o == "Back";
    }

    private static bool IsVertOrientation(string o)
    {
        Logger.LogDebug($"{nameof(DimPointMerger)}.{nameof(IsVertOrientation)}");
        return o == "Left" || o == "Right";
    }
}
