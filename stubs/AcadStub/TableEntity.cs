// Stand-in for the host's table entity (Autodesk.AutoCAD.DatabaseServices.Table): a grid of cell texts at a position.
// The cells are kept row by row in one list, so the drawing file saves them as they are; no layout or styles.
using System.Collections.Generic;
using Autodesk.AutoCAD.Geometry;
using Autodesk.AutoCAD.Runtime;

namespace Autodesk.AutoCAD.DatabaseServices
{
    [DxfName("ACAD_TABLE")]
    public partial class Table : BlockReference
    {
        public int NumRows { get => Get<int>(); private set => Set(value); }
        public int NumColumns { get => Get<int>(); private set => Set(value); }
        internal List<string> Cells => List<string>("Cells");
        /// <summary>Sets the number of rows and columns; cells that stay keep their text.</summary>
        public void SetSize(int rows, int columns)
        {
            AssertWriteEnabled();
            var old = new List<string>(Cells); int oldCols = NumColumns;
            Cells.Clear();
            for (int r = 0; r < rows; r++)
                for (int c = 0; c < columns; c++)
                    Cells.Add(c < oldCols && r * oldCols + c < old.Count ? old[r * oldCols + c] : "");
            NumRows = rows; NumColumns = columns;
        }
        public void SetTextString(int row, int column, string text)
        {
            AssertWriteEnabled();
            if (row < 0 || row >= NumRows || column < 0 || column >= NumColumns) throw new Runtime.Exception(ErrorStatus.InvalidIndex, "cell " + row + "," + column);
            Cells[row * NumColumns + column] = text ?? "";
        }
        internal override IEnumerable<Point3d> BoundPoints() { yield return Position; }
    }
}
