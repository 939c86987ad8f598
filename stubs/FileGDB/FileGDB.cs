// Stand-in for the Esri FileGDB API (namespace Esri.FileGDB), which is not served here. It holds only
// the members FileGDBIMP calls, and reads a geodatabase kept as a folder of plain text files:
//   <gdb>/<Name>.xml  a feature class: its definition XML as Table.Definition returns it (DEFeatureClassInfo
//                     with ShapeType, HasZ, Fields/FieldArray/Field holding Name, Type, Length, and a WKID).
//   <gdb>/<Name>.txt  its rows, one a line (blank lines and lines starting with '#' are skipped): the values
//                     of the definition's fields in their order, separated by '|'. The geometry field holds
//                     the points as "x y [z]" separated by ',', and parts separated by ';' (empty = no shape).
//                     Numbers use '.' as decimal point.
//   <gdb>/<Dataset>/  a feature dataset, holding feature classes in the same way.
// Dataset paths are the API's: "\Name", "\Dataset\Name". GetChildDatasets gives the feature classes for
// "Feature Class" and the feature datasets for any other type. Row counts and extents are computed from the
// rows (Z is 0 where not given). Search returns all rows whatever its arguments. A shape buffer's bytes are
// only its shape type as a little-endian Int32: 1 Point, 3 Polyline, 5 Polygon, 8 Multipoint, or 9, 10, 19,
// 20 where HasZ is true, 0 for no shape; its points are in the typed buffers' members.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml;

namespace Esri.FileGDB
{
    public enum FieldType
    {
        fieldTypeSmallInteger, fieldTypeInteger, fieldTypeSingle, fieldTypeDouble, fieldTypeString, fieldTypeDate,
        fieldTypeOID, fieldTypeGeometry, fieldTypeBlob, fieldTypeRaster, fieldTypeGUID, fieldTypeGlobalID, fieldTypeXML
    }

    public enum RowInstance { Recycle }

    public class Point { public double x, y; }

    public class ShapeBuffer { public byte[] shapeBuffer; }
    public class PointShapeBuffer : ShapeBuffer { public Point point; }
    public class MultiPartShapeBuffer : ShapeBuffer { public Point[] Points; public int[] Parts; }
    public class MultiPointShapeBuffer : ShapeBuffer { public int NumPoints; public Point[] Points; public double[] Zs; }

    public class Envelope { public double xMin, xMax, yMin, yMax, zMin, zMax; }

    public class Geodatabase
    {
        private string root;

        public static Geodatabase Open(string path)
        {
            if (!Directory.Exists(path)) throw new DirectoryNotFoundException(path);
            return new Geodatabase { root = path };
        }

        private string Local(string path)
        {
            return Path.Combine(root, path.Trim('\\').Replace('\\', Path.DirectorySeparatorChar));
        }

        public string[] GetChildDatasets(string parentPath, string datasetType)
        {
            string dir = Local(parentPath);
            IEnumerable<string> names = datasetType == "Feature Class"
                ? Directory.GetFiles(dir, "*.xml").Select(Path.GetFileNameWithoutExtension)
                : Directory.GetDirectories(dir).Select(Path.GetFileName);
            return names.OrderBy(n => n, StringComparer.Ordinal).Select(n => parentPath.TrimEnd('\\') + "\\" + n).ToArray();
        }

        public Table OpenTable(string path) { return new Table(Local(path)); }

        public void Close() { }
    }

    public class FieldInfo
    {
        internal readonly List<string> Names = new List<string>();
        internal readonly List<FieldType> Types = new List<FieldType>();
        internal readonly List<int> Lengths = new List<int>();

        public int Count { get { return Names.Count; } }
        public string GetFieldName(int i) { return Names[i]; }
        public int GetFieldLength(int i) { return Lengths[i]; }
        public FieldType GetFieldType(int i) { return Types[i]; }
    }

    public class Table
    {
        private readonly List<Row> rows = new List<Row>();

        public string Definition { get; private set; }
        public FieldInfo FieldInformation { get; private set; }
        public Envelope Extent { get; private set; }
        public int RowCount { get { return rows.Count; } }

        internal Table(string file)
        {
            Definition = File.ReadAllText(file + ".xml");
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(Definition);
            XmlElement def = doc.DocumentElement;
            FieldInformation = new FieldInfo();
            foreach (XmlElement f in def.SelectNodes("Fields/FieldArray/Field"))
            {
                FieldInformation.Names.Add(f["Name"].InnerText);
                FieldInformation.Types.Add((FieldType)Enum.Parse(typeof(FieldType), f["Type"].InnerText.Replace("esriFieldType", "fieldType")));
                FieldInformation.Lengths.Add(f["Length"] == null ? 0 : int.Parse(f["Length"].InnerText));
            }
            int kind = Array.IndexOf(new[] { "esriGeometryPoint", "esriGeometryPolyline", "esriGeometryPolygon", "esriGeometryMultipoint" }, def["ShapeType"].InnerText);
            bool hasZ = def["HasZ"] != null && def["HasZ"].InnerText == "true";
            int code = kind < 0 ? 0 : (hasZ ? new[] { 9, 10, 19, 20 } : new[] { 1, 3, 5, 8 })[kind];
            int shape = FieldInformation.Types.IndexOf(FieldType.fieldTypeGeometry);

            Extent = new Envelope { xMin = double.MaxValue, yMin = double.MaxValue, zMin = double.MaxValue, xMax = double.MinValue, yMax = double.MinValue, zMax = double.MinValue };
            if (!File.Exists(file + ".txt")) return;
            foreach (string line in File.ReadAllLines(file + ".txt"))
            {
                if (line.Trim() == "" || line.StartsWith("#")) continue;
                string[] values = line.Split('|');
                rows.Add(new Row(this, values, Shape(code, values[shape])));
            }
        }

        private ShapeBuffer Shape(int code, string text)
        {
            List<int> parts = new List<int>();
            List<Point> points = new List<Point>();
            List<double> zs = new List<double>();
            if (text.Trim() == "") code = 0;
            else foreach (string part in text.Split(';'))
            {
                parts.Add(points.Count);
                foreach (string vertex in part.Split(','))
                {
                    double[] c = vertex.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Select(s => double.Parse(s, CultureInfo.InvariantCulture)).ToArray();
                    double z = c.Length > 2 ? c[2] : 0.0;
                    points.Add(new Point { x = c[0], y = c[1] });
                    zs.Add(z);
                    Extent.xMin = Math.Min(Extent.xMin, c[0]); Extent.xMax = Math.Max(Extent.xMax, c[0]);
                    Extent.yMin = Math.Min(Extent.yMin, c[1]); Extent.yMax = Math.Max(Extent.yMax, c[1]);
                    Extent.zMin = Math.Min(Extent.zMin, z); Extent.zMax = Math.Max(Extent.zMax, z);
                }
            }
            ShapeBuffer buffer;
            switch (code)
            {
                case 0: buffer = new ShapeBuffer(); break;
                case 1: case 9: buffer = new PointShapeBuffer { point = points[0] }; break;
                case 8: case 20: buffer = new MultiPointShapeBuffer { NumPoints = points.Count, Points = points.ToArray(), Zs = zs.ToArray() }; break;
                default: buffer = new MultiPartShapeBuffer { Points = points.ToArray(), Parts = parts.ToArray() }; break;
            }
            buffer.shapeBuffer = BitConverter.GetBytes(code);
            return buffer;
        }

        public IEnumerable<Row> Search(string subfields, string whereClause, RowInstance rowInstance) { return rows; }

        public void Close() { }
    }

    public class Row
    {
        private readonly Table table;
        private readonly string[] values;
        private readonly ShapeBuffer shape;

        internal Row(Table table, string[] values, ShapeBuffer shape) { this.table = table; this.values = values; this.shape = shape; }

        private string Value(string name) { return values[table.FieldInformation.Names.IndexOf(name)]; }

        public ShapeBuffer GetGeometry() { return shape; }
        public int GetOID() { return int.Parse(values[table.FieldInformation.Types.IndexOf(FieldType.fieldTypeOID)]); }
        public string GetString(string name) { return Value(name); }
        public Guid GetGUID(string name) { return new Guid(Value(name)); }
        public short GetShort(string name) { return short.Parse(Value(name), CultureInfo.InvariantCulture); }
        public int GetInteger(string name) { return int.Parse(Value(name), CultureInfo.InvariantCulture); }
        public float GetFloat(string name) { return float.Parse(Value(name), CultureInfo.InvariantCulture); }
        public double GetDouble(string name) { return double.Parse(Value(name), CultureInfo.InvariantCulture); }
    }
}
