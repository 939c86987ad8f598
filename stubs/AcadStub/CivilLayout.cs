// Stand-in for the civil host's layout side: the civil document and its style collections, alignments built from
// fixed lines and curves (points and the bulge of each segment, "Alignment 20 Name=A1 Pts=[0,0;100,0;150,40] Bulges=[0;0.2]"), profiles
// by layout from fixed tangents, profile views created for an alignment, and the Polyline2d/Spline classes that
// entity prompts name. Styles are plain named objects ("ProfileStyle 51 Name=Design"); a collection that has none
// gets a "Standard" one, as a drawing made from the host's template has.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Civil.DatabaseServices.Styles;
using AcDb = Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class Polyline2d : Curve { internal List<PolyVertex> Verts => List<PolyVertex>("Verts"); internal override List<Seg> Segs() { var v = Verts; var r = new List<Seg>(); for (int i = 1; i < v.Count; i++) r.Add(new Seg(new Point3d(v[i - 1].Pt.X, v[i - 1].Pt.Y, 0), new Point3d(v[i].Pt.X, v[i].Pt.Y, 0), v[i - 1].Bulge)); return r; } }
    /// <summary>A spline as its fit points joined straight.</summary>
    public partial class Spline : Curve { internal List<Point3d> Pts => List<Point3d>("Pts"); internal override List<Seg> Segs() { var p = Pts; var r = new List<Seg>(); for (int i = 1; i < p.Count; i++) r.Add(new Seg(p[i - 1], p[i], 0)); return r; } }
}

namespace Autodesk.Civil.ApplicationServices
{
    public partial class StylesRoot
    {
        public AlignmentStyleCollection AlignmentStyles => new AlignmentStyleCollection(db);
        public ProfileStyleCollection ProfileStyles => new ProfileStyleCollection(db);
        public ProfileViewStyleCollection ProfileViewStyles => new ProfileViewStyleCollection(db);
        public ProfileViewBandSetStyleCollection ProfileViewBandSetStyles => new ProfileViewBandSetStyleCollection(db);
        public LabelSetStylesRoot LabelSetStyles => new LabelSetStylesRoot(db);
    }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public partial class AlignmentStyle : StyleBase { }
    public partial class AlignmentLabelSetStyle : StyleBase { }
    public partial class ProfileStyle : StyleBase { }
    public partial class ProfileLabelSetStyle : StyleBase { }
    public partial class ProfileViewStyle : StyleBase { }
    public partial class ProfileViewBandSetStyle : StyleBase { }

    /// <summary>The styles of one kind in the drawing, by name.</summary>
    public partial class StyleCollectionBase<T> : IEnumerable where T : StyleBase, new()
    {
        readonly Database db;
        internal StyleCollectionBase(Database d) { db = d; }
        List<T> Items()
        {
            var l = db.All<T>().ToList();
            if (l.Count == 0) { var s = new T(); s.Name = "Standard"; db.Add(s, db.NamedObjectsDictionaryId); l.Add(s); }
            return l;
        }
        public ObjectId this[string name] => (Items().FirstOrDefault(s => s.Name == name) ?? throw new ArgumentException("no style " + name)).ObjectId;
        public int Count => Items().Count;
        public IEnumerator GetEnumerator() => Items().Select(s => s.ObjectId).GetEnumerator();
    }
    public partial class AlignmentStyleCollection : StyleCollectionBase<AlignmentStyle> { internal AlignmentStyleCollection(Database d) : base(d) { } }
    public partial class AlignmentLabelSetStyleCollection : StyleCollectionBase<AlignmentLabelSetStyle> { internal AlignmentLabelSetStyleCollection(Database d) : base(d) { } }
    public partial class ProfileStyleCollection : StyleCollectionBase<ProfileStyle> { internal ProfileStyleCollection(Database d) : base(d) { } }
    public partial class ProfileLabelSetStyleCollection : StyleCollectionBase<ProfileLabelSetStyle> { internal ProfileLabelSetStyleCollection(Database d) : base(d) { } }
    public partial class ProfileViewStyleCollection : StyleCollectionBase<ProfileViewStyle> { internal ProfileViewStyleCollection(Database d) : base(d) { } }
    public partial class ProfileViewBandSetStyleCollection : StyleCollectionBase<ProfileViewBandSetStyle> { internal ProfileViewBandSetStyleCollection(Database d) : base(d) { } }

    public partial class LabelSetStylesRoot
    {
        readonly Database db;
        internal LabelSetStylesRoot(Database d) { db = d; }
        public AlignmentLabelSetStyleCollection AlignmentLabelSetStyles => new AlignmentLabelSetStyleCollection(db);
        public ProfileLabelSetStyleCollection ProfileLabelSetStyles => new ProfileLabelSetStyleCollection(db);
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    using Autodesk.Civil.ApplicationServices;

    public partial class Alignment
    {
        /// <summary>Bulge of the segment starting at each point (0 = straight).</summary>
        internal List<double> Bulges => List<double>("Bulges");
        internal override List<Seg> Segs()
        {
            var r = new List<Seg>(); var p = Pts; var b = Bulges;
            for (int i = 1; i < p.Count; i++) r.Add(new Seg(p[i - 1], p[i], i - 1 < b.Count ? b[i - 1] : 0));
            return r;
        }
        internal static ObjectId AddToSpace(Database db, Entity e, string layer)
        {
            var id = Append(e, db); if (!string.IsNullOrEmpty(layer)) e.Layer = layer; return id;
        }
        public static ObjectId Create(CivilDocument doc, string name, string siteName, string layerName, string styleName, string labelSetName)
        {
            // siteName and labelSetName are ignored here, unlike Civil 3D, which places the
            // alignment in that site and gives it that label set.
            var a = new Alignment(); a.Name = name; a.StyleId = doc.Styles.AlignmentStyles[styleName];
            return AddToSpace(doc.Db, a, layerName);
        }
        public AlignmentEntityCollection Entities => new AlignmentEntityCollection(this);
    }

    /// <summary>The fixed lines and curves of an alignment, each starting where the last one ends.</summary>
    public partial class AlignmentEntityCollection
    {
        readonly Alignment ali;
        internal AlignmentEntityCollection(Alignment a) { ali = a; }
        public int Count => Math.Max(0, ali.Pts.Count - 1);
        void Add(Point3d a, Point3d b, double bulge)
        {
            ali.AssertWriteEnabled(); var p = ali.Pts; var bl = ali.Bulges;
            // Only the first entity's start point is kept, and Z is dropped, so each later line or
            // curve starts at the last end point whatever a is; Civil 3D places a fixed entity
            // between the points it is given.
            if (p.Count == 0) p.Add(new Point3d(a.X, a.Y, 0));
            while (bl.Count < p.Count - 1) bl.Add(0);
            bl.Add(bulge); p.Add(new Point3d(b.X, b.Y, 0));
        }
        public void AddFixedLine(Point3d a, Point3d b) => Add(a, b, 0);
        /// <summary>The minor arc of the radius between the points, clockwise or not.</summary>
        public void AddFixedCurve(Point3d a, Point3d b, double radius, bool clockwise)
        {
            var c = new Point2d(a.X, a.Y).GetDistanceTo(new Point2d(b.X, b.Y));
            var th = 2 * Math.Asin(Math.Min(1, c / (2 * radius)));
            Add(a, b, Math.Tan(th / 4) * (clockwise ? -1 : 1));
        }
    }

    public partial class Profile
    {
        public static ObjectId CreateByLayout(string name, CivilDocument doc, string alignmentName, string layerName, string styleName, string labelSetName)
        {
            var ali = doc.Db.All<Alignment>().FirstOrDefault(a => a.Name == alignmentName) ?? throw new ArgumentException("no alignment " + alignmentName);
            // labelSetName is ignored here, unlike Civil 3D, which applies that label set to the
            // new profile.
            var p = new Profile(); p.Name = name; p.AlignmentId = ali.ObjectId; p.StyleId = doc.Styles.ProfileStyles[styleName];
            return Alignment.AddToSpace(doc.Db, p, layerName);
        }
        public ProfileEntityCollection Entities => new ProfileEntityCollection(this);
    }

    /// <summary>The tangents of a profile by layout: their ends are the profile's PVIs.</summary>
    public partial class ProfileEntityCollection
    {
        readonly Profile pro;
        internal ProfileEntityCollection(Profile p) { pro = p; }
        public void AddFixedTangent(Point2d a, Point2d b)
        {
            pro.AssertWriteEnabled();
            // Only the two end points are kept, as PVIs, and a point at a station already held is
            // dropped, so the first elevation there stays; Civil 3D adds a tangent entity and
            // returns it.
            foreach (var p in new[] { a, b }) if (!pro.Pvis.Any(q => Math.Abs(q.X - p.X) < 1e-9)) pro.Pvis.Add(p);
            pro.Pvis.Sort((x, y) => x.X.CompareTo(y.X));
        }
    }

    public partial class ProfileView
    {
        /// <summary>A view of the alignment's whole length, its height from the profiles' elevations.</summary>
        public static ObjectId Create(ObjectId alignmentId, Point3d location, string name, ObjectId bandSetId, ObjectId styleId, object depth = null)
        {
            var ali = (Alignment)alignmentId.GetObject(OpenMode.ForRead);
            var z = ali.Database.All<Profile>().Where(p => p.AlignmentId == alignmentId).SelectMany(p => p.Pvis).Select(p => p.Y).ToList();
            // styleId, bandSetId and depth are ignored here, so the view gets no style or bands,
            // unlike Civil 3D, which applies them.
            var v = new ProfileView(); v.Name = name; v.AlignmentId = alignmentId; v.Location = location;
            v.StationStart = 0; v.StationEnd = ali.Length;
            v.ElevationMin = z.Count == 0 ? 0 : Math.Floor(z.Min()); v.ElevationMax = z.Count == 0 ? 10 : Math.Ceiling(z.Max());
            return Alignment.AddToSpace(ali.Database, v, null);
        }
    }
}
