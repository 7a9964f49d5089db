// Stand-in for acdbmgd.dll, namespace Autodesk.AutoCAD.Geometry (AutoCAD managed API):
// points, vectors, matrices and a few curves with plain arithmetic.
using System;
using System.Collections.Generic;

namespace Autodesk.AutoCAD.Geometry
{
    [Serializable]
    public struct Tolerance
    {
        public Tolerance(double equalVector, double equalPoint) { EqualVector = equalVector; EqualPoint = equalPoint; }
        public double EqualVector { get; }
        public double EqualPoint { get; }
        public static Tolerance Global => new Tolerance(1e-12, 1e-10);
    }

    [Serializable]
    public struct Point2d
    {
        public Point2d(double x, double y) { X = x; Y = y; }
        public double X { get; }
        public double Y { get; }
        public static Point2d Origin => new Point2d(0, 0);
        public double GetDistanceTo(Point2d p) => Math.Sqrt((p.X - X) * (p.X - X) + (p.Y - Y) * (p.Y - Y));
        public Vector2d GetVectorTo(Point2d p) => new Vector2d(p.X - X, p.Y - Y);
        public Point3d Convert3d() => new Point3d(X, Y, 0);
        public Point2d Add(Vector2d v) => new Point2d(X + v.X, Y + v.Y);
        public static Point2d operator +(Point2d p, Vector2d v) => new Point2d(p.X + v.X, p.Y + v.Y);
        public static Point2d operator -(Point2d p, Vector2d v) => new Point2d(p.X - v.X, p.Y - v.Y);
        public static Vector2d operator -(Point2d a, Point2d b) => new Vector2d(a.X - b.X, a.Y - b.Y);
        public static bool operator ==(Point2d a, Point2d b) => a.IsEqualTo(b);
        public static bool operator !=(Point2d a, Point2d b) => !a.IsEqualTo(b);
        public bool IsEqualTo(Point2d p) => GetDistanceTo(p) <= Tolerance.Global.EqualPoint;
        public bool IsEqualTo(Point2d p, Tolerance t) => GetDistanceTo(p) <= t.EqualPoint;
        public override bool Equals(object obj) => obj is Point2d p && IsEqualTo(p);
        public override int GetHashCode() => X.GetHashCode() ^ Y.GetHashCode();
        public double[] ToArray() => new[] { X, Y };
        public override string ToString() => $"({X},{Y})";
    }

    [Serializable]
    public struct Vector2d
    {
        public Vector2d(double x, double y) { X = x; Y = y; }
        public double X { get; }
        public double Y { get; }
        public double Length => Math.Sqrt(X * X + Y * Y);
        public double Angle { get { var a = Math.Atan2(Y, X); return a < 0 ? a + 2 * Math.PI : a; } }
        public static Vector2d XAxis => new Vector2d(1, 0);
        public static Vector2d YAxis => new Vector2d(0, 1);
        public Vector2d GetNormal() { var l = Length; return l == 0 ? this : new Vector2d(X / l, Y / l); }
        public double DotProduct(Vector2d v) => X * v.X + Y * v.Y;
        public static Vector2d operator *(Vector2d v, double d) => new Vector2d(v.X * d, v.Y * d);
        public static Vector2d operator *(double d, Vector2d v) => new Vector2d(v.X * d, v.Y * d);
        public static Vector2d operator +(Vector2d a, Vector2d b) => new Vector2d(a.X + b.X, a.Y + b.Y);
        public static Vector2d operator -(Vector2d a, Vector2d b) => new Vector2d(a.X - b.X, a.Y - b.Y);
        public static Vector2d operator -(Vector2d a) => new Vector2d(-a.X, -a.Y);
        public override string ToString() => $"({X},{Y})";
    }

    [Serializable]
    public struct Point3d
    {
        public Point3d(double x, double y, double z) { X = x; Y = y; Z = z; }
        public Point3d(double[] xyz) { X = xyz[0]; Y = xyz[1]; Z = xyz.Length > 2 ? xyz[2] : 0; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public double this[int i] => i == 0 ? X : i == 1 ? Y : Z;
        public static Point3d Origin => new Point3d(0, 0, 0);
        public double DistanceTo(Point3d p) => Math.Sqrt((p.X - X) * (p.X - X) + (p.Y - Y) * (p.Y - Y) + (p.Z - Z) * (p.Z - Z));
        public Vector3d GetVectorTo(Point3d p) => new Vector3d(p.X - X, p.Y - Y, p.Z - Z);
        public Vector3d GetAsVector() => new Vector3d(X, Y, Z);
        /// <summary>
        /// The plane argument is ignored and Z is dropped, so this gives the point's X and Y
        /// whatever the plane; AutoCAD expresses the point in the plane's own 2D coordinates.
        /// </summary>
        public Point2d Convert2d(Plane plane) => new Point2d(X, Y);
        public Point3d Add(Vector3d v) => this + v;
        public Point3d Subtract(Vector3d v) => this - v;
        public Point3d TransformBy(Matrix3d m) => m.Transform(this);
        public Point3d MultiplyBy(double d) => new Point3d(X * d, Y * d, Z * d);
        public Point3d DivideBy(double d) => new Point3d(X / d, Y / d, Z / d);
        public Point3d RotateBy(double angle, Vector3d axis, Point3d center) => TransformBy(Matrix3d.Rotation(angle, axis, center));
        /// <summary>
        /// Both the plane and the direction are ignored and Z is set to 0, so the result only
        /// matches AutoCAD for the XY plane at Z 0 projected along Z; AutoCAD projects onto the
        /// given plane along the given direction.
        /// </summary>
        public Point3d Project(Plane plane, Vector3d dir) => new Point3d(X, Y, 0);
        /// <summary>
        /// The plane is ignored here too and Z is set to 0, unlike AutoCAD, which drops the point
        /// onto the given plane along its normal.
        /// </summary>
        public Point3d OrthoProject(Plane plane) => new Point3d(X, Y, 0);
        public bool IsEqualTo(Point3d p) => DistanceTo(p) <= Tolerance.Global.EqualPoint;
        public bool IsEqualTo(Point3d p, Tolerance t) => DistanceTo(p) <= t.EqualPoint;
        public double[] ToArray() => new[] { X, Y, Z };
        public static Point3d operator +(Point3d p, Vector3d v) => new Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z);
        public static Point3d operator -(Point3d p, Vector3d v) => new Point3d(p.X - v.X, p.Y - v.Y, p.Z - v.Z);
        public static Vector3d operator -(Point3d a, Point3d b) => new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Point3d operator *(Point3d p, double d) => p.MultiplyBy(d);
        public static Point3d operator *(Matrix3d m, Point3d p) => m.Transform(p);
        public static bool operator ==(Point3d a, Point3d b) => a.IsEqualTo(b);
        public static bool operator !=(Point3d a, Point3d b) => !a.IsEqualTo(b);
        public override bool Equals(object obj) => obj is Point3d p && IsEqualTo(p);
        public override int GetHashCode() => X.GetHashCode() ^ Y.GetHashCode() ^ Z.GetHashCode();
        public override string ToString() => $"({X},{Y},{Z})";
    }

    [Serializable]
    public struct Vector3d
    {
        public Vector3d(double x, double y, double z) { X = x; Y = y; Z = z; }
        public double X { get; }
        public double Y { get; }
        public double Z { get; }
        public static Vector3d XAxis => new Vector3d(1, 0, 0);
        public static Vector3d YAxis => new Vector3d(0, 1, 0);
        public static Vector3d ZAxis => new Vector3d(0, 0, 1);
        public static Vector3d Zero => new Vector3d(0, 0, 0);
        public double Length => Math.Sqrt(X * X + Y * Y + Z * Z);
        public Vector3d GetNormal() { var l = Length; return l == 0 ? this : new Vector3d(X / l, Y / l, Z / l); }
        public Vector3d Negate() => new Vector3d(-X, -Y, -Z);
        /// <summary>
        /// For a vector along Z this gives (0,0,0), unlike AutoCAD, which returns a nonzero vector
        /// at right angles to it.
        /// </summary>
        public Vector3d GetPerpendicularVector() => new Vector3d(-Y, X, 0);
        public Vector3d MultiplyBy(double d) => this * d;
        public Vector3d DivideBy(double d) => new Vector3d(X / d, Y / d, Z / d);
        public Vector3d Add(Vector3d v) => this + v;
        public Vector3d Subtract(Vector3d v) => this - v;
        public double DotProduct(Vector3d v) => X * v.X + Y * v.Y + Z * v.Z;
        public Vector3d CrossProduct(Vector3d v) => new Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X);
        public double GetAngleTo(Vector3d v)
        {
            var d = Length * v.Length;
            if (d == 0) return 0;
            var c = Math.Max(-1, Math.Min(1, DotProduct(v) / d));
            return Math.Acos(c);
        }
        public double GetAngleTo(Vector3d v, Vector3d reference)
        {
            var a = GetAngleTo(v);
            return CrossProduct(v).DotProduct(reference) < 0 ? 2 * Math.PI - a : a;
        }
        public Vector3d RotateBy(double angle, Vector3d axis) => Matrix3d.Rotation(angle, axis, Point3d.Origin).Transform(this);
        public Vector3d TransformBy(Matrix3d m) => m.Transform(this);
        public bool IsParallelTo(Vector3d v) => CrossProduct(v).Length <= 1e-9 * Math.Max(1, Length * v.Length);
        public bool IsPerpendicularTo(Vector3d v) => Math.Abs(DotProduct(v)) <= 1e-9 * Math.Max(1, Length * v.Length);
        public bool IsCodirectionalTo(Vector3d v) => IsParallelTo(v) && DotProduct(v) > 0;
        public bool IsEqualTo(Vector3d v) => (this - v).Length <= Tolerance.Global.EqualVector;
        public bool IsZeroLength() => Length <= Tolerance.Global.EqualVector;
        /// <summary>
        /// The plane is ignored and Z is dropped, unlike AutoCAD, which expresses the vector in the
        /// plane's own axes.
        /// </summary>
        public Vector2d Convert2d(Plane plane) => new Vector2d(X, Y);
        public static Vector3d operator +(Vector3d a, Vector3d b) => new Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static Vector3d operator -(Vector3d a, Vector3d b) => new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Vector3d operator -(Vector3d a) => a.Negate();
        public static Vector3d operator *(Vector3d v, double d) => new Vector3d(v.X * d, v.Y * d, v.Z * d);
        public static Vector3d operator *(double d, Vector3d v) => v * d;
        public static Vector3d operator /(Vector3d v, double d) => v.DivideBy(d);
        public static bool operator ==(Vector3d a, Vector3d b) => a.IsEqualTo(b);
        public static bool operator !=(Vector3d a, Vector3d b) => !a.IsEqualTo(b);
        public override bool Equals(object obj) => obj is Vector3d v && IsEqualTo(v);
        public override int GetHashCode() => X.GetHashCode() ^ Y.GetHashCode() ^ Z.GetHashCode();
        public override string ToString() => $"({X},{Y},{Z})";
    }

    /// <summary>4x4 transformation matrix (row-major, points as columns).</summary>
    [Serializable]
    public struct Matrix3d
    {
        private readonly double[] _m;
        public Matrix3d(double[] data) { _m = (double[])data.Clone(); }
        private double[] M => _m ?? new double[] { 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1 };
        public double this[int row, int column] => M[row * 4 + column];
        public static Matrix3d Identity => new Matrix3d(new double[] { 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1 });
        public static Matrix3d Displacement(Vector3d v) => new Matrix3d(new double[] { 1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1 });
        public static Matrix3d Scaling(double s, Point3d c) =>
            new Matrix3d(new double[] { s, 0, 0, c.X * (1 - s), 0, s, 0, c.Y * (1 - s), 0, 0, s, c.Z * (1 - s), 0, 0, 0, 1 });
        public static Matrix3d Rotation(double angle, Vector3d axis, Point3d center)
        {
            var a = axis.GetNormal();
            double c = Math.Cos(angle), s = Math.Sin(angle), t = 1 - c;
            var r = new double[]
            {
                t * a.X * a.X + c, t * a.X * a.Y - s * a.Z, t * a.X * a.Z + s * a.Y, 0,
                t * a.X * a.Y + s * a.Z, t * a.Y * a.Y + c, t * a.Y * a.Z - s * a.X, 0,
                t * a.X * a.Z - s * a.Y, t * a.Y * a.Z + s * a.X, t * a.Z * a.Z + c, 0,
                0, 0, 0, 1
            };
            var rot = new Matrix3d(r);
            return Displacement(center.GetAsVector()) * rot * Displacement(center.GetAsVector().Negate());
        }
        public static Matrix3d Mirroring(Point3d p) => Scaling(-1, p);
        public static Matrix3d Mirroring(Line3d line)
        {
            var d = line.Direction.GetNormal();
            var r = new double[]
            {
                2 * d.X * d.X - 1, 2 * d.X * d.Y, 0, 0,
                2 * d.X * d.Y, 2 * d.Y * d.Y - 1, 0, 0,
                0, 0, 1, 0,
                0, 0, 0, 1
            };
            var p = line.PointOnLine.GetAsVector();
            return Displacement(p) * new Matrix3d(r) * Displacement(p.Negate());
        }
        public static Matrix3d Mirroring(Plane plane)
        {
            var n = plane.Normal.GetNormal();
            var r = new double[]
            {
                1 - 2 * n.X * n.X, -2 * n.X * n.Y, -2 * n.X * n.Z, 0,
                -2 * n.X * n.Y, 1 - 2 * n.Y * n.Y, -2 * n.Y * n.Z, 0,
                -2 * n.X * n.Z, -2 * n.Y * n.Z, 1 - 2 * n.Z * n.Z, 0,
                0, 0, 0, 1
            };
            var p = plane.PointOnPlane.GetAsVector();
            return Displacement(p) * new Matrix3d(r) * Displacement(p.Negate());
        }
        /// <summary>
        /// The normal is ignored and identity is returned, unlike AutoCAD, which builds the
        /// rotation from the plane with that normal to world coordinates.
        /// </summary>
        public static Matrix3d PlaneToWorld(Vector3d normal) => Identity;
        /// <summary>
        /// Only the plane's point is used, as a shift, and the normal is ignored, so the axes are
        /// never turned here; AutoCAD also rotates by the plane's orientation.
        /// </summary>
        public static Matrix3d PlaneToWorld(Plane plane) => Displacement(plane.PointOnPlane.GetAsVector());
        /// <summary>
        /// The normal is ignored and identity is returned, unlike AutoCAD, which builds the
        /// rotation from world coordinates into the plane with that normal.
        /// </summary>
        public static Matrix3d WorldToPlane(Vector3d normal) => Identity;
        /// <summary>
        /// Only a shift by the negated plane point, with the normal ignored; AutoCAD also rotates
        /// world axes into the plane's axes.
        /// </summary>
        public static Matrix3d WorldToPlane(Plane plane) => Displacement(plane.PointOnPlane.GetAsVector().Negate());
        public static Matrix3d AlignCoordinateSystem(Point3d fromOrigin, Vector3d fromX, Vector3d fromY, Vector3d fromZ,
            Point3d toOrigin, Vector3d toX, Vector3d toY, Vector3d toZ)
        {
            var from = new Matrix3d(new double[] { fromX.X, fromY.X, fromZ.X, fromOrigin.X, fromX.Y, fromY.Y, fromZ.Y, fromOrigin.Y, fromX.Z, fromY.Z, fromZ.Z, fromOrigin.Z, 0, 0, 0, 1 });
            var to = new Matrix3d(new double[] { toX.X, toY.X, toZ.X, toOrigin.X, toX.Y, toY.Y, toZ.Y, toOrigin.Y, toX.Z, toY.Z, toZ.Z, toOrigin.Z, 0, 0, 0, 1 });
            return to * from.Inverse();
        }
        public Matrix3d PreMultiplyBy(Matrix3d left) => left * this;
        public Matrix3d PostMultiplyBy(Matrix3d right) => this * right;
        public Vector3d Translation => new Vector3d(M[3], M[7], M[11]);
        public double GetScale() => new Vector3d(M[0], M[4], M[8]).Length;
        public CoordinateSystem3d CoordinateSystem3d =>
            new CoordinateSystem3d(new Point3d(M[3], M[7], M[11]), new Vector3d(M[0], M[4], M[8]), new Vector3d(M[1], M[5], M[9]));
        public Point3d Transform(Point3d p)
        {
            var m = M;
            return new Point3d(m[0] * p.X + m[1] * p.Y + m[2] * p.Z + m[3], m[4] * p.X + m[5] * p.Y + m[6] * p.Z + m[7], m[8] * p.X + m[9] * p.Y + m[10] * p.Z + m[11]);
        }
        public Vector3d Transform(Vector3d v)
        {
            var m = M;
            return new Vector3d(m[0] * v.X + m[1] * v.Y + m[2] * v.Z, m[4] * v.X + m[5] * v.Y + m[6] * v.Z, m[8] * v.X + m[9] * v.Y + m[10] * v.Z);
        }
        public double Determinant
        {
            get { var m = M; return m[0] * (m[5] * m[10] - m[6] * m[9]) - m[1] * (m[4] * m[10] - m[6] * m[8]) + m[2] * (m[4] * m[9] - m[5] * m[8]); }
        }
        public Matrix3d Inverse()
        {
            var m = M; var det = Determinant;
            if (Math.Abs(det) < 1e-300) return Identity;
            var r = new double[16];
            r[0] = (m[5] * m[10] - m[6] * m[9]) / det; r[1] = (m[2] * m[9] - m[1] * m[10]) / det; r[2] = (m[1] * m[6] - m[2] * m[5]) / det;
            r[4] = (m[6] * m[8] - m[4] * m[10]) / det; r[5] = (m[0] * m[10] - m[2] * m[8]) / det; r[6] = (m[2] * m[4] - m[0] * m[6]) / det;
            r[8] = (m[4] * m[9] - m[5] * m[8]) / det; r[9] = (m[1] * m[8] - m[0] * m[9]) / det; r[10] = (m[0] * m[5] - m[1] * m[4]) / det;
            r[3] = -(r[0] * m[3] + r[1] * m[7] + r[2] * m[11]);
            r[7] = -(r[4] * m[3] + r[5] * m[7] + r[6] * m[11]);
            r[11] = -(r[8] * m[3] + r[9] * m[7] + r[10] * m[11]);
            r[15] = 1;
            return new Matrix3d(r);
        }
        public static Matrix3d operator *(Matrix3d a, Matrix3d b)
        {
            var x = a.M; var y = b.M; var r = new double[16];
            for (int i = 0; i < 4; i++)
                for (int j = 0; j < 4; j++)
                {
                    double s = 0;
                    for (int k = 0; k < 4; k++) s += x[i * 4 + k] * y[k * 4 + j];
                    r[i * 4 + j] = s;
                }
            return new Matrix3d(r);
        }
        public double[] ToArray() => (double[])M.Clone();
    }

    [Serializable]
    public struct CoordinateSystem3d
    {
        public CoordinateSystem3d(Point3d origin, Vector3d xAxis, Vector3d yAxis) { Origin = origin; Xaxis = xAxis; Yaxis = yAxis; }
        public Point3d Origin { get; }
        public Vector3d Xaxis { get; }
        public Vector3d Yaxis { get; }
        public Vector3d Zaxis => Xaxis.CrossProduct(Yaxis);
    }

    [Serializable]
    public class Plane
    {
        public Plane() : this(Point3d.Origin, Vector3d.ZAxis) { }
        public Plane(Point3d origin, Vector3d normal) { PointOnPlane = origin; Normal = normal; }
        public Point3d PointOnPlane { get; }
        public Vector3d Normal { get; }
        /// <summary>The line where two planes meet; Nothing when they are parallel.</summary>
        public Line3d IntersectWith(Plane other)
        {
            var dir = Normal.CrossProduct(other.Normal);
            if (dir.Length < 1e-12) return null;
            double d1 = Normal.DotProduct(PointOnPlane.GetAsVector()), d2 = other.Normal.DotProduct(other.PointOnPlane.GetAsVector());
            var p = (other.Normal.CrossProduct(dir) * d1 + dir.CrossProduct(Normal) * d2) / dir.DotProduct(dir);
            return new Line3d(new Point3d(p.X, p.Y, p.Z), dir);
        }
    }

    [Serializable]
    public class Entity3d : IDisposable
    {
        /// <summary>
        /// Empty in this stub; in AutoCAD, Dispose releases the native geometry object behind the
        /// managed wrapper.
        /// </summary>
        public void Dispose() { }
    }

    [Serializable]
    public class Curve3d : Entity3d
    {
        public virtual Point3d StartPoint => Point3d.Origin;
        public virtual Point3d EndPoint => Point3d.Origin;
    }

    [Serializable]
    public class LinearEntity3d : Curve3d
    {
        private readonly Point3d _a, _b;
        public LinearEntity3d(Point3d a, Point3d b) { _a = a; _b = b; }
        public override Point3d StartPoint => _a;
        public override Point3d EndPoint => _b;
        public Point3d PointOnLine => _a;
        public Vector3d Direction => _b - _a;
        /// <summary>
        /// Only X and Y of the four end points are used, and the point found always has Z of 0.
        /// Both entities are treated as unbounded lines, so two segments that meet only when
        /// extended still give a point. AutoCAD intersects in 3D and keeps to segment ends.
        /// </summary>
        public Point3d[] IntersectWith(LinearEntity3d other)
        {
            double x1 = _a.X, y1 = _a.Y, x2 = _b.X, y2 = _b.Y, x3 = other._a.X, y3 = other._a.Y, x4 = other._b.X, y4 = other._b.Y;
            double d = (x1 - x2) * (y3 - y4) - (y1 - y2) * (x3 - x4);
            if (Math.Abs(d) < 1e-12) return null;
            double t = ((x1 - x3) * (y3 - y4) - (y1 - y3) * (x3 - x4)) / d;
            return new[] { new Point3d(x1 + t * (x2 - x1), y1 + t * (y2 - y1), 0) };
        }
    }

    [Serializable]
    public class Line3d : LinearEntity3d
    {
        public Line3d(Point3d a, Point3d b) : base(a, b) { }
        public Line3d(Point3d a, Vector3d dir) : base(a, a + dir) { }
    }

    [Serializable]
    public class LineSegment3d : LinearEntity3d
    {
        public LineSegment3d(Point3d a, Point3d b) : base(a, b) { }
        public double Length => StartPoint.DistanceTo(EndPoint);
        public Point3d MidPoint => new Point3d((StartPoint.X + EndPoint.X) / 2, (StartPoint.Y + EndPoint.Y) / 2, (StartPoint.Z + EndPoint.Z) / 2);
    }

    [Serializable]
    public class LineSegment2d
    {
        public LineSegment2d(Point2d a, Point2d b) { StartPoint = a; EndPoint = b; }
        public Point2d StartPoint { get; }
        public Point2d EndPoint { get; }
        public double Length => StartPoint.GetDistanceTo(EndPoint);
        public Point2d MidPoint => new Point2d((StartPoint.X + EndPoint.X) / 2, (StartPoint.Y + EndPoint.Y) / 2);
    }

    [Serializable]
    public class CircularArc3d : Curve3d
    {
        public CircularArc3d(Point3d center, Vector3d normal, double radius) : this(center, normal, Vector3d.XAxis, radius, 0, 2 * Math.PI) { }
        public CircularArc3d(Point3d center, Vector3d normal, Vector3d refVec, double radius, double startAngle, double endAngle)
        { Center = center; Normal = normal; ReferenceVector = refVec; Radius = radius; StartAngle = startAngle; EndAngle = endAngle; }
        public CircularArc3d(Point3d start, Point3d mid, Point3d end)
        {
            // circle through three points (in the XY plane)
            double ax = start.X, ay = start.Y, bx = mid.X, by = mid.Y, cx = end.X, cy = end.Y;
            double d = 2 * (ax * (by - cy) + bx * (cy - ay) + cx * (ay - by));
            double ux = ((ax * ax + ay * ay) * (by - cy) + (bx * bx + by * by) * (cy - ay) + (cx * cx + cy * cy) * (ay - by)) / d;
            double uy = ((ax * ax + ay * ay) * (cx - bx) + (bx * bx + by * by) * (ax - cx) + (cx * cx + cy * cy) * (bx - ax)) / d;
            Center = new Point3d(ux, uy, start.Z);
            Radius = Center.DistanceTo(start);
            double s = Math.Atan2(ay - uy, ax - ux), m = Math.Atan2(by - uy, bx - ux), e = Math.Atan2(cy - uy, cx - ux);
            double Norm(double a) { while (a < 0) a += 2 * Math.PI; while (a >= 2 * Math.PI) a -= 2 * Math.PI; return a; }
            double sm = Norm(m - s), se = Norm(e - s);
            if (sm <= se) { Normal = Vector3d.ZAxis; StartAngle = 0; EndAngle = se; ReferenceVector = start - Center; }
            else { Normal = -Vector3d.ZAxis; StartAngle = 0; EndAngle = 2 * Math.PI - se; ReferenceVector = start - Center; }
        }
        public Point3d Center { get; }
        public Vector3d Normal { get; }
        public Vector3d ReferenceVector { get; }
        public double Radius { get; }
        public double StartAngle { get; }
        public double EndAngle { get; }
        private Point3d At(double a)
        {
            var r = ReferenceVector.GetNormal();
            if (r.Length == 0) r = Vector3d.XAxis;
            var y = Normal.GetNormal().CrossProduct(r);
            return Center + r * (Radius * Math.Cos(a)) + y * (Radius * Math.Sin(a));
        }
        public override Point3d StartPoint => At(StartAngle);
        public override Point3d EndPoint => At(EndAngle);
    }

    [Serializable]
    public class Point3dCollection : System.Collections.ObjectModel.Collection<Point3d>
    {
        public Point3dCollection() { }
        public Point3dCollection(Point3d[] points) { foreach (var p in points) Add(p); }
        public new int Add(Point3d p) { base.Add(p); return Count - 1; }
    }

    [Serializable]
    public class Point2dCollection : System.Collections.ObjectModel.Collection<Point2d>
    {
        public Point2dCollection() { }
        public Point2dCollection(Point2d[] points) { foreach (var p in points) Add(p); }
        public new int Add(Point2d p) { base.Add(p); return Count - 1; }
    }
}
