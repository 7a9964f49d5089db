/*
 * Provides the two geometric tests the collectors rely on, both in plan XY using centerline
 * endpoints. One decides whether a corner side is obstructed by another same-side wall lying
 * further out and spanning the corner. The other decides whether a point lies on or near an
 * axis-aligned segment within a tolerance.
 */
using Autodesk.Revit.DB;
using GarbeRen.Revit.Models;

namespace GarbeRen.Revit;

public class DimPointHelpers
{
    /// <summary>
    ///     Checks whether any wall other than horzWall and vertWall cuts into the corner pocket
    ///     for the given orientation ("Front", "Back", "Left", or "Right").
    /// </summary>
    public static bool IsOrientationBlocked(
        XYZ cornerPt,
        string orientation,
        List<ExtWallSeg> walls,
        ExtWallSeg horzWall,
        ExtWallSeg vertWall)
    {
        Logger.LogDebug($"{nameof(DimPointHelpers)}.{nameof(IsOrientationBlocked)}");
        foreach (ExtWallSeg w in walls)
        {
            if (ReferenceEquals(w, horzWall) || ReferenceEquals(w, vertWall)) { continue; }

            // Only walls facing the same side as the tested orientation can block it.
            if (w.Side != orientation) { continue; }

            // The first blocking wall ends the scan.
            if (BlocksCorner(w, orientation, cornerPt)) { return true; }
        }

        return false;
    }

    private static bool BlocksCorner(ExtWallSeg w, string orientation, XYZ cornerPt)
    {
        Logger.LogDebug($"{nameof(DimPointHelpers)}.{nameof(BlocksCorner)}");
        switch (orientation)
        {
            case "Front":
            case "Back":
                {
                    double centerY = (w.CenterP1.Y + w.CenterP2.Y) / 2.0;
                    // "Front" counts walls whose midpoint Y is more than 0.5 below the corner, and
                    // "Back" those more than 0.5 above; a corner at Y=10 with a Front wall
                    // midpoint at 9.4 is outside.
                    bool isOutside = orientation == "Front" ? centerY < cornerPt.Y - 0.5 : centerY > cornerPt.Y + 0.5;
                    if (!isOutside) { return false; }

                    double minX = Math.Min(w.CenterP1.X, w.CenterP2.X);
                    double maxX = Math.Max(w.CenterP1.X, w.CenterP2.X);
                    // Such a wall blocks only if the corner's X lies within its X span widened by
                    // 0.5 at each end.
                    return cornerPt.X >= minX - 0.5 && cornerPt.X <= maxX + 0.5;
                }
            case "Left":
            case "Right":
                {
                    double centerX = (w.CenterP1.X + w.CenterP2.X) / 2.0;
                    // This mirrors the Front/Back case on the X axis: "Left" means further toward
                    // negative X and "Right" toward positive X.
                    bool isOutside = orientation == "Left" ? centerX < cornerPt.X - 0.5 : centerX > cornerPt.X + 0.5;
                    if (!isOutside) { return false; }

                    double minY = Math.Min(w.CenterP1.Y, w.CenterP2.Y);
                    double maxY = Math.Max(w.CenterP1.Y, w.CenterP2.Y);
                    return cornerPt.Y >= minY - 0.5 && cornerPt.Y <= maxY + 0.5;
                }

            default:
                {
                    // Any other orientation string never blocks.
                    return false;
                }
        }
    }

    /// <summary>
    ///     Checks whether a point lies within the geometric range of a segment and is
    ///     close to it on the perpendicular axis.
    /// </summary>
    public static bool IsPointNearSegment(XYZ pt, XYZ segP1, XYZ segP2, double tolerance)
    {
        Logger.LogDebug($"{nameof(DimPointHelpers)}.{nameof(IsPointNearSegment)}");
        double minX = Math.Min(segP1.X, segP2.X) - tolerance;
        double maxX = Math.Max(segP1.X, segP2.X) + tolerance;
        double minY = Math.Min(segP1.Y, segP2.Y) - tolerance;
        double maxY = Math.Max(segP1.Y, segP2.Y) + tolerance;
        // A cheap rejection against the segment's bounding box, widened by the tolerance on all
        // sides.
        if (pt.X < minX || pt.X > maxX || pt.Y < minY || pt.Y > maxY) { return false; }

        // Near-horizontal segments (Y difference under 0.01) compare the Y distance. For segment
        // (0,5)-(10,5) with tolerance 1, point (10.5,5.8) passes the box and |0.8| < 1, so it
        // counts as near.
        if (Math.Abs(segP1.Y - segP2.Y) < 0.01) { return Math.Abs(pt.Y - segP1.Y) < tolerance; }

        if (Math.Abs(segP1.X - segP2.X) < 0.01) { return Math.Abs(pt.X - segP1.X) < tolerance; }

        // Diagonal segments never count as near.
        return false;
    }
}
