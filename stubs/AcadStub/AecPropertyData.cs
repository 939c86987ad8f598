// Stand-in for the AEC property-set API (Autodesk.Aec.PropertyData): property set definitions and the property
// sets attached to entities, both objects of the drawing (undone by transactions, kept by the drawing text file):
//   PropertySetDefinition 21 Name=Soil Props=[Kind=Text;Depth=Real;Layers=Integer;Wet=TrueFalse]
//   PropertySet 40 Entity=1A SetName=Soil Values=[Kind=Gravel;Depth=1.5]
// Properties missing from a set read as the type's default ("", 0, 0.0, False).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Globalization;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.Aec.PropertyData
{
    public enum DataType { Integer = 0, Real = 1, Text = 2, TrueFalse = 3 }
}

namespace Autodesk.Aec.PropertyData.DatabaseServices
{
    using DataType = Autodesk.Aec.PropertyData.DataType;

    public partial class PropertySetDefinition : DBObject
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        internal Dictionary<string, DataType> Props { get => Get(new Dictionary<string, DataType>()); set => Set(value); }
        public PropertyDefinitionCollection Definitions => new PropertyDefinitionCollection(Props.Select(p => new PropertyDefinition(p.Key, p.Value)).ToList());
    }

    public partial class PropertyDefinition
    {
        internal PropertyDefinition(string n, DataType t) { Name = n; DataType = t; }
        public string Name { get; }
        public DataType DataType { get; }
    }

    public partial class PropertyDefinitionCollection : IEnumerable<PropertyDefinition>
    {
        readonly List<PropertyDefinition> items;
        internal PropertyDefinitionCollection(List<PropertyDefinition> l) { items = l; }
        public int Count => items.Count;
        public PropertyDefinition this[int i] => items[i];
        public IEnumerator<PropertyDefinition> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();
    }

    /// <summary>The property set definitions of a drawing, by name.</summary>
    public partial class DictionaryPropertySetDefinitions
    {
        readonly Database db;
        public DictionaryPropertySetDefinitions(Database d) { db = d; }
        internal PropertySetDefinition Find(string name) => db.All<PropertySetDefinition>().FirstOrDefault(d => string.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase));
        public bool Has(string name, Transaction trans) => Find(name) != null;
        public ObjectId GetAt(string name) => Find(name)?.ObjectId ?? throw new AutoCAD.Runtime.Exception(AutoCAD.Runtime.ErrorStatus.KeyNotFound, "no property set definition " + name);
        /// <summary>Names of the definitions that some entity carries a set of.</summary>
        public StringCollection NamesInUse
        {
            get
            {
                var r = new StringCollection();
                foreach (var d in db.All<PropertySetDefinition>()) if (db.All<PropertySet>().Any(s => string.Equals(s.SetName, d.Name, StringComparison.OrdinalIgnoreCase))) r.Add(d.Name);
                return r;
            }
        }
    }

    /// <summary>The values of one definition attached to one entity, by property name.</summary>
    public partial class PropertySet : DBObject
    {
        internal ObjectId Entity { get => Get<ObjectId>(); set => Set(value); }
        internal string SetName { get => Get<string>(""); set => Set(value); }
        internal Dictionary<string, string> Values { get => Get(new Dictionary<string, string>()); set => Set(value); }
        internal PropertySetDefinition Def => new DictionaryPropertySetDefinitions(Database).Find(SetName);
        public ObjectId PropertySetDefinition => Def.ObjectId;
        public PropertySetDataCollection PropertySetData => new PropertySetDataCollection(Def.Props.Select(p => new PropertySetData(this, p.Key, p.Value)).ToList());
    }

    public partial class PropertySetDataCollection : IEnumerable<PropertySetData>
    {
        readonly List<PropertySetData> items;
        internal PropertySetDataCollection(List<PropertySetData> l) { items = l; }
        public int Count => items.Count;
        public PropertySetData this[int i] => items[i];
        public IEnumerator<PropertySetData> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => items.GetEnumerator();
    }

    /// <summary>One property of a set: reads and writes the set's value, typed by its definition.</summary>
    public partial class PropertySetData
    {
        static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
        readonly PropertySet set; readonly string name; readonly DataType type;
        internal PropertySetData(PropertySet s, string n, DataType t) { set = s; name = n; type = t; }
        public object GetData()
        {
            var s = set.Values.TryGetValue(name, out var v) ? v : "";
            switch (type)
            {
                case DataType.Integer: return s == "" ? 0 : (int)Math.Round(double.Parse(s, Inv));
                case DataType.Real: return s == "" ? 0.0 : double.Parse(s, Inv);
                case DataType.TrueFalse: return s != "" && bool.Parse(s);
                default: return s;
            }
        }
        public void SetData(object value)
        {
            set.AssertWriteEnabled();
            set.Values = new Dictionary<string, string>(set.Values) { [name] = Convert.ToString(value is double x ? x.ToString("R", Inv) : value, Inv) };
        }
    }

    public static partial class PropertyDataServices
    {
        /// <summary>The live property sets attached to the object, in handle order.</summary>
        public static ObjectIdCollection GetPropertySets(DBObject obj) =>
            new ObjectIdCollection(obj.Database.All<PropertySet>().Where(s => s.Entity == obj.ObjectId).Select(s => s.ObjectId).ToArray());
        /// <summary>Attaches a set of the definition, with default values, to the object (open for write).</summary>
        public static void AddPropertySet(DBObject obj, ObjectId definitionId)
        {
            obj.AssertWriteEnabled();
            var def = (PropertySetDefinition)definitionId.GetObject(AutoCAD.DatabaseServices.OpenMode.ForRead);
            var s = new PropertySet(); s.Entity = obj.ObjectId; s.SetName = def.Name;
            obj.Database.Add(s, ObjectId.Null);
        }
    }
}
