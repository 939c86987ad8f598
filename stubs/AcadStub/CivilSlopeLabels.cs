// Stand-in (Civil 3D): surface slope labels, one-point (at Location) or two-point (Location to Location2), read
// from the drawing text format, e.g.  SurfaceSlopeLabel 70 FeatureId=60 SlopeLabelType=TwoPoint Location=0,0 Location2=10,0
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.Civil.DatabaseServices
{
    public enum SurfaceSlopeLabelType { OnePoint = 0, TwoPoint = 1 }

    [DxfName("AECC_SURFACE_SLOPE_LABEL")]
    public partial class SurfaceSlopeLabel : Entity
    {
        public ObjectId FeatureId { get => Get<ObjectId>(); set => Set(value); }
        public SurfaceSlopeLabelType SlopeLabelType { get => Get<SurfaceSlopeLabelType>(); set => Set(value); }
        public Point2d Location { get => Get<Point2d>(); set => Set(value); }
        public Point2d Location2 { get => Get<Point2d>(); set => Set(value); }
        internal override IEnumerable<Point3d> BoundPoints()
        {
            yield return new Point3d(Location.X, Location.Y, 0);
            if (SlopeLabelType == SurfaceSlopeLabelType.TwoPoint) yield return new Point3d(Location2.X, Location2.Y, 0);
        }
    }
}
