// Stand-in for the host's boundary entity types that the mass-points form allows in its pick (multiline,
// 2-D polyline, spline). Kept as plain entities without geometry: nothing here reads them yet.
using System.Collections.Generic;

namespace Autodesk.AutoCAD.DatabaseServices
{
    public partial class Mline : Entity { }
    public partial class Polyline2d : Curve { internal override List<Seg> Segs() => new List<Seg>(); }
    public partial class Spline : Curve { internal override List<Seg> Segs() => new List<Seg>(); }
}
