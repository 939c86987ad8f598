// Stand-in for the host's grid surface made from a DEM file: reads an ESRI ASCII grid (*.asc) into a GridSurface.
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using Autodesk.AutoCAD.DatabaseServices;
using Autodesk.AutoCAD.Geometry;

namespace Autodesk.Civil.DatabaseServices
{
    public partial class GridSurface
    {
        /// <summary>A new grid surface, named after the file, holding the file's nodes (cell centres).</summary>
        public static ObjectId CreateFromDEM(string fileName, ObjectId styleId)
        {
            var words = File.ReadAllText(fileName).Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
            var head = Enumerable.Range(0, 6).ToDictionary(i => words[2 * i].ToLowerInvariant(), i => double.Parse(words[2 * i + 1], CultureInfo.InvariantCulture));
            int cols = (int)head["ncols"], rows = (int)head["nrows"]; double size = head["cellsize"], none = head["nodata_value"];
            var s = new GridSurface();
            s.Bag["Name"] = Path.GetFileNameWithoutExtension(fileName); s.Bag["StyleId"] = styleId;
            s.Bag["Origin"] = new Point3d(head["xllcorner"] + size / 2, head["yllcorner"] + size / 2, 0);
            s.Bag["SpacingX"] = size; s.Bag["SpacingY"] = size; s.Bag["Columns"] = cols; s.Bag["Rows"] = rows;
            for (int r = rows - 1; r >= 0; r--)   // the file lists the top row first
                for (int c = 0; c < cols; c++)
                {
                    double z = double.Parse(words[12 + r * cols + c], CultureInfo.InvariantCulture);
                    s.Elevations.Add(z == none ? double.NaN : z);
                }
            return Append(s);
        }
    }
}
