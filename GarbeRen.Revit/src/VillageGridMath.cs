/*
 * Places the four quadrant centres of a village grid around an origin. ComputeQuadrantCentre maps
 * a position to a sign pair and moves the origin by the signed offsets. BuildAllQuadrants returns
 * one quadrant per position, reusing any supplied quadrant and computing a fresh centre only for
 * the missing ones.
 */
using System;
using System.Collections.Generic;
using GarbeRen.Common;
using GarbeRen.Logging;

namespace GarbeRen.Revit;
public sealed class VillageGridMath
{
    /// <summary>
    /// Example: offsets 10 and 5 from origin (0,0) give (10,5) for UpperRight and (-10,-5) for
    /// LowerLeft; a negative offset mirrors the point into the opposite quadrant.
    /// </summary>
    public static Point2D ComputeQuadrantCentre(double xOffset, double yOffset, double xOrigin, double yOrigin, QuadrantPosition position)
    {
        Logger.LogDebug($"{nameof(VillageGridMath)}.{nameof(ComputeQuadrantCentre)}");

        double xSign;
        double ySign;
        switch (position)
        {
            case QuadrantPosition.UpperRight:
                {
                    xSign = 1d;
                    ySign = 1d;
                    break;
                }

            case QuadrantPosition.UpperLeft:
                {
                    xSign = -1d;
                    ySign = 1d;
                    break;
                }

            case QuadrantPosition.LowerLeft:
                {
                    xSign = -1d;
                    ySign = -1d;
                    break;
                }

            case QuadrantPosition.LowerRight:
                {
                    xSign = 1d;
                    ySign = -1d;
                    break;
                }

            // Any enum value without a case, including a cast integer, throws instead of returning
            // a point.
            default:
                {
                    throw new ArgumentOutOfRangeException(nameof(position), position, $"Unrecognized {nameof(QuadrantPosition)} (raw value {(int)position}); refusing to compute a quadrant centre.");
                }
        }

        var point = new Point2D(xOrigin + xSign * xOffset, yOrigin + ySign * yOffset);

        return point;
    }

    public static List<VillageQuadrant> BuildAllQuadrants(double xOffset, double yOffset, double xOrigin, double yOrigin, IReadOnlyList<VillageQuadrant> existingQuadrants)
    {
        Logger.LogDebug($"{nameof(VillageGridMath)}.{nameof(BuildAllQuadrants)}");

        // If two supplied quadrants share a position, the later one wins.
        var existing = new Dictionary<QuadrantPosition, VillageQuadrant>();
        if (existingQuadrants != null)
            foreach (var q in existingQuadrants)
                existing[q.Position] = q;

        var result = new List<VillageQuadrant>();
        // The output follows Enum.GetValues order with one entry per enum value. A reused quadrant
        // keeps its stored centre even when the offsets or origin have changed.
        foreach (QuadrantPosition position in System.Enum.GetValues(typeof(QuadrantPosition)))
        {
            if (existing.ContainsKey(position))
            {
                result.Add(existing[position]);
            }
            else
            {
                var centre = ComputeQuadrantCentre(xOffset, yOffset, xOrigin, yOrigin, position);
                var q = new VillageQuadrant() { Position = position, CenterX = centre.X, CenterY = centre.Y };
                result.Add(q);
            }
        }

        return result;
    }
}
