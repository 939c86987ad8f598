// Stand-in for the host's image dictionary (ACAD_IMAGE_DICT in the named objects dictionary, holding the image
// definitions by name) and its geo position marker (a point with a radius, an MText label and notes).
// In the drawing file: GeoPositionMarker H Position=x,y,z Radius=r Text="..." Notes="...".
using System.Linq;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class RasterImageDef
    {
        /// <summary>The image dictionary of the database, or Null when there is none.</summary>
        public static ObjectId GetImageDictionary(Database db)
        {
            var nod = (DBDictionary)db.NamedObjectsDictionaryId.GetObject(OpenMode.ForRead);
            return nod.Contains("ACAD_IMAGE_DICT") ? nod.GetAt("ACAD_IMAGE_DICT") : ObjectId.Null;
        }
        /// <summary>Makes the image dictionary of the database and gives its id.</summary>
        public static ObjectId CreateImageDictionary(Database db)
        {
            var nod = (DBDictionary)db.NamedObjectsDictionaryId.GetObject(OpenMode.ForWrite);
            var dic = new DBDictionary(); nod.SetAt("ACAD_IMAGE_DICT", dic); db.TransactionManager.TrackNew(dic);
            return dic.ObjectId;
        }
    }

    [DxfName("POSITIONMARKER")]
    public partial class GeoPositionMarker : Entity
    {
        public Point3d Position { get => Get<Point3d>(); set => Set(value); }
        public double Radius { get => Get<double>(); set => Set(value); }
        public double LandingGap { get => Get<double>(); set => Set(value); }
        public string Notes { get => Get(""); set => Set(value); }
        public string Text { get => Get(""); set => Set(value); }
        /// <summary>The label; the marker keeps its contents as Text.</summary>
        public MText MText { get { var m = new MText(); m.Contents = Text; return m; } set => Text = value?.Contents ?? ""; }
        internal override System.Collections.Generic.IEnumerable<Point3d> BoundPoints() => new[] { Position };
    }
}
