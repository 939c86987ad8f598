// Stand-in for the civil host's parcels (Autodesk.Civil.DatabaseServices), held in the drawing as data: a parcel is
// a named closed outline (vertices x,y[,bulge]) in a site, and its area is the outline's. Alignments also give the
// station and offset of a point. Drawing file: "Site 30 Name=Lots", "Parcel 31 Name=Lot1 SiteId=30 Description=Corner
// Verts=[0,0;100,0;100,50,0.4;0,50]".
using System;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using AcDb = Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Civil.DatabaseServices
{
    public partial class Site
    {
        public ObjectIdCollection GetParcelIds() =>
            new ObjectIdCollection(Database.All<Parcel>().Where(p => p.SiteId == ObjectId).Select(p => p.ObjectId).ToArray());
    }

    [DxfName("AECC_PARCEL")]
    public partial class Parcel : Entity
    {
        public ObjectId SiteId { get => Get<ObjectId>(); set => Set(value); }
        internal List<PolyVertex> Verts => List<PolyVertex>("Verts");
        public override bool Closed => true;
        internal override List<Seg> Segs() => Outline().Segs();
        /// <summary>The outline as a new closed polyline (not in the drawing).</summary>
        public AcDb.Curve BaseCurve => Outline();
        Polyline Outline()
        {
            var p = new Polyline(); p.Bag["Closed"] = true;
            p.Verts.AddRange(Verts);
            return p;
        }
    }

    public partial class Alignment
    {
        /// <summary>Station and offset (positive right of the direction of travel) of a plan point; throws off the ends.</summary>
        public void StationOffset(double easting, double northing, ref double station, ref double offset)
        {
            var p = new Point3d(easting, northing, 0); var par = GetParameterAtPoint(p); var q = GetPointAtParameter(par);
            var t = GetFirstDerivative(par); var l = Math.Sqrt(t.X * t.X + t.Y * t.Y);
            double dx = p.X - q.X, dy = p.Y - q.Y;
            if (Math.Abs((dx * t.X + dy * t.Y) / l) > 1e-6) throw new AutoCAD.Runtime.Exception(ErrorStatus.InvalidInput, "point beyond the alignment");
            station = StartingStation + GetDistanceAtParameter(par);
            offset = (dx * t.Y - dy * t.X) / l;
        }
    }
}
