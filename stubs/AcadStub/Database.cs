// Stand-in for the host's drawing database (Autodesk.AutoCAD.DatabaseServices): an in-memory drawing of objects
// with handles, transactions that commit or roll back, symbol tables, XData and system variables.
// Object state lives in a property bag, so that a transaction can snapshot and restore it and DrawingFile can
// write and read any object generically.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public enum OpenMode { ForRead = 0, ForWrite = 1, ForNotify = 2 }

    public partial struct Handle
    {
        public Handle(long v) { Value = v; }
        public long Value { get; }
        public override string ToString() => Value.ToString("X");
    }

    public partial struct ObjectId
    {
        internal readonly Database Db; internal readonly long H;
        internal ObjectId(Database db, long h) { Db = db; H = h; }
        public static ObjectId Null => default(ObjectId);
        public bool IsNull => Db == null || H == 0;
        public bool IsValid => !IsNull && Db.Objects.ContainsKey(H);
        public bool IsErased => IsValid && Db.Objects[H].IsErased;
        public bool IsEffectivelyErased => IsErased;
        public Handle Handle => new Handle(H);
        public Database Database => Db;
        public RXClass ObjectClass => IsValid ? RXClass.Of(Db.Objects[H].GetType()) : null;
        public long OldIdPtr => H;
        public DBObject GetObject(OpenMode mode) => GetObject(mode, false);
        public DBObject GetObject(OpenMode mode, bool openErased) => GetObject(mode, openErased, false);
        /// <summary>
        /// forceOnLockedLayer is ignored and layer locking is never checked. AutoCAD refuses write
        /// access to an entity on a locked layer unless this flag is true.
        /// </summary>
        public DBObject GetObject(OpenMode mode, bool openErased, bool forceOnLockedLayer)
        {
            if (IsNull) throw new Runtime.Exception(ErrorStatus.NullObjectId);
            var o = Db.Lookup(H);
            if (o.IsErased && !openErased) throw new Runtime.Exception(ErrorStatus.WasErased);
            o.OpenAs(mode);
            return o;
        }
        public static bool operator ==(ObjectId a, ObjectId b) => a.Db == b.Db && a.H == b.H || a.IsNull && b.IsNull;
        public static bool operator !=(ObjectId a, ObjectId b) => !(a == b);
        public override bool Equals(object o) => o is ObjectId i && i == this;
        public override int GetHashCode() => H.GetHashCode();
        public override string ToString() => "(" + H + ")";
    }

    public partial class ObjectIdCollection : List<ObjectId>
    {
        public ObjectIdCollection() { }
        public ObjectIdCollection(ObjectId[] ids) : base(ids) { }
    }

    public partial class DBObjectCollection : List<DBObject>
    {
        public DBObjectCollection() { }
        public void Dispose() { }
    }

    /// <summary>Base of every object in a drawing: a property bag plus identity and open state.</summary>
    public partial class DBObject : RXObject
    {
        internal Dictionary<string, object> Bag = new Dictionary<string, object>();
        internal Database Db; internal long H; OpenMode mode = OpenMode.ForWrite;

        protected T Get<T>(T dflt = default(T), [CallerMemberName] string name = null) => Bag.TryGetValue(name, out var v) && v != null ? (T)v : dflt;
        /// <summary>The value kept under another key; for a string the argument is the default (Get&lt;string&gt;("") binds here).</summary>
        protected T Get<T>(string key, [CallerMemberName] string caller = null) => typeof(T) == typeof(string) ? Get((T)(object)key, caller) : Get(default(T), key);
        protected void Set(object value, [CallerMemberName] string name = null) { AssertWriteEnabled(); Bag[name] = value; }
        /// <summary>A list kept in the bag, created on first use (the caller writes to it only after AssertWriteEnabled).</summary>
        protected List<T> List<T>([CallerMemberName] string name = null)
        {
            if (!Bag.TryGetValue(name, out var v) || v == null) { v = new List<T>(); Bag[name] = v; }
            return (List<T>)v;
        }

        public ObjectId ObjectId => Db == null ? ObjectId.Null : new ObjectId(Db, H);
        public ObjectId Id => ObjectId;
        public Handle Handle => new Handle(H);
        public Database Database => Db;
        public ObjectId OwnerId { get => Get<ObjectId>(); set => Bag["OwnerId"] = value; }
        public bool IsErased { get => Get<bool>(); internal set => Bag["IsErased"] = value; }
        /// <summary>
        /// IsNewObject is always false in this stub, while AutoCAD returns true for an object newly
        /// added to the drawing and not yet committed.
        /// </summary>
        public bool IsNewObject => false;
        public bool IsWriteEnabled => mode == OpenMode.ForWrite;
        public bool IsReadEnabled => true;
        internal void OpenAs(OpenMode m)
        {
            // an object opened for write in a transaction still open stays so when it is opened again for read
            if (!(m == OpenMode.ForRead && mode == OpenMode.ForWrite && Db != null && Db.TransactionManager.Open.Any(t => t.Undo.ContainsKey(this) || t.Created.Contains(this)))) mode = m;
            if (m == OpenMode.ForWrite) Db?.TransactionManager.Track(this);
        }
        public void AssertWriteEnabled() { if (mode != OpenMode.ForWrite) throw new Runtime.Exception(ErrorStatus.NotOpenForWrite); }
        public void UpgradeOpen() => OpenAs(OpenMode.ForWrite);
        public void DowngradeOpen() => mode = OpenMode.ForRead;
        public void Close() { }
        public void Cancel() { }
        public virtual void Erase() { Erase(true); }
        public virtual void Erase(bool erasing) { AssertWriteEnabled(); IsErased = erasing; }
        public ObjectId ExtensionDictionary { get => Get<ObjectId>(); set => Bag["ExtensionDictionary"] = value; }
        public void CreateExtensionDictionary()
        {
            if (!ExtensionDictionary.IsNull) return;
            var d = new DBDictionary(); Db.Add(d, ObjectId); ExtensionDictionary = d.ObjectId;
        }

        // ---- XData: kept as the flat list of typed values, each application block starting with code 1001
        public ResultBuffer XData
        {
            get { var l = List<TypedValue>("XData"); return l.Count == 0 ? null : new ResultBuffer(l.ToArray()); }
            set
            {
                AssertWriteEnabled();
                var cur = List<TypedValue>("XData");
                foreach (var app in Apps(value)) { RemoveApp(cur, app.Key); if (app.Value.Count > 1) cur.AddRange(app.Value); }
            }
        }
        public ResultBuffer GetXDataForApplication(string app)
        {
            var a = Apps(XData).Where(p => string.Equals(p.Key, app, StringComparison.OrdinalIgnoreCase)).Select(p => p.Value).FirstOrDefault();
            return a == null ? null : new ResultBuffer(a.ToArray());
        }
        static List<KeyValuePair<string, List<TypedValue>>> Apps(ResultBuffer rb)
        {
            var r = new List<KeyValuePair<string, List<TypedValue>>>();
            if (rb == null) return r;
            foreach (TypedValue tv in rb)
            {
                if (tv.TypeCode == 1001) r.Add(new KeyValuePair<string, List<TypedValue>>((string)tv.Value, new List<TypedValue>()));
                if (r.Count > 0) r[r.Count - 1].Value.Add(tv);
            }
            return r;
        }
        static void RemoveApp(List<TypedValue> l, string app)
        {
            int i = l.FindIndex(t => t.TypeCode == 1001 && string.Equals((string)t.Value, app, StringComparison.OrdinalIgnoreCase));
            if (i < 0) return;
            int j = i + 1; while (j < l.Count && l[j].TypeCode != 1001) j++;
            l.RemoveRange(i, j - i);
        }

        public virtual DBObject Clone()
        {
            var c = (DBObject)Activator.CreateInstance(GetType(), true);
            c.Bag = Snapshot(); c.Bag.Remove("OwnerId"); c.Bag.Remove("IsErased"); c.Bag.Remove("ExtensionDictionary");
            return c;
        }
        /// <summary>
        /// The owner, map and primary arguments are ignored, and the result is a plain Clone with
        /// no owner or database. AutoCAD's DeepClone instead records the copy in the IdMapping and
        /// sets its owner.
        /// </summary>
        public DBObject DeepClone(DBObject owner, IdMapping map, bool primary) => Clone();

        internal Dictionary<string, object> Snapshot()
        {
            var d = new Dictionary<string, object>();
            foreach (var kv in Bag) d[kv.Key] = CopyValue(kv.Value);
            return d;
        }
        static object CopyValue(object v)
        {
            if (v is IList l && v.GetType().IsGenericType) { var n = (IList)Activator.CreateInstance(v.GetType()); foreach (var x in l) n.Add(CopyValue(x)); return n; }
            if (v is ICloneable c && !(v is string)) return c.Clone();
            return v;
        }
        internal void Restore(Dictionary<string, object> snap) { Bag = snap; }
        /// <summary>Called by the database after the object got its handle.</summary>
        internal protected virtual void OnAdded() { }
        /// <summary>Called after a drawing file is read, once every object exists.</summary>
        internal protected virtual void OnLoaded() { }
        /// <summary>A hand-written drawing file names this object as the owner of another: keep it.</summary>
        internal protected virtual void Adopt(DBObject child) { }
    }

    public partial class IdMapping : IDisposable { public void Dispose() { } }

    public partial class DBDictionary : DBObject, IEnumerable<DBDictionaryEntry>
    {
        List<string> Keys => List<string>("Keys");
        List<ObjectId> Values => List<ObjectId>("Values");
        public bool Contains(string key) => Keys.Contains(key, StringComparer.OrdinalIgnoreCase);
        public ObjectId GetAt(string key) { int i = Keys.FindIndex(k => string.Equals(k, key, StringComparison.OrdinalIgnoreCase)); if (i < 0) throw new Runtime.Exception(ErrorStatus.KeyNotFound); return Values[i]; }
        public ObjectId SetAt(string key, DBObject o)
        {
            AssertWriteEnabled();
            if (o.Db == null) Db.Add(o, ObjectId);
            int i = Keys.FindIndex(k => string.Equals(k, key, StringComparison.OrdinalIgnoreCase));
            if (i < 0) { Keys.Add(key); Values.Add(o.ObjectId); } else Values[i] = o.ObjectId;
            return o.ObjectId;
        }
        public void Remove(string key) { AssertWriteEnabled(); int i = Keys.FindIndex(k => string.Equals(k, key, StringComparison.OrdinalIgnoreCase)); if (i >= 0) { Keys.RemoveAt(i); Values.RemoveAt(i); } }
        public int Count => Keys.Count;
        public IEnumerator<DBDictionaryEntry> GetEnumerator() { for (int i = 0; i < Keys.Count; i++) yield return new DBDictionaryEntry(Keys[i], Values[i]); }
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial struct DBDictionaryEntry
    {
        public DBDictionaryEntry(string k, ObjectId v) { Key = k; Value = v; }
        public string Key { get; }
        public ObjectId Value { get; }
    }

    public partial class Xrecord : DBObject
    {
        public ResultBuffer Data { get { var l = List<TypedValue>("Data"); return new ResultBuffer(l.ToArray()); } set { AssertWriteEnabled(); var l = List<TypedValue>("Data"); l.Clear(); if (value != null) foreach (TypedValue t in value) l.Add(t); } }
    }

    /// <summary>The drawing: objects by handle, the symbol tables and the header variables.</summary>
    public partial class Database : IDisposable
    {
        internal readonly Dictionary<long, DBObject> Objects = new Dictionary<long, DBObject>();
        internal long NextHandle = 1;
        /// <summary>Header variables (INSUNITS, LUNITS, ...), also read by Application.GetSystemVariable.</summary>
        public readonly Dictionary<string, object> Variables = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase)
        {
            ["INSUNITS"] = (short)2, ["LUNITS"] = (short)2, ["LUPREC"] = (short)4, ["AUNITS"] = (short)0, ["AUPREC"] = (short)0,
            ["ORTHOMODE"] = (short)0, ["CLAYER"] = "0", ["DWGPREFIX"] = "", ["DWGNAME"] = "Drawing1.dwg", ["CMDECHO"] = (short)1,
            ["PDMODE"] = (short)0, ["PDSIZE"] = 0.0, ["TEXTSIZE"] = 2.5, ["LTSCALE"] = 1.0, ["CANNOSCALEVALUE"] = 1.0,
            ["FILEDIA"] = (short)1, ["OSMODE"] = (short)0, ["DIMSCALE"] = 1.0
        };
        public TransactionManager TransactionManager { get; }

        public Database() : this(true, false) { }
        /// <summary>
        /// The noDocument argument is ignored.
        /// </summary>
        public Database(bool buildDefaultDrawing, bool noDocument)
        {
            TransactionManager = new TransactionManager(this);
            if (buildDefaultDrawing) BuildDefaults();
        }
        /// <summary>The empty drawing: block, layer, application, text style and line type tables, the named objects dictionary.</summary>
        internal void BuildDefaults()
        {
            var bt = new BlockTable(); Add(bt, ObjectId.Null); BlockTableId = bt.ObjectId;
            LayerTableId = AddTable(new LayerTable()); RegAppTableId = AddTable(new RegAppTable());
            TextStyleTableId = AddTable(new TextStyleTable()); LinetypeTableId = AddTable(new LinetypeTable());
            var nod = new DBDictionary(); Add(nod, ObjectId.Null); NamedObjectsDictionaryId = nod.ObjectId;
            foreach (var n in new[] { BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace })
            { var r = new BlockTableRecord(); r.Name = n; bt.Add(r); }
            var l0 = new LayerTableRecord(); l0.Name = "0"; ((LayerTable)Lookup(LayerTableId.H)).Add(l0); Clayer = l0.ObjectId;
            var ts = new TextStyleTableRecord(); ts.Name = "Standard"; ((TextStyleTable)Lookup(TextStyleTableId.H)).Add(ts); Textstyle = ts.ObjectId;
            var lt = new LinetypeTableRecord(); lt.Name = "Continuous"; ((LinetypeTable)Lookup(LinetypeTableId.H)).Add(lt);
            CurrentSpaceId = bt[BlockTableRecord.ModelSpace];
        }
        ObjectId AddTable(DBObject t) { Add(t, ObjectId.Null); return t.ObjectId; }

        internal DBObject Lookup(long h) => Objects.TryGetValue(h, out var o) ? o : throw new Runtime.Exception(ErrorStatus.InvalidInput, "no object " + h.ToString("X"));
        /// <summary>Gives the object a handle in this drawing (undone when the transaction rolls back).</summary>
        internal void Add(DBObject o, ObjectId owner, long handle = 0)
        {
            o.Db = this; o.H = handle != 0 ? handle : NextHandle++;
            if (o.H >= NextHandle) NextHandle = o.H + 1;
            Objects[o.H] = o; o.OwnerId = owner;
            TransactionManager.TrackNew(o);
            o.OnAdded();
        }
        internal void Drop(DBObject o) { Objects.Remove(o.H); }
        /// <summary>Every live object of a type, in handle order.</summary>
        public IEnumerable<T> All<T>() where T : DBObject => Objects.Values.OfType<T>().Where(o => !o.IsErased).OrderBy(o => o.H).ToList();

        public ObjectId BlockTableId { get; internal set; }
        public ObjectId LayerTableId { get; internal set; }
        public ObjectId RegAppTableId { get; internal set; }
        public ObjectId TextStyleTableId { get; internal set; }
        public ObjectId LinetypeTableId { get; internal set; }
        public ObjectId NamedObjectsDictionaryId { get; internal set; }
        public ObjectId CurrentSpaceId { get; set; }
        public ObjectId Clayer { get; set; }
        public ObjectId Textstyle { get; set; }
        public string Filename { get; set; } = "";
        public string OriginalFileName => Filename;
        public UnitsValue Insunits { get => (UnitsValue)Convert.ToInt32(Variables["INSUNITS"]); set => Variables["INSUNITS"] = (short)value; }
        public int Lunits { get => Convert.ToInt32(Variables["LUNITS"]); set => Variables["LUNITS"] = (short)value; }
        public int Luprec { get => Convert.ToInt32(Variables["LUPREC"]); set => Variables["LUPREC"] = (short)value; }
        public int Auprec { get => Convert.ToInt32(Variables["AUPREC"]); set => Variables["AUPREC"] = (short)value; }
        public double Textsize { get => Convert.ToDouble(Variables["TEXTSIZE"]); set => Variables["TEXTSIZE"] = value; }
        public Point3d Extmin => Extents().MinPoint;
        public Point3d Extmax => Extents().MaxPoint;
        /// <summary>
        /// UpdateExt does nothing here, because Extmin and Extmax are recomputed on every read from
        /// the live entities of the current space. AutoCAD keeps stored EXTMIN/EXTMAX values that
        /// UpdateExt refreshes.
        /// </summary>
        public void UpdateExt(bool b) { }
        Extents3d Extents()
        {
            var e = new Extents3d();
            foreach (var en in All<Entity>()) if (en.OwnerId == CurrentSpaceId) { try { e.AddExtents(en.GeometricExtents); } catch (System.Exception) { } }
            return e;
        }
        /// <summary>
        /// createIfNotFound and reserved are ignored, so an unknown handle gives ObjectId.Null even
        /// when createIfNotFound is true. AutoCAD creates an id for the handle in that case.
        /// </summary>
        public ObjectId GetObjectId(bool createIfNotFound, Handle h, int reserved) => Objects.ContainsKey(h.Value) ? new ObjectId(this, h.Value) : ObjectId.Null;
        public bool TryGetObjectId(Handle h, out ObjectId id) { id = GetObjectId(false, h, 0); return !id.IsNull; }

        /// <summary>Reads a drawing kept in the stand-in's text format (see DrawingFile).</summary>
        public void ReadDwgFile(string fileName, System.IO.FileShare share, bool allowCPConversion, string password) { DrawingFile.Load(this, fileName); Filename = fileName; }
        public void ReadDwgFile(string fileName, FileOpenMode mode, bool allowCPConversion, string password) { DrawingFile.Load(this, fileName); Filename = fileName; }
        public void SaveAs(string fileName, DwgVersion version) { DrawingFile.Save(this, fileName); }
        public void SaveAs(string fileName, bool bakAndRename, DwgVersion version, object security) { DrawingFile.Save(this, fileName); }
        /// <summary>
        /// The version argument is ignored.
        /// </summary>
        public void DxfOut(string fileName, int precision, DwgVersion version) { DxfWriter.Write(this, fileName, precision); }
        public void CloseInput(bool b) { }
        public void Dispose() { }
    }

    public enum FileOpenMode { OpenForReadAndAllShare = 3, OpenForReadAndReadShare = 1, OpenForReadAndWriteNoShare = 2, OpenTryForReadShare = 4 }
    public enum DwgVersion { Current = 0, AC1015 = 23, AC1018 = 25, AC1021 = 27, AC1024 = 29, AC1027 = 31, AC1032 = 33, Newest = 33 }
    public enum UnitsValue { Undefined = 0, Inches = 1, Feet = 2, Miles = 3, Millimeters = 4, Centimeters = 5, Meters = 6, Kilometers = 7, Yards = 10, USSurveyFeet = 21 }

    public partial class HostApplicationServices
    {
        public static Database WorkingDatabase { get; set; }
    }

    public static partial class SymbolUtilityServices
    {
        public static ObjectId GetBlockModelSpaceId(Database db) => ((BlockTable)db.Lookup(db.BlockTableId.H))[BlockTableRecord.ModelSpace];
        public static ObjectId GetBlockPaperSpaceId(Database db) => ((BlockTable)db.Lookup(db.BlockTableId.H))[BlockTableRecord.PaperSpace];
        public static bool IsValidSymbolName(string name, bool allowVerticalBar) => !string.IsNullOrEmpty(name) && name.IndexOfAny("<>/\\\":;?*=`".ToCharArray()) < 0 && (allowVerticalBar || !name.Contains("|"));
        public static void ValidateSymbolName(string name, bool allowVerticalBar) { if (!IsValidSymbolName(name, allowVerticalBar)) throw new Runtime.Exception(ErrorStatus.InvalidInput, name); }
    }

    public partial class TransactionManager
    {
        readonly Database db; internal readonly List<Transaction> Open = new List<Transaction>();
        internal TransactionManager(Database d) { db = d; }
        public Transaction StartTransaction() { var t = new Transaction(db, this); Open.Add(t); return t; }
        public Transaction StartOpenCloseTransaction() => StartTransaction();
        public Transaction TopTransaction => Open.Count == 0 ? null : Open[Open.Count - 1];
        public int NumberOfActiveTransactions => Open.Count;
        public DBObject GetObject(ObjectId id, OpenMode mode) => id.GetObject(mode);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) => id.GetObject(mode, openErased);
        public void AddNewlyCreatedDBObject(DBObject o, bool add) => TopTransaction?.AddNewlyCreatedDBObject(o, add);
        public void QueueForGraphicsFlush() { }
        public void FlushGraphics() { }
        internal void Track(DBObject o) => TopTransaction?.Track(o);
        internal void TrackNew(DBObject o) => TopTransaction?.TrackNew(o);
    }

    /// <summary>Records the state of each object it opens for write, so that Abort (or Dispose without Commit) restores it.</summary>
    public partial class Transaction : IDisposable
    {
        readonly Database db; readonly TransactionManager tm; bool done;
        internal readonly Dictionary<DBObject, Dictionary<string, object>> Undo = new Dictionary<DBObject, Dictionary<string, object>>();
        internal readonly List<DBObject> Created = new List<DBObject>();
        internal Transaction(Database d, TransactionManager m) { db = d; tm = m; }
        public TransactionManager TransactionManager => tm;
        internal void Track(DBObject o) { if (!Undo.ContainsKey(o) && !Created.Contains(o)) Undo[o] = o.Snapshot(); }
        internal void TrackNew(DBObject o) { if (!Created.Contains(o)) Created.Add(o); }
        public DBObject GetObject(ObjectId id, OpenMode mode) => id.GetObject(mode);
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased) => id.GetObject(mode, openErased);
        /// <summary>
        /// forceOnLockedLayer is dropped, and objects on locked layers still open for write.
        /// </summary>
        public DBObject GetObject(ObjectId id, OpenMode mode, bool openErased, bool forceOnLockedLayer) => id.GetObject(mode, openErased);
        public void AddNewlyCreatedDBObject(DBObject o, bool add) { if (!add && o.Db != null) db.Drop(o); }
        public void Commit()
        {
            if (done) return;
            done = true; tm.Open.Remove(this);
            var outer = tm.TopTransaction;
            if (outer != null) { foreach (var kv in Undo) if (!outer.Undo.ContainsKey(kv.Key)) outer.Undo[kv.Key] = kv.Value; outer.Created.AddRange(Created); }
        }
        public void Abort()
        {
            if (done) return;
            done = true; tm.Open.Remove(this);
            foreach (var kv in Undo) kv.Key.Restore(kv.Value);
            foreach (var o in Created) db.Drop(o);
        }
        public void Dispose() { if (!done) Abort(); }
    }
}
