// Stand-in for the Map 3D object-data API (Autodesk.Gis.Map): the object-data tables of the active drawing.
// A table definition (ODTable) and each record attached to an entity (ODRecord, keyed by the entity's handle) are
// objects of the drawing, so transactions undo them and the drawing text file keeps them:
//   ODTable 20 Name=Parcels Fields=[Owner=Character;Area=Real;Lots=Integer;Spot=Point]
//   ODRecord 30 Table=Parcels Entity=1A Values=[Owner=Smith;Area=12.5;Spot="1,2,0"]
// Fields missing from a record read as the field's default ("", 0, 0.0, the origin).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.Gis.Map.Constants;
using Autodesk.Gis.Map.Utilities;
using OpenMode = Autodesk.Gis.Map.Constants.OpenMode;

namespace Autodesk.Gis.Map.Constants
{
    public enum DataType { UnknownType = 0, Integer = 1, Real = 2, Character = 3, Point = 4 }
    public enum OpenMode { OpenForRead = 0, OpenForWrite = 1, OpenForNotify = 2, OpenMaxAvailable = 3 }
}

namespace Autodesk.Gis.Map
{
    public static partial class HostMapApplicationServices
    {
        public static MapApplication Application => new MapApplication();
    }

    public partial class MapApplication : IDisposable
    {
        /// <summary>The project of the active drawing.</summary>
        public ProjectModel ActiveProject => new ProjectModel(HostApplicationServices.WorkingDatabase);
        public void Dispose() { }
    }

    public partial class ProjectModel : IDisposable
    {
        internal ProjectModel(Database db) { ODTables = new ObjectData.Tables(db); }
        public ObjectData.Tables ODTables { get; }
        public void Dispose() { }
    }
}

namespace Autodesk.Gis.Map.Utilities
{
    /// <summary>One typed value of a record.</summary>
    public partial class MapValue : IDisposable
    {
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        object v;
        internal MapValue(DataType t, string text)
        {
            Type = t;
            switch (t)
            {
                case DataType.Integer: v = text == "" ? 0 : (int)Math.Round(double.Parse(text, Inv)); break;
                case DataType.Real: v = text == "" ? 0.0 : double.Parse(text, Inv); break;
                case DataType.Point: var a = text == "" ? new double[3] : text.Split(',').Select(s => double.Parse(s, Inv)).ToArray(); v = new Point3d(a[0], a[1], a.Length > 2 ? a[2] : 0); break;
                default: v = text; break;
            }
        }
        public DataType Type { get; private set; }
        public string StrValue => Convert.ToString(v, Inv);
        public int Int32Value => Convert.ToInt32(v, Inv);
        public double DoubleValue => Convert.ToDouble(v, Inv);
        public Point3d Point => v is Point3d p ? p : Point3d.Origin;
        public MapValue Assign(string s) { Type = DataType.Character; v = s ?? ""; return this; }
        public MapValue Assign(int i) { Type = DataType.Integer; v = i; return this; }
        public MapValue Assign(double d) { Type = DataType.Real; v = d; return this; }
        public MapValue Assign(Point3d p) { Type = DataType.Point; v = p; return this; }
        internal string Text => v is Point3d p ? p.X.ToString("R", Inv) + "," + p.Y.ToString("R", Inv) + "," + p.Z.ToString("R", Inv) : v is double d ? d.ToString("R", Inv) : Convert.ToString(v, Inv);
        public void Dispose() { }
    }
}

namespace Autodesk.Gis.Map.ObjectData
{
    /// <summary>A table definition kept in the drawing: its name and its fields in order.</summary>
    public partial class ODTable : DBObject
    {
        internal string Name { get => Get<string>(""); set => Set(value); }
        internal Dictionary<string, DataType> Fields { get => Get(new Dictionary<string, DataType>()); set => Set(value); }
    }

    /// <summary>One record of a table attached to an entity, values by field name.</summary>
    public partial class ODRecord : DBObject
    {
        internal string Table { get => Get<string>(""); set => Set(value); }
        internal ObjectId Entity { get => Get<ObjectId>(); set => Set(value); }
        internal Dictionary<string, string> Values { get => Get(new Dictionary<string, string>()); set => Set(value); }
    }

    /// <summary>The object-data tables of a drawing.</summary>
    public partial class Tables
    {
        readonly Database db;
        internal Tables(Database d) { db = d; }
        public Table this[string name]
        {
            get
            {
                var t = db.All<ODTable>().FirstOrDefault(o => string.Equals(o.Name, name, StringComparison.OrdinalIgnoreCase));
                return t != null ? new Table(t) : throw new AutoCAD.Runtime.Exception(AutoCAD.Runtime.ErrorStatus.KeyNotFound, "no object-data table " + name);
            }
        }
        public StringCollection GetTableNames() { var r = new StringCollection(); foreach (var t in db.All<ODTable>()) r.Add(t.Name); return r; }
        /// <summary>The records of every table attached to the object.</summary>
        public Records GetObjectRecords(uint filter, ObjectId id, OpenMode mode, bool openErased) =>
            new Records(db.All<ODTable>().SelectMany(t => new Table(t).Find(id)).ToList(), mode);
    }

    public partial class Table : IDisposable
    {
        internal readonly ODTable Def;
        internal Table(ODTable d) { Def = d; }
        public string Name => Def.Name;
        public FieldDefinitions FieldDefinitions => new FieldDefinitions(Def.Fields.Select(f => new FieldDefinition(f.Key, f.Value)).ToList());
        internal IEnumerable<Record> Find(ObjectId id) =>
            Def.Database.All<ODRecord>().Where(r => r.Entity == id && string.Equals(r.Table, Name, StringComparison.OrdinalIgnoreCase)).Select(r => Record.From(this, r));
        /// <summary>
        /// This stub ignores the filter and openErased arguments here and in GetObjectRecords,
        /// while the Map 3D API uses them to choose which records it returns.
        /// </summary>
        public Records GetObjectTableRecords(uint filter, ObjectId id, OpenMode mode, bool openErased) => new Records(Find(id).ToList(), mode);
        /// <summary>Fills the record with one default value per field.</summary>
        public void InitRecord(Record rec)
        {
            rec.TableName = Name; rec.Values.Clear();
            foreach (var f in Def.Fields) rec.Values.Add(new MapValue(f.Value, ""));
        }
        /// <summary>Attaches a copy of the record to the entity.</summary>
        public void AddRecord(Record rec, ObjectId id)
        {
            var o = new ODRecord(); o.Table = Name; o.Entity = id; o.Values = rec.ToValues(Def);
            Def.Database.Add(o, ObjectId.Null);
        }
        public void Dispose() { }
    }

    public partial class FieldDefinitions : IDisposable
    {
        readonly List<FieldDefinition> items;
        internal FieldDefinitions(List<FieldDefinition> l) { items = l; }
        public int Count => items.Count;
        public FieldDefinition this[int i] => items[i];
        public void Dispose() { }
    }

    public partial class FieldDefinition : IDisposable
    {
        internal FieldDefinition(string n, DataType t) { Name = n; Type = t; }
        public string Name { get; }
        public DataType Type { get; }
        public void Dispose() { }
    }

    public partial class Record : IDisposable
    {
        internal readonly List<MapValue> Values = new List<MapValue>();
        internal ODRecord Stored;
        public static Record Create() => new Record();
        internal static Record From(Table t, ODRecord o)
        {
            var r = new Record { TableName = t.Name, Stored = o };
            foreach (var f in t.Def.Fields) r.Values.Add(new MapValue(f.Value, o.Values.TryGetValue(f.Key, out var s) ? s : ""));
            return r;
        }
        internal Dictionary<string, string> ToValues(ODTable def)
        {
            var d = new Dictionary<string, string>(); int i = 0;
            foreach (var f in def.Fields) { if (i < Values.Count) d[f.Key] = Values[i].Text; i++; }
            return d;
        }
        public string TableName { get; internal set; } = "";
        public int Count => Values.Count;
        public MapValue this[int i] => Values[i];
        public void Dispose() { }
    }

    /// <summary>Records of one object; RemoveRecord removes the one the enumeration stands on.</summary>
    public partial class Records : IEnumerable, IDisposable
    {
        readonly List<Record> items; readonly OpenMode mode; int cur = -1;
        internal Records(List<Record> l, OpenMode m) { items = l; mode = m; }
        public int Count => items.Count;
        public IEnumerator GetEnumerator() { for (cur = 0; cur < items.Count; cur++) yield return items[cur]; }
        ODRecord Writable(Record r)
        {
            if (mode == OpenMode.OpenForRead) throw new AutoCAD.Runtime.Exception(AutoCAD.Runtime.ErrorStatus.NotOpenForWrite, "records open for read");
            r.Stored.UpgradeOpen(); return r.Stored;
        }
        public void RemoveRecord() { if (cur >= 0 && cur < items.Count) Writable(items[cur]).Erase(); }
        public void UpdateRecord(Record r) { var o = Writable(r); o.Values = r.ToValues(o.Database.All<ODTable>().First(t => string.Equals(t.Name, r.TableName, StringComparison.OrdinalIgnoreCase))); }
        public void Dispose() { }
    }
}
