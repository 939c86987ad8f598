// Stand-in for the host's symbol tables, typed values and XData buffers (Autodesk.AutoCAD.DatabaseServices).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.Colors;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum DxfCode
    {
        Invalid = -9999, Start = 0, Text = 1, XRefPath = 1, ShapeName = 2, BlockName = 2, AttributeTag = 2, SymbolTableName = 2,
        Handle = 5, LinetypeName = 6, TextStyleName = 7, LayerName = 8, XCoordinate = 10, YCoordinate = 20, ZCoordinate = 30,
        Elevation = 38, Thickness = 39, Real = 40, Int16 = 70, Int32 = 90, Color = 62, Operator = -4,
        ExtendedDataAsciiString = 1000, ExtendedDataRegAppName = 1001, ExtendedDataControlString = 1002, ExtendedDataLayerName = 1003,
        ExtendedDataBinaryChunk = 1004, ExtendedDataHandle = 1005, ExtendedDataXCoordinate = 1010, ExtendedDataWorldXCoordinate = 1011,
        ExtendedDataReal = 1040, ExtendedDataDist = 1041, ExtendedDataScale = 1042, ExtendedDataInteger16 = 1070, ExtendedDataInteger32 = 1071
    }

    public partial struct TypedValue
    {
        public TypedValue(int typeCode, object value) { TypeCode = (short)typeCode; Value = value; }
        public TypedValue(int typeCode) : this(typeCode, null) { }
        public short TypeCode { get; }
        public object Value { get; }
        public override string ToString() => "(" + TypeCode + "," + Value + ")";
    }

    public partial class ResultBuffer : IEnumerable, IDisposable
    {
        readonly List<TypedValue> items = new List<TypedValue>();
        public ResultBuffer() { }
        public ResultBuffer(params TypedValue[] values) { items.AddRange(values); }
        public void Add(TypedValue v) => items.Add(v);
        public TypedValue[] AsArray() => items.ToArray();
        public IEnumerator GetEnumerator() => items.GetEnumerator();
        public void Dispose() { }
    }

    /// <summary>A symbol table: records by name, in the order added.</summary>
    public partial class SymbolTable : DBObject, IEnumerable
    {
        internal List<ObjectId> Ids => List<ObjectId>("Ids");
        SymbolTableRecord Rec(ObjectId id) => (SymbolTableRecord)Db.Lookup(id.H);
        public bool Has(string name) => Ids.Any(i => !Rec(i).IsErased && string.Equals(Rec(i).Name, name, StringComparison.OrdinalIgnoreCase));
        public bool Has(ObjectId id) => Ids.Contains(id) && !Rec(id).IsErased;
        public ObjectId this[string name]
        {
            get
            {
                foreach (var i in Ids) if (!Rec(i).IsErased && string.Equals(Rec(i).Name, name, StringComparison.OrdinalIgnoreCase)) return i;
                throw new Runtime.Exception(ErrorStatus.KeyNotFound, name);
            }
        }
        internal protected override void Adopt(DBObject child) { if (!Ids.Contains(child.ObjectId)) Ids.Add(child.ObjectId); }
        /// <summary>
        /// There is no check for a name already in the table, so this stub adds a second record of
        /// the same name, where AutoCAD throws a duplicate-record-name error.
        /// </summary>
        public ObjectId Add(SymbolTableRecord r) { AssertWriteEnabled(); Db.Add(r, ObjectId); Ids.Add(r.ObjectId); return r.ObjectId; }
        public IEnumerator GetEnumerator() => Ids.Where(i => !Rec(i).IsErased).ToList().GetEnumerator();
        /// <summary>
        /// The flag is ignored and erased records are always listed, unlike AutoCAD, which leaves
        /// them out when includingErased is false.
        /// </summary>
        public SymbolTableEnumerator GetEnumerator(bool includingErased) => new SymbolTableEnumerator(Ids);
    }
    public partial class SymbolTableEnumerator : IEnumerator
    {
        readonly List<ObjectId> ids; int i = -1;
        internal SymbolTableEnumerator(List<ObjectId> l) { ids = l; }
        public object Current => ids[i];
        public bool MoveNext() => ++i < ids.Count;
        public void Reset() => i = -1;
    }

    public partial class SymbolTableRecord : DBObject
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        /// <summary>
        /// Always false in this stub; in AutoCAD it is true for records that come from an external
        /// reference.
        /// </summary>
        public bool IsDependent => false;
    }

    public partial class BlockTable : SymbolTable { }
    public partial class LayerTable : SymbolTable { }
    public partial class RegAppTable : SymbolTable { }
    public partial class TextStyleTable : SymbolTable { }
    public partial class LinetypeTable : SymbolTable { }
    public partial class RegAppTableRecord : SymbolTableRecord { }
    public partial class LinetypeTableRecord : SymbolTableRecord { }
    public partial class TextStyleTableRecord : SymbolTableRecord
    {
        public double TextSize { get => Get<double>(); set => Set(value); }
        public string FileName { get => Get<string>("txt"); set => Set(value); }
    }

    public partial class LayerTableRecord : SymbolTableRecord
    {
        public Color Color { get => Get(Color.FromColorIndex(ColorMethod.ByAci, 7)); set => Set(value); }
        public bool IsFrozen { get => Get<bool>(); set => Set(value); }
        public bool IsOff { get => Get<bool>(); set => Set(value); }
        public bool IsLocked { get => Get<bool>(); set => Set(value); }
        public bool IsPlottable { get => Get(true); set => Set(value); }
        public bool IsHidden => false;
        public string Description { get => Get<string>(""); set => Set(value); }
        public ObjectId LinetypeObjectId { get => Get<ObjectId>(); set => Set(value); }
    }

    /// <summary>A block definition; model space and paper space are two of them. Holds its entities' ids in order.</summary>
    public partial class BlockTableRecord : SymbolTableRecord, IEnumerable
    {
        public const string ModelSpace = "*Model_Space";
        public const string PaperSpace = "*Paper_Space";
        internal List<ObjectId> Ids => List<ObjectId>("Ids");
        public Point3d Origin { get => Get<Point3d>(); set => Set(value); }
        public string Comments { get => Get<string>(""); set => Set(value); }
        /// <summary>
        /// Every name starting with * counts as a layout here, so anonymous blocks do too and
        /// IsAnonymous is always false; AutoCAD keeps the two apart.
        /// </summary>
        public bool IsLayout => Name.StartsWith("*");
        public bool IsAnonymous => Name.StartsWith("*") && !IsLayout;
        public bool IsFromExternalReference => false;
        public bool HasAttributeDefinitions => Ids.Any(i => Db.Lookup(i.H) is AttributeDefinition);
        internal protected override void Adopt(DBObject child) { if (!Ids.Contains(child.ObjectId)) Ids.Add(child.ObjectId); }
        public ObjectId AppendEntity(Entity e) { AssertWriteEnabled(); Db.Add(e, ObjectId); Ids.Add(e.ObjectId); return e.ObjectId; }
        public IEnumerator GetEnumerator() => Ids.Where(i => Db.Objects.ContainsKey(i.H) && !Db.Lookup(i.H).IsErased).ToList().GetEnumerator();
        /// <summary>
        /// Both flags are ignored and only direct references are found, by scanning every
        /// BlockReference; AutoCAD with directOnly false also returns references through nested
        /// blocks.
        /// </summary>
        public ObjectIdCollection GetBlockReferenceIds(bool directOnly, bool forceValidity) =>
            new ObjectIdCollection(Db.All<BlockReference>().Where(b => b.BlockTableRecord == ObjectId).Select(b => b.ObjectId).ToArray());
    }
}

namespace Autodesk.AutoCAD.Colors
{
    public enum ColorMethod { ByLayer = 192, ByBlock = 193, ByColor = 194, ByAci = 195, ByPen = 196, Foreground = 197, None = 200 }

    /// <summary>An entity colour: an index colour (ACI), a true colour, ByLayer or ByBlock.</summary>
    [Serializable]
    public partial class Color
    {
        public ColorMethod ColorMethod { get; private set; }
        public short ColorIndex { get; private set; }
        public byte Red { get; private set; }
        public byte Green { get; private set; }
        public byte Blue { get; private set; }
        public static Color FromColorIndex(ColorMethod m, short i) => new Color { ColorMethod = m == ColorMethod.ByAci && i == 256 ? ColorMethod.ByLayer : m == ColorMethod.ByAci && i == 0 ? ColorMethod.ByBlock : m, ColorIndex = i };
        public static Color FromRgb(byte r, byte g, byte b) => new Color { ColorMethod = ColorMethod.ByColor, Red = r, Green = g, Blue = b, ColorIndex = 256 };
        public static Color FromColor(System.Drawing.Color c) => FromRgb(c.R, c.G, c.B);
        public bool IsByLayer => ColorMethod == ColorMethod.ByLayer;
        public bool IsByBlock => ColorMethod == ColorMethod.ByBlock;
        public bool IsByAci => ColorMethod == ColorMethod.ByAci;
        public bool IsByColor => ColorMethod == ColorMethod.ByColor;
        /// <summary>
        /// Only ACI 1 to 6, 8 and 9 map to their own colour here; every other index, ByLayer and
        /// ByBlock included, gives white, where AutoCAD uses its full index palette.
        /// </summary>
        public System.Drawing.Color ColorValue => ColorMethod == ColorMethod.ByColor ? System.Drawing.Color.FromArgb(Red, Green, Blue) : AciToRgb(ColorIndex);
        public string ColorNameForDisplay => ColorMethod == ColorMethod.ByColor ? Red + "," + Green + "," + Blue : IsByLayer ? "BYLAYER" : IsByBlock ? "BYBLOCK" : ColorIndex.ToString();
        static System.Drawing.Color AciToRgb(short i)
        {
            switch (i)
            {
                case 1: return System.Drawing.Color.Red; case 2: return System.Drawing.Color.Yellow; case 3: return System.Drawing.Color.Lime;
                case 4: return System.Drawing.Color.Cyan; case 5: return System.Drawing.Color.Blue; case 6: return System.Drawing.Color.Magenta;
                case 8: return System.Drawing.Color.Gray; case 9: return System.Drawing.Color.LightGray; default: return System.Drawing.Color.White;
            }
        }
        public override string ToString() => ColorMethod == ColorMethod.ByColor ? "RGB:" + Red + "," + Green + "," + Blue : ColorIndex.ToString();
        public override bool Equals(object o) => o is Color c && c.ColorMethod == ColorMethod && c.ColorIndex == ColorIndex && c.Red == Red && c.Green == Green && c.Blue == Blue;
        public override int GetHashCode() => ColorIndex;
        /// <summary>Text form used by the drawing file: an index, or RGB:r,g,b.</summary>
        public static Color Parse(string s)
        {
            if (s.StartsWith("RGB:")) { var p = s.Substring(4).Split(','); return FromRgb(byte.Parse(p[0]), byte.Parse(p[1]), byte.Parse(p[2])); }
            return FromColorIndex(ColorMethod.ByAci, short.Parse(s));
        }
    }

    public partial class EntityColor
    {
        public EntityColor(byte r, byte g, byte b) { Red = r; Green = g; Blue = b; }
        public byte Red { get; } public byte Green { get; } public byte Blue { get; }
    }
}
