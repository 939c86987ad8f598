// Stand-in for the host's feature lines, 3D faces, overrules and world drawing (Autodesk.Civil.DatabaseServices,
// Autodesk.AutoCAD.Runtime/GraphicsInterface). A feature line is its PI points (Pts), a bulge per segment between
// them (Bulges, as a polyline vertex keeps the bulge of the segment it starts: tan(sweep/4), + counter-clockwise; 0
// or missing is straight) and elevation points (Elvs) placed where they lie in plan along the PI segments:
// "FeatureLine 30 Pts=[0,0,100;50,0,101;90,0,101] Bulges=[0;0.5] Elvs=[25,0,100.4]". A registered DrawableOverrule
// draws every entity of its classes while Overrule.Overruling is on; what it draws is written under the entity as
// "#  drawn:" comment lines by list / save.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.GraphicsInterface;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.Civil
{
    public enum FeatureLinePointType { PIPoint = 1, ElevationPoint = 2, AllPoints = 3 }
}

namespace Autodesk.Civil.DatabaseServices
{
    public partial class FeatureLine
    {
        internal List<Point3d> Elvs => List<Point3d>("Elvs");
        internal List<double> Bulges => List<double>("Bulges");
        static Seg Flat(Seg s) => new Seg(new Point3d(s.A.X, s.A.Y, 0), new Point3d(s.B.X, s.B.Y, 0), s.Bulge);
        /// <summary>The segments between the PI points, arcs by their bulges.</summary>
        List<Seg> PiSegs() => base.Segs().Select((s, i) => new Seg(s.A, s.B, i < Bulges.Count ? Bulges[i] : 0)).ToList();
        /// <summary>Where a point lies in plan along the PI segments: segment index plus fraction.</summary>
        static double Along(List<Seg> pis, Point3d p)
        {
            double best = 0, bd = double.MaxValue; var flat = new Point3d(p.X, p.Y, 0);
            for (int i = 0; i < pis.Count; i++) { var s = Flat(pis[i]); var f = s.Closest(flat); var d = s.At(f).DistanceTo(flat); if (d < bd) { bd = d; best = i + f; } }
            return best;
        }
        /// <summary>PI and elevation points in their order along the line, each with where it lies.</summary>
        List<Tuple<double, Point3d>> All(List<Seg> pis) => Pts.Select((p, i) => Tuple.Create((double)i, p)).Concat(Elvs.Select(e => Tuple.Create(Along(pis, e), e))).OrderBy(k => k.Item1).ToList();
        /// <summary>The segments between consecutive points; a piece of an arc keeps its circle.</summary>
        internal override List<Seg> Segs()
        {
            var pis = PiSegs(); var a = All(pis); var r = new List<Seg>();
            if (Closed && a.Count > 2) a.Add(Tuple.Create((double)pis.Count, a[0].Item2));
            for (int i = 1; i < a.Count; i++) { var k = a[i - 1].Item1; int j = Math.Min((int)k, pis.Count - 1); r.Add(new Seg(a[i - 1].Item2, a[i].Item2, pis[j].Part(k - j, a[i].Item1 - j).Bulge)); }
            return r;
        }
        /// <summary>The point of the line nearest in plan (a feature line is a plan path with elevations).</summary>
        public new Point3d GetClosestPointTo(Point3d p, bool extend)
        {
            var flat = new Point3d(p.X, p.Y, 0); Point3d best = p; double bd = double.MaxValue;
            foreach (var s in Segs())
            {
                var q = s.At(Flat(s).Closest(flat));
                var d = new Point3d(q.X, q.Y, 0).DistanceTo(flat); if (d < bd) { bd = d; best = q; }
            }
            return best;
        }
        public ObjectId BaseCurve => ObjectId;
        public int ElevationPointsCount => Elvs.Count;
        public int PIPointsCount => Pts.Count;
        public Point3dCollection GetPoints(FeatureLinePointType t)
        {
            var r = new Point3dCollection();
            r.AddRange(t == FeatureLinePointType.PIPoint ? Pts : t == FeatureLinePointType.ElevationPoint ? Elvs : All(PiSegs()).Select(k => k.Item2));
            return r;
        }
        /// <summary>Adds an elevation point at the XY of p on the line, with p's elevation.</summary>
        public void InsertElevationPoint(Point3d p)
        {
            AssertWriteEnabled();
            var flat = new Point3d(p.X, p.Y, 0);
            var off = Segs().Min(s => { var g = Flat(s); return g.At(g.Closest(flat)).DistanceTo(flat); });
            if (off > 1e-6 || GetPoints(FeatureLinePointType.AllPoints).Any(q => new Point2d(q.X, q.Y).GetDistanceTo(new Point2d(p.X, p.Y)) < 1e-6))
                throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "no place for an elevation point");
            Elvs.Add(p);
        }
        public void DeleteElevationPoint(Point3d p)
        {
            AssertWriteEnabled();
            int i = Elvs.FindIndex(q => new Point2d(q.X, q.Y).GetDistanceTo(new Point2d(p.X, p.Y)) < 1e-6);
            if (i < 0) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "not an elevation point");
            Elvs.RemoveAt(i);
        }
        public void DeletePI(Point3d p)
        {
            AssertWriteEnabled();
            int i = Pts.FindIndex(q => q.DistanceTo(p) < 1e-6);
            if (i < 0 || Pts.Count < 3) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "not a PI point that can go");
            Pts.RemoveAt(i); if (i < Bulges.Count) Bulges.RemoveAt(i);
        }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class Face : Entity
    {
        public Face() { }
        public Face(Point3d a, Point3d b, Point3d c, Point3d d, bool e0, bool e1, bool e2, bool e3) { Pts.AddRange(new[] { a, b, c, d }); }
        internal List<Point3d> Pts => List<Point3d>("Pts");
        public Point3d GetVertexAt(short i) => Pts[i];
        internal override IEnumerable<Point3d> BoundPoints() => Pts;
    }

    public static partial class DrawingFile
    {
        /// <summary>Writes what the overrules draw for an object, as comment lines.</summary>
        static void Drawn(DBObject o, StringBuilder b) { if (o is Entity e) foreach (var s in Overrule.DrawOf(e)) b.Append("#  drawn: ").AppendLine(s); }
    }
}

namespace Autodesk.AutoCAD.Runtime
{
    public partial class RXObject : Drawable { }

    public partial class Overrule : RXObject
    {
        static readonly List<KeyValuePair<Type, Overrule>> registered = new List<KeyValuePair<Type, Overrule>>();
        public static bool Overruling { get; set; }
        public static void AddOverrule(RXClass c, Overrule o, bool last) { registered.Add(new KeyValuePair<Type, Overrule>(c.Type, o)); }
        public static void RemoveOverrule(RXClass c, Overrule o) { registered.RemoveAll(r => r.Key == c.Type && r.Value == o); }
        /// <summary>What the drawable overrules registered for the entity's class draw for it.</summary>
        internal static List<string> DrawOf(Entity e)
        {
            var wd = new WorldDraw();
            if (Overruling) foreach (var r in registered.ToList()) if (r.Key.IsInstanceOfType(e) && r.Value is DrawableOverrule d) d.WorldDraw(e, wd);
            return wd.Items;
        }
    }
}

namespace Autodesk.AutoCAD.GraphicsInterface
{
    public abstract partial class Drawable { }

    public partial class DrawableOverrule : Overrule
    {
        /// <summary>Draws the entity itself (the stand-in records nothing for that) and answers True.</summary>
        public virtual bool WorldDraw(Drawable drawable, WorldDraw wd) => true;
    }

    public partial class SubEntityTraits
    {
        public short Color { get; set; } = 256;
        public Autodesk.AutoCAD.Colors.EntityColor TrueColor { get; set; }
    }

    /// <summary>Records each item drawn as a line of text with the colour of the traits at that moment.</summary>
    public partial class WorldGeometry
    {
        readonly WorldDraw wd;
        internal WorldGeometry(WorldDraw w) { wd = w; }
        static string P(Point3d p) => DrawingFile.Format(p);
        string Col => wd.SubEntityTraits.TrueColor != null ? "RGB:" + wd.SubEntityTraits.TrueColor.Red + "," + wd.SubEntityTraits.TrueColor.Green + "," + wd.SubEntityTraits.TrueColor.Blue : wd.SubEntityTraits.Color.ToString();
        public bool WorldLine(Point3d a, Point3d b) { wd.Items.Add("Line " + P(a) + " " + P(b) + " " + Col); return true; }
        public bool Circle(Point3d c, double r, Vector3d normal) { wd.Items.Add("Circle " + P(c) + " " + DrawingFile.Format(r) + " " + Col); return true; }
        public bool Text(Point3d pos, Vector3d normal, Vector3d dir, double height, double width, double oblique, string msg)
        { wd.Items.Add("Text " + P(pos) + " " + DrawingFile.Format(msg) + " " + Col); return true; }
    }

    public partial class WorldDraw
    {
        internal readonly List<string> Items = new List<string>();
        public WorldDraw() { Geometry = new WorldGeometry(this); }
        public WorldGeometry Geometry { get; }
        public SubEntityTraits SubEntityTraits { get; } = new SubEntityTraits();
    }
}
