// Stand-in for the host's multiline, one of the boundary types the mass-points form allows in its pick.
// Kept as a plain entity without geometry: nothing reads it yet.
namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class Mline : Entity { }
}
