// Stand-in for the host's Civil surfaces: the members the lidar commands read beyond CivilSurfaces.cs
// (surface plan extents, grid vertices, the off-surface exception).
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Civil
{
    /// <summary>Thrown when an elevation is asked for off the surface.</summary>
    public partial class PointNotOnEntityException : AutoCAD.Runtime.Exception
    {
        public PointNotOnEntityException() : base(AutoCAD.Runtime.ErrorStatus.InvalidInput, "point not on the surface") { }
    }
}

namespace Autodesk.Civil.DatabaseServices
{
    public partial class GeneralSurfaceProperties
    {
        internal List<Point3d> Corners { get; set; } = new List<Point3d>();
        public double MinimumCoordinateX => Corners.Count == 0 ? 0 : Corners.Min(p => p.X);
        public double MinimumCoordinateY => Corners.Count == 0 ? 0 : Corners.Min(p => p.Y);
        public double MaximumCoordinateX => Corners.Count == 0 ? 0 : Corners.Max(p => p.X);
        public double MaximumCoordinateY => Corners.Count == 0 ? 0 : Corners.Max(p => p.Y);
    }

    public partial class GridSurfaceVertexCollection : IEnumerable<GridSurfaceVertex>
    {
        readonly List<GridSurfaceVertex> items;
        internal GridSurfaceVertexCollection(IEnumerable<GridSurfaceVertex> v) { items = v.ToList(); }
        public int Count => items.Count;
        public IEnumerator<GridSurfaceVertex> GetEnumerator() => items.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }

    public partial class GridSurface
    {
        /// <summary>The grid nodes that carry an elevation (visibleOnly has no hidden parts to leave out here).</summary>
        public GridSurfaceVertexCollection GetVertices(bool visibleOnly)
        {
            var l = new List<GridSurfaceVertex>();
            for (int r = 0; r < Rows; r++) for (int c = 0; c < Columns; c++) { var p = At(r, c); if (!double.IsNaN(p.Z)) l.Add(new GridSurfaceVertex(p)); }
            return new GridSurfaceVertexCollection(l);
        }
    }
}
