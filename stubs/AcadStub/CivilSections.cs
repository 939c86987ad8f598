// Stand-in for the civil host's sample lines, sections and section views (Autodesk.Civil.DatabaseServices), held in
// the drawing as data. A sample line group belongs to an alignment; a sample line is its plan vertices (Pts) at a
// station; a section is its points (offset, elevation) along a sample line; a section view shows one sample line
// between its offsets and elevations, lower-left corner at Location. Drawing file: "SampleLineGroup 30 Name=SL1
// AlignmentId=20", "SampleLine 31 Name=S1 GroupId=30 Station=10 Pts=[0,5,0;10,5,0]", "Section 32 SampleLineId=31
// Pts=[-5,100,0;5,101,0]", "SectionView 33 Name=SV1 SampleLineId=31 Location=0,0,0 OffsetLeft=-10 OffsetRight=10
// ElevationMin=95 ElevationMax=105".
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class DBObject
    {
        /// <summary>This object and the other one trade their ids (and so their handles).</summary>
        public void SwapIdWith(ObjectId otherId, bool swapXdata, bool swapExtensionDictionary)
        {
            var other = Db.Lookup(otherId.H); var h = H;
            H = other.H; other.H = h; Db.Objects[H] = this; Db.Objects[h] = other;
        }
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public partial class Alignment
    {
        public ObjectIdCollection GetSampleLineGroupIds() => Related<SampleLineGroup>(g => g.AlignmentId);
    }

    [DxfName("AECC_SAMPLE_LINE_GROUP")]
    public partial class SampleLineGroup : Entity
    {
        public ObjectId AlignmentId { get => Get<ObjectId>(); set => Set(value); }
        public ObjectIdCollection GetSampleLineIds() =>
            new ObjectIdCollection(Database.All<SampleLine>().Where(s => s.GroupId == ObjectId).Select(s => s.ObjectId).ToArray());
    }

    public partial class SampleLineVertex
    {
        internal SampleLineVertex(Point3d p) { Location = p; }
        public Point3d Location { get; }
    }

    [DxfName("AECC_SAMPLE_LINE")]
    public partial class SampleLine : Entity
    {
        public ObjectId GroupId { get => Get<ObjectId>(); set => Set(value); }
        public double Station { get => Get<double>(); set => Set(value); }
        public SampleLineVertex[] Vertices => Pts.Select(p => new SampleLineVertex(p)).ToArray();
        public ObjectIdCollection GetSectionIds() =>
            new ObjectIdCollection(Database.All<Section>().Where(s => s.SampleLineId == ObjectId).Select(s => s.ObjectId).ToArray());
        /// <summary>A new sample line of the group through the plan points, at the station where its middle meets the alignment.</summary>
        public static ObjectId Create(string name, ObjectId groupId, Point2dCollection points)
        {
            var db = groupId.Database; var group = (SampleLineGroup)db.Lookup(groupId.H);
            var line = new SampleLine { Name = name, GroupId = groupId };
            line.Pts.AddRange(points.Select(p => new Point3d(p.X, p.Y, 0)));
            if (group.AlignmentId.IsValid && points.Count > 0)
            {
                var a = (Alignment)db.Lookup(group.AlignmentId.H);
                var mid = new Point3d((points[0].X + points[points.Count - 1].X) / 2, (points[0].Y + points[points.Count - 1].Y) / 2, 0);
                line.Station = a.StartingStation + a.GetDistAtPoint(a.GetClosestPointTo(mid, false));
            }
            db.Add(line, groupId);
            return line.ObjectId;
        }
    }

    public partial class SectionPoint
    {
        internal SectionPoint(Point3d p) { Location = p; }
        public Point3d Location { get; }
    }

    [DxfName("AECC_SECTION")]
    public partial class Section : Entity
    {
        public ObjectId SampleLineId { get => Get<ObjectId>(); set => Set(value); }
        public SectionPoint[] SectionPoints => Pts.Select(p => new SectionPoint(p)).ToArray();
    }

    [DxfName("AECC_GRAPH_SECTION_VIEW")]
    public partial class SectionView : Entity
    {
        public ObjectId SampleLineId { get => Get<ObjectId>(); set => Set(value); }
        public Point3d Location { get => Get<Point3d>(); set => Set(value); }
        public double OffsetLeft { get => Get<double>(); set => Set(value); }
        public double OffsetRight { get => Get<double>(); set => Set(value); }
        public double ElevationMin { get => Get<double>(); set => Set(value); }
        public double ElevationMax { get => Get<double>(); set => Set(value); }
        public bool IsElevationRangeAutomatic { get => Get(true); set => Set(value); }
        public bool IsOffsetRangeAutomatic { get => Get(true); set => Set(value); }
        internal override IEnumerable<Point3d> BoundPoints()
        {
            yield return Location;
            yield return new Point3d(Location.X + OffsetRight - OffsetLeft, Location.Y + ElevationMax - ElevationMin, 0);
        }
    }
}
