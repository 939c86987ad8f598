// Stand-in for the LasZipCli.exe command-line tool, as far as the plug-in uses it; it writes plain LAS
// (no LAZ compression, whatever the output name):
//   LasZipCli -i points.txt -o out.laz -iparse xyz[i]c[RGB]   text lines (comma, blank or tab separated) to LAS
//   LasZipCli -i in.las -compatible -o out.laz                 copy of a LAS file (formats 6-8 become 1, 3, 3)
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using LASzip.Net;

/// <summary>
/// Reads the -i, -o and -iparse options and returns 0 on success or 1 after printing an error. With
/// -iparse, FromText keeps the text lines holding at least one field per parse letter, sets a 0.001
/// scale with offsets floored from the first row, and maps each letter to a coordinate or point
/// attribute. Otherwise Copy rewrites a LAS file point by point under a version 1.2 header.
/// </summary>
static class Program
{
    static int Main(string[] args)
    {
        string src = null, tgt = null, parse = null;
        for (int i = 0; i < args.Length; i++)
        {
            if (args[i] == "-i" && i + 1 < args.Length) src = args[++i];
            else if (args[i] == "-o" && i + 1 < args.Length) tgt = args[++i];
            else if (args[i] == "-iparse" && i + 1 < args.Length) parse = args[++i];
        }
        if (src == null || tgt == null) { Console.Error.WriteLine("usage: -i SRC -o TGT [-iparse xyzicRGB] [-compatible]"); return 1; }
        try { return parse != null ? FromText(src, tgt, parse) : Copy(src, tgt); }
        catch (Exception e) { Console.Error.WriteLine(e.Message); return 1; }
    }

    static int FromText(string src, string tgt, string parse)
    {
        var rows = File.ReadLines(src).Select(l => l.Split(new[] { ',', ' ', '\t', ';' }, StringSplitOptions.RemoveEmptyEntries))
                       .Where(f => f.Length >= parse.Length).ToList();
        var o = new laszip();
        var h = o.header;
        h.point_data_format = (byte)(parse.Contains("RGB") ? 2 : 0);
        h.x_scale_factor = h.y_scale_factor = h.z_scale_factor = 0.001;
        if (rows.Count > 0)
        {
            h.x_offset = Math.Floor(Num(rows[0][parse.IndexOf('x')]));
            h.y_offset = Math.Floor(Num(rows[0][parse.IndexOf('y')]));
            h.z_offset = Math.Floor(Num(rows[0][parse.IndexOf('z')]));
        }
        if (o.open_writer(tgt, true) != 0) return Fail(o);
        var xyz = new double[3];
        foreach (var f in rows)
        {
            for (int k = 0; k < parse.Length; k++)
            {
                double v = Num(f[k]);
                switch (parse[k])
                {
                    case 'x': xyz[0] = v; break;
                    case 'y': xyz[1] = v; break;
                    case 'z': xyz[2] = v; break;
                    case 'i': o.point.intensity = (ushort)v; break;
                    case 'c': o.point.classification = (byte)v; break;
                    case 'R': o.point.rgb[0] = (ushort)v; break;
                    case 'G': o.point.rgb[1] = (ushort)v; break;
                    case 'B': o.point.rgb[2] = (ushort)v; break;
                }
            }
            o.set_coordinates(xyz);
            if (o.write_point() != 0) return Fail(o);
        }
        o.close_writer();
        return 0;
    }

    static int Copy(string src, string tgt)
    {
        var i = new laszip();
        bool compressed = false;
        if (i.open_reader(src, ref compressed) != 0) return Fail(i);
        var o = new laszip();
        var h = o.header; var s = i.header;
        h.version_major = 1; h.version_minor = 2;
        h.point_data_format = s.point_data_format < 6 ? (s.point_data_format > 3 ? (byte)(s.point_data_format == 4 ? 1 : 3) : s.point_data_format) : (byte)(s.point_data_format == 6 ? 1 : 3);
        h.file_creation_day = s.file_creation_day; h.file_creation_year = s.file_creation_year;
        h.x_scale_factor = s.x_scale_factor; h.y_scale_factor = s.y_scale_factor; h.z_scale_factor = s.z_scale_factor;
        h.x_offset = s.x_offset; h.y_offset = s.y_offset; h.z_offset = s.z_offset;
        if (o.open_writer(tgt, true) != 0) return Fail(o);
        ulong n = s.number_of_point_records != 0 ? s.number_of_point_records : s.extended_number_of_point_records;
        for (ulong k = 0; k < n; k++)
        {
            if (i.read_point() != 0) return Fail(i);
            o.point = i.point;
            if (o.write_point() != 0) return Fail(o);
        }
        i.close_reader();
        o.close_writer();
        return 0;
    }

    static double Num(string s) => double.Parse(s, CultureInfo.InvariantCulture);

    static int Fail(laszip l) { Console.Error.WriteLine(l.get_error()); return 1; }
}
