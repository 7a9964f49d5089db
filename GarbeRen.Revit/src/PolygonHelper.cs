/*
 * Lets the user pick model elements with a drawn or chained polygon in plan. The polygon's XYZ
 * vertices are reduced to X and Y and passed to PolygonMath. CollectElementsInPolygon keeps the
 * elements whose bounding-box centre falls inside the polygon, and FindWallsCrossingBoundary
 * reports walls whose location line cuts any polygon edge. SnapToAngle and TryChainClosedLoop turn
 * input picks or existing lines into polygon vertices, with Z always set to 0.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;
using Microsoft.VisualBasic;

namespace GarbeRen.Revit
{
    /// <summary>
    /// Revit-boundary wrapper around <see cref="PolygonMath"/>. Converts
    /// Revit XYZ / Document / View types into the Revit-agnostic
    /// <see cref="Point2D"/> / <see cref="Segment2D"/> structs that
    /// <see cref="PolygonMath"/> expects.
    /// </summary>
    internal static class PolygonHelper
    {
        internal const double CloseTolerance = 0.5;

        internal static bool IsPointInPolygon(XYZ testPoint, List<XYZ> polygon)
        {
            Logger.LogDebug($"{nameof(PolygonHelper)}.{nameof(IsPointInPolygon)}");
            // Fewer than three vertices enclose no area, so the result is false before any
            // conversion; Z of the test point and the vertices is ignored.
            if (polygon is null || polygon.Count < 3) return false;
            var pts = new List<Point2D>(polygon.Count);
            foreach (var p in polygon) pts.Add(new Point2D(p.X, p.Y));
            return PolygonMath.IsPointInPolygon(testPoint.X, testPoint.Y, pts);
        }

        internal static List<ElementId> CollectElementsInPolygon(Document doc, List<XYZ> polygon, View activeView)
        {
            Logger.LogDebug($"{nameof(PolygonHelper)}.{nameof(CollectElementsInPolygon)}");
            var result = new List<ElementId>();
            if (polygon is null || polygon.Count < 3) return result;

            var bounds = BuildPolygonOutline(polygon);
            // Scoping the collector to the view limits the search to elements that view can see,
            // and element types are excluded.
            FilteredElementCollector collector = new FilteredElementCollector(doc, activeView.Id).WhereElementIsNotElementType();

            foreach (Element elem in collector)
            {
                if (IsSkippableElement(elem))
                    continue;

                // An element counts as inside by its bounding-box centre alone, so a large element
                // that only partly overlaps the polygon may be kept or dropped.
                if (CentroidInsidePolygon(elem, activeView, polygon, bounds))
                    result.Add(elem.Id);
            }

            Logger.LogInfo($"{nameof(PolygonHelper)}.{nameof(CollectElementsInPolygon)}: Collected {result.Count} elements inside polygon with {polygon.Count} vertices");
            return result;
        }

        private static Outline BuildPolygonOutline(List<XYZ> polygon)
        {
            Logger.LogDebug($"{nameof(PolygonHelper)}.{nameof(BuildPolygonOutline)}");
            double minX = double.MaxValue, minY = double.MaxValue;
            double maxX = double.MinValue, maxY = double.MinValue;
            foreach (XYZ p in polygon)
            {
                if (p.X < minX) minX = p.X;
                if (p.Y < minY) minY = p.Y;
                if (p.X > maxX) maxX = p.X;
                if (p.Y > maxY) maxY = p.Y;
            }

            // The huge Z range is filler only; CentroidInsidePolygon reads only the X and Y
            // extents of this outline.
            return new Outline(new XYZ(minX, minY, -1e9), new XYZ(maxX, maxY, 1e9));
        }

        private static bool IsSkippableElement(Element elem)
        {
            Logger.LogDebug($"{nameof(PolygonHelper)}.{nameof(IsSkippableElement)}");
            if (elem is null || !elem.IsValidObject)
                return true;
            // Views, base points, elements without a category and the four listed categories are
            // never collected.
            if (elem is View || elem is BasePoint)
                return true;

            var cat = elem.Category;
            if (cat is null)
                return true;

            var catId = cat.Id.Value;
            return catId == (long)BuiltInCategory.OST_VolumeOfInterest
                || catId == (long)BuiltInCategory.OST_CLines
                || catId == (long)BuiltInCategory.OST_Grids
                || catId == (long)BuiltInCategory.OST_Levels;
        }

        private static bool CentroidInsidePolygon(Element elem, View activeView, List<XYZ> polygon, Outline bounds)
        {
            Logger.LogDebug($"{nameof(PolygonHelper)}.{nameof(CentroidInsidePolygon)}");
            // A null box, as for an element with no extent in this view, excludes the element.
            BoundingBoxXYZ bb = elem.get_BoundingBox(activeView);
            if (bb is null)
                return false;

            double cx = (bb.Min.X + bb.Max.X) / 2.0;
            double cy = (bb.Min.Y + bb.Max.Y) / 2.0;

            // The cheap rectangle test rejects most outside elements before the ray-cast runs.
            if (cx < bounds.MinimumPoint.X || cx > bounds.MaximumPoint.X) return false;
            if (cy < bounds.MinimumPoint.Y || cy > bounds.MaximumPoint.Y) return false;

            return IsPointInPolygon(new XYZ(cx, cy, 0), polygon);
        }

        internal static List<ElementId> FindWallsCrossingBoundary(Document doc, List<XYZ> polygon, View activeView)
        {
            Logger.LogDebug($"{nameof(PolygonHelper)}.{nameof(FindWallsCrossingBoundary)}");
            var crossingWalls = new List<ElementId>();
            var hasCrossing = false;

            foreach (var wall in new FilteredElementCollector(doc, activeView.Id).OfClass(typeof(Wall)).Cast<Wall>())
            {
                if (wall is null || !wall.IsValidObject)
                    continue;

                var lc = wall.Location as LocationCurve;
                if (lc is null)
                    continue;
                // Only the two endpoints are used, so a curved wall is judged by its straight
                // chord.
                var curve = lc.Curve;
                if (curve is null)
                    continue;

                var p1 = curve.GetEndPoint(0);
                var p2 = curve.GetEndPoint(1);

                if (SegmentCrossesPolygon(p1, p2, polygon))
                {
                    crossingWalls.Add(wall.Id);
                    hasCrossing = true;
                }
            }

            if (hasCrossing)
                Logger.LogWarning($"{nameof(PolygonHelper)}.{nameof(FindWallsCrossingBoundary)}: Found {crossingWalls.Count} walls crossing the polygon boundary — user should cut these before proceeding");

            return crossingWalls;
        }

        private static bool SegmentCrossesPolygon(XYZ a, XYZ b, List<XYZ> polygon)
        {
            Logger.LogDebug($"{nameof(PolygonHelper)}.{nameof(SegmentCrossesPolygon)}");
            int n = polygon.Count;
            int i;
            var loopTo = n - 1;
            for (i = 0; i <= loopTo; i++)
            {
                var edgeStart = polygon[i];
                // The modulo adds the closing edge from the last vertex back to the first.
                var edgeEnd = polygon[(i + 1) % n];
                if (SegmentsCross(a, b, edgeStart, edgeEnd))
                    return true;
            }

            return false;
        }

        private static bool SegmentsCross(XYZ p1, XYZ p2, XYZ p3, XYZ p4)
        {
            Logger.LogDebug($"{nameof(PolygonHelper)}.{nameof(SegmentsCross)}");
            double d1 = Orientation(p3, p4, p1);
            double d2 = Orientation(p3, p4, p2);
            double d3 = Orientation(p1, p2, p3);
            double d4 = Orientation(p1, p2, p4);

            // Both pairs must lie strictly on opposite sides, so a wall that only touches an edge,
            // ends on it or runs along it gives a zero orientation and is not a crossing. Example:
            // wall (0,0)-(4,0) and edge (2,-1)-(2,1) give d1=4, d2=-4, d3=-4, d4=4, so they cross.
            return (d1 > 0 && d2 < 0 || d1 < 0 && d2 > 0)
                && (d3 > 0 && d4 < 0 || d3 < 0 && d4 > 0);
        }

        private static double Orientation(XYZ a, XYZ b, XYZ c)
        {
            Logger.LogDebug($"{nameof(PolygonHelper)}.{nameof(Orientation)}");
            // The sign shows on which side of line a-b the point c lies: a=(0,0), b=(1,0), c=(0,1)
            // gives 1*1-0*0=1, positive for the left side.
            return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X);
        }

        internal static XYZ SnapToAngle(XYZ prev, XYZ raw)
        {
            // Example: prev (0,0), raw (10,1) has an angle near 5.7 degrees, which snaps to 0; the
            // projected length is 10, giving (10,0). The Z of both points is dropped.
            Point2D snapped = PolygonMath.SnapToAngle(prev.X, prev.Y, raw.X, raw.Y);
            return new XYZ(snapped.X, snapped.Y, 0);
        }

        internal static bool TryChainClosedLoop(List<Curve> curves, ref List<XYZ> polygon)
        {
            Logger.LogDebug($"{nameof(PolygonHelper)}.{nameof(TryChainClosedLoop)}");
            // The list is replaced before any check, so a failed attempt always leaves the caller
            // with an empty polygon.
            polygon = new List<XYZ>();
            if (curves is null || curves.Count < 3) return false;

            var segments = new List<Segment2D>(curves.Count);
            foreach (var c in curves)
            {
                // An arc or any other non-line curve rejects the whole set.
                if (!(c is Line line)) return false;
                var a = line.GetEndPoint(0);
                var b = line.GetEndPoint(1);
                segments.Add(new Segment2D(new Point2D(a.X, a.Y), new Point2D(b.X, b.Y)));
            }

            var vertices = default(List<Point2D>);
            if (!PolygonMath.TryChainClosedLoop(segments, ref vertices)) return false;
            foreach (var v in vertices) polygon.Add(new XYZ(v.X, v.Y, 0));
            return true;
        }
    }
}
