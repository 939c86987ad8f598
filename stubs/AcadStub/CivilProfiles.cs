// Stand-in for the civil host's alignments, profiles and profile views (Autodesk.Civil.DatabaseServices), held in
// the drawing as data. A profile is its PVIs (station, elevation); a profile view is a grid whose lower-left
// corner (Location) shows StationStart / ElevationMin, one drawing unit a station unit, elevations times
// VerticalExaggeration. Drawing file: "Alignment 20 Name=A1", "ProfileView 21 Name=PV1 AlignmentId=20
// Location=0,0,0 StationStart=0 StationEnd=100 ElevationMin=90 ElevationMax=110", "Profile 22 Name=EG
// AlignmentId=20 Pvis=[0,100;50,104;100,101]".
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using AcEntity = Autodesk.AutoCAD.DatabaseServices.Entity;

namespace Autodesk.Civil.DatabaseServices
{
    /// <summary>Base of the civil entities.</summary>
    public partial class Entity { }

    [DxfName("AECC_ALIGNMENT")]
    public partial class Alignment : Entity
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        ObjectIdCollection Related<T>(Func<T, ObjectId> align) where T : DBObject =>
            new ObjectIdCollection(Database.All<T>().Where(o => align(o) == ObjectId).Select(o => o.ObjectId).ToArray());
        public ObjectIdCollection GetProfileIds() => Related<Profile>(p => p.AlignmentId);
        public ObjectIdCollection GetProfileViewIds() => Related<ProfileView>(v => v.AlignmentId);
    }

    public partial class ProfilePVI
    {
        internal ProfilePVI(Point2d p) { Station = p.X; Elevation = p.Y; }
        public double Station { get; }
        public double Elevation { get; }
    }

    public partial class ProfilePVICollection : IEnumerable
    {
        readonly List<Point2d> pvis;
        internal ProfilePVICollection(List<Point2d> p) { pvis = p; }
        public int Count => pvis.Count;
        public ProfilePVI this[int i] => new ProfilePVI(pvis[i]);
        public IEnumerator GetEnumerator() => pvis.Select(p => new ProfilePVI(p)).GetEnumerator();
    }

    [DxfName("AECC_PROFILE")]
    public partial class Profile : Entity
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        public ObjectId AlignmentId { get => Get<ObjectId>(); set => Set(value); }
        internal List<Point2d> Pvis => List<Point2d>("Pvis");
        public ProfilePVICollection PVIs => new ProfilePVICollection(Pvis);
        public double StartingStation => Pvis.Count == 0 ? 0 : Pvis.Min(p => p.X);
        public double EndingStation => Pvis.Count == 0 ? 0 : Pvis.Max(p => p.X);
        /// <summary>The elevation at a station, straight between PVIs.</summary>
        public double ElevationAt(double station)
        {
            var p = Pvis.OrderBy(v => v.X).ToList();
            if (p.Count == 0 || station < p[0].X || station > p[p.Count - 1].X) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "station outside the profile");
            // The elevation is taken in a straight line between the neighbouring PVIs, so any
            // vertical curve at a PVI is ignored here, unlike Civil 3D, whose ElevationAt follows
            // the profile's vertical curves.
            for (int i = 1; i < p.Count; i++) if (station <= p[i].X) return p[i - 1].Y + (p[i].Y - p[i - 1].Y) * (station - p[i - 1].X) / (p[i].X - p[i - 1].X);
            return p[p.Count - 1].Y;
        }
        /// <summary>The profile as drawn in its alignment's first profile view (station/elevation when it has none).</summary>
        internal List<Point3d> Drawn()
        {
            var v = Database.All<ProfileView>().FirstOrDefault(x => x.AlignmentId == AlignmentId);
            return Pvis.OrderBy(p => p.X).Select(p => v == null ? new Point3d(p.X, p.Y, 0) : v.ToXY(p.X, p.Y)).ToList();
        }
        internal override IEnumerable<Point3d> BoundPoints() => Drawn();
        /// <summary>Gives one block reference holding the profile's lines.</summary>
        public override void Explode(DBObjectCollection items)
        {
            var pts = Drawn(); var lines = new List<AcEntity>();
            for (int i = 1; i < pts.Count; i++) { var l = new Line(pts[i - 1], pts[i]); l.SetPropertiesFrom(this); lines.Add(l); }
            items.Add(new ExplodedBlock(lines));
        }
    }

    /// <summary>The anonymous block an exploded civil object gives: its entities are kept with it.</summary>
    internal class ExplodedBlock : BlockReference
    {
        readonly List<AcEntity> parts;
        internal ExplodedBlock(List<AcEntity> p) { parts = p; }
        public override void Explode(DBObjectCollection items) { foreach (var e in parts) items.Add(e.Clone()); }
        internal override IEnumerable<Point3d> BoundPoints() => parts.SelectMany(p => p.BoundPoints());
    }

    [DxfName("AECC_PROFILE_VIEW")]
    public partial class ProfileView : Entity
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        public ObjectId AlignmentId { get => Get<ObjectId>(); set => Set(value); }
        public Point3d Location { get => Get<Point3d>(); set => Set(value); }
        public double StationStart { get => Get<double>(); set => Set(value); }
        public double StationEnd { get => Get<double>(); set => Set(value); }
        public double ElevationMin { get => Get<double>(); set => Set(value); }
        public double ElevationMax { get => Get<double>(); set => Set(value); }
        public double VerticalExaggeration { get => Get(1.0); set => Set(value); }
        internal Point3d ToXY(double station, double elevation) =>
            new Point3d(Location.X + station - StationStart, Location.Y + (elevation - ElevationMin) * VerticalExaggeration, 0);
        internal override IEnumerable<Point3d> BoundPoints() { yield return ToXY(StationStart, ElevationMin); yield return ToXY(StationEnd, ElevationMax); }
        public bool FindStationAndElevationAtXY(double x, double y, ref double station, ref double elevation)
        {
            var s = StationStart + x - Location.X; var e = ElevationMin + (y - Location.Y) / VerticalExaggeration;
            if (s < StationStart - 1e-9 || s > StationEnd + 1e-9 || e < ElevationMin - 1e-9 || e > ElevationMax + 1e-9) return false;
            station = s; elevation = e; return true;
        }
        public bool FindXYAtStationAndElevation(double station, double elevation, ref double x, ref double y)
        {
            var p = ToXY(station, elevation); x = p.X; y = p.Y;
            return station >= StationStart && station <= StationEnd && elevation >= ElevationMin && elevation <= ElevationMax;
        }
    }
}
