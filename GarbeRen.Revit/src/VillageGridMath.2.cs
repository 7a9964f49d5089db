/*
 * Places quadrant centres around an origin and completes a partial quadrant set.
 * ComputeQuadrantCentre maps a position to a sign on each axis and offsets the origin by the
 * signed offsets. BuildAllQuadrants keeps each supplied quadrant for its position and creates the
 * others from ComputeQuadrantCentre, in the order Enum.GetValues returns the positions.
 */
using System;
using System.Collections.Generic;

namespace GarbeRen.Revit
{
    public sealed class VillageGridMath
    {
        /// <summary>
        /// The offsets are applied as signed distances from the origin. For example, offsets (10,
        /// 5) with origin (100, 200) put LowerLeft at (90, 195).
        /// </summary>
        public static Point2D ComputeQuadrantCentre(
            double xOffset,
            double yOffset,
            double xOrigin,
            double yOrigin,
            QuadrantPosition position)
        {
            Logger.LogDebug($"{nameof(VillageGridMath)}.{nameof(ComputeQuadrantCentre)}");
            double signX;
            double signY;
            switch (position)
            {
                case QuadrantPosition.UpperRight: signX = +1; signY = +1; break;
                case QuadrantPosition.UpperLeft: signX = -1; signY = +1; break;
                case QuadrantPosition.LowerLeft: signX = -1; signY = -1; break;
                case QuadrantPosition.LowerRight: signX = +1; signY = -1; break;
                // Any position value outside the four handled cases, such as an int cast to the
                // enum, throws instead of producing a point.
                default: throw new ArgumentOutOfRangeException(nameof(position), position, $"Unrecognized {nameof(QuadrantPosition)} (raw value {(int)position}); refusing to compute a quadrant centre.");
            }
            Point2D pt;
            pt = new Point2D(xOrigin + (signX * xOffset), yOrigin + (signY * yOffset));
            return pt;
        }

        /// <summary>
        /// Supplied quadrants are returned unchanged and are not recomputed from the offsets. If
        /// two share a position, the later one wins.
        /// </summary>
        public static List<VillageQuadrant> BuildAllQuadrants(
                double xOffset,
                double yOffset,
                double xOrigin,
                double yOrigin,
                IReadOnlyList<VillageQuadrant> existingQuadrants)
        {
            Logger.LogDebug($"{nameof(VillageGridMath)}.{nameof(BuildAllQuadrants)}");
            var byPosition = new Dictionary<QuadrantPosition, VillageQuadrant>();
            if (existingQuadrants != null)
            {
                foreach (var q in existingQuadrants)
                    byPosition[q.Position] = q;
            }
            var result = new List<VillageQuadrant>();
            foreach (QuadrantPosition pos in Enum.GetValues(typeof(QuadrantPosition)))
            {
                if (byPosition.ContainsKey(pos))
                {
                    result.Add(byPosition[pos]);
                    continue;
                }
                var centre = ComputeQuadrantCentre(xOffset, yOffset, xOrigin, yOrigin, pos);
                // A generated quadrant only gets its position and centre; its other members keep
                // their defaults.
                var quad = new VillageQuadrant
                {
                    Position = pos,
                    CenterX = centre.X,
                    CenterY = centre.Y
                };
                result.Add(quad);
            }
            return result;
        }

    }
}
