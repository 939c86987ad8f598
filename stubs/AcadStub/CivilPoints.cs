// Stand-in for the civil host's COGO points (Autodesk.Civil.DatabaseServices), held in the drawing as data: points
// with number, name, raw/full description and user-defined property (UDP) values, point groups whose query is a list
// of included/excluded numbers and names, UDP classifications, description key sets with their keys, and point /
// label styles. Drawing file: "CogoPoint 30 PointNumber=1 Easting=10 Northing=20 Elevation=5 RawDescription=TREE
// Udp=[Cls|Prop=1.5]", "PointGroup 31 Name=G1 IncludeNumbers=1-3", "PointDescriptionKeySet 32 Name=Keys",
// "PointDescriptionKey 33 Owner=32 SetId=32 Code=TR* Format=$* LayerId=11 ApplyLayerId=True". The full description is the raw description
// unless a matching key of a description key set gives a format ($* = the raw text, $0..$9 = its words).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices.Styles;
using Autodesk.Civil.Settings;

namespace Autodesk.Civil.ApplicationServices
{
    public partial class CivilDocument : IDisposable
    {
        public Autodesk.Civil.DatabaseServices.CogoPointCollection CogoPoints => new Autodesk.Civil.DatabaseServices.CogoPointCollection(Db);
        public Autodesk.Civil.DatabaseServices.PointGroupCollection PointGroups => new Autodesk.Civil.DatabaseServices.PointGroupCollection(Db);
        /// <summary>All point UDPs of all classifications.</summary>
        public Autodesk.Civil.DatabaseServices.UDPCollection PointUDPs => new Autodesk.Civil.DatabaseServices.UDPCollection(Autodesk.Civil.DatabaseServices.UDPClassificationCollection.GetPointUDPClassifications(Db).SelectMany(c => c.UDPs).ToList());
        public static CivilDocument GetCivilDocument(Database db) => new CivilDocument(db);
        public void Dispose() { }
    }

    public partial class StylesRoot
    {
        public StyleCollectionOf<PointStyle> PointStyles => new StyleCollectionOf<PointStyle>(db);
        public LabelStylesRoot LabelStyles => new LabelStylesRoot(db);
    }

    public partial class LabelStylesRoot
    {
        readonly Database db;
        internal LabelStylesRoot(Database d) { db = d; }
        public StyleCollectionOf<LabelStyle> PointLabelStyles => new StyleCollectionOf<LabelStyle>(db);
    }
}

namespace Autodesk.Civil.Settings
{
    /// <summary>The create-points command settings: the next point number, kept in the drawing.</summary>
    public partial class SettingsCmdCreatePoints : DBObject
    {
        public uint NextPointNumber { get => Get(1u); set => Set(value); }
        public PointIdentityView PointIdentity => new PointIdentityView(this);
        public partial class PointIdentityView
        {
            readonly SettingsCmdCreatePoints s;
            internal PointIdentityView(SettingsCmdCreatePoints o) { s = o; }
            public SettingProperty NextPointNumber => new SettingProperty(s);
        }
        public partial class SettingProperty
        {
            readonly SettingsCmdCreatePoints s;
            internal SettingProperty(SettingsCmdCreatePoints o) { s = o; }
            public uint Value { get => s.NextPointNumber; set { s.UpgradeOpen(); s.NextPointNumber = value; } }
        }
    }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    public enum PointMarkerDisplayType { UseDrawingScale, UseFixedScale, UseSizeInAbsoluteUnits, UseSizeRelativeToScreen, UseSymbol = 10, UseCustomMarker }
    public partial class PointStyle : StyleBase
    {
        public PointMarkerDisplayType MarkerType { get => Get(PointMarkerDisplayType.UseCustomMarker); set => Set(value); }
        public string MarkerSymbolName { get => Get<string>(""); set => Set(value); }
    }
    public partial class LabelStyle : StyleBase { }

    /// <summary>The drawing's styles of one kind by name.</summary>
    public partial class StyleCollectionOf<T> : IEnumerable<ObjectId> where T : StyleBase, new()
    {
        readonly Database db;
        internal StyleCollectionOf(Database d) { db = d; }
        T Find(string name) => db.All<T>().FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));
        public bool Contains(string name) => Find(name) != null;
        public ObjectId Add(string name)
        {
            if (Contains(name)) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.DuplicateKey, name);
            var s = new T(); s.Name = name; db.Add(s, db.NamedObjectsDictionaryId); return s.ObjectId;
        }
        public ObjectId this[string name] => Find(name)?.ObjectId ?? throw new ArgumentException("no style " + name);
        public ObjectId this[int i] => db.All<T>().ElementAt(i).ObjectId;
        public int Count => db.All<T>().Count();
        public IEnumerator<ObjectId> GetEnumerator() => db.All<T>().Select(s => s.ObjectId).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public partial class CogoPoint
    {
        public Point3d Location => new Point3d(Easting, Northing, Elevation);
        public uint PointNumber { get => Get<uint>(); set => Set(value); }
        public string PointName { get => Get<string>(""); set => Set(value); }
        public string RawDescription { get => Get<string>(""); set => Set(value); }
        /// <summary>The raw description as formatted by the first matching description key.</summary>
        public string FullDescription
        {
            get
            {
                var raw = RawDescription;
                foreach (var k in Database.All<PointDescriptionKey>())
                    if (k.Matches(raw)) return k.Apply(raw);
                return raw;
            }
        }
        public ObjectId StyleId { get => Get<ObjectId>(); set => Set(value); }
        public ObjectId LabelStyleId { get => Get<ObjectId>(); set => Set(value); }
        public Point3d LabelLocation { get => Get(Location); set => Set(value); }
        public double LabelRotation { get => Get<double>(); set => Set(value); }
        public double MarkerRotation { get => Get<double>(); set => Set(value); }
        public bool IsSurveyPoint => Get<bool>();
        public void ResetLabelLocation() { AssertWriteEnabled(); Bag.Remove("LabelLocation"); }
        public void ResetLabelRotation() { AssertWriteEnabled(); Bag.Remove("LabelRotation"); }
        public void ResetLabel() { ResetLabelLocation(); ResetLabelRotation(); }
        /// <summary>UDP values as "Classification|Name=value".</summary>
        internal List<string> Udp => List<string>("Udp");
        string Key(UDP u) => u.ClassificationName + "|" + u.Name + "=";
        object UdpValue(UDP u)
        {
            var s = Udp.FirstOrDefault(v => v.StartsWith(Key(u), StringComparison.OrdinalIgnoreCase));
            return s == null ? u.DefaultValue : s.Substring(Key(u).Length);
        }
        void SetUdp(UDP u, object value)
        {
            AssertWriteEnabled(); Udp.RemoveAll(v => v.StartsWith(Key(u), StringComparison.OrdinalIgnoreCase));
            Udp.Add(Key(u) + Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture));
        }
        public double GetUDPValue(UDPDouble u) => Convert.ToDouble(UdpValue(u) ?? 0.0, System.Globalization.CultureInfo.InvariantCulture);
        public int GetUDPValue(UDPInteger u) => Convert.ToInt32(UdpValue(u) ?? 0, System.Globalization.CultureInfo.InvariantCulture);
        public string GetUDPValue(UDPString u) => Convert.ToString(UdpValue(u) ?? "");
        public bool GetUDPValue(UDPBoolean u) => Convert.ToBoolean(UdpValue(u) ?? false);
        public string GetUDPValue(UDPEnumeration u) => Convert.ToString(UdpValue(u) ?? "");
        public void SetUDPValue(UDPDouble u, double v) => SetUdp(u, v);
        public void SetUDPValue(UDPInteger u, int v) => SetUdp(u, v);
        public void SetUDPValue(UDPString u, string v) => SetUdp(u, v);
        public void SetUDPValue(UDPBoolean u, bool v) => SetUdp(u, v);
        public void SetUDPValue(UDPEnumeration u, string v) => SetUdp(u, v);
    }

    /// <summary>The drawing's COGO points.</summary>
    public partial class CogoPointCollection : IEnumerable<ObjectId>
    {
        readonly Database db;
        internal CogoPointCollection(Database d) { db = d; }
        IEnumerable<CogoPoint> All => db.All<CogoPoint>();
        public int Count => All.Count();
        /// <summary>Adds a point at the location with the next free point number.</summary>
        public ObjectId Add(Point3d location, bool useNextPointNumber)
        {
            var set = new SettingsRoot(db).GetSettings<SettingsCmdCreatePoints>();
            uint n = set.NextPointNumber;
            while (Contains(n)) n++;
            var p = new CogoPoint(); p.PointNumber = n; p.Easting = location.X; p.Northing = location.Y; p.Elevation = location.Z;
            db.Add(p, db.CurrentSpaceId);
            set.UpgradeOpen(); set.NextPointNumber = n + 1;
            return p.ObjectId;
        }
        public bool Contains(uint number) => All.Any(p => p.PointNumber == number);
        public ObjectId GetPointByPointNumber(uint number) => All.FirstOrDefault(p => p.PointNumber == number)?.ObjectId ?? throw new ArgumentException("no point " + number);
        public void Remove(ObjectId id) { ((CogoPoint)id.GetObject(OpenMode.ForWrite)).Erase(); }
        public IEnumerator<ObjectId> GetEnumerator() => All.Select(p => p.ObjectId).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    /// <summary>A point group's query: point numbers as ranges ("1-5,9") and names, included and excluded.</summary>
    public partial class StandardPointGroupQuery
    {
        public string IncludeNumbers { get; set; } = "";
        public string ExcludeNumbers { get; set; } = "";
        public string IncludeNames { get; set; } = "";
        public string ExcludeNames { get; set; } = "";
        static bool InRanges(string ranges, uint n) => (ranges ?? "").Split(',').Select(r => r.Trim()).Where(r => r != "").Any(r =>
        {
            var a = r.Split('-');
            return a.Length == 2 && uint.TryParse(a[0], out var lo) && uint.TryParse(a[1], out var hi) ? n >= lo && n <= hi : uint.TryParse(r, out var one) && one == n;
        });
        static bool InNames(string names, string name) => name != "" && (names ?? "").Split(',').Select(r => r.Trim()).Where(r => r != "")
            .Any(w => Regex.IsMatch(name, "^" + Regex.Escape(w).Replace(@"\*", ".*").Replace(@"\?", ".") + "$", RegexOptions.IgnoreCase));
        internal bool Takes(CogoPoint p) => (InRanges(IncludeNumbers, p.PointNumber) || InNames(IncludeNames, p.PointName))
            && !InRanges(ExcludeNumbers, p.PointNumber) && !InNames(ExcludeNames, p.PointName);
    }

    public partial class PointGroup : DBObject
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        public string Description { get => Get<string>(""); set => Set(value); }
        public string IncludeNumbers { get => Get<string>(""); set => Set(value); }
        public string ExcludeNumbers { get => Get<string>(""); set => Set(value); }
        public string IncludeNames { get => Get<string>(""); set => Set(value); }
        public string ExcludeNames { get => Get<string>(""); set => Set(value); }
        public StandardPointGroupQuery GetQuery() => new StandardPointGroupQuery { IncludeNumbers = IncludeNumbers, ExcludeNumbers = ExcludeNumbers, IncludeNames = IncludeNames, ExcludeNames = ExcludeNames };
        public void SetQuery(StandardPointGroupQuery q) { IncludeNumbers = q.IncludeNumbers; ExcludeNumbers = q.ExcludeNumbers; IncludeNames = q.IncludeNames; ExcludeNames = q.ExcludeNames; }
        public uint[] GetPointNumbers() { var q = GetQuery(); if (Name == PointGroupCollection.AllPoints) q.IncludeNumbers = "0-4294967295"; return Database.All<CogoPoint>().Where(q.Takes).Select(p => p.PointNumber).OrderBy(n => n).ToArray(); }
        public int PointsCount => GetPointNumbers().Length;
        /// <summary>
        /// Update does nothing in this stub, since GetPointNumbers and PointsCount read the query
        /// and the drawing's points fresh on every call; in Civil 3D, a point group whose query or
        /// points have changed shows the new membership only after Update is called.
        /// </summary>
        public void Update() { }
    }

    /// <summary>The drawing's point groups by name.</summary>
    public partial class PointGroupCollection : IEnumerable<ObjectId>
    {
        readonly Database db;
        /// <summary>Every drawing has the group "_All Points", which takes every point.</summary>
        internal PointGroupCollection(Database d) { db = d; if (Find(AllPoints) == null) { var g = new PointGroup(); g.Name = AllPoints; db.Add(g, db.NamedObjectsDictionaryId); } }
        internal const string AllPoints = "_All Points";
        PointGroup Find(string name) => db.All<PointGroup>().FirstOrDefault(g => string.Equals(g.Name, name, StringComparison.OrdinalIgnoreCase));
        public int Count => db.All<PointGroup>().Count();
        public bool Contains(string name) => Find(name) != null;
        public ObjectId this[string name] => Find(name)?.ObjectId ?? throw new ArgumentException("no point group " + name);
        public ObjectId this[int i] => db.All<PointGroup>().ElementAt(i).ObjectId;
        public ObjectId Add(string name)
        {
            if (Contains(name)) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.DuplicateKey, name);
            var g = new PointGroup(); g.Name = name; db.Add(g, db.NamedObjectsDictionaryId); return g.ObjectId;
        }
        public void Remove(ObjectId id) => ((PointGroup)id.GetObject(OpenMode.ForWrite)).Erase();
        public void Remove(string name) => Remove(this[name]);
        public IEnumerator<ObjectId> GetEnumerator() => db.All<PointGroup>().Select(g => g.ObjectId).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    // ---- user-defined properties ----
    public partial class AttributeTypeInfo
    {
        public AttributeTypeInfo(string name) { Name = name; }
        public string Name { get; }
        public string Description { get; set; } = "";
        public bool UseDefaultValue { get; set; }
        internal virtual object Default => null;
    }
    public partial class AttributeTypeInfoDouble : AttributeTypeInfo { public AttributeTypeInfoDouble(string n) : base(n) { } public double DefaultValue { get; set; } internal override object Default => UseDefaultValue ? (object)DefaultValue : null; }
    public partial class AttributeTypeInfoInt : AttributeTypeInfo { public AttributeTypeInfoInt(string n) : base(n) { } public int DefaultValue { get; set; } internal override object Default => UseDefaultValue ? (object)DefaultValue : null; }
    public partial class AttributeTypeInfoString : AttributeTypeInfo { public AttributeTypeInfoString(string n) : base(n) { } public string DefaultValue { get; set; } = ""; internal override object Default => UseDefaultValue ? DefaultValue : null; }

    /// <summary>A user-defined property; kept in the drawing by its classification's list "Name:Type".</summary>
    public partial class UDP
    {
        public string Name { get; internal set; }
        public string ClassificationName { get; internal set; }
        public string Description { get; internal set; } = "";
        public object DefaultValue { get; internal set; }
    }
    public partial class UDPDouble : UDP { }
    public partial class UDPInteger : UDP { }
    public partial class UDPString : UDP { }
    public partial class UDPBoolean : UDP { }
    public partial class UDPEnumeration : UDP { }

    public partial class UDPCollection : IEnumerable<UDP>
    {
        readonly List<UDP> items;
        internal UDPCollection(List<UDP> u) { items = u; }
        public int Count => items.Count;
        public UDP this[int i] => items[i];
        public UDP this[string name] => items.FirstOrDefault(u => string.Equals(u.Name, name, StringComparison.OrdinalIgnoreCase)) ?? throw new ArgumentException("no property " + name);
        public bool Contains(string name) => items.Any(u => string.Equals(u.Name, name, StringComparison.OrdinalIgnoreCase));
        public IEnumerator<UDP> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class UDPClassification : DBObject
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        /// <summary>The properties as "Name:Double|Int|String[:default]".</summary>
        internal List<string> Props => List<string>("Props");
        public UDPCollection UDPs => new UDPCollection(Props.Select(Make).ToList());
        UDP Make(string s)
        {
            var a = s.Split(new[] { ':' }, 3);
            UDP u = a[1] == "Double" ? new UDPDouble() : a[1] == "Int" ? new UDPInteger() : a[1] == "Boolean" ? new UDPBoolean() : (UDP)new UDPString();
            u.Name = a[0]; u.ClassificationName = Name; u.DefaultValue = a.Length > 2 ? a[2] : null; return u;
        }
        UDP Create(AttributeTypeInfo i, string type)
        {
            if (UDPs.Contains(i.Name)) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.DuplicateKey, i.Name);
            UpgradeOpen(); AssertWriteEnabled();
            var d = i.Default; Props.Add(i.Name + ":" + type + (d == null ? "" : ":" + Convert.ToString(d, System.Globalization.CultureInfo.InvariantCulture)));
            return UDPs[i.Name];
        }
        public UDPDouble CreateUDP(AttributeTypeInfoDouble i) => (UDPDouble)Create(i, "Double");
        public UDPInteger CreateUDP(AttributeTypeInfoInt i) => (UDPInteger)Create(i, "Int");
        public UDPString CreateUDP(AttributeTypeInfoString i) => (UDPString)Create(i, "String");
    }

    /// <summary>The drawing's point UDP classifications by name.</summary>
    public partial class UDPClassificationCollection : IEnumerable<UDPClassification>
    {
        readonly Database db;
        UDPClassificationCollection(Database d) { db = d; }
        public static UDPClassificationCollection GetPointUDPClassifications(Database db) => new UDPClassificationCollection(db);
        UDPClassification Find(string name) => db.All<UDPClassification>().FirstOrDefault(c => string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase));
        public int Count => db.All<UDPClassification>().Count();
        public bool Contains(string name) => Find(name) != null;
        public UDPClassification this[string name] => Find(name) ?? throw new ArgumentException("no classification " + name);
        public UDPClassification this[int i] => db.All<UDPClassification>().ElementAt(i);
        public UDPClassification Add(string name)
        {
            if (Contains(name)) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.DuplicateKey, name);
            var c = new UDPClassification(); c.Name = name; db.Add(c, db.NamedObjectsDictionaryId); return c;
        }
        public IEnumerator<UDPClassification> GetEnumerator() => db.All<UDPClassification>().ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    // ---- description keys ----
    public partial class PointDescriptionKey : DBObject
    {
        public ObjectId SetId { get => Get<ObjectId>(); set => Set(value); }
        public string Code { get => Get<string>(""); set => Set(value); }
        public ObjectId StyleId { get => Get<ObjectId>(); set => Set(value); }
        public bool ApplyStyleId { get => Get<bool>(); set => Set(value); }
        public ObjectId LabelStyleId { get => Get<ObjectId>(); set => Set(value); }
        public bool ApplyLabelStyleId { get => Get<bool>(); set => Set(value); }
        public string Format { get => Get("$*"); set => Set(value); }
        public ObjectId LayerId { get => Get<ObjectId>(); set => Set(value); }
        public bool ApplyLayerId { get => Get<bool>(); set => Set(value); }
        public int ScaleParameter { get => Get(1); set => Set(value); }
        public bool ApplyScaleParameter { get => Get<bool>(); set => Set(value); }
        public double FixedScaleFactor { get => Get(1.0); set => Set(value); }
        public bool ApplyFixedScaleFactor { get => Get<bool>(); set => Set(value); }
        /// <summary>The code is a wildcard (* any run, ? one character, # one digit) on the raw description's first word.</summary>
        internal bool Matches(string raw)
        {
            var w = (raw ?? "").Split(' ')[0];
            var rx = "^" + Regex.Escape(Code).Replace(@"\*", ".*").Replace(@"\?", ".").Replace("#", @"\d") + "$";
            return Code != "" && Regex.IsMatch(w, rx, RegexOptions.IgnoreCase);
        }
        internal string Apply(string raw)
        {
            var p = raw.Split(' ');
            var s = Format.Replace("$*", raw);
            for (int i = 9; i >= 0; i--) s = s.Replace("$" + i, i < p.Length ? p[i] : "");
            return s;
        }
    }

    public partial class PointDescriptionKeySet : DBObject
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        IEnumerable<PointDescriptionKey> Keys => Database.All<PointDescriptionKey>().Where(k => k.SetId == ObjectId);
        public ObjectIdCollection GetPointDescriptionKeyIds() => new ObjectIdCollection(Keys.Select(k => k.ObjectId).ToArray());
        public bool Contains(string code) => Keys.Any(k => k.Code == code);
        public ObjectId Add(string code)
        {
            if (Contains(code)) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.DuplicateKey, code);
            var k = new PointDescriptionKey(); k.SetId = ObjectId; k.Code = code; Database.Add(k, ObjectId); return k.ObjectId;
        }
        public ObjectId this[string code] => Keys.FirstOrDefault(k => k.Code == code)?.ObjectId ?? throw new ArgumentException("no key " + code);
        public void Clear() { foreach (var k in Keys.ToList()) { k.UpgradeOpen(); k.Erase(); } }
        public override void Erase() { Clear(); base.Erase(); }
    }

    /// <summary>The drawing's description key sets by name.</summary>
    public partial class PointDescriptionKeySetCollection : IEnumerable<ObjectId>
    {
        readonly Database db;
        PointDescriptionKeySetCollection(Database d) { db = d; }
        public static PointDescriptionKeySetCollection GetPointDescriptionKeySets(Database db) => new PointDescriptionKeySetCollection(db);
        PointDescriptionKeySet Find(string name) => db.All<PointDescriptionKeySet>().FirstOrDefault(s => string.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase));
        public int Count => db.All<PointDescriptionKeySet>().Count();
        public bool Contains(string name) => Find(name) != null;
        public ObjectId this[string name] => Find(name)?.ObjectId ?? throw new ArgumentException("no key set " + name);
        public ObjectId this[int i] => db.All<PointDescriptionKeySet>().ElementAt(i).ObjectId;
        public ObjectId Add(string name)
        {
            if (Contains(name)) throw new Autodesk.AutoCAD.Runtime.Exception(ErrorStatus.DuplicateKey, name);
            var s = new PointDescriptionKeySet(); s.Name = name; db.Add(s, db.NamedObjectsDictionaryId); return s.ObjectId;
        }
        public void Clear() { foreach (var s in db.All<PointDescriptionKeySet>().ToList()) { s.UpgradeOpen(); s.Erase(); } }
        public IEnumerator<ObjectId> GetEnumerator() => db.All<PointDescriptionKeySet>().Select(s => s.ObjectId).ToList().GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
