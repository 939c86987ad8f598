// Stand-in for the host's command line (Autodesk.AutoCAD.EditorInput). Prompts take their answers from a queue
// that the host runner fills from its script ("> ANSWER" lines); WriteMessage goes to standard output.
// Answers: a keyword, text, a number, a point "x,y[,z]", entities by handle (hex, several separated by spaces,
// "ALL" for every entity that passes the filter), "" = Enter, "ESC" = cancel.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.EditorInput
{
    public enum PromptStatus { None = 5000, Modeless = 5027, Other = 5028, OK = 5100, Keyword = -5005, Cancel = -5002, Error = -5001 }

    public partial class Keyword
    {
        public Keyword(string global, string local) { GlobalName = global; LocalName = local; DisplayName = local; }
        public string GlobalName { get; }
        public string LocalName { get; }
        public string DisplayName { get; set; }
        public bool Visible { get; set; } = true;
        public bool Enabled { get; set; } = true;
    }

    public partial class KeywordCollection : List<Keyword>
    {
        public void Add(string name) => Add(name, name);
        public void Add(string global, string local) => Add(new Keyword(global, local));
        public void Add(string global, string local, string display) => Add(new Keyword(global, local) { DisplayName = display });
        public void Add(string global, string local, string display, bool visible, bool enabled) => Add(new Keyword(global, local) { DisplayName = display, Visible = visible, Enabled = enabled });
        public string Default { get; set; } = "";
        public string GetDisplayString(bool showNoDefault) => "[" + string.Join("/", this.Select(k => k.DisplayName)) + "]";
        /// <summary>The keyword an answer names: the whole name or its start, ignoring case.</summary>
        internal Keyword Match(string a) => this.FirstOrDefault(k => string.Equals(k.LocalName, a, StringComparison.OrdinalIgnoreCase) || string.Equals(k.GlobalName, a, StringComparison.OrdinalIgnoreCase))
            ?? (a.Length > 0 ? this.FirstOrDefault(k => k.LocalName.StartsWith(a, StringComparison.OrdinalIgnoreCase)) : null);
    }

    public partial class PromptOptions
    {
        public PromptOptions(string message) { Message = message; }
        public string Message { get; set; }
        public KeywordCollection Keywords { get; } = new KeywordCollection();
        public bool AppendKeywordsToMessage { get; set; } = true;
        public bool AllowNone { get; set; }
        public bool AllowArbitraryInput { get; set; }
        public void SetMessageAndKeywords(string message, string globalKeywords)
        {
            Message = message; foreach (var k in globalKeywords.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries)) Keywords.Add(k);
        }
    }
    public partial class PromptKeywordOptions : PromptOptions
    {
        public PromptKeywordOptions(string m) : base(m) { }
        public PromptKeywordOptions(string m, string globalKeywords) : base(m) { SetMessageAndKeywords(m, globalKeywords); }
    }
    public partial class PromptNumericalOptions : PromptOptions
    {
        public PromptNumericalOptions(string m) : base(m) { }
        public bool AllowZero { get; set; } = true;
        public bool AllowNegative { get; set; } = true;
        public bool UseDefaultValue { get; set; }
    }
    public partial class PromptDoubleOptions : PromptNumericalOptions { public PromptDoubleOptions(string m) : base(m) { } public double DefaultValue { get; set; } }
    public partial class PromptDistanceOptions : PromptDoubleOptions
    {
        public PromptDistanceOptions(string m) : base(m) { }
        public bool UseBasePoint { get; set; }
        public Point3d BasePoint { get; set; }
        public bool Only2d { get; set; }
        public bool UseDashedLine { get; set; }
    }
    public partial class PromptAngleOptions : PromptDoubleOptions { public PromptAngleOptions(string m) : base(m) { } public bool UseBasePoint { get; set; } public Point3d BasePoint { get; set; } }
    public partial class PromptIntegerOptions : PromptNumericalOptions
    {
        public PromptIntegerOptions(string m) : base(m) { }
        public int DefaultValue { get; set; }
        public int LowerLimit { get; set; } = int.MinValue;
        public int UpperLimit { get; set; } = int.MaxValue;
    }
    public partial class PromptStringOptions : PromptOptions
    {
        public PromptStringOptions(string m) : base(m) { }
        public bool AllowSpaces { get; set; }
        public string DefaultValue { get; set; } = "";
        public bool UseDefaultValue { get; set; }
    }
    public partial class PromptPointOptions : PromptOptions
    {
        public PromptPointOptions(string m) : base(m) { }
        public PromptPointOptions(string m, string globalKeywords) : base(m) { SetMessageAndKeywords(m, globalKeywords); }
        public bool UseBasePoint { get; set; }
        public Point3d BasePoint { get; set; }
        public bool UseDashedLine { get; set; }
        public bool LimitsChecked { get; set; }
    }
    public partial class PromptCornerOptions : PromptPointOptions { public PromptCornerOptions(string m, Point3d basePoint) : base(m) { BasePoint = basePoint; UseBasePoint = true; } }
    public partial class PromptEntityOptions : PromptOptions
    {
        public PromptEntityOptions(string m) : base(m) { }
        internal string Reject = "";
        internal readonly List<Tuple<Type, bool>> Allowed = new List<Tuple<Type, bool>>();
        public void SetRejectMessage(string m) => Reject = m;
        public void AddAllowedClass(Type t, bool exactMatch) => Allowed.Add(Tuple.Create(t, exactMatch));
        public void RemoveAllowedClass(Type t) => Allowed.RemoveAll(a => a.Item1 == t);
        public bool AllowObjectOnLockedLayer { get; set; }
        internal bool Accepts(Type t) => Allowed.Count == 0 || Allowed.Any(a => a.Item2 ? a.Item1 == t : a.Item1.IsAssignableFrom(t));
    }
    public partial class PromptNestedEntityOptions : PromptEntityOptions { public PromptNestedEntityOptions(string m) : base(m) { } }
    public partial class PromptSelectionOptions
    {
        public string MessageForAdding { get; set; } = "";
        public string MessageForRemoval { get; set; } = "";
        public bool SingleOnly { get; set; }
        public bool SinglePickInSpace { get; set; }
        public bool RejectObjectsOnLockedLayers { get; set; }
        public bool AllowDuplicates { get; set; }
        public KeywordCollection Keywords { get; } = new KeywordCollection();
    }

    public partial class PromptResult
    {
        internal PromptResult(PromptStatus s, string str) { Status = s; StringResult = str; }
        public PromptStatus Status { get; }
        public string StringResult { get; }
        public override string ToString() => Status + " " + StringResult;
    }
    public partial class PromptDoubleResult : PromptResult { internal PromptDoubleResult(PromptStatus s, string str, double v) : base(s, str) { Value = v; } public double Value { get; } }
    public partial class PromptIntegerResult : PromptResult { internal PromptIntegerResult(PromptStatus s, string str, int v) : base(s, str) { Value = v; } public int Value { get; } }
    public partial class PromptPointResult : PromptResult { internal PromptPointResult(PromptStatus s, string str, Point3d v) : base(s, str) { Value = v; } public Point3d Value { get; } }
    public partial class PromptEntityResult : PromptResult
    {
        internal PromptEntityResult(PromptStatus s, string str, ObjectId id, Point3d p) : base(s, str) { ObjectId = id; PickedPoint = p; }
        public ObjectId ObjectId { get; }
        public Point3d PickedPoint { get; }
    }
    public partial class PromptNestedEntityResult : PromptEntityResult
    {
        internal PromptNestedEntityResult(PromptEntityResult r) : base(r.Status, r.StringResult, r.ObjectId, r.PickedPoint) { }
        public ObjectId[] GetContainers() => new ObjectId[0];
        public Matrix3d Transform => Matrix3d.Identity;
    }
    public partial class PromptSelectionResult
    {
        internal PromptSelectionResult(PromptStatus s, SelectionSet v) { Status = s; Value = v; }
        public PromptStatus Status { get; }
        public SelectionSet Value { get; }
    }

    public partial class SelectedObject
    {
        internal SelectedObject(ObjectId id) { ObjectId = id; }
        public ObjectId ObjectId { get; }
    }
    public partial class SelectionSet : IEnumerable<SelectedObject>
    {
        readonly List<ObjectId> ids;
        internal SelectionSet(IEnumerable<ObjectId> i) { ids = i.ToList(); }
        public int Count => ids.Count;
        public SelectedObject this[int i] => new SelectedObject(ids[i]);
        public ObjectId[] GetObjectIds() => ids.ToArray();
        public IEnumerator<SelectedObject> GetEnumerator() => ids.Select(i => new SelectedObject(i)).GetEnumerator();
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() => GetEnumerator();
        public static SelectionSet FromObjectIds(ObjectId[] ids) => new SelectionSet(ids);
    }

    /// <summary>Filter by DXF name (0), layer (8), XData application (1001), with -4 "&lt;OR"/"&lt;AND"/"&lt;NOT" groups.</summary>
    public partial class SelectionFilter
    {
        readonly TypedValue[] list;
        public SelectionFilter(TypedValue[] values) { list = values ?? new TypedValue[0]; }
        public TypedValue[] GetFilter() => list;
        internal bool Passes(Entity e) { int i = 0; return Group(e, ref i, "AND"); }
        bool Group(Entity e, ref int i, string op)
        {
            var results = new List<bool>();
            while (i < list.Length)
            {
                var tv = list[i++];
                if (tv.TypeCode == -4)
                {
                    var s = ((string)tv.Value).ToUpperInvariant();
                    if (s.StartsWith("<")) results.Add(Group(e, ref i, s.Substring(1)));
                    else break;
                }
                else results.Add(Test(e, tv));
            }
            switch (op)
            {
                case "OR": return results.Any(b => b);
                case "NOT": return !results.All(b => b);
                case "XOR": return results.Count(b => b) == 1;
                default: return results.All(b => b);
            }
        }
        static bool Like(string value, string patterns) =>
            patterns.Split(',').Any(p => Regex.IsMatch(value ?? "", "^" + Regex.Escape(p.Trim()).Replace("\\*", ".*").Replace("\\?", ".").Replace("\\#", "[0-9]").Replace("\\@", "[A-Za-z]") + "$", RegexOptions.IgnoreCase));
        static bool Test(Entity e, TypedValue tv)
        {
            switch (tv.TypeCode)
            {
                case 0: return Like(RXClass.Of(e.GetType()).DxfName, (string)tv.Value);
                case 8: return Like(e.Layer, (string)tv.Value);
                case 1001: return Like(string.Join(",", ((e.XData?.AsArray()) ?? new TypedValue[0]).Where(t => t.TypeCode == 1001).Select(t => (string)t.Value)), "*" + tv.Value + "*");
                case 62: return e.ColorIndex == Convert.ToInt32(tv.Value);
                default: return true;
            }
        }
    }

    public partial class PointMonitorEventArgs : EventArgs
    {
        public PointMonitorEventArgs(InputPointContext c) { Context = c; }
        public InputPointContext Context { get; }
        public void AppendToolTipText(string s) => ToolTip += s;
        public string ToolTip { get; private set; } = "";
    }
    public partial class InputPointContext
    {
        public InputPointContext(Point3d p) { ComputedPoint = RawPoint = p; }
        public Point3d ComputedPoint { get; }
        public Point3d RawPoint { get; }
    }
    public delegate void PointMonitorEventHandler(object sender, PointMonitorEventArgs e);

    public partial class Editor
    {
        internal readonly Autodesk.AutoCAD.ApplicationServices.Document Doc;
        internal Editor(Autodesk.AutoCAD.ApplicationServices.Document d) { Doc = d; }
        /// <summary>Answers for the next prompts, filled by the host runner.</summary>
        public static readonly Queue<string> Answers = new Queue<string>();
        public static System.IO.TextWriter Out = Console.Out;
        /// <summary>Where answers come from when the queue is empty (the runner's script: its next "> " line).</summary>
        public static Func<string> NextAnswer;
        public Autodesk.AutoCAD.ApplicationServices.Document Document => Doc;
        public event PointMonitorEventHandler PointMonitor;
        /// <summary>The runner moves the cursor: raises PointMonitor at that point.</summary>
        public string MoveCursor(Point3d p) { var a = new PointMonitorEventArgs(new InputPointContext(p)); PointMonitor?.Invoke(this, a); return a.ToolTip; }
        public Matrix3d CurrentUserCoordinateSystem { get; set; } = Matrix3d.Identity;
        public bool IsQuiescent => true;

        public void WriteMessage(string msg) { Out.Write(msg); Out.Flush(); }
        public void WriteMessage(string fmt, params object[] args) => WriteMessage(string.Format(fmt, args));

        string Next(string message)
        {
            WriteMessage(message ?? "");
            var a = Answers.Count > 0 ? Answers.Dequeue() : NextAnswer?.Invoke();
            if (a == null) { WriteMessage(" <no answer queued: ESC>\n"); return null; }
            WriteMessage(" " + a + "\n");
            return a.Equals("ESC", StringComparison.OrdinalIgnoreCase) ? null : a;
        }
        static bool Num(string a, out double d) => double.TryParse(a, NumberStyles.Float, CultureInfo.InvariantCulture, out d);
        static bool Pt(string a, out Point3d p)
        {
            var parts = a.Split(','); p = Point3d.Origin;
            if (parts.Length < 2 || parts.Length > 3) return false;
            var v = new double[3];
            for (int i = 0; i < parts.Length; i++) if (!Num(parts[i].Trim(), out v[i])) return false;
            p = new Point3d(v[0], v[1], v[2]); return true;
        }
        PromptResult Kw(PromptOptions o, string a, Func<PromptResult> none)
        {
            if (a == null) return new PromptResult(PromptStatus.Cancel, "");
            if (a == "") return none();
            var k = o.Keywords.Match(a);
            return k != null ? new PromptResult(PromptStatus.Keyword, k.GlobalName) : null;
        }

        public PromptResult GetKeywords(PromptKeywordOptions o)
        {
            var a = Next(o.Message + (o.AppendKeywordsToMessage ? " " + o.Keywords.GetDisplayString(true) : ""));
            if (a == null) return new PromptResult(PromptStatus.Cancel, "");
            if (a == "") return o.Keywords.Default != "" ? new PromptResult(PromptStatus.OK, o.Keywords.Default) : new PromptResult(PromptStatus.None, "");
            var k = o.Keywords.Match(a);
            return k != null ? new PromptResult(PromptStatus.OK, k.GlobalName) : new PromptResult(PromptStatus.Error, a);
        }
        public PromptResult GetKeywords(string message, params string[] keywords)
        {
            var o = new PromptKeywordOptions(message); foreach (var k in keywords) o.Keywords.Add(k); return GetKeywords(o);
        }
        public PromptDoubleResult GetDouble(PromptDoubleOptions o) => GetNumber(o, o.UseDefaultValue, o.DefaultValue, false);
        public PromptDoubleResult GetDouble(string m) => GetDouble(new PromptDoubleOptions(m));
        public PromptDoubleResult GetDistance(PromptDistanceOptions o)
        {
            var a = Next(o.Message);
            if (a != null && o.UseBasePoint && Pt(a, out var p)) return new PromptDoubleResult(PromptStatus.OK, a, o.Only2d ? new Point2d(p.X, p.Y).GetDistanceTo(new Point2d(o.BasePoint.X, o.BasePoint.Y)) : p.DistanceTo(o.BasePoint));
            if (a != null && a.Contains(" ") && Pt(a.Split(' ')[0], out var p1) && Pt(a.Split(' ')[1], out var p2)) return new PromptDoubleResult(PromptStatus.OK, a, p1.DistanceTo(p2));
            return Number(o, a, o.UseDefaultValue, o.DefaultValue);
        }
        public PromptDoubleResult GetDistance(string m) => GetDistance(new PromptDistanceOptions(m));
        public PromptDoubleResult GetAngle(PromptAngleOptions o) => GetNumber(o, o.UseDefaultValue, o.DefaultValue, true);
        PromptDoubleResult GetNumber(PromptNumericalOptions o, bool useDefault, double dflt, bool angle)
        {
            var a = Next(o.Message);
            var r = Number(o, a, useDefault, dflt);
            return angle && r.Status == PromptStatus.OK ? new PromptDoubleResult(PromptStatus.OK, a, r.Value * Math.PI / 180) : r;
        }
        PromptDoubleResult Number(PromptNumericalOptions o, string a, bool useDefault, double dflt)
        {
            var k = Kw(o, a, () => useDefault ? new PromptResult(PromptStatus.OK, "") : new PromptResult(PromptStatus.None, ""));
            if (k != null) return new PromptDoubleResult(k.Status, k.StringResult, k.Status == PromptStatus.OK ? dflt : 0);
            if (!Num(a, out var d)) return new PromptDoubleResult(PromptStatus.Error, a, 0);
            if ((!o.AllowZero && d == 0) || (!o.AllowNegative && d < 0)) return new PromptDoubleResult(PromptStatus.Error, a, d);
            return new PromptDoubleResult(PromptStatus.OK, a, d);
        }
        public PromptIntegerResult GetInteger(PromptIntegerOptions o)
        {
            var a = Next(o.Message);
            var r = Number(o, a, o.UseDefaultValue, o.DefaultValue);
            if (r.Status == PromptStatus.OK && (r.Value != Math.Floor(r.Value) || r.Value < o.LowerLimit || r.Value > o.UpperLimit)) return new PromptIntegerResult(PromptStatus.Error, a, 0);
            return new PromptIntegerResult(r.Status, r.StringResult, (int)r.Value);
        }
        public PromptIntegerResult GetInteger(string m) => GetInteger(new PromptIntegerOptions(m));
        public PromptResult GetString(PromptStringOptions o)
        {
            var a = Next(o.Message);
            if (a == null) return new PromptResult(PromptStatus.Cancel, "");
            if (a == "" && o.UseDefaultValue) return new PromptResult(PromptStatus.OK, o.DefaultValue);
            return new PromptResult(PromptStatus.OK, o.AllowSpaces ? a : a.Split(' ')[0]);
        }
        public PromptResult GetString(string m) => GetString(new PromptStringOptions(m));
        public PromptPointResult GetPoint(PromptPointOptions o)
        {
            var a = Next(o.Message);
            var k = Kw(o, a, () => new PromptResult(PromptStatus.None, ""));
            if (k != null) return new PromptPointResult(k.Status, k.StringResult, Point3d.Origin);
            return Pt(a, out var p) ? new PromptPointResult(PromptStatus.OK, a, p) : new PromptPointResult(PromptStatus.Error, a, Point3d.Origin);
        }
        public PromptPointResult GetPoint(string m) => GetPoint(new PromptPointOptions(m));
        public PromptPointResult GetCorner(PromptCornerOptions o) => GetPoint(o);
        public PromptPointResult GetCorner(string m, Point3d basePoint) => GetPoint(new PromptCornerOptions(m, basePoint));

        Entity Ent(string handle)
        {
            var db = Doc.Database;
            if (!long.TryParse(handle.TrimStart('#'), NumberStyles.HexNumber, CultureInfo.InvariantCulture, out var h) || !db.Objects.TryGetValue(h, out var o)) return null;
            return o as Entity;
        }
        /// <summary>Answer "HANDLE" or "HANDLE @x,y" (the picked point; default: the point of the entity closest to its first vertex).</summary>
        public PromptEntityResult GetEntity(PromptEntityOptions o)
        {
            var a = Next(o.Message);
            var k = Kw(o, a, () => new PromptResult(PromptStatus.None, ""));
            if (k != null) return new PromptEntityResult(k.Status, k.StringResult, ObjectId.Null, Point3d.Origin);
            var parts = a.Split('@'); var e = Ent(parts[0].Trim());
            if (e == null || e.IsErased) return new PromptEntityResult(PromptStatus.Error, a, ObjectId.Null, Point3d.Origin);
            if (!o.Accepts(e.GetType())) { WriteMessage(o.Reject + "\n"); return new PromptEntityResult(PromptStatus.Error, a, ObjectId.Null, Point3d.Origin); }
            Point3d p;
            if (parts.Length < 2 || !Pt(parts[1].Trim(), out p)) p = e is Curve c ? c.StartPoint : e.BoundPoints().FirstOrDefault();
            else if (e is Curve c2) p = c2.GetClosestPointTo(p, false);
            return new PromptEntityResult(PromptStatus.OK, a, e.ObjectId, p);
        }
        public PromptEntityResult GetEntity(string m) => GetEntity(new PromptEntityOptions(m));
        public PromptNestedEntityResult GetNestedEntity(PromptNestedEntityOptions o) => new PromptNestedEntityResult(GetEntity(o));

        IEnumerable<Entity> Space(SelectionFilter f)
        {
            var db = Doc.Database;
            return db.All<Entity>().Where(e => e.OwnerId == db.CurrentSpaceId && (f == null || f.Passes(e)));
        }
        public PromptSelectionResult GetSelection() => GetSelection(new PromptSelectionOptions(), null);
        public PromptSelectionResult GetSelection(SelectionFilter f) => GetSelection(new PromptSelectionOptions(), f);
        public PromptSelectionResult GetSelection(PromptSelectionOptions o) => GetSelection(o, null);
        public PromptSelectionResult GetSelection(PromptSelectionOptions o, SelectionFilter f)
        {
            var a = Next(o.MessageForAdding == "" ? "Select objects:" : o.MessageForAdding);
            if (a == null) return new PromptSelectionResult(PromptStatus.Cancel, null);
            List<Entity> l;
            if (a.Trim().Equals("ALL", StringComparison.OrdinalIgnoreCase)) l = Space(f).ToList();
            else l = a.Split(new[] { ' ', ',' }, StringSplitOptions.RemoveEmptyEntries).Select(Ent).Where(e => e != null && !e.IsErased && (f == null || f.Passes(e))).ToList();
            if (o.SingleOnly && l.Count > 1) l = l.Take(1).ToList();
            return l.Count == 0 ? new PromptSelectionResult(PromptStatus.Error, null) : new PromptSelectionResult(PromptStatus.OK, new SelectionSet(l.Select(e => e.ObjectId)));
        }
        public PromptSelectionResult SelectAll() => SelectAll(null);
        public PromptSelectionResult SelectAll(SelectionFilter f) { var l = Space(f).ToList(); return new PromptSelectionResult(l.Count == 0 ? PromptStatus.Error : PromptStatus.OK, new SelectionSet(l.Select(e => e.ObjectId))); }
        PromptSelectionResult Window(Point3d a, Point3d b, SelectionFilter f, bool crossing)
        {
            double x0 = Math.Min(a.X, b.X), x1 = Math.Max(a.X, b.X), y0 = Math.Min(a.Y, b.Y), y1 = Math.Max(a.Y, b.Y);
            bool In(Point3d p) => p.X >= x0 && p.X <= x1 && p.Y >= y0 && p.Y <= y1;
            var l = Space(f).Where(e => { var pts = e.BoundPoints().ToList(); return pts.Count > 0 && (crossing ? pts.Any(In) : pts.All(In)); }).ToList();
            return new PromptSelectionResult(l.Count == 0 ? PromptStatus.Error : PromptStatus.OK, new SelectionSet(l.Select(e => e.ObjectId)));
        }
        public PromptSelectionResult SelectWindow(Point3d a, Point3d b) => Window(a, b, null, false);
        public PromptSelectionResult SelectWindow(Point3d a, Point3d b, SelectionFilter f) => Window(a, b, f, false);
        public PromptSelectionResult SelectCrossingWindow(Point3d a, Point3d b) => Window(a, b, null, true);
        public PromptSelectionResult SelectCrossingWindow(Point3d a, Point3d b, SelectionFilter f) => Window(a, b, f, true);
        PromptSelectionResult Polygon(Point3dCollection poly, SelectionFilter f, bool crossing)
        {
            bool In(Point3d p)
            {
                bool c = false;
                for (int i = 0, j = poly.Count - 1; i < poly.Count; j = i++)
                    if ((poly[i].Y > p.Y) != (poly[j].Y > p.Y) && p.X < (poly[j].X - poly[i].X) * (p.Y - poly[i].Y) / (poly[j].Y - poly[i].Y) + poly[i].X) c = !c;
                return c;
            }
            var l = Space(f).Where(e => { var pts = e.BoundPoints().ToList(); return pts.Count > 0 && (crossing ? pts.Any(In) : pts.All(In)); }).ToList();
            return new PromptSelectionResult(l.Count == 0 ? PromptStatus.Error : PromptStatus.OK, new SelectionSet(l.Select(e => e.ObjectId)));
        }
        public PromptSelectionResult SelectWindowPolygon(Point3dCollection p, SelectionFilter f) => Polygon(p, f, false);
        public PromptSelectionResult SelectCrossingPolygon(Point3dCollection p, SelectionFilter f) => Polygon(p, f, true);
        public PromptSelectionResult SelectFence(Point3dCollection p, SelectionFilter f) => Polygon(p, f, true);
        public PromptSelectionResult SelectImplied() => new PromptSelectionResult(PromptStatus.Error, null);
        public void SetImpliedSelection(ObjectId[] ids) { }

        public void Regen() { }
        public void UpdateScreen() { }
        public void UpdateTiledViewportsFromDatabase() { }
        public ViewTableRecord GetCurrentView() => Doc.View;
        public void SetCurrentView(ViewTableRecord v) => Doc.View = v;
        public void TurnForcedPickOn() { }
        public void DrawVector(Point3d a, Point3d b, int color, bool highlighted) { }
        public void DrawVectors(ResultBuffer rb, Matrix3d m) { }
        public object Snap(string mode, Point3d p) => p;
    }
}

namespace Autodesk.AutoCAD.DatabaseServices
{
    using Autodesk.AutoCAD.Geometry;
    /// <summary>The current view: centre and size in plan.</summary>
    public partial class ViewTableRecord : SymbolTableRecord
    {
        public Point2d CenterPoint { get; set; }
        public double Height { get; set; } = 100;
        public double Width { get; set; } = 100;
        public Point3d Target { get; set; }
        public Vector3d ViewDirection { get; set; } = Vector3d.ZAxis;
        public double ViewTwist { get; set; }
    }
}
