// Stand-in for the host's transient graphics (Autodesk.AutoCAD.GraphicsInterface): temporary entities drawn over the
// drawing, not saved with it. The manager keeps what is drawn, so a run can list it (Items).
using System.Collections.Generic;
using Autodesk.AutoCAD.DatabaseServices;

namespace Autodesk.AutoCAD.Geometry
{
    public partial class IntegerCollection : List<int> { }
}

namespace Autodesk.AutoCAD.GraphicsInterface
{
    public enum TransientDrawingMode { DirectShortTerm = 0, Highlight = 1, DirectTopmost = 2, Main = 3, Contrast = 4 }

    public partial class TransientManager
    {
        readonly List<KeyValuePair<TransientDrawingMode, Entity>> items = new List<KeyValuePair<TransientDrawingMode, Entity>>();
        public static TransientManager CurrentTransientManager { get; } = new TransientManager();
        /// <summary>The entities drawn now, oldest first.</summary>
        public IReadOnlyList<Entity> Items => items.ConvertAll(p => p.Value);
        public bool AddTransient(Entity drawable, TransientDrawingMode mode, int subDrawingMode, Geometry.IntegerCollection viewports)
        {
            items.Add(new KeyValuePair<TransientDrawingMode, Entity>(mode, drawable)); return true;
        }
        public void EraseTransients(TransientDrawingMode mode, int subDrawingMode, Geometry.IntegerCollection viewports) => items.RemoveAll(p => p.Key == mode);
    }
}

namespace Autodesk.AutoCAD.ApplicationServices
{
    public static partial class Application
    {
        // the pick box (pixels) the host starts with
        static Application() { session["PICKBOX"] = (short)3; }
    }
}
