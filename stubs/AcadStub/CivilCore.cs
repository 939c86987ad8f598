// Stand-in for the host's civil layer (Autodesk.Civil.*): the civil document of a drawing with its object id lists,
// styles and command settings, and the civil entities as plain data kept in the drawing (Name, Description, style).
// Alignments and feature lines are curves through their kept points (Pts); station/offset is computed from them.
// Surfaces are in CivilSurfaces.cs. Only the members the plug-in calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.DatabaseServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Autodesk.Civil.Settings;
using AcDb = Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.ApplicationServices
{
    public static partial class CivilApplication
    {
        /// <summary>The civil view of the active drawing.</summary>
        public static CivilDocument ActiveDocument => new CivilDocument(Application.DocumentManager.MdiActiveDocument?.Database ?? HostApplicationServices.WorkingDatabase);
    }

    public partial class CivilDocument
    {
        internal readonly Database Db;
        internal CivilDocument(Database db) { Db = db; }
        ObjectIdCollection Ids<T>() where T : DBObject => new ObjectIdCollection(Db.All<T>().Select(o => o.ObjectId).ToArray());
        public ObjectIdCollection GetAlignmentIds() => Ids<Alignment>();
        public ObjectIdCollection GetIntersectionIds() => Ids<Intersection>();
        public ObjectIdCollection GetPipeNetworkIds() => Ids<Network>();
        public ObjectIdCollection GetSiteIds() => Ids<Site>();
        public ObjectIdCollection GetSurfaceIds() => Ids<Surface>();
        public ObjectIdCollection AssemblyCollection => Ids<Assembly>();
        public ObjectIdCollection CorridorCollection => Ids<Corridor>();
        public ObjectIdCollection SubassemblyCollection => Ids<Subassembly>();
        public StylesRoot Styles => new StylesRoot(Db);
        public SettingsRoot Settings => new SettingsRoot(Db);
    }

    public partial class StylesRoot
    {
        readonly Database db;
        internal StylesRoot(Database d) { db = d; }
        public SurfaceStyleCollection SurfaceStyles => new SurfaceStyleCollection(db);
    }

    public partial class SettingsRoot
    {
        readonly Database db;
        internal SettingsRoot(Database d) { db = d; }
        /// <summary>The drawing's settings object of that command (made with its defaults on first use).</summary>
        public T GetSettings<T>() where T : DBObject, new()
        {
            var s = db.All<T>().FirstOrDefault();
            if (s == null) { s = new T(); db.Add(s, db.NamedObjectsDictionaryId); }
            return s;
        }
    }
}

namespace Autodesk.Civil.Settings
{
    /// <summary>A setting value as the settings tree hands it out.</summary>
    public partial class Property<T>
    {
        internal Property(T v) { Value = v; }
        public T Value { get; }
    }

    /// <summary>The add-breaklines command settings, kept in the drawing (distances in drawing units, angle in radians).</summary>
    public partial class SettingsCmdAddSurfaceBreaklines : DBObject
    {
        public double SupplementingDistance { get => Get(10.0); set => Set(value); }
        public double MidOrdinateDistance { get => Get(0.1); set => Set(value); }
        public double WeedingDistance { get => Get(1.0); set => Set(value); }
        public double WeedingAngle { get => Get(4 * Math.PI / 180); set => Set(value); }
        public DataOptionsView DataOptions => new DataOptionsView(this);
        public partial class DataOptionsView
        {
            readonly SettingsCmdAddSurfaceBreaklines s;
            internal DataOptionsView(SettingsCmdAddSurfaceBreaklines o) { s = o; }
            public Property<double> SupplementingDistance => new Property<double>(s.SupplementingDistance);
            public Property<double> MidOrdinateDistance => new Property<double>(s.MidOrdinateDistance);
            public Property<double> WeedingDistance => new Property<double>(s.WeedingDistance);
            public Property<double> WeedingAngle => new Property<double>(s.WeedingAngle);
        }
    }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public partial class StyleBase : DBObject
    {
        public string Name { get => Get<string>(""); set => Set(value); }
    }
    public partial class SurfaceStyle : StyleBase { }

    /// <summary>The drawing's surface styles by name.</summary>
    public partial class SurfaceStyleCollection : IEnumerable<ObjectId>
    {
        readonly Database db;
        internal SurfaceStyleCollection(Database d) { db = d; }
        SurfaceStyle Find(string name) => db.All<SurfaceStyle>().FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));
        public bool Contains(string name) => Find(name) != null;
        public ObjectId Add(string name)
        {
            if (Contains(name)) throw new AutoCAD.Runtime.Exception(ErrorStatus.DuplicateKey, name);
            var s = new SurfaceStyle(); s.Name = name; db.Add(s, db.NamedObjectsDictionaryId); return s.ObjectId;
        }
        public ObjectId this[string name] => Find(name)?.ObjectId ?? throw new ArgumentException("no surface style " + name);
        public ObjectId this[int i] => db.All<SurfaceStyle>().ElementAt(i).ObjectId;
        public int Count => db.All<SurfaceStyle>().Count();
        public IEnumerator<ObjectId> GetEnumerator() => db.All<SurfaceStyle>().Select(s => s.ObjectId).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    /// <summary>Base of the civil entities: a curve (through Pts where it has a path) with a name, description and style.</summary>
    public partial class Entity : AcDb.Curve
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        public string Description { get => Get<string>(""); set => Set(value); }
        public ObjectId StyleId { get => Get<ObjectId>(); set => Set(value); }
        public string StyleName => StyleId.IsValid ? ((StyleBase)Db.Lookup(StyleId.H)).Name : "";
        internal List<Point3d> Pts => List<Point3d>("Pts");
        internal virtual bool Ring => false;
        internal override List<Seg> Segs()
        {
            var r = new List<Seg>(); var p = Pts; int n = p.Count;
            for (int i = 0; i + 1 < n || (Ring && i < n && n > 2); i++) r.Add(new Seg(p[i], p[(i + 1) % n], 0));
            return r;
        }
        /// <summary>Adds a new civil entity to the current space of the working drawing.</summary>
        internal static ObjectId Append(Entity e, Database db = null)
        {
            db = db ?? HostApplicationServices.WorkingDatabase;
            e.SetDatabaseDefaults(db);
            var space = (BlockTableRecord)db.CurrentSpaceId.GetObject(OpenMode.ForWrite);
            return space.AppendEntity(e);
        }
    }

    public partial class Alignment : Entity
    {
        public double StartingStation { get => Get(0.0); set => Set(value); }
        public double EndingStation => StartingStation + Length;
        /// <summary>Plan position at a station and offset (positive offset right of the direction of travel).</summary>
        public void PointLocation(double station, double offset, ref double easting, ref double northing)
        {
            var d = station - StartingStation;
            if (Pts.Count < 2 || d < -1e-9 || d > Length + 1e-9) throw new AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "station out of range");
            var p = GetPointAtDist(Math.Max(0, Math.Min(Length, d))); var t = GetFirstDerivative(GetParameterAtPoint(p));
            var l = Math.Sqrt(t.X * t.X + t.Y * t.Y);
            easting = p.X + offset * t.Y / l; northing = p.Y - offset * t.X / l;
        }
    }

    [DxfName("AECC_FEATURE_LINE")]
    public partial class FeatureLine : Entity
    {
        public override bool Closed { get => Get<bool>(); set => Set(value); }
        internal override bool Ring => Closed;
        public ObjectId SiteId { get => Get<ObjectId>(); set => Set(value); }
        /// <summary>A feature line through the vertices of a curve (line, polyline, 3-D polyline).</summary>
        public static ObjectId Create(string name, ObjectId entityId, ObjectId siteId)
        {
            var c = (AcDb.Curve)entityId.GetObject(OpenMode.ForRead); var segs = c.Segs();
            var f = new FeatureLine(); f.Bag["Name"] = name; f.Bag["SiteId"] = siteId; f.Bag["Closed"] = c.Closed;
            foreach (var s in segs) f.Pts.Add(s.A);
            if (!c.Closed && segs.Count > 0) f.Pts.Add(segs[segs.Count - 1].B);
            return Append(f, entityId.Database);
        }
    }

    [DxfName("AECC_COGO_POINT")]
    public partial class CogoPoint : Entity
    {
        public double Easting { get => Get<double>(); set => Set(value); }
        public double Northing { get => Get<double>(); set => Set(value); }
        public double Elevation { get => Get<double>(); set => Set(value); }
        internal override IEnumerable<Point3d> BoundPoints() { yield return new Point3d(Easting, Northing, Elevation); }
    }

    [DxfName("AECC_ASSEMBLY")] public partial class Assembly : Entity { }
    [DxfName("AECC_SUBASSEMBLY")] public partial class Subassembly : Entity { }
    [DxfName("AECC_CORRIDOR")] public partial class Corridor : Entity { }
    [DxfName("AECC_INTERSECTION")] public partial class Intersection : Entity { }
    [DxfName("AECC_NETWORK")] public partial class Network : Entity { }

    /// <summary>A site: a named container (not drawn).</summary>
    public partial class Site : DBObject
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        public string Description { get => Get<string>(""); set => Set(value); }
    }
}
