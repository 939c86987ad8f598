// Stand-in for the civil host's sample lines and section views, held in the drawing as data:
// "SampleLineGroup 40 Name=SLG1 AlignmentId=20", "SampleLine 41 Name=SL1 GroupId=40 Station=10 Pts=[10,-20;10,20]",
// "SectionView 42 Name=SV1 SampleLineID=41 Location=0,0,0 OffsetLeft=-20 OffsetRight=20 ElevationMin=95
// ElevationMax=105" (a view is drawn from Location, one unit an offset unit and an elevation unit),
// "Section 43 SampleLineId=41 Pts=[-20,100;0,101;20,99]" (offset, elevation).
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class DBObject
    {
        /// <summary>Exchanges the handles of two objects, so that each keeps the other's id.</summary>
        public void SwapIdWith(ObjectId other, bool swapXdata, bool swapExtDict)
        {
            // swapXdata and swapExtDict are ignored in this stub; AutoCAD also exchanges the two
            // objects' xdata and extension dictionaries when they are true.
            var o = Database.Lookup(other.H); var h = H; H = o.H; o.H = h;
            Database.Objects[H] = this; Database.Objects[o.H] = o;
        }
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public partial class Alignment
    {
        public ObjectIdCollection GetSampleLineGroupIds() => new ObjectIdCollection(Database.All<SampleLineGroup>().Where(g => g.AlignmentId == ObjectId).Select(g => g.ObjectId).ToArray());
    }

    public partial class SampleLineGroup : DBObject
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        public ObjectId AlignmentId { get => Get<ObjectId>(); set => Set(value); }
        public ObjectIdCollection GetSampleLineIds() => new ObjectIdCollection(Database.All<SampleLine>().Where(s => s.GroupId == ObjectId).Select(s => s.ObjectId).ToArray());
    }

    public partial class SampleLineVertex { internal SampleLineVertex(Point3d p) { Location = p; } public Point3d Location { get; } }

    [Autodesk.AutoCAD.Runtime.DxfName("AECC_SAMPLE_LINE")]
    public partial class SampleLine : Entity
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        public ObjectId GroupId { get => Get<ObjectId>(); set => Set(value); }
        public double Station { get => Get<double>(); set => Set(value); }
        internal List<Point3d> Pts => List<Point3d>("Pts");
        public List<SampleLineVertex> Vertices => Pts.Select(p => new SampleLineVertex(p)).ToList();
        internal override IEnumerable<Point3d> BoundPoints() => Pts;
        public ObjectIdCollection GetSectionIds() => new ObjectIdCollection(Database.All<Section>().Where(s => s.SampleLineId == ObjectId).Select(s => s.ObjectId).ToArray());
        public static ObjectId Create(string name, ObjectId groupId, Point2dCollection pts)
        {
            var g = (SampleLineGroup)groupId.GetObject(OpenMode.ForRead);
            // Station is never set here, so it stays at its default; Civil 3D gives a new sample
            // line the station where it crosses the alignment.
            var s = new SampleLine(); s.Name = name; s.GroupId = groupId;
            s.Pts.AddRange(pts.Select(p => new Point3d(p.X, p.Y, 0)));
            var ms = (BlockTableRecord)g.Database.CurrentSpaceId.GetObject(OpenMode.ForWrite);
            return ms.AppendEntity(s);
        }
    }

    public partial class SectionPoint { internal SectionPoint(Point3d p) { Location = p; } public Point3d Location { get; } }

    /// <summary>A section: points (offset, elevation) across its sample line.</summary>
    public partial class Section : Entity
    {
        public ObjectId SampleLineId { get => Get<ObjectId>(); set => Set(value); }
        internal List<Point2d> Pts => List<Point2d>("Pts");
        public List<SectionPoint> SectionPoints => Pts.Select(p => new SectionPoint(new Point3d(p.X, p.Y, 0))).ToList();
    }

    [Autodesk.AutoCAD.Runtime.DxfName("AECC_GRAPH_SECTION_VIEW")]
    public partial class SectionView : Entity
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        public string Description { get => Get<string>(""); set => Set(value); }
        public ObjectId SampleLineID { get => Get<ObjectId>(); set => Set(value); }
        public Point3d Location { get => Get<Point3d>(); set => Set(value); }
        public double ElevationMin { get => Get<double>(); set => Set(value); }
        public double ElevationMax { get => Get<double>(); set => Set(value); }
        public double OffsetLeft { get => Get<double>(); set => Set(value); }
        public double OffsetRight { get => Get<double>(); set => Set(value); }
        public bool IsElevationRangeAutomatic { get => Get(true); set => Set(value); }
        public bool IsOffsetRangeAutomatic { get => Get(true); set => Set(value); }
        internal override IEnumerable<Point3d> BoundPoints()
        {
            yield return Location;
            yield return new Point3d(Location.X + OffsetRight - OffsetLeft, Location.Y + ElevationMax - ElevationMin, Location.Z);
        }
    }
}
