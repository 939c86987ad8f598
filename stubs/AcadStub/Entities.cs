// Stand-in for the host's entities (Autodesk.AutoCAD.DatabaseServices): plain data with real geometry.
// A Curve is described by its segments (lines and circular arcs), from which lengths, parameters, areas and
// extents are computed; the parameter of a polyline runs from 0 at its first vertex to n at its last.
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>
    /// Imitates AutoCAD drawing entities with property values held in a bag and curve geometry
    /// built from line and bulge-arc segments, from which lengths, parameters, areas, extents,
    /// splits and explodes are computed.
    /// </summary>
    public enum LineWeight { ByLayer = -1, ByBlock = -2, ByLineWeightDefault = -3, LineWeight000 = 0 }
    public enum Visibility { Visible = 0, Invisible = 1 }

    public partial class Entity : DBObject
    {
        public string Layer
        {
            get => Get<string>("0");
            set { if (Db != null && !((LayerTable)Db.Lookup(Db.LayerTableId.H)).Has(value)) throw new Runtime.Exception(ErrorStatus.KeyNotFound, "layer " + value); Set(value); }
        }
        public ObjectId LayerId
        {
            get => Db == null ? ObjectId.Null : ((LayerTable)Db.Lookup(Db.LayerTableId.H))[Layer];
            set => Layer = ((LayerTableRecord)value.GetObject(OpenMode.ForRead)).Name;
        }
        public Color Color { get => Get(Color.FromColorIndex(ColorMethod.ByLayer, 256)); set => Set(value); }
        public int ColorIndex { get => Color.ColorIndex; set => Color = Color.FromColorIndex(ColorMethod.ByAci, (short)value); }
        public string Linetype { get => Get<string>("ByLayer"); set => Set(value); }
        public ObjectId LinetypeId { get; set; }
        public double LinetypeScale { get => Get(1.0); set => Set(value); }
        public LineWeight LineWeight { get => Get(LineWeight.ByLayer); set => Set(value); }
        public bool Visible { get => Get(true); set => Set(value); }
        public ObjectId BlockId => OwnerId;
        public string BlockName => OwnerId.IsNull ? "" : ((BlockTableRecord)Db.Lookup(OwnerId.H)).Name;
        public bool Highlighted { get => Get<bool>(); private set => Bag["Highlighted"] = value; }
        public void Highlight() => Highlighted = true;
        public void Unhighlight() => Highlighted = false;
        /// <summary>
        /// Does nothing in this stub, while AutoCAD's Entity.Draw redraws the entity on screen.
        /// </summary>
        public void Draw() { }
        /// <summary>
        /// Ignores its argument and does nothing in this stub, unlike AutoCAD, where it flags the
        /// entity's graphics for update.
        /// </summary>
        public void RecordGraphicsModified(bool b) { }
        public void SetDatabaseDefaults() => SetDatabaseDefaults(Db ?? HostApplicationServices.WorkingDatabase);
        public void SetDatabaseDefaults(Database db)
        {
            if (db == null) return;
            Bag["Layer"] = ((LayerTableRecord)db.Lookup(db.Clayer.H)).Name; Bag["Color"] = Color.FromColorIndex(ColorMethod.ByLayer, 256);
            Bag["Linetype"] = "ByLayer"; Bag["LineWeight"] = LineWeight.ByLayer;
        }
        public void SetPropertiesFrom(Entity e) { foreach (var k in new[] { "Layer", "Color", "Linetype", "LineWeight", "LinetypeScale" }) if (e.Bag.ContainsKey(k)) Bag[k] = e.Bag[k]; }
        /// <summary>Points that bound the entity; the extents are computed from them.</summary>
        internal virtual IEnumerable<Point3d> BoundPoints() => Enumerable.Empty<Point3d>();
        public virtual Extents3d GeometricExtents
        {
            get
            {
                var e = new Extents3d(); bool any = false;
                foreach (var p in BoundPoints()) { e.AddPoint(p); any = true; }
                if (!any) throw new Runtime.Exception(ErrorStatus.InvalidInput, "no extents");
                return e;
            }
        }
        public virtual Extents3d? Bounds { get { try { return GeometricExtents; } catch (Runtime.Exception) { return null; } } }
        /// <summary>
        /// Only checks write access in this stub, so an entity without an override keeps its
        /// geometry. AutoCAD transforms every transformable entity.
        /// </summary>
        public virtual void TransformBy(Matrix3d m) { AssertWriteEnabled(); }
        public virtual Entity GetTransformedCopy(Matrix3d m) { var c = (Entity)Clone(); c.TransformBy(m); return c; }
        public virtual void Explode(DBObjectCollection items) { throw new Runtime.Exception(ErrorStatus.NotApplicable, GetType().Name + " cannot be exploded"); }
        /// <summary>
        /// Prints nothing in this stub, while AutoCAD's List writes the entity's properties to the
        /// command line.
        /// </summary>
        public void List() { }
    }

    /// <summary>One piece of a curve: a line, or a circular arc when Bulge is not 0 (bulge = tan(sweep/4), + counter-clockwise).</summary>
    public partial struct Seg
    {
        public Point3d A, B; public double Bulge;
        public Seg(Point3d a, Point3d b, double bulge) { A = a; B = b; Bulge = bulge; }
        public double Length { get { var c = A.DistanceTo(B); if (Bulge == 0) return c; var th = 4 * Math.Atan(Math.Abs(Bulge)); return th * c / (2 * Math.Sin(th / 2)); } }
        public Point3d Center
        {
            get
            {
                var c = new Point2d(A.X, A.Y).GetDistanceTo(new Point2d(B.X, B.Y)); var th = 4 * Math.Atan(Bulge);
                var r = c / (2 * Math.Sin(th / 2)); var mx = (A.X + B.X) / 2; var my = (A.Y + B.Y) / 2;
                var h = r * Math.Cos(th / 2); var ux = (B.X - A.X) / c; var uy = (B.Y - A.Y) / c;
                return new Point3d(mx - uy * h, my + ux * h, A.Z);
            }
        }
        public Point3d At(double f)
        {
            if (Bulge == 0) return new Point3d(A.X + (B.X - A.X) * f, A.Y + (B.Y - A.Y) * f, A.Z + (B.Z - A.Z) * f);
            var c = Center; var th = 4 * Math.Atan(Bulge); var a0 = Math.Atan2(A.Y - c.Y, A.X - c.X); var r = Math.Sqrt((A.X - c.X) * (A.X - c.X) + (A.Y - c.Y) * (A.Y - c.Y));
            var a = a0 + th * f; return new Point3d(c.X + r * Math.Cos(a), c.Y + r * Math.Sin(a), A.Z + (B.Z - A.Z) * f);
        }
        /// <summary>Fraction along the segment of the point closest to p.</summary>
        public double Closest(Point3d p)
        {
            if (Bulge == 0)
            {
                var dx = B.X - A.X; var dy = B.Y - A.Y; var dz = B.Z - A.Z; var l2 = dx * dx + dy * dy + dz * dz;
                return l2 == 0 ? 0 : Math.Max(0, Math.Min(1, ((p.X - A.X) * dx + (p.Y - A.Y) * dy + (p.Z - A.Z) * dz) / l2));
            }
            // an arc: the angle of p about the centre within the sweep, else the nearer end
            var c = Center; var th = Math.Abs(4 * Math.Atan(Bulge)); var tp = 2 * Math.PI;
            var a = (Math.Sign(Bulge) * (Math.Atan2(p.Y - c.Y, p.X - c.X) - Math.Atan2(A.Y - c.Y, A.X - c.X)) % tp + tp) % tp;
            return a <= th ? a / th : a - th < tp - a ? 1 : 0;
        }
        /// <summary>The piece from fraction f0 to f1 (a piece of an arc keeps its circle).</summary>
        public Seg Part(double f0, double f1) => new Seg(f0 == 0 ? A : At(f0), f1 == 1 ? B : At(f1), Math.Tan(Math.Atan(Bulge) * (f1 - f0)));
        /// <summary>A Line, or for an arc an Arc (which runs counter-clockwise).</summary>
        public Curve ToCurve()
        {
            if (Bulge == 0) return new Line(A, B);
            var c = Center; var r = c.DistanceTo(A); double a0 = Math.Atan2(A.Y - c.Y, A.X - c.X), a1 = Math.Atan2(B.Y - c.Y, B.X - c.X);
            return Bulge > 0 ? new Arc(c, r, a0, a1) : new Arc(c, r, a1, a0);
        }
    }

    public abstract partial class Curve : Entity
    {
        internal abstract List<Seg> Segs();
        /// <summary>
        /// The setter is ignored on curves that do not override it, whereas AutoCAD opens or closes
        /// curves that support it.
        /// </summary>
        public virtual bool Closed { get => false; set { } }
        public virtual bool IsPeriodic => false;
        /// <summary>
        /// The setters here and on the next line discard the value unless a subclass overrides
        /// them, while AutoCAD moves the curve's end.
        /// </summary>
        public virtual Point3d StartPoint { get { var s = Segs(); return s.Count == 0 ? Point3d.Origin : s[0].A; } set { } }
        public virtual Point3d EndPoint { get { var s = Segs(); return s.Count == 0 ? Point3d.Origin : s[s.Count - 1].B; } set { } }
        public virtual double StartParam => 0;
        public virtual double EndParam => Segs().Count;
        // parameter <-> (segment, fraction); overridden by curves whose parameter is a distance or an angle
        internal virtual double ToParam(int seg, double f) => seg + f;
        internal virtual void FromParam(double p, out int seg, out double f)
        {
            var n = Segs().Count; seg = Math.Max(0, Math.Min(n - 1, (int)Math.Floor(p))); f = p - seg;
        }
        public double Length => Segs().Sum(s => s.Length);
        public virtual double Area
        {
            get
            {
                var s = Segs(); if (s.Count == 0) return 0; double a = 0;
                foreach (var g in s) { a += (g.A.X * g.B.Y - g.B.X * g.A.Y) / 2; if (g.Bulge != 0) { var th = 4 * Math.Atan(g.Bulge); var c = g.A.DistanceTo(g.B); var r = c / (2 * Math.Sin(th / 2)); a += r * r * (th - Math.Sin(th)) / 2; } }
                var last = s[s.Count - 1].B; var first = s[0].A; a += (last.X * first.Y - first.X * last.Y) / 2;
                return Math.Abs(a);
            }
        }
        internal override IEnumerable<Point3d> BoundPoints()
        {
            foreach (var s in Segs()) { if (s.Bulge == 0) { yield return s.A; yield return s.B; } else for (int i = 0; i <= 32; i++) yield return s.At(i / 32.0); }
        }
        public Point3d GetPointAtParameter(double p) { FromParam(p, out var i, out var f); return Segs()[i].At(f); }
        public double GetDistanceAtParameter(double p) { FromParam(p, out var i, out var f); var s = Segs(); return s.Take(i).Sum(x => x.Length) + s[i].Length * f; }
        public double GetParameterAtDistance(double d)
        {
            var s = Segs(); double run = 0;
            for (int i = 0; i < s.Count; i++) { var l = s[i].Length; if (run + l >= d || i == s.Count - 1) return ToParam(i, l == 0 ? 0 : Math.Min(1, (d - run) / l)); run += l; }
            return 0;
        }
        public Point3d GetPointAtDist(double d) => GetPointAtParameter(GetParameterAtDistance(d));
        public double GetParameterAtPoint(Point3d p)
        {
            var s = Segs(); int bi = 0; double bf = 0, bd = double.MaxValue;
            for (int i = 0; i < s.Count; i++) { var f = s[i].Closest(p); var d = s[i].At(f).DistanceTo(p); if (d < bd - 1e-12) { bd = d; bi = i; bf = f; } }
            return ToParam(bi, bf);
        }
        public double GetDistAtPoint(Point3d p) => GetDistanceAtParameter(GetParameterAtPoint(p));
        /// <summary>
        /// The extend flag is ignored in this stub. AutoCAD, when it is true, also finds the
        /// closest point on the curve's extension.
        /// </summary>
        public Point3d GetClosestPointTo(Point3d p, bool extend) => GetPointAtParameter(GetParameterAtPoint(p));
        /// <summary>
        /// The direction is ignored in this stub, while AutoCAD projects the point onto the curve
        /// along that direction.
        /// </summary>
        public Point3d GetClosestPointTo(Point3d p, Vector3d dir, bool extend) => GetClosestPointTo(p, extend);
        public Vector3d GetFirstDerivative(double p)
        {
            FromParam(p, out var i, out var f); var s = Segs()[i];
            var a = s.At(Math.Max(0, f - 1e-6)); var b = s.At(Math.Min(1, f + 1e-6)); return a.GetVectorTo(b).GetNormal() * s.Length;
        }
        public Vector3d GetFirstDerivative(Point3d p) => GetFirstDerivative(GetParameterAtPoint(p));
        public override void Explode(DBObjectCollection items)
        {
            foreach (var s in Segs()) { var e = s.ToCurve(); e.SetPropertiesFrom(this); items.Add(e); }
        }
        /// <summary>The pieces between the points, of the curve's kind: Lines, Arcs, Polylines (their vertices and bulges
        /// between the points) or Polyline3ds; any other curve gives 3-D polylines through 17 points.</summary>
        public DBObjectCollection GetSplitCurves(Point3dCollection pts)
        {
            var ps = pts.Select(GetParameterAtPoint).Concat(new[] { StartParam, EndParam }).Distinct().OrderBy(x => x).ToList();
            var r = new DBObjectCollection(); var s = Segs();
            for (int k = 0; k + 1 < ps.Count; k++)
            {
                FromParam(ps[k], out var i0, out var f0); FromParam(ps[k + 1], out var i1, out var f1); if (f1 == 0 && i1 > i0) { i1--; f1 = 1; }
                var g = Enumerable.Range(i0, i1 - i0 + 1).Select(i => s[i].Part(i == i0 ? f0 : 0, i == i1 ? f1 : 1)).ToList();
                var v = g.Select(x => x.A).Concat(new[] { g[g.Count - 1].B }).ToList();
                Curve c;
                if (this is Line || this is Arc) c = g[0].ToCurve();
                else if (this is Polyline) { var pl = new Polyline { Elevation = v[0].Z }; for (int j = 0; j < v.Count; j++) pl.Verts.Add(new PolyVertex(new Point2d(v[j].X, v[j].Y), j < g.Count ? g[j].Bulge : 0, 0, 0)); c = pl; }
                else c = new Polyline3d(Poly3dType.SimplePoly, new Point3dCollection((this is Polyline3d ? v : Enumerable.Range(0, 17).Select(j => GetPointAtParameter(ps[k] + (ps[k + 1] - ps[k]) * j / 16))).ToArray()), false);
                c.SetPropertiesFrom(this); r.Add(c);
            }
            return r;
        }
        public virtual void ReverseCurve() { }
    }

    public partial class Line : Curve
    {
        public Line() { }
        public Line(Point3d a, Point3d b) { Bag["StartPoint"] = a; Bag["EndPoint"] = b; }
        public override Point3d StartPoint { get => Get<Point3d>(); set => Set(value); }
        public override Point3d EndPoint { get => Get<Point3d>(); set => Set(value); }
        public Vector3d Delta => StartPoint.GetVectorTo(EndPoint);
        public double Angle => new Vector3d(Delta.X, Delta.Y, 0).AngleOnPlane(null);
        internal override List<Seg> Segs() => new List<Seg> { new Seg(StartPoint, EndPoint, 0) };
        internal override double ToParam(int seg, double f) => f * Length;
        internal override void FromParam(double p, out int seg, out double f) { seg = 0; var l = Length; f = l == 0 ? 0 : p / l; }
        public override double EndParam => Length;
        public override void TransformBy(Matrix3d m) { base.TransformBy(m); StartPoint = StartPoint.TransformBy(m); EndPoint = EndPoint.TransformBy(m); }
    }

    public partial class Circle : Curve
    {
        public Circle() { }
        /// <summary>
        /// The normal is ignored in this stub, and Normal below is always the Z axis, unlike
        /// AutoCAD, which keeps the given normal.
        /// </summary>
        public Circle(Point3d c, Vector3d normal, double r) { Bag["Center"] = c; Bag["Radius"] = r; }
        public Point3d Center { get => Get<Point3d>(); set => Set(value); }
        public double Radius { get => Get<double>(); set => Set(value); }
        public double Diameter => 2 * Radius;
        public Vector3d Normal => Vector3d.ZAxis;
        public override bool Closed => true;
        public override double Area => Math.PI * Radius * Radius;
        internal override List<Seg> Segs()
        {
            var c = Center; var r = Radius;
            var a = new Point3d(c.X + r, c.Y, c.Z); var b = new Point3d(c.X - r, c.Y, c.Z);
            return new List<Seg> { new Seg(a, b, 1), new Seg(b, a, 1) };
        }
        internal override double ToParam(int seg, double f) => (seg + f) * Math.PI;
        internal override void FromParam(double p, out int seg, out double f) { var t = p / Math.PI; seg = Math.Min(1, (int)Math.Floor(t)); f = t - seg; }
        public override double EndParam => 2 * Math.PI;
        public override void TransformBy(Matrix3d m) { base.TransformBy(m); Center = Center.TransformBy(m); Radius *= m.ScaleFactor; }
    }

    /// <summary>A counter-clockwise arc from StartAngle to EndAngle (radians); its parameter is the angle.</summary>
    public partial class Arc : Curve
    {
        public Arc() { }
        public Arc(Point3d c, double r, double a0, double a1) { Bag["Center"] = c; Bag["Radius"] = r; Bag["StartAngle"] = Norm(a0); Bag["EndAngle"] = Norm(a1); }
        /// <summary>
        /// The normal is dropped in this stub, so every arc lies in a plane parallel to XY. AutoCAD
        /// keeps the normal.
        /// </summary>
        public Arc(Point3d c, Vector3d normal, double r, double a0, double a1) : this(c, r, a0, a1) { }
        static double Norm(double a) { a %= 2 * Math.PI; return a < 0 ? a + 2 * Math.PI : a; }
        public Point3d Center { get => Get<Point3d>(); set => Set(value); }
        public double Radius { get => Get<double>(); set => Set(value); }
        public double StartAngle { get => Get<double>(); set => Set(Norm(value)); }
        public double EndAngle { get => Get<double>(); set => Set(Norm(value)); }
        public Vector3d Normal => Vector3d.ZAxis;
        public double TotalAngle { get { var t = EndAngle - StartAngle; return t <= 0 ? t + 2 * Math.PI : t; } }
        public double ArcLength => TotalAngle * Radius;
        Point3d At(double a) => new Point3d(Center.X + Radius * Math.Cos(a), Center.Y + Radius * Math.Sin(a), Center.Z);
        public override Point3d StartPoint => At(StartAngle);
        public override Point3d EndPoint => At(EndAngle);
        internal override List<Seg> Segs() => new List<Seg> { new Seg(StartPoint, EndPoint, Math.Tan(TotalAngle / 4)) };
        public override double StartParam => StartAngle;
        public override double EndParam => StartAngle + TotalAngle;
        internal override double ToParam(int seg, double f) => StartAngle + f * TotalAngle;
        internal override void FromParam(double p, out int seg, out double f) { seg = 0; f = (p - StartAngle) / TotalAngle; }
        public override void TransformBy(Matrix3d m)
        {
            base.TransformBy(m); var s = StartPoint.TransformBy(m); var c = Center.TransformBy(m);
            var rot = Math.Atan2(s.Y - c.Y, s.X - c.X) - StartAngle; var t = TotalAngle;
            Center = c; Radius *= m.ScaleFactor; StartAngle += rot; EndAngle = StartAngle + t;
        }
    }

    /// <summary>One vertex of a light-weight polyline.</summary>
    public partial struct PolyVertex
    {
        public Point2d Pt; public double Bulge, StartWidth, EndWidth;
        public PolyVertex(Point2d p, double b, double sw, double ew) { Pt = p; Bulge = b; StartWidth = sw; EndWidth = ew; }
    }

    public enum SegmentType { Line = 0, Arc = 1, Coincident = 2, Point = 3, Empty = 4 }

    [DxfName("LWPOLYLINE")]
    public partial class Polyline : Curve
    {
        public Polyline() { }
        public Polyline(int n) { }
        internal List<PolyVertex> Verts => List<PolyVertex>("Verts");
        public int NumberOfVertices => Verts.Count;
        public override bool Closed { get => Get<bool>(); set => Set(value); }
        public double Elevation { get => Get<double>(); set => Set(value); }
        public double Thickness { get => Get<double>(); set => Set(value); }
        public double ConstantWidth { get => Get<double>(); set => Set(value); }
        public Vector3d Normal => Vector3d.ZAxis;
        public bool HasBulges => Verts.Any(v => v.Bulge != 0);
        public bool IsOnlyLines => !HasBulges;
        public void AddVertexAt(int i, Point2d p, double bulge, double sw, double ew) { AssertWriteEnabled(); Verts.Insert(i, new PolyVertex(p, bulge, sw, ew)); }
        public void RemoveVertexAt(int i) { AssertWriteEnabled(); Verts.RemoveAt(i); }
        public Point2d GetPoint2dAt(int i) => Verts[i].Pt;
        public Point3d GetPoint3dAt(int i) => new Point3d(Verts[i].Pt.X, Verts[i].Pt.Y, Elevation);
        public void SetPointAt(int i, Point2d p) { AssertWriteEnabled(); var v = Verts[i]; v.Pt = p; Verts[i] = v; }
        public double GetBulgeAt(int i) => Verts[i].Bulge;
        public void SetBulgeAt(int i, double b) { AssertWriteEnabled(); var v = Verts[i]; v.Bulge = b; Verts[i] = v; }
        public double GetStartWidthAt(int i) => Verts[i].StartWidth;
        public double GetEndWidthAt(int i) => Verts[i].EndWidth;
        public void SetStartWidthAt(int i, double w) { AssertWriteEnabled(); var v = Verts[i]; v.StartWidth = w; Verts[i] = v; }
        public void SetEndWidthAt(int i, double w) { AssertWriteEnabled(); var v = Verts[i]; v.EndWidth = w; Verts[i] = v; }
        public SegmentType GetSegmentType(int i) => i >= Verts.Count || (!Closed && i == Verts.Count - 1) ? SegmentType.Empty : Verts[i].Bulge == 0 ? SegmentType.Line : SegmentType.Arc;
        public LineSegment3d GetLineSegmentAt(int i) { var s = Segs()[i]; return new LineSegment3d(s.A, s.B); }
        public LineSegment2d GetLineSegment2dAt(int i) { var s = Segs()[i]; return new LineSegment2d(new Point2d(s.A.X, s.A.Y), new Point2d(s.B.X, s.B.Y)); }
        public CircularArc3d GetArcSegmentAt(int i) { var s = Segs()[i]; return new CircularArc3d(s); }
        public CircularArc2d GetArcSegment2dAt(int i) { var s = Segs()[i]; return new CircularArc2d(s); }
        internal override List<Seg> Segs()
        {
            var r = new List<Seg>(); var v = Verts; int n = v.Count;
            for (int i = 0; i + 1 < n || (Closed && i < n && n > 1); i++)
            {
                var a = v[i]; var b = v[(i + 1) % n];
                r.Add(new Seg(new Point3d(a.Pt.X, a.Pt.Y, Elevation), new Point3d(b.Pt.X, b.Pt.Y, Elevation), a.Bulge));
            }
            return r;
        }
        internal override IEnumerable<Point3d> BoundPoints() => Verts.Count == 1 ? new[] { GetPoint3dAt(0) } : base.BoundPoints();
        public override double EndParam => Closed ? Verts.Count : Math.Max(0, Verts.Count - 1);
        public override void TransformBy(Matrix3d m)
        {
            base.TransformBy(m); var el = Elevation;
            for (int i = 0; i < Verts.Count; i++) { var v = Verts[i]; var p = new Point3d(v.Pt.X, v.Pt.Y, el).TransformBy(m); v.Pt = new Point2d(p.X, p.Y); Verts[i] = v; }
            if (Verts.Count > 0) Elevation = new Point3d(0, 0, el).TransformBy(m).Z;
        }
        public override void ReverseCurve()
        {
            AssertWriteEnabled(); var v = Verts; var n = v.Count; var r = new List<PolyVertex>();
            for (int i = n - 1; i >= 0; i--) { var b = i > 0 ? -v[i - 1].Bulge : 0; r.Add(new PolyVertex(v[i].Pt, b, v[i].EndWidth, v[i].StartWidth)); }
            v.Clear(); v.AddRange(r);
        }
    }

    [DxfName("POLYLINE")]
    public partial class Polyline3d : Curve
    {
        public Polyline3d() { }
        /// <summary>
        /// The polyline type is ignored in this stub, and PolyType always gives SimplePoly, while
        /// AutoCAD keeps the spline type.
        /// </summary>
        public Polyline3d(Poly3dType t, Point3dCollection pts, bool closed) { Pts.AddRange(pts); Bag["Closed"] = closed; }
        internal List<Point3d> Pts => List<Point3d>("Pts");
        public override bool Closed { get => Get<bool>(); set => Set(value); }
        public Poly3dType PolyType => Poly3dType.SimplePoly;
        internal override List<Seg> Segs()
        {
            var r = new List<Seg>(); var p = Pts; int n = p.Count;
            for (int i = 0; i + 1 < n || (Closed && i < n && n > 1); i++) r.Add(new Seg(p[i], p[(i + 1) % n], 0));
            return r;
        }
        public override double EndParam => Closed ? Pts.Count : Math.Max(0, Pts.Count - 1);
        /// <summary>Adds a vertex at the end (the vertex object is not kept as a separate database object).</summary>
        public ObjectId AppendVertex(PolylineVertex3d v) { AssertWriteEnabled(); Pts.Add(v.Position); return ObjectId.Null; }
        public override void TransformBy(Matrix3d m) { base.TransformBy(m); for (int i = 0; i < Pts.Count; i++) Pts[i] = Pts[i].TransformBy(m); }
        public override void ReverseCurve() { AssertWriteEnabled(); Pts.Reverse(); }
    }
    public enum Poly3dType { SimplePoly = 0, QuadSplinePoly = 1, CubicSplinePoly = 2 }
    public partial class PolylineVertex3d : Entity
    {
        public PolylineVertex3d() { }
        public PolylineVertex3d(Point3d p) { Bag["Position"] = p; }
        public Point3d Position { get => Get<Point3d>(); set => Set(value); }
    }

    [DxfName("POINT")]
    public partial class DBPoint : Entity
    {
        public DBPoint() { }
        public DBPoint(Point3d p) { Bag["Position"] = p; }
        public Point3d Position { get => Get<Point3d>(); set => Set(value); }
        internal override IEnumerable<Point3d> BoundPoints() { yield return Position; }
        public override void TransformBy(Matrix3d m) { base.TransformBy(m); Position = Position.TransformBy(m); }
    }

    public enum TextHorizontalMode { TextLeft = 0, TextCenter = 1, TextRight = 2, TextAlign = 3, TextMid = 4, TextFit = 5 }
    public enum TextVerticalMode { TextBase = 0, TextBottom = 1, TextVerticalMid = 2, TextTop = 3 }
    public enum AttachmentPoint { TopLeft = 1, TopCenter = 2, TopRight = 3, MiddleLeft = 4, MiddleCenter = 5, MiddleRight = 6, BottomLeft = 7, BottomCenter = 8, BottomRight = 9, BaseLeft = 10, BaseCenter = 11, BaseRight = 12 }

    [DxfName("TEXT")]
    public partial class DBText : Entity
    {
        public string TextString { get => Get<string>(""); set => Set(value); }
        public Point3d Position { get => Get<Point3d>(); set => Set(value); }
        public Point3d AlignmentPoint { get => Get<Point3d>(); set => Set(value); }
        public double Height { get => Get(2.5); set => Set(value); }
        public double Rotation { get => Get<double>(); set => Set(value); }
        public double WidthFactor { get => Get(1.0); set => Set(value); }
        public ObjectId TextStyleId { get => Get<ObjectId>(); set => Set(value); }
        public TextHorizontalMode HorizontalMode { get => Get<TextHorizontalMode>(); set => Set(value); }
        public TextVerticalMode VerticalMode { get => Get<TextVerticalMode>(); set => Set(value); }
        public AttachmentPoint Justify { get => Get(AttachmentPoint.BaseLeft); set => Set(value); }
        /// <summary>
        /// Does nothing in this stub, so Position is not recomputed from AlignmentPoint for
        /// non-left justifications, as AutoCAD does.
        /// </summary>
        public void AdjustAlignment(Database db) { }
        internal override IEnumerable<Point3d> BoundPoints()
        {
            // Width is estimated as 0.8 of the height per character rather than measured from the
            // font, as AutoCAD does.
            var w = TextString.Length * Height * 0.8 * WidthFactor; var c = Math.Cos(Rotation); var s = Math.Sin(Rotation); var p = Position;
            yield return p; yield return new Point3d(p.X + w * c, p.Y + w * s, p.Z); yield return new Point3d(p.X - Height * s, p.Y + Height * c, p.Z);
        }
        public override void TransformBy(Matrix3d m) { base.TransformBy(m); Position = Position.TransformBy(m); AlignmentPoint = AlignmentPoint.TransformBy(m); }
    }

    [DxfName("MTEXT")]
    public partial class MText : Entity
    {
        public string Contents { get => Get<string>(""); set => Set(value); }
        /// <summary>The contents without format codes (\P becomes a line break; other codes up to ';' and braces are dropped).</summary>
        public string Text => System.Text.RegularExpressions.Regex.Replace(Contents.Replace("\\P", "\r\n"), @"\\[A-Za-z][^;\\]*;|[{}]", "");
        public Point3d Location { get => Get<Point3d>(); set => Set(value); }
        public double TextHeight { get => Get(2.5); set => Set(value); }
        public double Height { get => Get<double>(); set => Set(value); }
        public double Width { get => Get<double>(); set => Set(value); }
        public double Rotation { get => Get<double>(); set => Set(value); }
        public AttachmentPoint Attachment { get => Get(AttachmentPoint.TopLeft); set => Set(value); }
        public ObjectId TextStyleId { get => Get<ObjectId>(); set => Set(value); }
        /// <summary>
        /// Both sizes here are estimated from character and line counts rather than from font
        /// metrics, as AutoCAD computes them.
        /// </summary>
        public double ActualWidth => Text.Split('\n').Max(l => l.TrimEnd('\r').Length) * TextHeight * 0.8;
        public double ActualHeight => Text.Split('\n').Length * TextHeight * 1.6;
        public bool BackgroundFill { get => Get<bool>(); set => Set(value); }
        public bool UseBackgroundColor { get => Get<bool>(); set => Set(value); }
        public double BackgroundScaleFactor { get => Get(1.5); set => Set(value); }
        public void SetContentsRtf(string rtf) => Contents = System.Text.RegularExpressions.Regex.Replace(rtf, @"\{\\[^{}]*\}|\\[a-z]+-?\d* ?|[{}]", "").Trim();
        internal override IEnumerable<Point3d> BoundPoints()
        {
            var p = Location; var w = Width > 0 ? Width : ActualWidth;
            yield return p; yield return new Point3d(p.X + w, p.Y - ActualHeight, p.Z);
        }
        public override void TransformBy(Matrix3d m) { base.TransformBy(m); Location = Location.TransformBy(m); TextHeight *= m.ScaleFactor; }
        public override void Explode(DBObjectCollection items)
        {
            var y = Location.Y;
            foreach (var l in Text.Split('\n')) { var t = new DBText(); t.SetPropertiesFrom(this); t.TextString = l.TrimEnd('\r'); t.Position = new Point3d(Location.X, y - TextHeight, Location.Z); t.Height = TextHeight; items.Add(t); y -= TextHeight * 1.6; }
        }
    }

    [DxfName("INSERT")]
    public partial class BlockReference : Entity
    {
        public BlockReference() { }
        public BlockReference(Point3d p, ObjectId btr) { Bag["Position"] = p; Bag["BlockTableRecord"] = btr; }
        public Point3d Position { get => Get<Point3d>(); set => Set(value); }
        public ObjectId BlockTableRecord { get => Get<ObjectId>(); set => Set(value); }
        public ObjectId DynamicBlockTableRecord => BlockTableRecord;
        /// <summary>
        /// Always false in this stub, so a dynamic block reference is never reported, unlike
        /// AutoCAD.
        /// </summary>
        public bool IsDynamicBlock => false;
        public new string Name => BlockTableRecord.IsNull ? "" : ((BlockTableRecord)Db.Lookup(BlockTableRecord.H)).Name;
        public double Rotation { get => Get<double>(); set => Set(value); }
        public Scale3d ScaleFactors { get => Get(new Scale3d(1)); set => Set(value); }
        internal List<ObjectId> Atts => List<ObjectId>("Atts");
        internal protected override void Adopt(DBObject child) { if (!Atts.Contains(child.ObjectId)) Atts.Add(child.ObjectId); }
        public AttributeCollection AttributeCollection => new AttributeCollection(this);
        /// <summary>
        /// Only the X scale factor is applied in this stub. AutoCAD's block transform uses all
        /// three scale factors.
        /// </summary>
        public Matrix3d BlockTransform => Matrix3d.Displacement(Position.GetAsVector()).PostMultiplyBy(Matrix3d.Rotation(Rotation, Vector3d.ZAxis, Point3d.Origin)).PostMultiplyBy(Matrix3d.Scaling(ScaleFactors.X, Point3d.Origin));
        internal override IEnumerable<Point3d> BoundPoints()
        {
            yield return Position;
            if (Db == null || BlockTableRecord.IsNull) yield break;
            var m = BlockTransform;
            foreach (ObjectId id in (BlockTableRecord)Db.Lookup(BlockTableRecord.H))
                if (Db.Lookup(id.H) is Entity e && !(e is AttributeDefinition)) foreach (var p in e.BoundPoints()) yield return p.TransformBy(m);
        }
        public override void TransformBy(Matrix3d m) { base.TransformBy(m); Position = Position.TransformBy(m); foreach (var a in Atts) ((Entity)Db.Lookup(a.H)).TransformBy(m); }
        public override void Explode(DBObjectCollection items)
        {
            var m = BlockTransform;
            foreach (ObjectId id in (BlockTableRecord)Db.Lookup(BlockTableRecord.H))
                if (Db.Lookup(id.H) is Entity e && !(e is AttributeDefinition)) items.Add(e.GetTransformedCopy(m));
        }
    }

    public partial class AttributeCollection : System.Collections.IEnumerable
    {
        readonly BlockReference br;
        internal AttributeCollection(BlockReference b) { br = b; }
        public int Count => br.Atts.Count;
        public ObjectId this[int i] => br.Atts[i];
        public ObjectId AppendAttribute(AttributeReference a) { br.AssertWriteEnabled(); br.Db.Add(a, br.ObjectId); br.Atts.Add(a.ObjectId); return a.ObjectId; }
        public System.Collections.IEnumerator GetEnumerator() => br.Atts.ToList().GetEnumerator();
    }

    [DxfName("ATTRIB")]
    public partial class AttributeReference : DBText
    {
        public string Tag { get => Get<string>(""); set => Set(value); }
        public bool Invisible { get => Get<bool>(); set => Set(value); }
        /// <summary>
        /// Always false in this stub, while AutoCAD reports true for multiline attributes.
        /// </summary>
        public bool IsMTextAttribute => false;
        public void SetAttributeFromBlock(AttributeDefinition d, Matrix3d m)
        {
            Tag = d.Tag; TextString = d.TextString; Height = d.Height; Rotation = d.Rotation; Position = d.Position.TransformBy(m); SetPropertiesFrom(d);
        }
    }

    [DxfName("ATTDEF")]
    public partial class AttributeDefinition : DBText
    {
        public string Tag { get => Get<string>(""); set => Set(value); }
        public string Prompt { get => Get<string>(""); set => Set(value); }
        public bool Constant { get => Get<bool>(); set => Set(value); }
        public bool Invisible { get => Get<bool>(); set => Set(value); }
    }
}
