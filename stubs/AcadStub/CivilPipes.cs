// Stand-in for the host's pipe networks and catchments (Autodesk.Civil.DatabaseServices): a network holds pipes
// (straight, through their two kept points Pts) and structures (at Location), each part naming its network
// (NetworkId); parts lists are named lists of part families per domain; a profile view part points at its model
// part. A catchment is a closed civil curve through its kept points. Only the members the plug-in calls.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;
using Autodesk.Civil.ApplicationServices;
using Autodesk.Civil.DatabaseServices.Styles;

namespace Autodesk.AutoCAD.Runtime
{
    /// <summary>The host's class name of a stand-in class where it differs from "AcDb" (civil: "AeccDb") + the class name.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public partial class RxNameAttribute : Attribute { public RxNameAttribute(string n) { Name = n; } public string Name { get; } }
}

namespace Autodesk.Civil.ApplicationServices
{
    public partial class StylesRoot
    {
        public PartsListCollection PartsListSet => new PartsListCollection(db);
    }
}

namespace Autodesk.Civil.DatabaseServices.Styles
{
    /// <summary>The drawing's parts lists.</summary>
    public partial class PartsListCollection : IEnumerable<ObjectId>
    {
        readonly Database db;
        internal PartsListCollection(Database d) { db = d; }
        public IEnumerator<ObjectId> GetEnumerator() => db.All<PartsList>().Select(p => p.ObjectId).GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public enum DomainType { Pipe = 1, Structure = 2 }

    /// <summary>A parts list: its part families (Families, by id).</summary>
    public partial class PartsList : DBObject
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        internal List<ObjectId> Families => List<ObjectId>("Families");
        public ObjectIdCollection GetPartFamilyIdsByDomain(DomainType domain) =>
            new ObjectIdCollection(Families.Where(f => ((PartFamily)f.GetObject(OpenMode.ForRead)).Domain == domain).ToArray());
    }

    public partial class PartFamily : DBObject
    {
        public string Name { get => Get<string>(""); set => Set(value); }
        public DomainType Domain { get => Get(DomainType.Pipe); set => Set(value); }
    }

    [DxfName("AECC_CATCHMENT"), RxName("AeccDbCatchmentArea")]
    public partial class Catchment : Entity
    {
        public override bool Closed { get => true; set { } }
        internal override bool Ring => true;
        public double Area2d => Area;
    }

    public partial class Network
    {
        public ObjectId ReferenceAlignmentId { get => Get<ObjectId>(); set => Set(value); }
        IEnumerable<Part> Parts => Database.All<Part>().Where(p => p.NetworkId == ObjectId);
        internal override IEnumerable<Point3d> BoundPoints() => Parts.SelectMany(p => p.BoundPoints());
        public static ObjectId Create(CivilDocument doc, string name)
        {
            var n = new Network(); n.Bag["Name"] = name; return Append(n, doc.Db);
        }
        ObjectId AddPart(Part p, ObjectId familyId, ref ObjectId id)
        {
            AssertWriteEnabled(); p.Bag["NetworkId"] = ObjectId; p.Bag["FamilyId"] = familyId;
            p.Bag["Name"] = p.GetType().Name + " - (" + (Parts.Count(o => o.GetType() == p.GetType()) + 1) + ")";
            return id = Append(p, Database);
        }
        public void AddStructure(ObjectId partFamilyId, ObjectId partSizeId, Point3d location, double rotation, ref ObjectId newStructureId, bool applyRules)
        {
            var s = new Structure(); s.Bag["Location"] = location; s.Bag["Rotation"] = rotation;
            AddPart(s, partFamilyId, ref newStructureId);
        }
        public void AddLinePipe(ObjectId partFamilyId, ObjectId partSizeId, LineSegment3d line, ref ObjectId newPipeId, bool applyRules)
        {
            var p = new Pipe(); p.Pts.Add(line.StartPoint); p.Pts.Add(line.EndPoint);
            AddPart(p, partFamilyId, ref newPipeId);
        }
    }

    /// <summary>A part of a pipe network.</summary>
    public abstract partial class Part : Entity
    {
        public ObjectId NetworkId { get => Get<ObjectId>(); set => Set(value); }
        public ObjectId FamilyId => Get<ObjectId>();
    }

    [DxfName("AECC_STRUCTURE")]
    public partial class Structure : Part
    {
        public Point3d Location { get => Get<Point3d>(); set => Set(value); }
        public double Rotation { get => Get(0.0); set => Set(value); }
        public double RimElevation { get => Get(0.0); set => Set(value); }
        internal override IEnumerable<Point3d> BoundPoints() { yield return Location; }
    }

    /// <summary>A straight pipe from StartPoint to EndPoint (its centreline); heights across the pipe.</summary>
    [DxfName("AECC_PIPE")]
    public partial class Pipe : Part
    {
        public double Radius => 0;
        public double InnerHeight { get => Get(0.0); set => Set(value); }
        public double OuterHeight { get => Get(0.0); set => Set(value); }
        public double Length2DCenterToCenter => new Point2d(StartPoint.X, StartPoint.Y).GetDistanceTo(new Point2d(EndPoint.X, EndPoint.Y));
        public Point3d GetPointAtParam(double p) => GetPointAtParameter(p);
    }

    /// <summary>A pipe or structure drawn in a profile view.</summary>
    [DxfName("AECC_GRAPH_PROFILE_NETWORK_PART")]
    public partial class ProfileViewPart : Entity
    {
        public ObjectId ModelPartId { get => Get<ObjectId>(); set => Set(value); }
    }
}
