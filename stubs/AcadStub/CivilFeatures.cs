// Stand-in for the host's feature lines, 3D faces, overrules and world drawing (Autodesk.Civil.DatabaseServices,
// Autodesk.AutoCAD.Runtime/GraphicsInterface). A feature line is its PI points (Pts) with elevation points (Elvs)
// between them, placed by their 2-D distance along the PI points: "FeatureLine 30 Pts=[0,0,100;50,0,101]
// Elvs=[25,0,100.4]". A registered DrawableOverrule draws every entity of its classes while Overrule.Overruling is
// on; what it draws is written under the entity as "#  drawn:" comment lines by list / save.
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
        static double Along(List<Point3d> pis, Point3d p)
        {
            double run = 0, best = 0, bd = double.MaxValue;
            for (int i = 1; i < pis.Count; i++)
            {
                var s = new Seg(new Point3d(pis[i - 1].X, pis[i - 1].Y, 0), new Point3d(pis[i].X, pis[i].Y, 0), 0);
                var f = s.Closest(new Point3d(p.X, p.Y, 0)); var d = s.At(f).DistanceTo(new Point3d(p.X, p.Y, 0));
                if (d < bd) { bd = d; best = run + f * s.Length; }
                run += s.Length;
            }
            return best;
        }
        /// <summary>PI and elevation points in their order along the line.</summary>
        List<Point3d> All()
        {
            var pis = Pts; double run = 0; var keyed = new List<Tuple<double, Point3d>>();
            for (int i = 0; i < pis.Count; i++) { if (i > 0) run += new Point2d(pis[i - 1].X, pis[i - 1].Y).GetDistanceTo(new Point2d(pis[i].X, pis[i].Y)); keyed.Add(Tuple.Create(run, pis[i])); }
            keyed.AddRange(Elvs.Select(e => Tuple.Create(Along(pis, e), e)));
            return keyed.OrderBy(k => k.Item1).Select(k => k.Item2).ToList();
        }
        internal override List<Seg> Segs() { var a = All(); var r = new List<Seg>(); for (int i = 1; i < a.Count; i++) r.Add(new Seg(a[i - 1], a[i], 0)); if (Closed && a.Count > 2) r.Add(new Seg(a[a.Count - 1], a[0], 0)); return r; }
        /// <summary>The point of the line nearest in plan (a feature line is a plan path with elevations).</summary>
        public new Point3d GetClosestPointTo(Point3d p, bool extend)
        {
            var flat = new Point3d(p.X, p.Y, 0); Point3d best = p; double bd = double.MaxValue;
            foreach (var s in Segs())
            {
                var f = new Seg(new Point3d(s.A.X, s.A.Y, 0), new Point3d(s.B.X, s.B.Y, 0), 0).Closest(flat); var q = s.At(f);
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
            r.AddRange(t == FeatureLinePointType.PIPoint ? Pts : t == FeatureLinePointType.ElevationPoint ? Elvs : All());
            return r;
        }
        /// <summary>Adds an elevation point at the XY of p on the line, with p's elevation.</summary>
        public void InsertElevationPoint(Point3d p)
        {
            AssertWriteEnabled();
            var flat = new Point3d(p.X, p.Y, 0);
            var off = Segs().Min(s => { var g = new Seg(new Point3d(s.A.X, s.A.Y, 0), new Point3d(s.B.X, s.B.Y, 0), 0); return g.At(g.Closest(flat)).DistanceTo(flat); });
            if (off > 1e-6 || All().Any(q => new Point2d(q.X, q.Y).GetDistanceTo(new Point2d(p.X, p.Y)) < 1e-6))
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
            Pts.RemoveAt(i);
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
