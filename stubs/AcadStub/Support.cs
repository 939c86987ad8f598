// Stand-in for the host entities and runtime pieces the shared support modules call: Hatch (loops kept as
// vertex lists with bulges; Explode gives the pattern as parallel lines at PatternAngle, PatternSpace apart,
// clipped even-odd by the loops), the four-corner Solid, and the progress meter of the status bar.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    [Flags] public enum HatchLoopTypes { Default = 0, External = 1, Polyline = 2, Derived = 4, Textbox = 8, Outermost = 16, NotClosed = 32, SelfIntersecting = 64, TextIsland = 128, Duplicate = 256 }

    public partial struct BulgeVertex
    {
        public BulgeVertex(Point2d v, double b) { Vertex = v; Bulge = b; }
        public Point2d Vertex { get; set; }
        public double Bulge { get; set; }
    }
    public partial class BulgeVertexCollection : List<BulgeVertex> { }

    /// <summary>One closed boundary of a hatch: its type and its vertices with bulges.</summary>
    public partial class HatchLoop
    {
        internal List<PolyVertex> Verts = new List<PolyVertex>();
        public HatchLoop(HatchLoopTypes t) { LoopType = t; }
        public HatchLoopTypes LoopType { get; set; }
        public bool IsPolyline => (LoopType & HatchLoopTypes.Polyline) != 0;
        public BulgeVertexCollection Polyline
        {
            get { var c = new BulgeVertexCollection(); c.AddRange(Verts.Select(v => new BulgeVertex(v.Pt, v.Bulge))); return c; }
            set { Verts = value.Select(v => new PolyVertex(v.Vertex, v.Bulge, 0, 0)).ToList(); }
        }
        public Curve2dCollection Curves
        {
            get
            {
                if (IsPolyline) return null;
                var c = new Curve2dCollection();
                foreach (var s in Segs()) c.Add(s.Bulge == 0 ? new LineSegment2d(new Point2d(s.A.X, s.A.Y), new Point2d(s.B.X, s.B.Y)) : (Curve2d)new CircularArc2d(s));
                return c;
            }
        }
        internal List<Seg> Segs()
        {
            var r = new List<Seg>(); int n = Verts.Count;
            for (int i = 0; i < n && n > 1; i++) { var a = Verts[i]; var b = Verts[(i + 1) % n]; r.Add(new Seg(new Point3d(a.Pt.X, a.Pt.Y, 0), new Point3d(b.Pt.X, b.Pt.Y, 0), a.Bulge)); }
            return r;
        }
        internal List<Point3d> Outline() { var r = new List<Point3d>(); foreach (var s in Segs()) for (int i = 0; i < (s.Bulge == 0 ? 1 : 16); i++) r.Add(s.At(i / (s.Bulge == 0 ? 1.0 : 16.0))); return r; }
        // drawing file text: TYPE|x,y,bulge|x,y,bulge...
        internal string ToText() => string.Join("|", new[] { ((int)LoopType).ToString(CultureInfo.InvariantCulture) }.Concat(Verts.Select(v => string.Format(CultureInfo.InvariantCulture, "{0},{1},{2}", v.Pt.X, v.Pt.Y, v.Bulge))));
        internal static HatchLoop Parse(string s)
        {
            var p = s.Split('|'); var l = new HatchLoop((HatchLoopTypes)int.Parse(p[0], CultureInfo.InvariantCulture));
            foreach (var v in p.Skip(1)) { var d = v.Split(',').Select(x => double.Parse(x, CultureInfo.InvariantCulture)).ToArray(); l.Verts.Add(new PolyVertex(new Point2d(d[0], d[1]), d.Length > 2 ? d[2] : 0, 0, 0)); }
            return l;
        }
    }

    [DxfName("HATCH")]
    public partial class Hatch : Entity
    {
        internal List<HatchLoop> Loops => List<HatchLoop>("Loops");
        public string PatternName { get => Get("SOLID"); set => Set(value); }
        public double PatternAngle { get => Get<double>(); set => Set(value); }
        public double PatternSpace { get => Get(1.0); set => Set(value); }
        public int NumberOfLoops => Loops.Count;
        public HatchLoop GetLoopAt(int i) => Loops[i];
        public HatchLoopTypes LoopTypeAt(int i) => Loops[i].LoopType;
        internal override IEnumerable<Point3d> BoundPoints() => Loops.SelectMany(l => l.Outline());
        /// <summary>The pattern lines: parallel lines clipped even-odd by all loops (a SOLID hatch gives nothing).</summary>
        public override void Explode(DBObjectCollection items)
        {
            // Any pattern not named SOLID is drawn here as one family of lines at PatternAngle,
            // PatternSpace apart, whatever the pattern name; AutoCAD draws the line families
            // defined for the named pattern.
            if (PatternName.ToUpperInvariant().Contains("SOLID") || PatternSpace <= 0) return;
            double c = Math.Cos(PatternAngle), s = Math.Sin(PatternAngle);
            // turn the outlines so the pattern lines run along X
            var polys = Loops.Select(l => l.Outline().Select(p => new Point2d(p.X * c + p.Y * s, -p.X * s + p.Y * c)).ToList()).Where(p => p.Count > 2).ToList();
            if (polys.Count == 0) return;
            double y0 = polys.SelectMany(p => p).Min(p => p.Y), y1 = polys.SelectMany(p => p).Max(p => p.Y);
            for (double y = Math.Ceiling(y0 / PatternSpace) * PatternSpace; y <= y1; y += PatternSpace)
            {
                var xs = new List<double>();
                foreach (var p in polys)
                    for (int i = 0, j = p.Count - 1; i < p.Count; j = i++)
                        if ((p[i].Y > y) != (p[j].Y > y)) xs.Add(p[j].X + (y - p[j].Y) * (p[i].X - p[j].X) / (p[i].Y - p[j].Y));
                xs.Sort();
                for (int k = 0; k + 1 < xs.Count; k += 2)
                {
                    var ln = new Line(new Point3d(xs[k] * c - y * s, xs[k] * s + y * c, 0), new Point3d(xs[k + 1] * c - y * s, xs[k + 1] * s + y * c, 0));
                    ln.SetPropertiesFrom(this); items.Add(ln);
                }
            }
        }
    }

    /// <summary>A field: its code, child fields and the value got by Evaluate (object properties named as
    /// %&lt;\AcObjProp Object(%&lt;\_ObjId N&gt;%).Prop&gt;%, N the object's handle, are read from the drawing).</summary>
    public partial class Field : DBObject
    {
        internal List<ObjectId> Children => List<ObjectId>("Children");
        public string GetFieldCode() => Get("", "Code");
        /// <summary>
        /// The code is stored as given; AutoCAD's SetFieldCode also parses nested field codes into
        /// child fields, while here Children is left as it was.
        /// </summary>
        public void SetFieldCode(string code) { AssertWriteEnabled(); Bag["Code"] = code; }
        public string Value => Get("");
        public Field[] GetChildren() => Children.Select(i => (Field)i.GetObject(OpenMode.ForRead)).ToArray();
        public void Evaluate()
        {
            AssertWriteEnabled();
            // Only object-property codes of the form in the summary are resolved, by reading the
            // public property of that name on the stub object; any other field code is copied
            // unchanged into the value, where AutoCAD evaluates it.
            Bag["Value"] = System.Text.RegularExpressions.Regex.Replace(GetFieldCode(), @"%<\\AcObjProp Object\(%<\\_ObjId (\d+)>%\)\.(\w+)>%", m =>
            {
                var id = new ObjectId(Db, long.Parse(m.Groups[1].Value, CultureInfo.InvariantCulture));
                var pr = id.IsValid ? Db.Lookup(id.H).GetType().GetProperty(m.Groups[2].Value) : null;
                return pr == null ? "####" : Convert.ToString(pr.GetValue(Db.Lookup(id.H)), CultureInfo.InvariantCulture);
            });
        }
    }

    public partial class AttributeReference
    {
        public bool HasFields => !Get<ObjectId>(name: "FieldId").IsNull;
        public ObjectId GetField() => Get<ObjectId>(name: "FieldId");
    }

    /// <summary>A filled 2-D shape of four corners (stored in the host's zigzag order).</summary>
    [DxfName("SOLID")]
    public partial class Solid : Entity
    {
        internal List<Point3d> Pts { get { var l = List<Point3d>("Pts"); while (l.Count < 4) l.Add(Point3d.Origin); return l; } }
        public Point3d GetPointAt(short i) => Pts[i];
        public void SetPointAt(short i, Point3d p) { AssertWriteEnabled(); Pts[i] = p; }
        internal override IEnumerable<Point3d> BoundPoints() => Pts;
    }
}

namespace Autodesk.AutoCAD.Runtime
{
    /// <summary>The status-bar progress meter: prints its label and the percentage in steps of ten.</summary>
    public partial class ProgressMeter : IDisposable
    {
        int limit, pos, shown;
        public void SetLimit(int max) { limit = max; }
        public void Start(string label) { pos = 0; shown = 0; Autodesk.AutoCAD.EditorInput.Editor.Out.Write(label); }
        public void MeterProgress()
        {
            pos++; int pc = limit > 0 ? Math.Min(100, pos * 100 / limit) : 100;
            if (pc / 10 > shown / 10) { shown = pc; Autodesk.AutoCAD.EditorInput.Editor.Out.Write(" " + pc + "%"); }
        }
        public void Stop() { Autodesk.AutoCAD.EditorInput.Editor.Out.WriteLine(); }
        public void Dispose() { }
        public int Position => pos;
    }
}
