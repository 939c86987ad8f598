// Stand-in for the DemZip.exe command-line tool, as far as the plug-in uses it (GridFile.Import, the grid
// formats it has no reader of its own for):
//   DemZip -i in.bil -o out.asc     ENVI raster (.bil with its .hdr: one band, data type 1/2/3/4/5/12) to an ESRI ASCII grid
//   DemZip -i in.dt2 -o out.asc     DTED (UHL/DSI/ACC headers, then one record per longitude line) to an ESRI ASCII grid
//   DemZip -i in.dem -o out.asc     USGS DEM (fixed 1024-byte records A and B, line breaks between them dropped) likewise
// Written from the formats' public descriptions. Beyond it: Erdas Imagine .img (exit code 2).
// Geographic grids come out in degrees; cells are taken square at the x spacing (DTED: the latitude spacing).
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

static class Program
{
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;

    static int Main(string[] args)
    {
        string src = null, tgt = null;
        for (int i = 0; i + 1 < args.Length; i++)
        {
            if (args[i] == "-i") src = args[++i];
            else if (args[i] == "-o") tgt = args[++i];
        }
        if (src == null || tgt == null) { Console.Error.WriteLine("usage: -i SRC -o OUT.asc"); return 1; }
        try
        {
            switch (Path.GetExtension(src).ToLowerInvariant())
            {
                case ".bil": Envi(src, tgt); return 0;
                case ".dt0": case ".dt1": case ".dt2": Dted(src, tgt); return 0;
                case ".dem": UsgsDem(src, tgt); return 0;
                default: Console.Error.WriteLine("format not supported: " + src); return 2;
            }
        }
        catch (Exception e) { Console.Error.WriteLine(e.Message); return 1; }
    }

    // ENVI header: "key = value" lines, a value in braces may run over several lines.
    static void Envi(string src, string tgt)
    {
        string hdr = new[] { Path.ChangeExtension(src, ".hdr"), src + ".hdr" }.FirstOrDefault(File.Exists)
                     ?? throw new FileNotFoundException("no .hdr beside " + src);
        var keys = new Dictionary<string, string>();
        string key = null, val = "";
        foreach (string line in File.ReadAllLines(hdr))
        {
            if (key == null)
            {
                int eq = line.IndexOf('=');
                if (eq < 0) continue;
                key = line.Substring(0, eq).Trim().ToLowerInvariant();
                val = line.Substring(eq + 1).Trim();
            }
            else val += " " + line.Trim();
            if (val.StartsWith("{") && !val.Contains("}")) continue;
            keys[key] = val.Trim('{', '}', ' ');
            key = null;
        }
        string Key(string k, string dflt) => keys.TryGetValue(k, out string v) ? v : dflt;
        int cols = int.Parse(Key("samples", "0"), Inv), rows = int.Parse(Key("lines", "0"), Inv);
        if (Key("bands", "1") != "1") throw new NotSupportedException("only one band is read");
        int type = int.Parse(Key("data type", "4"), Inv), offset = int.Parse(Key("header offset", "0"), Inv);
        bool big = Key("byte order", "0") == "1";
        int size = type == 1 ? 1 : type == 2 || type == 12 ? 2 : type == 3 || type == 4 ? 4 : type == 5 ? 8
                 : throw new NotSupportedException("data type " + type);
        // map info = {projection, reference pixel x, y (1-based, corner of the pixel), easting, northing, x size, y size, ...}
        string[] map = Key("map info", "").Split(',').Select(s => s.Trim()).ToArray();
        double refX = 1, refY = 1, east = 0, north = rows, dx = 1, dy = 1;
        if (map.Length >= 7)
        {
            double[] m = map.Skip(1).Take(6).Select(s => double.Parse(s, Inv)).ToArray();
            refX = m[0]; refY = m[1]; east = m[2]; north = m[3]; dx = m[4]; dy = m[5];
        }
        double xll = east - (refX - 1) * dx, yll = north + (refY - 1) * dy - rows * dy;
        string nodata = Key("data ignore value", "-9999");
        double nul = double.Parse(nodata, Inv);
        byte[] data = File.ReadAllBytes(src);
        var grid = new double[rows, cols];
        for (int r = 0; r < rows; r++)
            for (int c = 0; c < cols; c++)
            {
                int at = offset + (r * cols + c) * size;
                byte[] b = new byte[size];
                Array.Copy(data, at, b, 0, size);
                if (big != !BitConverter.IsLittleEndian) Array.Reverse(b);
                double v = type == 1 ? b[0] : type == 2 ? BitConverter.ToInt16(b, 0) : type == 12 ? BitConverter.ToUInt16(b, 0)
                         : type == 3 ? BitConverter.ToInt32(b, 0) : type == 4 ? BitConverter.ToSingle(b, 0) : BitConverter.ToDouble(b, 0);
                grid[r, c] = double.IsNaN(v) ? nul : v;
            }
        WriteAsc(tgt, grid, xll, yll, dx, nodata);
    }

    // DTED: UHL (80 bytes), DSI (648), ACC (2700), then per longitude line (west to east) a record of
    // sentinel 0xAA, block count (3), longitude and latitude counts (2+2), the posts south to north
    // (2 bytes each, big-endian sign and magnitude) and a checksum (4).
    static void Dted(string src, string tgt)
    {
        byte[] data = File.ReadAllBytes(src);
        string Text(int pos, int len) => Encoding.ASCII.GetString(data, 80 + pos - 1, len); // DSI positions, 1-based
        if (Encoding.ASCII.GetString(data, 0, 3) != "UHL") throw new InvalidDataException("no DTED user header");
        double lat = Dms(Text(186, 9), 2), lon = Dms(Text(195, 10), 3);
        double step = int.Parse(Text(274, 4), Inv) / 36000.0; // tenths of arc seconds
        int rows = int.Parse(Text(282, 4), Inv), cols = int.Parse(Text(286, 4), Inv);
        var grid = new double[rows, cols];
        int rec = 80 + 648 + 2700;
        for (int c = 0; c < cols; c++, rec += 12 + 2 * rows)
        {
            if (data[rec] != 0xAA) throw new InvalidDataException("no data record " + (c + 1));
            for (int i = 0; i < rows; i++)
            {
                int raw = (data[rec + 8 + 2 * i] << 8) | data[rec + 9 + 2 * i];
                grid[rows - 1 - i, c] = (raw & 0x8000) != 0 ? -(raw & 0x7FFF) : raw;
            }
        }
        WriteAsc(tgt, grid, lon - step / 2, lat - step / 2, step, "-32767");
    }

    // USGS DEM: record A (1024 bytes) gives the planimetric units (I6 at 541: 3 = arc seconds), the x, y, z
    // resolution (3E12.6 at 829) and the number of profiles (I6 at 871). Each B record (a profile, south to
    // north) holds row, column, m, n (4I6), its first x, y, datum elevation, min, max (5D24.15), then m elevations
    // (I6; elevation = datum + value * z resolution), 146 in its first 1024-byte block, 170 in each further one.
    static void UsgsDem(string src, string tgt)
    {
        string all = File.ReadAllText(src, Encoding.ASCII).Replace("\r", "").Replace("\n", "");
        string Fld(int at, int len) => all.Substring(at, len).Trim();
        double Num(int at, int len) => double.Parse(Fld(at, len).Replace('D', 'E').Replace('d', 'E'), Inv);
        double deg = Fld(540, 6) == "3" ? 3600 : 1;
        double dx = Num(828, 12) / deg, dy = Num(840, 12) / deg, dz = Num(852, 12);
        int cols = (int)Num(870, 6);
        var profiles = new List<(double x, double y, double[] z)>();
        for (int c = 0, at = 1024; c < cols; c++)
        {
            int m = (int)Num(at + 12, 6);
            double datum = Num(at + 72, 24);
            var z = new double[m];
            for (int k = 0; k < m; k++)
            {
                int pos = k < 146 ? at + 144 + 6 * k : at + 1024 * (1 + (k - 146) / 170) + 6 * ((k - 146) % 170);
                double v = Num(pos, 6);
                z[k] = v == -32767 ? double.NaN : datum + v * dz;
            }
            profiles.Add((Num(at + 24, 24) / deg, Num(at + 48, 24) / deg, z));
            at += 1024 * (m <= 146 ? 1 : 1 + (m - 146 + 169) / 170);
        }
        double ymin = profiles.Min(p => p.y);
        int rows = profiles.Max(p => (int)Math.Round((p.y - ymin) / dy) + p.z.Length);
        var grid = new double[rows, cols];
        for (int r = 0; r < rows; r++) for (int c = 0; c < cols; c++) grid[r, c] = -32767;
        for (int c = 0; c < cols; c++)
        {
            int r0 = (int)Math.Round((profiles[c].y - ymin) / dy);
            for (int k = 0; k < profiles[c].z.Length; k++)
                if (!double.IsNaN(profiles[c].z[k])) grid[rows - 1 - (r0 + k), c] = profiles[c].z[k];
        }
        WriteAsc(tgt, grid, profiles[0].x - dx / 2, ymin - dx / 2, dx, "-32767");
    }

    // DDMMSS.SH / DDDMMSS.SH (H is N, S, E or W)
    static double Dms(string s, int deg)
    {
        double v = int.Parse(s.Substring(0, deg), Inv) + int.Parse(s.Substring(deg, 2), Inv) / 60.0
                 + double.Parse(s.Substring(deg + 2, s.Length - deg - 3), Inv) / 3600.0;
        return "SW".IndexOf(char.ToUpperInvariant(s[s.Length - 1])) >= 0 ? -v : v;
    }

    // ESRI ASCII grid: six header lines, then the rows from the top, one blank between values
    static void WriteAsc(string tgt, double[,] grid, double xll, double yll, double cell, string nodata)
    {
        var sb = new StringBuilder();
        sb.Append("ncols " + grid.GetLength(1) + "\nnrows " + grid.GetLength(0) + "\nxllcorner " + xll.ToString("R", Inv) + "\nyllcorner "
                  + yll.ToString("R", Inv) + "\ncellsize " + cell.ToString("R", Inv) + "\nNODATA_value " + nodata + "\n");
        for (int r = 0; r < grid.GetLength(0); r++)
            sb.Append(string.Join(" ", Enumerable.Range(0, grid.GetLength(1)).Select(c => grid[r, c].ToString("R", Inv))) + "\n");
        File.WriteAllText(tgt, sb.ToString());
    }
}
