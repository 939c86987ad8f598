// Stand-in for the host's geometry library (Autodesk.AutoCAD.Geometry): plain value types, real arithmetic.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Autodesk.AutoCAD.Geometry
{
    public partial class Tolerance
    {
        public static Tolerance Global = new Tolerance(1e-10, 1e-10);
        public Tolerance(double equalVector, double equalPoint) { EqualVector = equalVector; EqualPoint = equalPoint; }
        public double EqualVector { get; }
        public double EqualPoint { get; }
    }

    public partial struct Point3d
    {
        public double X, Y, Z;
        public Point3d(double x, double y, double z) { X = x; Y = y; Z = z; }
        public Point3d(double[] xyz) : this(xyz[0], xyz[1], xyz.Length > 2 ? xyz[2] : 0) { }
        public static Point3d Origin => new Point3d(0, 0, 0);
        public double this[int i] => i == 0 ? X : i == 1 ? Y : Z;
        public double DistanceTo(Point3d p) => Math.Sqrt((X - p.X) * (X - p.X) + (Y - p.Y) * (Y - p.Y) + (Z - p.Z) * (Z - p.Z));
        public Vector3d GetVectorTo(Point3d p) => new Vector3d(p.X - X, p.Y - Y, p.Z - Z);
        public Vector3d GetAsVector() => new Vector3d(X, Y, Z);
        public Point3d Add(Vector3d v) => new Point3d(X + v.X, Y + v.Y, Z + v.Z);
        public Point3d Subtract(Vector3d v) => new Point3d(X - v.X, Y - v.Y, Z - v.Z);
        public Point3d MultiplyBy(double f) => new Point3d(X * f, Y * f, Z * f);
        public Point3d DivideBy(double f) => new Point3d(X / f, Y / f, Z / f);
        public Point3d TransformBy(Matrix3d m) => m.Apply(this);
        /// <summary>
        /// The plane argument is ignored and Z is dropped, so this gives the world X and Y. AutoCAD
        /// instead gives the point's coordinates in the plane's own 2D system.
        /// </summary>
        public Point2d Convert2d(Plane plane) => new Point2d(X, Y);
        public bool IsEqualTo(Point3d p) => DistanceTo(p) <= Tolerance.Global.EqualPoint;
        public bool IsEqualTo(Point3d p, Tolerance t) => DistanceTo(p) <= t.EqualPoint;
        public double[] ToArray() => new[] { X, Y, Z };
        public static Point3d operator +(Point3d p, Vector3d v) => p.Add(v);
        public static Point3d operator -(Point3d p, Vector3d v) => p.Subtract(v);
        public static Vector3d operator -(Point3d a, Point3d b) => b.GetVectorTo(a);
        public static Point3d operator *(Point3d p, double f) => p.MultiplyBy(f);
        public static Point3d operator *(Matrix3d m, Point3d p) => m.Apply(p);
        public static bool operator ==(Point3d a, Point3d b) => a.X == b.X && a.Y == b.Y && a.Z == b.Z;
        public static bool operator !=(Point3d a, Point3d b) => !(a == b);
        public override bool Equals(object o) => o is Point3d p && p == this;
        public override int GetHashCode() => X.GetHashCode() ^ (Y.GetHashCode() * 7) ^ (Z.GetHashCode() * 13);
        public override string ToString() => "(" + Fmt(X) + "," + Fmt(Y) + "," + Fmt(Z) + ")";
        /// <summary>
        /// The provider is ignored, and the text is always invariant-culture round-trip text.
        /// AutoCAD formats the numbers with the given provider.
        /// </summary>
        public string ToString(IFormatProvider p) => ToString();
        internal static string Fmt(double d) => d.ToString("R", CultureInfo.InvariantCulture);
    }

    public partial struct Point2d
    {
        public double X, Y;
        public Point2d(double x, double y) { X = x; Y = y; }
        public static Point2d Origin => new Point2d(0, 0);
        public double this[int i] => i == 0 ? X : Y;
        public double GetDistanceTo(Point2d p) => Math.Sqrt((X - p.X) * (X - p.X) + (Y - p.Y) * (Y - p.Y));
        public Vector2d GetVectorTo(Point2d p) => new Vector2d(p.X - X, p.Y - Y);
        public Point2d Add(Vector2d v) => new Point2d(X + v.X, Y + v.Y);
        public Point2d Subtract(Vector2d v) => new Point2d(X - v.X, Y - v.Y);
        public bool IsEqualTo(Point2d p) => GetDistanceTo(p) <= Tolerance.Global.EqualPoint;
        public bool IsEqualTo(Point2d p, Tolerance t) => GetDistanceTo(p) <= t.EqualPoint;
        public static bool operator ==(Point2d a, Point2d b) => a.X == b.X && a.Y == b.Y;
        public static bool operator !=(Point2d a, Point2d b) => !(a == b);
        public override bool Equals(object o) => o is Point2d p && p == this;
        public override int GetHashCode() => X.GetHashCode() ^ (Y.GetHashCode() * 7);
        public override string ToString() => "(" + Point3d.Fmt(X) + "," + Point3d.Fmt(Y) + ")";
    }

    public partial struct Vector3d
    {
        public double X, Y, Z;
        public Vector3d(double x, double y, double z) { X = x; Y = y; Z = z; }
        public static Vector3d XAxis => new Vector3d(1, 0, 0);
        public static Vector3d YAxis => new Vector3d(0, 1, 0);
        public static Vector3d ZAxis => new Vector3d(0, 0, 1);
        public double Length => Math.Sqrt(X * X + Y * Y + Z * Z);
        public Vector3d GetNormal() { var l = Length; return l == 0 ? this : new Vector3d(X / l, Y / l, Z / l); }
        public Vector3d MultiplyBy(double f) => new Vector3d(X * f, Y * f, Z * f);
        public Vector3d Negate() => new Vector3d(-X, -Y, -Z);
        public double DotProduct(Vector3d v) => X * v.X + Y * v.Y + Z * v.Z;
        public Vector3d CrossProduct(Vector3d v) => new Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X);
        public double GetAngleTo(Vector3d v) { var d = Length * v.Length; return d == 0 ? 0 : Math.Acos(Math.Max(-1, Math.Min(1, DotProduct(v) / d))); }
        /// <summary>
        /// The plane is ignored. The angle is measured in the world XY plane from the X axis and
        /// kept in 0 to 2π. AutoCAD measures it in the given plane, from that plane's own X axis.
        /// </summary>
        public double AngleOnPlane(Plane p) { var a = Math.Atan2(Y, X); return a < 0 ? a + 2 * Math.PI : a; }
        public Vector3d GetPerpendicularVector() => new Vector3d(-Y, X, 0);
        public Vector3d TransformBy(Matrix3d m) => m.Apply(new Point3d(X, Y, Z)) - m.Apply(Point3d.Origin);
        public static Vector3d operator *(Vector3d v, double f) => v.MultiplyBy(f);
        public static Vector3d operator *(double f, Vector3d v) => v.MultiplyBy(f);
        public static Vector3d operator +(Vector3d a, Vector3d b) => new Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z);
        public static Vector3d operator -(Vector3d a, Vector3d b) => new Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z);
        public static Vector3d operator -(Vector3d a) => a.Negate();
    }

    public partial struct Vector2d
    {
        public double X, Y;
        public Vector2d(double x, double y) { X = x; Y = y; }
        public double Length => Math.Sqrt(X * X + Y * Y);
        public double Angle { get { var a = Math.Atan2(Y, X); return a < 0 ? a + 2 * Math.PI : a; } }
        public Vector2d GetNormal() { var l = Length; return l == 0 ? this : new Vector2d(X / l, Y / l); }
        public Vector2d MultiplyBy(double f) => new Vector2d(X * f, Y * f);
    }

    public partial class Plane
    {
        public Plane() { }
        /// <summary>
        /// Empty body: the origin and normal are discarded, whereas AutoCAD's Plane keeps them.
        /// This matters only to Convert2d and AngleOnPlane here, and both ignore the plane anyway.
        /// </summary>
        public Plane(Point3d origin, Vector3d normal) { }
    }

    /// <summary>Affine 4x4 matrix, row major.</summary>
    public partial struct Matrix3d
    {
        double[] m;
        Matrix3d(double[] v) { m = v; }
        double[] M => m ?? (m = new double[] { 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1 });
        public static Matrix3d Identity => new Matrix3d(null);
        public double this[int r, int c] => M[r * 4 + c];
        public static Matrix3d Displacement(Vector3d v) => new Matrix3d(new double[] { 1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z, 0, 0, 0, 1 });
        public static Matrix3d Scaling(double f, Point3d c) => new Matrix3d(new double[] { f, 0, 0, c.X * (1 - f), 0, f, 0, c.Y * (1 - f), 0, 0, f, c.Z * (1 - f), 0, 0, 0, 1 });
        /// <summary>Rotation about an axis through a point (only the Z axis direction sign is used for plan rotation, any axis for the general case).</summary>
        public static Matrix3d Rotation(double a, Vector3d axis, Point3d c)
        {
            var u = axis.GetNormal(); double cs = Math.Cos(a), sn = Math.Sin(a), t = 1 - cs;
            var r = new double[] {
                t*u.X*u.X+cs, t*u.X*u.Y-sn*u.Z, t*u.X*u.Z+sn*u.Y, 0,
                t*u.X*u.Y+sn*u.Z, t*u.Y*u.Y+cs, t*u.Y*u.Z-sn*u.X, 0,
                t*u.X*u.Z-sn*u.Y, t*u.Y*u.Z+sn*u.X, t*u.Z*u.Z+cs, 0, 0, 0, 0, 1 };
            return Displacement(c.GetAsVector()).PostMultiplyBy(new Matrix3d(r)).PostMultiplyBy(Displacement(c.GetAsVector().Negate()));
        }
        public Matrix3d PostMultiplyBy(Matrix3d o)
        {
            var a = M; var b = o.M; var r = new double[16];
            for (int i = 0; i < 4; i++) for (int j = 0; j < 4; j++) { double s = 0; for (int k = 0; k < 4; k++) s += a[i * 4 + k] * b[k * 4 + j]; r[i * 4 + j] = s; }
            return new Matrix3d(r);
        }
        public Matrix3d PreMultiplyBy(Matrix3d o) => o.PostMultiplyBy(this);
        public static Matrix3d operator *(Matrix3d a, Matrix3d b) => a.PostMultiplyBy(b);
        internal Point3d Apply(Point3d p)
        {
            var a = M;
            return new Point3d(a[0] * p.X + a[1] * p.Y + a[2] * p.Z + a[3], a[4] * p.X + a[5] * p.Y + a[6] * p.Z + a[7], a[8] * p.X + a[9] * p.Y + a[10] * p.Z + a[11]);
        }
        /// <summary>Uniform scale factor of the matrix (length of the transformed X axis).</summary>
        internal double ScaleFactor => Math.Sqrt(M[0] * M[0] + M[4] * M[4] + M[8] * M[8]);
    }

    public partial struct Scale3d
    {
        public double X, Y, Z;
        public Scale3d(double f) { X = Y = Z = f; }
        public Scale3d(double x, double y, double z) { X = x; Y = y; Z = z; }
    }

    public partial class Point3dCollection : List<Point3d>
    {
        public Point3dCollection() { }
        public Point3dCollection(Point3d[] pts) : base(pts) { }
    }

    public partial class Point2dCollection : List<Point2d>
    {
        public Point2dCollection() { }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    using Autodesk.AutoCAD.Geometry;

    /// <summary>Axis-aligned box. A new one is empty (inverted), so that AddPoint starts at the first point.</summary>
    public partial struct Extents3d
    {
        Point3d min, max; bool set;
        public Extents3d(Point3d min, Point3d max) { this.min = min; this.max = max; set = true; }
        public Point3d MinPoint => set ? min : new Point3d(double.MaxValue, double.MaxValue, double.MaxValue);
        public Point3d MaxPoint => set ? max : new Point3d(double.MinValue, double.MinValue, double.MinValue);
        public void AddPoint(Point3d p)
        {
            if (!set) { min = max = p; set = true; return; }
            min = new Point3d(Math.Min(min.X, p.X), Math.Min(min.Y, p.Y), Math.Min(min.Z, p.Z));
            max = new Point3d(Math.Max(max.X, p.X), Math.Max(max.Y, p.Y), Math.Max(max.Z, p.Z));
        }
        public void AddExtents(Extents3d e) { if (e.set) { AddPoint(e.min); AddPoint(e.max); } }
        public void Set(Point3d a, Point3d b) { set = false; AddPoint(a); AddPoint(b); }
        public void TransformBy(Matrix3d m) { if (set) { var a = min.TransformBy(m); var b = max.TransformBy(m); Set(a, b); } }
        public override string ToString() => "(" + MinPoint + "," + MaxPoint + ")";
    }
}

namespace Autodesk.AutoCAD.Geometry
{
    using Autodesk.AutoCAD.DatabaseServices;

    public partial class Curve3d { }
    public partial class Curve2d { }
    public partial class Curve2dCollection : List<Curve2d> { }

    public partial class LineSegment3d : Curve3d
    {
        public LineSegment3d(Point3d a, Point3d b) { StartPoint = a; EndPoint = b; }
        public Point3d StartPoint { get; }
        public Point3d EndPoint { get; }
        public Point3d MidPoint => new Point3d((StartPoint.X + EndPoint.X) / 2, (StartPoint.Y + EndPoint.Y) / 2, (StartPoint.Z + EndPoint.Z) / 2);
        public double Length => StartPoint.DistanceTo(EndPoint);
        public Vector3d Direction => StartPoint.GetVectorTo(EndPoint).GetNormal();
    }

    public partial class LineSegment2d : Curve2d
    {
        public LineSegment2d(Point2d a, Point2d b) { StartPoint = a; EndPoint = b; }
        public Point2d StartPoint { get; }
        public Point2d EndPoint { get; }
        public double Length => StartPoint.GetDistanceTo(EndPoint);
    }

    /// <summary>A circular arc given by its end points and bulge (as a polyline segment holds it).</summary>
    public partial class CircularArc3d : Curve3d
    {
        internal readonly Seg S;
        internal CircularArc3d(Seg s) { S = s; }
        /// <summary>
        /// The three points are treated as lying in the XY plane. Their Z values take no part in
        /// the bulge, and Normal comes out only as plus or minus Z. AutoCAD builds the arc in the
        /// plane through the three points, whatever its orientation.
        /// </summary>
        public CircularArc3d(Point3d a, Point3d m, Point3d b)
        {
            // bulge from the three points: the sweep is twice the inscribed angle at m
            var th = 2 * (Math.PI - Math.Abs(Math.Atan2((a.X - m.X) * (b.Y - m.Y) - (a.Y - m.Y) * (b.X - m.X), (a.X - m.X) * (b.X - m.X) + (a.Y - m.Y) * (b.Y - m.Y))));
            var ccw = (m.X - a.X) * (b.Y - a.Y) - (m.Y - a.Y) * (b.X - a.X) > 0;
            S = new Seg(a, b, (ccw ? 1 : -1) * Math.Tan(th / 4));
        }
        public Point3d StartPoint => S.A;
        public Point3d EndPoint => S.B;
        public Point3d Center => S.Center;
        public double Radius => S.Center.DistanceTo(S.A);
        public Vector3d Normal => S.Bulge >= 0 ? Vector3d.ZAxis : Vector3d.ZAxis.Negate();
        public double StartAngle => 0;
        public double EndAngle => Math.Abs(4 * Math.Atan(S.Bulge));
        public double Length => S.Length;
        public Point3d MidPoint => S.At(0.5);
    }

    public partial class CircularArc2d : Curve2d
    {
        readonly Seg s;
        internal CircularArc2d(Seg seg) { s = seg; }
        public Point2d StartPoint => new Point2d(s.A.X, s.A.Y);
        public Point2d EndPoint => new Point2d(s.B.X, s.B.Y);
        public Point2d Center => new Point2d(s.Center.X, s.Center.Y);
        public double Radius => s.Center.DistanceTo(s.A);
        public bool IsClockWise => s.Bulge < 0;
        public double StartAngle => Math.Atan2(s.A.Y - s.Center.Y, s.A.X - s.Center.X);
        public double EndAngle => Math.Atan2(s.B.Y - s.Center.Y, s.B.X - s.Center.X);
    }
}
