// Stand-in: the host's geometry objects are disposable (callers put them in Using blocks); these hold no resources.
namespace Autodesk.AutoCAD.Geometry
{
    public partial class CircularArc3d : System.IDisposable { public void Dispose() { } }
}
