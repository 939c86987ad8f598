// Stand-in for the host's coordinate-system library (GeoCoordinateSystem, GeoCoordinateTransformer) and for the
// drawing's geographic location (GeoLocationData). The library is a small catalogue of systems, each with its code,
// EPSG number, units, description and area of use; points are transformed through ProjNET (NuGet) from the
// systems' WKT. X is easting (longitude), Y northing (latitude); Z is carried over in the target's linear units.
// A drawing holds its system as one object, e.g. the drawing text line `GeoLocationData 9A Code=UTM84-11N`.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.AutoCAD.Geometry;
using ProjNet.CoordinateSystems;
using ProjNet.CoordinateSystems.Transformations;

namespace Autodesk.AutoCAD.DatabaseServices
{
    /// <summary>Units of a system; linear values are the drawing's INSUNITS codes.</summary>
    public enum GeoCSUnit { Unknown = 0, Foot = 2, Meter = 6, USSurveyFoot = 21, Degree = 1000 }
    public enum GeoCSType { Unknown = 0, Arbitrary = 1, Geographic = 2, Projected = 3 }

    public sealed partial class GeoCoordinateSystem : IDisposable
    {
        const string Wgs84 = "GEOGCS[\"WGS 84\",DATUM[\"WGS_1984\",SPHEROID[\"WGS 84\",6378137,298.257223563]],PRIMEM[\"Greenwich\",0],UNIT[\"degree\",0.0174532925199433]]";
        const string Nad83 = "GEOGCS[\"NAD83\",DATUM[\"North_American_Datum_1983\",SPHEROID[\"GRS 1980\",6378137,298.257222101],TOWGS84[0,0,0,0,0,0,0]],PRIMEM[\"Greenwich\",0],UNIT[\"degree\",0.0174532925199433]]";
        static string Utm(int zone) => "PROJCS[\"WGS 84 / UTM zone " + zone + "N\"," + Wgs84 + ",PROJECTION[\"Transverse_Mercator\"],PARAMETER[\"latitude_of_origin\",0],PARAMETER[\"central_meridian\"," + (zone * 6 - 183)
            + "],PARAMETER[\"scale_factor\",0.9996],PARAMETER[\"false_easting\",500000],PARAMETER[\"false_northing\",0],UNIT[\"metre\",1],AUTHORITY[\"EPSG\",\"" + (32600 + zone) + "\"]]";

        /// <summary>The catalogue: code, EPSG number, description, datum, unit, area of use (lon/lat), WKT.</summary>
        static readonly GeoCoordinateSystem[] Catalogue =
        {
            new GeoCoordinateSystem("LL84", 4326, "WGS84 datum, Latitude-Longitude; Degrees", "WGS84", GeoCSUnit.Degree, -180, -90, 180, 90,
                Wgs84.Insert(Wgs84.Length - 1, ",AUTHORITY[\"EPSG\",\"4326\"]")),
            new GeoCoordinateSystem("UTM84-11N", 32611, "UTM with WGS84, Zone 11 North, Meter; Central Meridian 117d W", "WGS84", GeoCSUnit.Meter, -120, 0, -114, 84, Utm(11)),
            new GeoCoordinateSystem("UTM84-18N", 32618, "UTM with WGS84, Zone 18 North, Meter; Central Meridian 75d W", "WGS84", GeoCSUnit.Meter, -78, 0, -72, 84, Utm(18)),
            new GeoCoordinateSystem("CA83-6F", 2230, "NAD83 California State Planes, Zone VI, US Foot", "NAD83", GeoCSUnit.USSurveyFoot, -118.15, 32.53, -114.42, 34.08,
                "PROJCS[\"NAD83 / California zone 6 (ftUS)\"," + Nad83 + ",PROJECTION[\"Lambert_Conformal_Conic_2SP\"],PARAMETER[\"standard_parallel_1\",33.88333333333333],"
                + "PARAMETER[\"standard_parallel_2\",32.78333333333333],PARAMETER[\"latitude_of_origin\",32.16666666666666],PARAMETER[\"central_meridian\",-116.25],"
                + "PARAMETER[\"false_easting\",6561666.667],PARAMETER[\"false_northing\",1640416.667],UNIT[\"US survey foot\",0.3048006096012192],AUTHORITY[\"EPSG\",\"2230\"]]"),
        };

        readonly double[] area;
        GeoCoordinateSystem(string id, int epsg, string description, string datum, GeoCSUnit unit, double w, double s, double e, double n, string wkt)
        {
            ID = id; EpsgCode = epsg; Description = description; Datum = datum; Unit = unit; area = new[] { w, s, e, n }; WktRepresentation = wkt;
            Cs = new CoordinateSystemFactory().CreateFromWkt(wkt);
        }
        internal readonly CoordinateSystem Cs;

        public string ID { get; }
        public int EpsgCode { get; }
        public string Description { get; }
        public string Datum { get; }
        public GeoCSUnit Unit { get; }
        public GeoCSType Type => Cs is ProjectedCoordinateSystem ? GeoCSType.Projected : GeoCSType.Geographic;
        public string WktRepresentation { get; }
        internal double MetersPerUnit => Cs is ProjectedCoordinateSystem p ? p.LinearUnit.MetersPerUnit : 1.0;
        /// <summary>The area of use in the system's own units (its boundary transformed from longitude/latitude).</summary>
        public Extents3d Extents
        {
            get
            {
                var e = new Extents3d(); var ll = Catalogue[0];
                using (var t = new GeoCoordinateTransformer(ll, this))
                    for (int i = 0; i <= 10; i++)
                        foreach (var p in new[] { new Point3d(area[0] + (area[2] - area[0]) * i / 10, area[1], 0), new Point3d(area[0] + (area[2] - area[0]) * i / 10, area[3], 0),
                                                  new Point3d(area[0], area[1] + (area[3] - area[1]) * i / 10, 0), new Point3d(area[2], area[1] + (area[3] - area[1]) * i / 10, 0) })
                            e.AddPoint(t.TransformPoint(p));
                return e;
            }
        }
        public string XmlRepresentation =>
            new System.Xml.Linq.XElement("CoordinateSystem", new System.Xml.Linq.XElement("Name", ID), new System.Xml.Linq.XElement("Description", Description),
                new System.Xml.Linq.XElement("Authority", "EPSG:" + EpsgCode), new System.Xml.Linq.XElement("Type", Type), new System.Xml.Linq.XElement("Datum", Datum),
                new System.Xml.Linq.XElement("Unit", Unit), new System.Xml.Linq.XElement("WKT", WktRepresentation)).ToString();

        /// <summary>Every system of the catalogue.</summary>
        public static GeoCoordinateSystem[] CreateAll() => Catalogue.ToArray();
        /// <summary>A system by its code (any case), its XML (Name element) or a WKT text (by its EPSG authority, else by equal parameters).</summary>
        public static GeoCoordinateSystem Create(string idXmlOrWkt)
        {
            var s = (idXmlOrWkt ?? "").Trim();
            var name = Regex.Match(s, "<Name>(.*?)</Name>");
            if (name.Success) s = name.Groups[1].Value.Trim();
            var r = Catalogue.FirstOrDefault(c => string.Equals(c.ID, s, StringComparison.OrdinalIgnoreCase));
            if (r == null && s.Contains("["))
            {
                var auth = Regex.Match(s, "AUTHORITY\\[\"EPSG\",\"?(\\d+)\"?\\]\\s*\\]\\s*$", RegexOptions.IgnoreCase);
                if (auth.Success) r = Catalogue.FirstOrDefault(c => c.EpsgCode == int.Parse(auth.Groups[1].Value, CultureInfo.InvariantCulture));
                if (r == null)
                {
                    CoordinateSystem cs = null;
                    try { cs = new CoordinateSystemFactory().CreateFromWkt(s); } catch (System.Exception) { }
                    if (cs != null) r = Catalogue.FirstOrDefault(c => c.Cs.EqualParams(cs));
                }
            }
            return r ?? throw new Runtime.Exception(Runtime.ErrorStatus.InvalidInput, "unknown coordinate system " + idXmlOrWkt);
        }
        public void Dispose() { }
    }

    public sealed partial class GeoCoordinateTransformer : IDisposable
    {
        readonly GeoCoordinateSystem src, tgt; readonly MathTransform math;
        internal GeoCoordinateTransformer(GeoCoordinateSystem s, GeoCoordinateSystem t)
        {
            src = s; tgt = t; math = new CoordinateTransformationFactory().CreateFromCoordinateSystems(s.Cs, t.Cs).MathTransform;
        }
        public static GeoCoordinateTransformer Create(string sourceCs, string targetCs) =>
            new GeoCoordinateTransformer(GeoCoordinateSystem.Create(sourceCs), GeoCoordinateSystem.Create(targetCs));
        public string SourceCSid => src.ID;
        public string TargetCSid => tgt.ID;
        public Point3d TransformPoint(Point3d p)
        {
            double x = p.X, y = p.Y;
            if (src != tgt) math.Transform(ref x, ref y);
            return new Point3d(x, y, p.Z * src.MetersPerUnit / tgt.MetersPerUnit);
        }
        public Point3dCollection TransformPoints(Point3dCollection pts)
        {
            var r = new Point3dCollection(); foreach (Point3d p in pts) r.Add(TransformPoint(p)); return r;
        }
        public void Dispose() { }
    }

    /// <summary>The drawing's geographic location: the code of its coordinate system (kept in the drawing).</summary>
    public partial class GeoLocationData : DBObject
    {
        internal string Code { get => Get<string>(""); set => Set(value); }
        /// <summary>The system's XML; set by code, XML or WKT.</summary>
        public string CoordinateSystem
        {
            get => Code == "" ? "" : GeoCoordinateSystem.Create(Code).XmlRepresentation;
            set => Code = GeoCoordinateSystem.Create(value).ID;
        }
        public ObjectId BlockTableRecordId { get => Get<ObjectId>(); set => Set(value); }
        /// <summary>Adds the object to the drawing of its block table record.</summary>
        public ObjectId PostToDb()
        {
            var db = BlockTableRecordId.Database;
            db.Add(this, db.NamedObjectsDictionaryId);
            return ObjectId;
        }
    }

    public partial class Database
    {
        /// <summary>The drawing's GeoLocationData, or Null when it has none.</summary>
        public ObjectId GeoDataObject => All<GeoLocationData>().Select(g => g.ObjectId).FirstOrDefault();
    }
}
