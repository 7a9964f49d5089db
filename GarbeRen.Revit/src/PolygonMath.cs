using System;
using System.Collections.Generic;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Pure, Revit-free geometry helpers for the polygon boundary
    /// selection dialog. All inputs/outputs use plain doubles — no
    /// <c>Autodesk.Revit.DB.XYZ</c> dependency, so these methods are
    /// unit-testable without the Revit host.
    /// </summary>
    public struct Point2D
    {
        public double X { get; }
        public double Y { get; }

        public Point2D(double x, double y)
        {
            X = x;
            Y = y;
        }

        public double DistanceTo(Point2D other)
        {
            var dx = X - other.X;
            var dy = Y - other.Y;
            return Math.Sqrt(dx * dx + dy * dy);
        }

        public override string ToString()
        {
            return $"({X:R}, {Y:R})";
        }
    }

    /// <summary>
    /// A 2D line segment used as input to <see cref="PolygonMath.TryChainClosedLoop"/>.
    /// </summary>
    public struct Segment2D
    {
        public Point2D A { get; }
        public Point2D B { get; }

        public Segment2D(Point2D a, Point2D b)
        {
            A = a;
            B = b;
        }
    }

    /// <summary>
    /// Revit-agnostic geometry helpers. Pure and unit-testable — no
    /// Revit API dependency. Callers at the Revit boundary should
    /// convert <c>Autodesk.Revit.DB.XYZ</c> to/from <see cref="Point2D"/>.
    /// </summary>
    public sealed class PolygonMath
    {
        /// <summary>
        /// Same units as the inputs. From PolygonHelper these are Revit internal feet, so 0.001 is
        /// about 0.3 mm.
        /// </summary>
        private const double ChainTolerance = 0.001;

        /// <summary>
        /// Ray-casting point-in-polygon test using only the X and Y
        /// components of each vertex. Returns false for polygons with
        /// fewer than three vertices.
        /// </summary>
        public static bool IsPointInPolygon(double px, double py, IReadOnlyList<Point2D> polygon)
        {
            if (polygon is null || polygon.Count < 3) return false;
            var inside = false;
            // j starts at the last vertex, so the first edge tested is the closing edge.
            var j = polygon.Count - 1;
            int i;
            var loopTo = polygon.Count - 1;
            for (i = 0; i <= loopTo; i++)
            {
                var yi = polygon[i].Y;
                var yj = polygon[j].Y;
                var xi = polygon[i].X;
                var xj = polygon[j].X;
                // The half-open comparison makes yi differ from yj before the division, so it
                // never divides by zero. It also counts a vertex lying exactly at py on one side
                // only. Points exactly on an edge may land either way.
                if (yi > py != yj > py && px < (xj - xi) * (py - yi) / (yj - yi) + xi)
                    inside = !inside;
                j = i;
            }

            return inside;
        }

        /// <summary>
        /// Snap the ray from the previous point to the raw point
        /// so its direction lands on the nearest
        /// 45-degree increment (0, 45, 90, 135, 180, 225, 270, 315).
        /// The returned point has the same <em>projected length</em> as
        /// the input (cos-corrected) and is finite even when the input
        /// is degenerate (matching points or zero distance).
        /// </summary>
        public static Point2D SnapToAngle(double xPrev, double yPrev, double xRaw, double yRaw)
        {
            // Coincident points have no direction for Atan2, so raw is returned unchanged.
            if (Math.Abs(xRaw - xPrev) < 1e-9 && Math.Abs(yRaw - yPrev) < 1e-9)
                return new Point2D(xRaw, yRaw);

            var angleRad = Math.Atan2(yRaw - yPrev, xRaw - xPrev);
            var snapIncrement = Math.PI / 4.0;
            // Example: from (0,0), the raw point (1,2) is at 63.4°, a ratio of 1.41, which snaps
            // to 45°. The projected length is 3/√2 ≈ 2.121, giving (1.5, 1.5). Math.Round sends an
            // exact 22.5° (ratio 0.5) to the even multiple, 0°.
            var snappedAngle = Math.Round(angleRad / snapIncrement) * snapIncrement;

            var dx = xRaw - xPrev;
            var dy = yRaw - yPrev;
            // The snap moves the angle by at most 22.5°, so this projection is never negative. The
            // point stays on the snapped ray, no farther out than raw.
            var projectedLength = dx * Math.Cos(snappedAngle) + dy * Math.Sin(snappedAngle);

            var xSnapped = xPrev + projectedLength * Math.Cos(snappedAngle);
            var ySnapped = yPrev + projectedLength * Math.Sin(snappedAngle);
            return new Point2D(xSnapped, ySnapped);
        }

        /// <summary>
        /// Attempts to walk the given segments head-to-tail starting
        /// from the first one, threading each subsequent segment to
        /// whichever endpoint matches the current tail within a small
        /// fixed tolerance. Populates <paramref name="polygon"/>
        /// with the collected vertices on success.
        ///
        /// This is a pure function. It does NOT allocate in-scope
        /// callbacks, does NOT depend on Revit, and can be tested
        /// directly with synthetic segment lists.
        /// </summary>
        public static bool TryChainClosedLoop(
            IReadOnlyList<Segment2D> segments,
            ref List<Point2D> polygon)
        {
            polygon = new List<Point2D>();
            if (segments is null || segments.Count < 3)
                return false;

            // Segment 0 is fixed as the starting direction, A then B. used stops any segment from
            // being walked twice.
            var used = new bool[segments.Count];
            var start = segments[0].A;
            var tail = segments[0].B;
            used[0] = true;
            polygon.Add(start);
            polygon.Add(tail);

            int i;
            var loopMax = segments.Count - 1;
            for (i = 1; i <= loopMax; i++)
            {
                // Runs Count - 1 times, so every segment must join the chain; any stray segment
                // fails the walk. For a square of four lines the vertices are A0, B0 and two more.
                // The last step returns to start and is not appended.
                var (foundIndex, nextPoint) = FindConnectingSegment(segments, used, tail, ChainTolerance);
                if (foundIndex < 0)
                    return false;

                used[foundIndex] = true;
                tail = nextPoint;
                // Only append the NEW tail. The start point was
                // already added before the loop, so the walk
                // terminates when tail returns within tolerance
                // of start.
                if (i < segments.Count - 1)
                    polygon.Add(tail);
            }

            // Confirm the walk closes back onto the original start
            // point. If it doesn't, the segment list isn't a simple
            // closed loop (e.g. a figure-eight, dangling branches,
            // or disjoint segments).
            if (tail.DistanceTo(start) > ChainTolerance)
                return false;

            return polygon.Count >= 3;
        }

        /// <summary>
        /// Returns the first unused segment in list order with an endpoint within tol, plus its
        /// opposite endpoint, so reversed segments still chain. At a junction, a wrong branch ends
        /// in failure rather than backtracking.
        /// </summary>
        private static (int, Point2D) FindConnectingSegment(
            IReadOnlyList<Segment2D> segments,
            bool[] used,
            Point2D current,
            double tol)
        {
            var loopMax = segments.Count - 1;
            for (var i = 0; i <= loopMax; i++)
            {
                if (used[i]) continue;
                if (current.DistanceTo(segments[i].A) < tol) return (i, segments[i].B);
                if (current.DistanceTo(segments[i].B) < tol) return (i, segments[i].A);
            }

            return (-1, default);
        }
    }
}
