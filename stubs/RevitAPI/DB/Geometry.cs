// Stand-in for the Revit API (RevitAPI.dll): geometry. XYZ, Transform, BoundingBoxXYZ, Outline,
// Plane, Line and Arc do their arithmetic; Face, GeometryElement and friends only hold what they are
// given.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class XYZ
    {
        public XYZ() { }
        public XYZ(double x, double y, double z) { X = x; Y = y; Z = z; }

        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public double this[int idx] => idx == 0 ? X : idx == 1 ? Y : idx == 2 ? Z : throw new ArgumentOutOfRangeException(nameof(idx));

        public static XYZ Zero { get; } = new XYZ(0, 0, 0);
        public static XYZ BasisX { get; } = new XYZ(1, 0, 0);
        public static XYZ BasisY { get; } = new XYZ(0, 1, 0);
        public static XYZ BasisZ { get; } = new XYZ(0, 0, 1);

        public double GetLength() => Math.Sqrt(X * X + Y * Y + Z * Z);
        public bool IsZeroLength() => GetLength() < 1e-9;
        public XYZ Normalize() { var l = GetLength(); return l < 1e-9 ? Zero : new XYZ(X / l, Y / l, Z / l); }
        public XYZ Add(XYZ source) => new XYZ(X + source.X, Y + source.Y, Z + source.Z);
        public XYZ Subtract(XYZ source) => new XYZ(X - source.X, Y - source.Y, Z - source.Z);
        public XYZ Multiply(double value) => new XYZ(X * value, Y * value, Z * value);
        public XYZ Divide(double value) => new XYZ(X / value, Y / value, Z / value);
        public XYZ Negate() => new XYZ(-X, -Y, -Z);
        public double DotProduct(XYZ source) => X * source.X + Y * source.Y + Z * source.Z;
        public XYZ CrossProduct(XYZ source) => new XYZ(Y * source.Z - Z * source.Y, Z * source.X - X * source.Z, X * source.Y - Y * source.X);
        public double TripleProduct(XYZ middle, XYZ right) => DotProduct(middle.CrossProduct(right));
        public double DistanceTo(XYZ source) => Subtract(source).GetLength();
        public bool IsAlmostEqualTo(XYZ source) => IsAlmostEqualTo(source, 1e-9);
        public bool IsAlmostEqualTo(XYZ source, double tolerance) =>
            Math.Abs(X - source.X) <= tolerance && Math.Abs(Y - source.Y) <= tolerance && Math.Abs(Z - source.Z) <= tolerance;

        public static XYZ operator +(XYZ a, XYZ b) => a.Add(b);
        public static XYZ operator -(XYZ a, XYZ b) => a.Subtract(b);
        public static XYZ operator -(XYZ a) => a.Negate();
        public static XYZ operator *(XYZ a, double v) => a.Multiply(v);
        public static XYZ operator *(double v, XYZ a) => a.Multiply(v);
        public static XYZ operator /(XYZ a, double v) => a.Divide(v);

        public override string ToString() => string.Format(System.Globalization.CultureInfo.InvariantCulture, "({0:0.000000000}, {1:0.000000000}, {2:0.000000000})", X, Y, Z);
    }

    public class UV
    {
        public UV() { }
        public UV(double u, double v) { U = u; V = v; }
        public double U { get; }
        public double V { get; }
    }

    /// <summary>An affine transform: three basis vectors and an origin.</summary>
    public class Transform
    {
        public Transform(Transform source)
        {
            BasisX = source.BasisX; BasisY = source.BasisY; BasisZ = source.BasisZ; Origin = source.Origin;
        }
        private Transform(XYZ bx, XYZ by, XYZ bz, XYZ o) { BasisX = bx; BasisY = by; BasisZ = bz; Origin = o; }

        public static Transform Identity => new Transform(XYZ.BasisX, XYZ.BasisY, XYZ.BasisZ, XYZ.Zero);
        public XYZ BasisX { get; set; }
        public XYZ BasisY { get; set; }
        public XYZ BasisZ { get; set; }
        public XYZ Origin { get; set; }
        public bool IsIdentity => BasisX.IsAlmostEqualTo(XYZ.BasisX) && BasisY.IsAlmostEqualTo(XYZ.BasisY) && BasisZ.IsAlmostEqualTo(XYZ.BasisZ) && Origin.IsAlmostEqualTo(XYZ.Zero);
        public double Scale => BasisX.GetLength();

        public static Transform CreateTranslation(XYZ vector) => new Transform(XYZ.BasisX, XYZ.BasisY, XYZ.BasisZ, vector);

        /// <summary>Rotation by angle (radians, counter-clockwise) about an axis through a point.</summary>
        public static Transform CreateRotationAtPoint(XYZ axis, double angle, XYZ origin)
        {
            var r = CreateRotation(axis, angle);
            r.Origin = origin - r.OfVector(origin);
            return r;
        }

        public static Transform CreateRotation(XYZ axis, double angle)
        {
            var u = axis.Normalize();
            double c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c;
            XYZ Col(XYZ e) => e * c + u.CrossProduct(e) * s + u * (u.DotProduct(e) * t);
            return new Transform(Col(XYZ.BasisX), Col(XYZ.BasisY), Col(XYZ.BasisZ), XYZ.Zero);
        }

        public static Transform CreateReflection(Plane plane)
        {
            var n = plane.Normal.Normalize();
            XYZ Col(XYZ e) => e - n * (2 * n.DotProduct(e));
            var t = new Transform(Col(XYZ.BasisX), Col(XYZ.BasisY), Col(XYZ.BasisZ), XYZ.Zero);
            t.Origin = n * (2 * n.DotProduct(plane.Origin));
            return t;
        }

        public XYZ OfVector(XYZ v) => BasisX * v.X + BasisY * v.Y + BasisZ * v.Z;
        public XYZ OfPoint(XYZ p) => Origin + OfVector(p);

        /// <summary>this * right: applies right first, then this.</summary>
        public Transform Multiply(Transform right) =>
            new Transform(OfVector(right.BasisX), OfVector(right.BasisY), OfVector(right.BasisZ), OfPoint(right.Origin));
        public static Transform operator *(Transform left, Transform right) => left.Multiply(right);

        public Transform Inverse
        {
            get
            {
                // Inverse of the 3x3 matrix whose columns are the basis vectors.
                XYZ a = BasisX, b = BasisY, c = BasisZ;
                var det = a.TripleProduct(b, c);
                if (Math.Abs(det) < 1e-12) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The transform is not invertible.");
                var r0 = b.CrossProduct(c) / det; var r1 = c.CrossProduct(a) / det; var r2 = a.CrossProduct(b) / det;
                var bx = new XYZ(r0.X, r1.X, r2.X); var by = new XYZ(r0.Y, r1.Y, r2.Y); var bz = new XYZ(r0.Z, r1.Z, r2.Z);
                var inv = new Transform(bx, by, bz, XYZ.Zero);
                inv.Origin = inv.OfVector(Origin).Negate();
                return inv;
            }
        }

    }

    public class BoundingBoxXYZ : APIObject
    {
        public BoundingBoxXYZ() { }
        public XYZ Min { get; set; } = XYZ.Zero;
        public XYZ Max { get; set; } = XYZ.Zero;
        public Transform Transform { get; set; } = Transform.Identity;
        public bool Enabled { get; set; } = true;
        internal BoundingBoxXYZ Copy() => new BoundingBoxXYZ { Min = Min, Max = Max, Transform = new Transform(Transform), Enabled = Enabled };
    }

    public class BoundingBoxUV : APIObject
    {
        public BoundingBoxUV() { }
        public BoundingBoxUV(double minU, double minV, double maxU, double maxV) { Min = new UV(minU, minV); Max = new UV(maxU, maxV); }
        public UV Min { get; set; } = new UV();
        public UV Max { get; set; } = new UV();
    }

    public class Outline : APIObject
    {
        public Outline(XYZ minimumPoint, XYZ maximumPoint) { MinimumPoint = minimumPoint; MaximumPoint = maximumPoint; }
        public Outline(Outline other) : this(other.MinimumPoint, other.MaximumPoint) { }
        public XYZ MinimumPoint { get; set; }
        public XYZ MaximumPoint { get; set; }
        public double GetDiagonalLength() => MinimumPoint.DistanceTo(MaximumPoint);
        public bool IsEmpty => MinimumPoint.X > MaximumPoint.X || MinimumPoint.Y > MaximumPoint.Y || MinimumPoint.Z > MaximumPoint.Z;
        public bool Contains(XYZ point, double tolerance) =>
            point.X >= MinimumPoint.X - tolerance && point.X <= MaximumPoint.X + tolerance &&
            point.Y >= MinimumPoint.Y - tolerance && point.Y <= MaximumPoint.Y + tolerance &&
            point.Z >= MinimumPoint.Z - tolerance && point.Z <= MaximumPoint.Z + tolerance;
        public bool Intersects(Outline other, double tolerance) =>
            MinimumPoint.X <= other.MaximumPoint.X + tolerance && other.MinimumPoint.X <= MaximumPoint.X + tolerance &&
            MinimumPoint.Y <= other.MaximumPoint.Y + tolerance && other.MinimumPoint.Y <= MaximumPoint.Y + tolerance &&
            MinimumPoint.Z <= other.MaximumPoint.Z + tolerance && other.MinimumPoint.Z <= MaximumPoint.Z + tolerance;
    }

    public class GeometryObject : APIObject
    {
        /// <summary>The line or face style the object is drawn with (invalid when none is set).</summary>
        public ElementId GraphicsStyleId { get; set; } = ElementId.InvalidElementId;
    }

    public class Plane : GeometryObject
    {
        private Plane(XYZ origin, XYZ xVec, XYZ yVec, XYZ normal) { Origin = origin; XVec = xVec; YVec = yVec; Normal = normal; }
        public XYZ Origin { get; }
        public XYZ Normal { get; }
        public XYZ XVec { get; }
        public XYZ YVec { get; }

        public static Plane CreateByNormalAndOrigin(XYZ normal, XYZ origin)
        {
            var n = normal.Normalize();
            var helper = Math.Abs(n.Z) < 0.9 ? XYZ.BasisZ : XYZ.BasisX;
            var x = helper.CrossProduct(n).Normalize();
            if (Math.Abs(n.Z) >= 0.9) x = n.CrossProduct(XYZ.BasisY).Negate().Normalize();
            var y = n.CrossProduct(x).Normalize();
            return new Plane(origin, x, y, n);
        }

        public void Project(XYZ point, out UV uv, out double distance)
        {
            var d = point - Origin;
            uv = new UV(d.DotProduct(XVec), d.DotProduct(YVec));
            distance = Math.Abs(d.DotProduct(Normal));
        }
    }

    public abstract class Curve : GeometryObject
    {
        protected XYZ p0, p1;
        public bool IsBound { get; protected set; } = true;
        public Reference Reference { get; internal set; }
        public abstract double Length { get; }
        public XYZ GetEndPoint(int index) =>
            IsBound ? (index == 0 ? p0 : index == 1 ? p1 : throw new Autodesk.Revit.Exceptions.ArgumentOutOfRangeException(nameof(index)))
                    : throw new Autodesk.Revit.Exceptions.InvalidOperationException("The curve is unbound.");
        public abstract XYZ Evaluate(double parameter, bool normalized);
        public abstract Curve CreateTransformed(Transform transform);
        public abstract IList<XYZ> Tessellate();
        public Curve Clone() => (Curve)MemberwiseClone();

        /// <summary>Intersection of two curves in the plane of the first (line-line only; other pairs report disjoint).</summary>
        public SetComparisonResult Intersect(Curve curve) => Intersect(curve, out _);
        public SetComparisonResult Intersect(Curve curve, out IntersectionResultArray resultArray)
        {
            resultArray = null;
            if (!(this is Line a) || !(curve is Line b)) return SetComparisonResult.Disjoint;
            var r = LineGeometry.Intersect(a, b, out var pt);
            if (pt != null)
            {
                resultArray = new IntersectionResultArray();
                // Only XYZPoint is set on the result, and Parameter stays 0, whereas Revit also
                // reports where each intersection lies along the curves.
                resultArray.Append(new IntersectionResult { XYZPoint = pt });
            }
            return r;
        }
        public CurveIntersectResult Intersect(Curve curve, CurveIntersectResultOption resultOption)
        {
            var r = Intersect(curve, out var arr);
            var overlaps = new List<CurveOverlapPoint>();
            if (arr != null) foreach (IntersectionResult ir in arr) overlaps.Add(new CurveOverlapPoint(ir.XYZPoint));
            return new CurveIntersectResult(r, overlaps);
        }

        public IntersectionResult Project(XYZ point)
        {
            // A curve whose tessellation has more than two points is projected onto that 17-point
            // polyline, so a point projected onto an Arc lands on a chord and the distance is only
            // approximate, where Revit projects onto the exact curve.
            var best = Tessellate().Count > 2 ? ClosestOnPolyline(Tessellate(), point) : LineGeometry.Closest(p0, p1, point, IsBound);
            // Only XYZPoint and Distance are filled in, and Parameter stays 0, whereas Revit's
            // Curve.Project also gives the curve parameter of the projected point.
            return new IntersectionResult { XYZPoint = best, Distance = best.DistanceTo(point) };
        }
        public double Distance(XYZ point) => Project(point).Distance;

        private static XYZ ClosestOnPolyline(IList<XYZ> pts, XYZ p)
        {
            XYZ best = pts[0];
            for (int i = 1; i < pts.Count; i++)
            {
                var c = LineGeometry.Closest(pts[i - 1], pts[i], p, true);
                if (c.DistanceTo(p) < best.DistanceTo(p)) best = c;
            }
            return best;
        }
    }

    public class Line : Curve
    {
        private XYZ origin, direction;
        private Line() { }

        public static Line CreateBound(XYZ endpoint1, XYZ endpoint2)
        {
            // A bound line is refused only when shorter than 1e-9, far below the Revit
            // application's short-curve tolerance, so lines that Revit rejects as too short are
            // accepted in this stub.
            if (endpoint1.DistanceTo(endpoint2) < 1e-9) throw new Autodesk.Revit.Exceptions.ArgumentsInconsistentException("Curve length is too small.");
            return new Line { p0 = endpoint1, p1 = endpoint2, origin = endpoint1, direction = (endpoint2 - endpoint1).Normalize(), IsBound = true };
        }
        public static Line CreateUnbound(XYZ origin, XYZ direction) =>
            new Line { origin = origin, direction = direction.Normalize(), IsBound = false, p0 = origin, p1 = origin + direction.Normalize() };

        public XYZ Direction => direction;
        public XYZ Origin => origin;
        public override double Length => IsBound ? p0.DistanceTo(p1) : double.PositiveInfinity;
        public override XYZ Evaluate(double parameter, bool normalized) =>
            normalized && IsBound ? p0 + (p1 - p0) * parameter : origin + direction * parameter;
        public override Curve CreateTransformed(Transform t) =>
            IsBound ? CreateBound(t.OfPoint(p0), t.OfPoint(p1)) : CreateUnbound(t.OfPoint(origin), t.OfVector(direction));
        public override IList<XYZ> Tessellate() => new List<XYZ> { p0, p1 };
    }

    public class Arc : Curve
    {
        private Arc() { }
        public XYZ Center { get; private set; }
        public double Radius { get; private set; }
        public XYZ Normal { get; private set; } = XYZ.BasisZ;
        public XYZ XDirection { get; private set; } = XYZ.BasisX;
        public XYZ YDirection { get; private set; } = XYZ.BasisY;
        private double start, end;

        /// <summary>Arc through three points: end0, end1 and a point on the arc between them.</summary>
        public static Arc Create(XYZ end0, XYZ end1, XYZ pointOnArc)
        {
            var a = end0; var b = pointOnArc; var c = end1;
            var ab = b - a; var ac = c - a;
            var n = ab.CrossProduct(ac);
            if (n.IsZeroLength()) throw new Autodesk.Revit.Exceptions.ArgumentsInconsistentException("The points are collinear.");
            var center = a + (n.CrossProduct(ab) * ac.DotProduct(ac) + ac.CrossProduct(n) * ab.DotProduct(ab)) / (2 * n.DotProduct(n));
            var arc = new Arc { Center = center, Radius = center.DistanceTo(a), Normal = n.Normalize(), p0 = end0, p1 = end1 };
            arc.XDirection = (a - center).Normalize();
            arc.YDirection = arc.Normal.CrossProduct(arc.XDirection);
            arc.start = 0; arc.end = arc.AngleOf(c);
            return arc;
        }
        public static Arc Create(Plane plane, double radius, double startAngle, double endAngle)
        {
            var arc = new Arc { Center = plane.Origin, Radius = radius, Normal = plane.Normal, XDirection = plane.XVec, YDirection = plane.YVec, start = startAngle, end = endAngle };
            arc.p0 = arc.Evaluate(0, true); arc.p1 = arc.Evaluate(1, true);
            return arc;
        }
        public static Arc Create(XYZ center, double radius, double startAngle, double endAngle, XYZ xAxis, XYZ yAxis)
        {
            var arc = new Arc { Center = center, Radius = radius, Normal = xAxis.CrossProduct(yAxis).Normalize(), XDirection = xAxis.Normalize(), YDirection = yAxis.Normalize(), start = startAngle, end = endAngle };
            arc.p0 = arc.Evaluate(0, true); arc.p1 = arc.Evaluate(1, true);
            return arc;
        }

        private double AngleOf(XYZ p)
        {
            var d = p - Center;
            var ang = Math.Atan2(d.DotProduct(YDirection), d.DotProduct(XDirection));
            return ang < 0 ? ang + 2 * Math.PI : ang;
        }
        public override double Length => Radius * Math.Abs(end - start);
        public override XYZ Evaluate(double parameter, bool normalized)
        {
            var ang = normalized ? start + (end - start) * parameter : parameter;
            return Center + XDirection * (Radius * Math.Cos(ang)) + YDirection * (Radius * Math.Sin(ang));
        }
        /// <summary>
        /// Radius is passed through unchanged and both axes are normalized in Create, so a scaling
        /// transform moves and turns the arc without resizing it, unlike Revit, which scales the
        /// radius as well.
        /// </summary>
        public override Curve CreateTransformed(Transform t) =>
            Create(t.OfPoint(Center), Radius, start, end, t.OfVector(XDirection), t.OfVector(YDirection));
        /// <summary>
        /// The result is always 17 evenly spaced points (parameters 0, 1/16, …, 1), whatever the
        /// radius or sweep, whereas Revit picks the number of points from its tessellation
        /// tolerance.
        /// </summary>
        public override IList<XYZ> Tessellate() => Enumerable.Range(0, 17).Select(i => Evaluate(i / 16.0, true)).ToList();
    }

    internal static class LineGeometry
    {
        internal static XYZ Closest(XYZ a, XYZ b, XYZ p, bool bound)
        {
            var ab = b - a;
            var len2 = ab.DotProduct(ab);
            if (len2 < 1e-18) return a;
            var t = (p - a).DotProduct(ab) / len2;
            if (bound) t = Math.Max(0, Math.Min(1, t));
            return a + ab * t;
        }

        /// <summary>Line-line intersection: Overlap with the point when they cross, Subset/Equal when collinear and overlapping, else Disjoint.</summary>
        internal static SetComparisonResult Intersect(Line a, Line b, out XYZ point)
        {
            point = null;
            XYZ p = a.Origin, r = a.Direction, q = b.Origin, s = b.Direction;
            var rxs = r.CrossProduct(s);
            var qp = q - p;
            const double tol = 1e-9;
            if (rxs.IsZeroLength())
            {
                if (!qp.CrossProduct(r).IsZeroLength()) return SetComparisonResult.Disjoint;
                if (!a.IsBound || !b.IsBound) return SetComparisonResult.Subset;
                double ta0 = 0, ta1 = a.Length;
                double tb0 = (b.GetEndPoint(0) - p).DotProduct(r), tb1 = (b.GetEndPoint(1) - p).DotProduct(r);
                double lo = Math.Max(ta0, Math.Min(tb0, tb1)), hi = Math.Min(ta1, Math.Max(tb0, tb1));
                if (hi < lo - tol) return SetComparisonResult.Disjoint;
                if (Math.Abs(hi - lo) <= tol) { point = p + r * lo; return SetComparisonResult.Overlap; }
                return SetComparisonResult.Subset;
            }
            if (Math.Abs(qp.DotProduct(rxs)) > tol * Math.Max(1, qp.GetLength())) return SetComparisonResult.Disjoint;
            var t = qp.CrossProduct(s).DotProduct(rxs) / rxs.DotProduct(rxs);
            var u = qp.CrossProduct(r).DotProduct(rxs) / rxs.DotProduct(rxs);
            if (a.IsBound && (t < -tol || t > a.Length + tol)) return SetComparisonResult.Disjoint;
            if (b.IsBound && (u < -tol || u > b.Length + tol)) return SetComparisonResult.Disjoint;
            point = p + r * t;
            return SetComparisonResult.Overlap;
        }
    }

    public class IntersectionResult : APIObject
    {
        public XYZ XYZPoint { get; set; }
        public double Parameter { get; set; }
        public double Distance { get; set; }
    }

    public class IntersectionResultArray : IEnumerable
    {
        private readonly List<IntersectionResult> items = new List<IntersectionResult>();
        public int Size => items.Count;
        public bool IsEmpty => items.Count == 0;
        public void Append(IntersectionResult item) => items.Add(item);
        public IntersectionResult get_Item(int index) => items[index];
        [System.Runtime.CompilerServices.IndexerName("Items")]
        public IntersectionResult this[int index] => items[index];
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class CurveOverlapPoint
    {
        internal CurveOverlapPoint(XYZ point) { Point = point; }
        public XYZ Point { get; }
    }

    public class CurveIntersectResult : IDisposable
    {
        private readonly IList<CurveOverlapPoint> overlaps;
        internal CurveIntersectResult(SetComparisonResult result, IList<CurveOverlapPoint> overlaps) { Result = result; this.overlaps = overlaps; }
        public SetComparisonResult Result { get; }
        public IList<CurveOverlapPoint> GetOverlaps() => overlaps;
        public void Dispose() { }
    }

    public class Point : GeometryObject
    {
        private Point(XYZ coord) { Coord = coord; }
        public static Point Create(XYZ coord) => new Point(coord);
        public XYZ Coord { get; }
        public Reference Reference { get; internal set; }
    }

    public class GeometryElement : GeometryObject, IEnumerable<GeometryObject>
    {
        private readonly List<GeometryObject> items = new List<GeometryObject>();
        public GeometryElement() { }
        public GeometryElement(IEnumerable<GeometryObject> objects) { items.AddRange(objects); }
        public IEnumerator<GeometryObject> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();
    }

    public class GeometryInstance : GeometryObject
    {
        private readonly GeometryElement symbolGeometry;
        public GeometryInstance(GeometryElement symbolGeometry, Transform transform) { this.symbolGeometry = symbolGeometry; Transform = transform; }
        public Transform Transform { get; }
        /// <summary>
        /// The symbol geometry comes back as stored, with Transform not applied, whereas Revit
        /// returns instance geometry already placed in model coordinates.
        /// </summary>
        public GeometryElement GetInstanceGeometry() => symbolGeometry;
    }

    public class Edge : GeometryObject
    {
        private readonly Curve curve;
        public Edge(Curve curve) { this.curve = curve; }
        public Curve AsCurve() => curve;
        public Reference Reference => curve.Reference;
    }

    public class EdgeArray : IEnumerable
    {
        private readonly List<Edge> items = new List<Edge>();
        public int Size => items.Count;
        public bool IsEmpty => items.Count == 0;
        public void Append(Edge item) => items.Add(item);
        public Edge get_Item(int index) => items[index];
        [System.Runtime.CompilerServices.IndexerName("Items")]
        public Edge this[int index] => items[index];
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class EdgeArrayArray : IEnumerable
    {
        private readonly List<EdgeArray> items = new List<EdgeArray>();
        public int Size => items.Count;
        public bool IsEmpty => items.Count == 0;
        public void Append(EdgeArray item) => items.Add(item);
        public EdgeArray get_Item(int index) => items[index];
        [System.Runtime.CompilerServices.IndexerName("Items")]
        public EdgeArray this[int index] => items[index];
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    /// <summary>
    /// Face holds only its edge loops and a reference, and none of Revit's surface queries, such as
    /// area, evaluation or projection, exist in this stub.
    /// </summary>
    public class Face : GeometryObject
    {
        public EdgeArrayArray EdgeLoops { get; } = new EdgeArrayArray();
        public Reference Reference { get; set; }
    }

    public class Options : APIObject
    {
        public bool ComputeReferences { get; set; }
        public bool IncludeNonVisibleObjects { get; set; }
        public View View { get; set; }
        public ViewDetailLevel DetailLevel { get; set; } = ViewDetailLevel.Medium;
    }
}
