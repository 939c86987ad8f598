// Stand-in for the host's raster images: the IMAGE entity (placed by its orientation: origin at the lower left
// corner, X and Y axes spanning the full width and height) and its definition (source file, pixel size read
// from that file). In the drawing file: RasterImage H ImageDefId=DEF Orientation=ox,oy,oz,ux,uy,uz,vx,vy,vz
// and RasterImageDef H SourceFileName="..." (HasImages looks for it in the ACAD_IMAGE_DICT dictionary).
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.Geometry
{
    public partial struct CoordinateSystem3d
    {
        public CoordinateSystem3d(Point3d origin, Vector3d xAxis, Vector3d yAxis) { Origin = origin; Xaxis = xAxis; Yaxis = yAxis; }
        public Point3d Origin { get; }
        public Vector3d Xaxis { get; }
        public Vector3d Yaxis { get; }
        public string ToText() => string.Join(",", new[] { Origin.X, Origin.Y, Origin.Z, Xaxis.X, Xaxis.Y, Xaxis.Z, Yaxis.X, Yaxis.Y, Yaxis.Z }.Select(d => d.ToString("R", CultureInfo.InvariantCulture)));
        public static CoordinateSystem3d Parse(string s)
        {
            var a = s.Split(',').Select(t => double.Parse(t, CultureInfo.InvariantCulture)).ToArray();
            return new CoordinateSystem3d(new Point3d(a[0], a[1], a[2]), new Vector3d(a[3], a[4], a[5]), new Vector3d(a[6], a[7], a[8]));
        }
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    [DxfName("IMAGE")]
    public partial class RasterImage : Entity
    {
        public ObjectId ImageDefId { get => Get<ObjectId>(); set => Set(value); }
        public CoordinateSystem3d Orientation { get => Get<CoordinateSystem3d>(); set => Set(value); }
        internal override IEnumerable<Point3d> BoundPoints()
        {
            var o = Orientation;
            return new[] { o.Origin, o.Origin + o.Xaxis, o.Origin + o.Xaxis + o.Yaxis, o.Origin + o.Yaxis };
        }
    }

    public partial class RasterImageDef : DBObject
    {
        Vector2d? size;
        public string SourceFileName { get => Get(""); set { Set(value); size = null; } }
        /// <summary>Width and height of the source image in pixels.</summary>
        public Vector2d Size
        {
            get
            {
                if (size == null) using (var img = System.Drawing.Image.FromFile(SourceFileName)) size = new Vector2d(img.Width, img.Height);
                return size.Value;
            }
        }
    }
}
