// Stand-in for the host's civil surfaces (Autodesk.Civil.DatabaseServices): surfaces are data kept in the drawing.
// A TinSurface keeps its points (Pts) and boundary/breakline operations; its triangles are the Delaunay
// triangulation of the points (NetTopologySuite), clipped by its outer/hide boundaries. A GridSurface keeps a grid
// of elevations (Origin, SpacingX/Y, Columns, Rows, Elevations row by row from the bottom, NaN = no data).
// A TinVolumeSurface computes cut and fill between its base and comparison surfaces exactly over the overlay of
// their triangles, and keeps the difference points. Contours are cut from the triangles. Drawing text example:
//   TinSurface 30 Name=EG Pts=[0,0,10;10,0,11;10,10,12]
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using NetTopologySuite.Geometries;
using NetTopologySuite.Index.Strtree;
using NetTopologySuite.Operation.Linemerge;
using NetTopologySuite.Triangulate;
using AcDb = Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil
{
    public enum SurfaceBoundaryType { Show = 1, Hide = 2, Outer = 4, DataClip = 8 }
}

namespace Autodesk.Civil.DatabaseServices
{
    /// <summary>One triangle of a surface.</summary>
    internal struct Tri
    {
        public Point3d A, B, C;
        public Tri(Point3d a, Point3d b, Point3d c) { A = a; B = b; C = c; }
        public Point3d[] P => new[] { A, B, C };
        public double Area2 => (B.X - A.X) * (C.Y - A.Y) - (C.X - A.X) * (B.Y - A.Y);
        /// <summary>Elevation of the triangle's plane at x,y, or NaN when x,y is outside it.</summary>
        public double ZAt(double x, double y, bool anywhere = false)
        {
            var d = Area2; if (d == 0) return double.NaN;
            var l1 = ((B.X - x) * (C.Y - y) - (C.X - x) * (B.Y - y)) / d;
            var l2 = ((C.X - x) * (A.Y - y) - (A.X - x) * (C.Y - y)) / d;
            var l3 = 1 - l1 - l2; const double e = -1e-9;
            return anywhere || l1 >= e && l2 >= e && l3 >= e ? l1 * A.Z + l2 * B.Z + l3 * C.Z : double.NaN;
        }
    }

    public partial class GeneralSurfaceProperties
    {
        public double MinimumElevation { get; internal set; }
        public double MaximumElevation { get; internal set; }
        public int NumberOfPoints { get; internal set; }
    }

    public partial class VolumeSurfaceProperties
    {
        public double UnadjustedCutVolume { get; internal set; }
        public double UnadjustedFillVolume { get; internal set; }
        public double UnadjustedNetVolume => UnadjustedFillVolume - UnadjustedCutVolume;
    }

    /// <summary>A boundary operation of a surface (kept in the surface; renaming needs the surface open for write).</summary>
    public partial class SurfaceOperationAddBoundary : ICloneable
    {
        internal Surface Owner; string name = "";
        internal SurfaceBoundaryType Type = SurfaceBoundaryType.Outer;
        internal List<Point3d> Pts = new List<Point3d>();
        public string Name { get => name; set { Owner?.AssertWriteEnabled(); name = value; } }
        public SurfaceBoundaryType BoundaryType => Type;
        public object Clone() { var c = (SurfaceOperationAddBoundary)MemberwiseClone(); c.Pts = new List<Point3d>(Pts); return c; }
        internal string ToText() => name.Replace("|", "") + "|" + Type + "|" + string.Join(" ", Pts.Select(p => DrawingFile.Format(p)));
        internal static SurfaceOperationAddBoundary Parse(string s)
        {
            var a = s.Split('|');
            return new SurfaceOperationAddBoundary
            {
                name = a[0], Type = (SurfaceBoundaryType)Enum.Parse(typeof(SurfaceBoundaryType), a[1]),
                Pts = a[2].Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(p => (Point3d)DrawingFile.Parse(p, typeof(Point3d), null)).ToList()
            };
        }
    }

    /// <summary>A breakline operation of a TIN surface; its points went into the surface's points when it was added.</summary>
    public partial class SurfaceOperationAddBreakline : ICloneable
    {
        internal TinSurface Owner; string desc = "";
        public string Description { get => desc; set { Owner?.AssertWriteEnabled(); desc = value; } }
        public object Clone() => MemberwiseClone();
        internal string ToText() => desc;
        internal static SurfaceOperationAddBreakline Parse(string s) => new SurfaceOperationAddBreakline { desc = s };
    }

    public partial class SurfaceDefinitionBoundaries
    {
        readonly Surface s;
        internal SurfaceDefinitionBoundaries(Surface o) { s = o; }
        public int Count => s.Bounds.Count;
        public SurfaceOperationAddBoundary this[int i] { get { var b = s.Bounds[i]; b.Owner = s; return b; } }
        public SurfaceOperationAddBoundary AddBoundaries(Point3dCollection pts, double midOrdinate, SurfaceBoundaryType type, bool nonDestructive)
        {
            // midOrdinate and nonDestructive are ignored here, and Build later keeps or drops
            // whole triangles by their centroid; Civil 3D, with nonDestructive true, cuts triangle
            // edges at the boundary instead.
            s.AssertWriteEnabled(); s.Changed();
            var b = new SurfaceOperationAddBoundary { Owner = s, Type = type, Pts = pts.ToList() }; s.Bounds.Add(b); return b;
        }
    }

    public partial class SurfaceDefinitionBreaklines
    {
        readonly TinSurface s;
        internal SurfaceDefinitionBreaklines(TinSurface o) { s = o; }
        public int Count => s.Breaks.Count;
        public SurfaceOperationAddBreakline this[int i] { get { var b = s.Breaks[i]; b.Owner = s; return b; } }
        /// <summary>Adds the vertices of the curves, with points every maxDistance between them.</summary>
        public SurfaceOperationAddBreakline AddStandardBreaklines(ObjectIdCollection ids, double midOrdinate, double maxDistance, double weedingDistance, double weedingAngle)
        {
            // midOrdinate, weedingDistance and weedingAngle are ignored in this stub; Civil 3D
            // uses them to tessellate arcs and to weed out vertices.
            s.AssertWriteEnabled(); var pts = new List<Point3d>();
            foreach (ObjectId id in ids)
                foreach (var g in ((AcDb.Curve)id.GetObject(OpenMode.ForRead)).Segs())
                {
                    int n = maxDistance > 0 ? Math.Max(1, (int)Math.Ceiling(g.Length / maxDistance)) : 1;
                    for (int k = 0; k <= n; k++) pts.Add(g.At((double)k / n));
                }
            return Add(pts);
        }
        /// <summary>Adds the vertices of the curves, with the elevation of the nearest surface point.</summary>
        public SurfaceOperationAddBreakline AddProximityBreaklines(ObjectIdCollection ids, double midOrdinate)
        {
            s.AssertWriteEnabled(); var have = s.Pts.ToList(); var pts = new List<Point3d>();
            foreach (ObjectId id in ids)
                foreach (var g in ((AcDb.Curve)id.GetObject(OpenMode.ForRead)).Segs())
                    foreach (var p in new[] { g.A, g.B })
                    {
                        if (have.Count == 0) continue;
                        var n = have.OrderBy(q => (q.X - p.X) * (q.X - p.X) + (q.Y - p.Y) * (q.Y - p.Y)).First();
                        pts.Add(new Point3d(p.X, p.Y, n.Z));
                    }
            return Add(pts);
        }
        SurfaceOperationAddBreakline Add(List<Point3d> pts)
        {
            // The breakline's points only join the point list, and the Delaunay triangulation is
            // not constrained by them, so triangle edges may cross the breakline; a Civil 3D
            // breakline forces triangle edges to run along it.
            s.Pts.AddRange(pts); s.Changed();
            var b = new SurfaceOperationAddBreakline { Owner = s }; s.Breaks.Add(b); return b;
        }
    }

    /// <summary>Base of the surfaces: triangles, elevations, boundaries, snapshots.</summary>
    public abstract partial class Surface : Entity
    {
        internal List<SurfaceOperationAddBoundary> Bounds => List<SurfaceOperationAddBoundary>("Bounds");
        public SurfaceDefinitionBoundaries BoundariesDefinition => new SurfaceDefinitionBoundaries(this);
        public bool HasSnapshot => Get<bool>();
        /// <summary>
        /// Only a flag is set here, and no surface data is stored; Civil 3D records the surface's
        /// current state in the snapshot.
        /// </summary>
        public void CreateSnapshot() { AssertWriteEnabled(); Bag["HasSnapshot"] = true; }
        /// <summary>
        /// This stub only checks that a snapshot exists and nothing is rebuilt; Civil 3D rebuilds
        /// the snapshot.
        /// </summary>
        public void RebuildSnapshot() { if (!HasSnapshot) throw new AutoCAD.Runtime.Exception(ErrorStatus.NotApplicable, "no snapshot"); AssertWriteEnabled(); }
        public virtual void Rebuild() { AssertWriteEnabled(); Changed(); }
        internal override List<Seg> Segs() => new List<Seg>();

        // triangles, cached until the points change (a rolled-back transaction gives the bag new lists)
        int ver, cacheVer = -1; object cacheKey; List<Tri> cache;
        internal void Changed() => ver++;
        internal List<Tri> Tris()
        {
            if (cache == null || cacheVer != ver || !ReferenceEquals(cacheKey, Bag.TryGetValue("Pts", out var k) ? k : null) || cacheKey == null)
            { cache = Build(); cacheVer = ver; cacheKey = Bag.TryGetValue("Pts", out k) ? k : null; }
            return cache;
        }
        internal virtual List<Tri> Build()
        {
            var pts = Points(); var r = new List<Tri>();
            if (pts.Count < 3) return r;
            var byXY = pts.ToDictionary(p => new Coordinate(p.X, p.Y));
            var b = new DelaunayTriangulationBuilder(); b.SetSites(byXY.Keys.ToList());
            var outer = Bounds.Where(x => x.Type == SurfaceBoundaryType.Outer || x.Type == SurfaceBoundaryType.DataClip).ToList();
            var hide = Bounds.Where(x => x.Type == SurfaceBoundaryType.Hide).ToList();
            foreach (var g in b.GetTriangles(new GeometryFactory()).Geometries)
            {
                var c = g.Coordinates; var t = new Tri(byXY[c[0]], byXY[c[1]], byXY[c[2]]);
                if (Math.Abs(t.Area2) < 1e-12) continue;
                double cx = (t.A.X + t.B.X + t.C.X) / 3, cy = (t.A.Y + t.B.Y + t.C.Y) / 3;
                if (outer.All(o => Inside(o.Pts, cx, cy)) && !hide.Any(o => Inside(o.Pts, cx, cy))) r.Add(t);
            }
            return r;
        }
        /// <summary>The surface's points, one per x,y (a later point replaces an earlier one).</summary>
        internal List<Point3d> Points()
        {
            var d = new Dictionary<Coordinate, Point3d>();
            foreach (var p in Pts) d[new Coordinate(p.X, p.Y)] = p;
            return d.Values.ToList();
        }
        static bool Inside(List<Point3d> poly, double x, double y)
        {
            bool r = false;
            for (int i = 0, j = poly.Count - 1; i < poly.Count; j = i++)
                if ((poly[i].Y > y) != (poly[j].Y > y) && x < (poly[j].X - poly[i].X) * (y - poly[i].Y) / (poly[j].Y - poly[i].Y) + poly[i].X) r = !r;
            return r;
        }
        internal IEnumerable<Point3d> Corners() => Tris().SelectMany(t => t.P).Distinct();
        internal override IEnumerable<Point3d> BoundPoints() => Corners();

        public double FindElevationAtXY(double x, double y)
        {
            foreach (var t in Tris())
            {
                if (x < Math.Min(t.A.X, Math.Min(t.B.X, t.C.X)) - 1e-9 || x > Math.Max(t.A.X, Math.Max(t.B.X, t.C.X)) + 1e-9) continue;
                var z = t.ZAt(x, y); if (!double.IsNaN(z)) return z;
            }
            throw new PointNotOnEntityException();
        }
        public GeneralSurfaceProperties GetGeneralProperties()
        {
            var c = Corners().ToList();
            return new GeneralSurfaceProperties { NumberOfPoints = c.Count, MinimumElevation = c.Count == 0 ? 0 : c.Min(p => p.Z), MaximumElevation = c.Count == 0 ? 0 : c.Max(p => p.Z), Corners = c };
        }
    }

    public partial class TinSurfaceVertex
    {
        internal TinSurfaceVertex(Point3d p) { Location = p; }
        public Point3d Location { get; }
    }

    public partial class TinSurfaceVertexCollection : IEnumerable<TinSurfaceVertex>
    {
        readonly List<TinSurfaceVertex> l;
        internal TinSurfaceVertexCollection(IEnumerable<Point3d> p) { l = p.Select(x => new TinSurfaceVertex(x)).ToList(); }
        public int Count => l.Count;
        public TinSurfaceVertex this[int i] => l[i];
        public IEnumerator<TinSurfaceVertex> GetEnumerator() => l.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class TinSurfaceTriangle
    {
        internal TinSurfaceTriangle(Tri t) { Vertex1 = new TinSurfaceVertex(t.A); Vertex2 = new TinSurfaceVertex(t.B); Vertex3 = new TinSurfaceVertex(t.C); }
        public TinSurfaceVertex Vertex1 { get; }
        public TinSurfaceVertex Vertex2 { get; }
        public TinSurfaceVertex Vertex3 { get; }
    }

    [DxfName("AECC_TIN_SURFACE")]
    public partial class TinSurface : Surface
    {
        internal List<SurfaceOperationAddBreakline> Breaks => List<SurfaceOperationAddBreakline>("Breaks");
        public SurfaceDefinitionBreaklines BreaklinesDefinition => new SurfaceDefinitionBreaklines(this);
        public static ObjectId Create(string name, ObjectId styleId)
        {
            var s = new TinSurface(); s.Bag["Name"] = name; s.Bag["StyleId"] = styleId; return Append(s);
        }
        /// <summary>The vertices of the triangulation (the points when there are too few for triangles).</summary>
        public TinSurfaceVertexCollection Vertices { get { var c = Corners().ToList(); return new TinSurfaceVertexCollection(c.Count > 0 ? c : Points()); } }
        public IEnumerable<TinSurfaceTriangle> Triangles => Tris().Select(t => new TinSurfaceTriangle(t)).ToList();
        public void AddVertex(Point3d p) { AssertWriteEnabled(); Pts.Add(p); Changed(); }
        public void AddVertices(Point3dCollection pts) { AssertWriteEnabled(); Pts.AddRange(pts); Changed(); }
        public void DeleteVertices(IEnumerable<TinSurfaceVertex> vs)
        {
            AssertWriteEnabled(); var gone = new HashSet<Coordinate>(vs.Select(v => new Coordinate(v.Location.X, v.Location.Y)));
            Pts.RemoveAll(p => gone.Contains(new Coordinate(p.X, p.Y))); Changed();
        }
        public void RaiseSurface(double dz) { AssertWriteEnabled(); var p = Pts; for (int i = 0; i < p.Count; i++) p[i] = new Point3d(p[i].X, p[i].Y, p[i].Z + dz); Changed(); }
        /// <summary>Replaces the points inside the other surface's triangles by that surface's points.</summary>
        public void PasteSurface(ObjectId surfaceId)
        {
            AssertWriteEnabled(); var o = (Surface)surfaceId.GetObject(OpenMode.ForRead); var ts = o.Tris();
            Pts.RemoveAll(p => ts.Any(t => !double.IsNaN(t.ZAt(p.X, p.Y)))); Pts.AddRange(o.Corners()); Changed();
        }
        /// <summary>Contour polylines at an elevation, added to the current space (a vertex at the elevation counts as below).</summary>
        public ObjectIdCollection ExtractContoursAt(double z)
        {
            var m = new LineMerger(); var f = new GeometryFactory();
            foreach (var t in Tris())
            {
                var c = new List<Coordinate>(); var p = t.P;
                for (int i = 0; i < 3; i++)
                {
                    var a = p[i]; var b = p[(i + 1) % 3];
                    if ((a.Z > z) == (b.Z > z)) continue;
                    if (Key(a) > Key(b)) { var s = a; a = b; b = s; }
                    var k = (z - a.Z) / (b.Z - a.Z); c.Add(new Coordinate(a.X + (b.X - a.X) * k, a.Y + (b.Y - a.Y) * k));
                }
                if (c.Count == 2 && !c[0].Equals2D(c[1])) m.Add(f.CreateLineString(c.ToArray()));
            }
            var r = new ObjectIdCollection();
            foreach (LineString l in m.GetMergedLineStrings())
            {
                var pl = new AcDb.Polyline(); var cs = l.Coordinates.ToList(); bool closed = l.IsClosed;
                if (closed) cs.RemoveAt(cs.Count - 1);
                for (int i = 0; i < cs.Count; i++) pl.Verts.Add(new PolyVertex(new Point2d(cs[i].X, cs[i].Y), 0, 0, 0));
                pl.Bag["Closed"] = closed; pl.Bag["Elevation"] = z;
                pl.SetDatabaseDefaults(Db);
                r.Add(((BlockTableRecord)Db.CurrentSpaceId.GetObject(OpenMode.ForWrite)).AppendEntity(pl));
            }
            return r;
        }
        static double Key(Point3d p) => p.X * 1e6 + p.Y;
    }

    public partial class GridSurfaceVertex
    {
        internal GridSurfaceVertex(Point3d p) { Location = p; }
        public Point3d Location { get; }
    }

    public partial class GridSurfaceCell
    {
        internal GridSurfaceCell(Point3d bl, Point3d tl, Point3d tr, Point3d br)
        { BottomLeftVertex = new GridSurfaceVertex(bl); TopLeftVertex = new GridSurfaceVertex(tl); TopRightVertex = new GridSurfaceVertex(tr); BottomRightVertex = new GridSurfaceVertex(br); }
        public GridSurfaceVertex BottomLeftVertex { get; }
        public GridSurfaceVertex TopLeftVertex { get; }
        public GridSurfaceVertex TopRightVertex { get; }
        public GridSurfaceVertex BottomRightVertex { get; }
        public bool IsValid => !new[] { BottomLeftVertex, TopLeftVertex, TopRightVertex, BottomRightVertex }.Any(v => double.IsNaN(v.Location.Z));
    }

    [DxfName("AECC_GRID_SURFACE")]
    public partial class GridSurface : Surface
    {
        public Point3d Origin { get => Get<Point3d>(); set => Set(value); }
        public double SpacingX { get => Get(1.0); set => Set(value); }
        public double SpacingY { get => Get(1.0); set => Set(value); }
        public int Columns { get => Get<int>(); set => Set(value); }
        public int Rows { get => Get<int>(); set => Set(value); }
        internal List<double> Elevations => List<double>("Elevations");
        Point3d At(int r, int c) { int i = r * Columns + c; return new Point3d(Origin.X + c * SpacingX, Origin.Y + r * SpacingY, i < Elevations.Count ? Elevations[i] : double.NaN); }
        public IEnumerable<GridSurfaceCell> Cells
        {
            get
            {
                var l = new List<GridSurfaceCell>();
                for (int r = 0; r + 1 < Rows; r++) for (int c = 0; c + 1 < Columns; c++) l.Add(new GridSurfaceCell(At(r, c), At(r + 1, c), At(r + 1, c + 1), At(r, c + 1)));
                return l;
            }
        }
        internal override List<Tri> Build()
        {
            var r = new List<Tri>();
            foreach (var c in Cells.Where(x => x.IsValid))
            {
                r.Add(new Tri(c.BottomLeftVertex.Location, c.BottomRightVertex.Location, c.TopRightVertex.Location));
                r.Add(new Tri(c.BottomLeftVertex.Location, c.TopRightVertex.Location, c.TopLeftVertex.Location));
            }
            return r;
        }
    }

    /// <summary>The difference comparison − base between two surfaces; fill where the comparison is above the base.</summary>
    [DxfName("AECC_TIN_VOLUME_SURFACE")]
    public partial class TinVolumeSurface : Surface
    {
        public ObjectId BaseSurfaceId { get => Get<ObjectId>(); set => Set(value); }
        public ObjectId ComparisonSurfaceId { get => Get<ObjectId>(); set => Set(value); }
        public double CutVolume => Get<double>();
        public double FillVolume => Get<double>();
        public static ObjectId Create(string name, ObjectId baseId, ObjectId comparisonId, ObjectId styleId)
        {
            var s = new TinVolumeSurface(); s.Bag["Name"] = name; s.Bag["StyleId"] = styleId;
            s.Bag["BaseSurfaceId"] = baseId; s.Bag["ComparisonSurfaceId"] = comparisonId;
            var id = Append(s, baseId.Database); s.Rebuild(); return id;
        }
        public VolumeSurfaceProperties GetVolumeProperties() => new VolumeSurfaceProperties { UnadjustedCutVolume = CutVolume, UnadjustedFillVolume = FillVolume };
        /// <summary>Overlays the two surfaces' triangles; over each piece the difference is linear, so cut and fill are exact.</summary>
        public override void Rebuild()
        {
            base.Rebuild();
            var bt = ((Surface)BaseSurfaceId.GetObject(OpenMode.ForRead)).Tris(); var ct = ((Surface)ComparisonSurfaceId.GetObject(OpenMode.ForRead)).Tris();
            var idx = new STRtree<int>();
            for (int i = 0; i < ct.Count; i++) idx.Insert(Env(ct[i]), i);
            double cut = 0, fill = 0; var pts = new List<Point3d>();
            foreach (var b in bt)
                foreach (var i in idx.Query(Env(b)))
                {
                    var c = ct[i]; var poly = Clip(c.P.ToList(), b);
                    if (poly.Count < 3) continue;
                    var d = poly.Select(p => new Point3d(p.X, p.Y, c.ZAt(p.X, p.Y, true) - b.ZAt(p.X, p.Y, true))).ToList();
                    pts.AddRange(d);
                    for (int k = 1; k + 1 < d.Count; k++)
                    {
                        var a = Math.Abs(new Tri(d[0], d[k], d[k + 1]).Area2) / 2; var z = new[] { d[0].Z, d[k].Z, d[k + 1].Z };
                        fill += Above(a, z); cut += Above(a, z.Select(x => -x).ToArray());
                    }
                }
            Pts.Clear(); Pts.AddRange(pts); Bag["CutVolume"] = cut; Bag["FillVolume"] = fill; Changed();
        }
        static Envelope Env(Tri t) => new Envelope(new Coordinate(Math.Min(t.A.X, Math.Min(t.B.X, t.C.X)), Math.Min(t.A.Y, Math.Min(t.B.Y, t.C.Y))), new Coordinate(Math.Max(t.A.X, Math.Max(t.B.X, t.C.X)), Math.Max(t.A.Y, Math.Max(t.B.Y, t.C.Y))));
        /// <summary>Volume of the positive part of a linear function over a triangle of area a with vertex values z.</summary>
        static double Above(double a, double[] z)
        {
            var s = z.OrderByDescending(x => x).ToArray(); double z1 = s[0], z2 = s[1], z3 = s[2];
            if (z3 >= 0) return a * (z1 + z2 + z3) / 3;
            if (z1 <= 0) return 0;
            if (z2 <= 0) return a * z1 * z1 * z1 / (3 * (z1 - z2) * (z1 - z3));
            return a * (z1 + z2 + z3) / 3 + a * -z3 * z3 * z3 / (3 * (z1 - z3) * (z2 - z3));
        }
        /// <summary>Sutherland–Hodgman: the part of a polygon inside a triangle.</summary>
        static List<Point3d> Clip(List<Point3d> poly, Tri t)
        {
            var c = t.Area2 > 0 ? t.P : new[] { t.A, t.C, t.B };
            for (int e = 0; e < 3 && poly.Count > 0; e++)
            {
                var a = c[e]; var b = c[(e + 1) % 3]; var r = new List<Point3d>();
                double Side(Point3d p) => (b.X - a.X) * (p.Y - a.Y) - (b.Y - a.Y) * (p.X - a.X);
                for (int i = 0; i < poly.Count; i++)
                {
                    var p = poly[i]; var q = poly[(i + 1) % poly.Count]; double sp = Side(p), sq = Side(q);
                    if (sp >= 0) r.Add(p);
                    if ((sp >= 0) != (sq >= 0)) { var k = sp / (sp - sq); r.Add(new Point3d(p.X + (q.X - p.X) * k, p.Y + (q.Y - p.Y) * k, 0)); }
                }
                poly = r;
            }
            return poly;
        }
    }

    public enum LeaderAttachmentType { Top = 0, Middle = 1, Bottom = 2 }

    /// <summary>A spot elevation label on a surface at a plan location.</summary>
    [DxfName("AECC_SURFACE_ELEVATION_LABEL")]
    public partial class SurfaceElevationLabel : Entity
    {
        public static ObjectId Create(ObjectId surfaceId, Point2d location)
        {
            var l = new SurfaceElevationLabel(); l.Bag["FeatureId"] = surfaceId; l.Bag["Location"] = location; return Append(l, surfaceId.Database);
        }
        public ObjectId FeatureId => Get<ObjectId>();
        public Point2d Location { get => Get<Point2d>(); set => Set(value); }
        public Point3d LabelLocation { get => Get<Point3d>(); set => Set(value); }
        public double RotationAngle { get => Get<double>(); set => Set(value); }
        public ObjectId AnchorMarkerStyleId { get => Get<ObjectId>(); set => Set(value); }
        public double AnchorMarkerRotationAngle { get => Get<double>(); set => Set(value); }
        public LeaderAttachmentType LeaderAttachment { get => Get<LeaderAttachmentType>(); set => Set(value); }
        public bool LeaderTailVisibility { get => Get<bool>(); set => Set(value); }
        public bool LeaderVisibility { get => Get<bool>(); set => Set(value); }
        public bool Mask { get => Get<bool>(); set => Set(value); }
        public bool Pinned { get => Get<bool>(); set => Set(value); }
        internal override IEnumerable<Point3d> BoundPoints() { yield return new Point3d(Location.X, Location.Y, 0); }
    }
}
