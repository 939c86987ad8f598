// Stand-in for a web elevation service on 127.0.0.1, for the lidar ground classing (ComWebElev): a POST of
// {"locations":[{"latitude":..,"longitude":..},..]} is answered with {"results":[{"latitude":..,"longitude":..,
// "elevation":..},..]}, each elevation interpolated (bilinear between cell centres) from an ESRI ASCII grid in
// longitude/latitude, null off the grid or at its NODATA cells. It listens on the port given (or a free one); Url is
// the address to name in WebImgDat.xml (ElvServers). The runner's script line "elev GRID [PORT]" starts it for a run.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Web.Script.Serialization;

namespace AcadHost
{
    public sealed class ElevServer : IDisposable
    {
        readonly HttpListener listener = new HttpListener();
        public string Url { get; }
        readonly int cols, rows;
        readonly double x0, y0, size, nodata;
        readonly double[] values;

        public ElevServer(string grid, int port = 0)
        {
            var lines = File.ReadAllLines(grid); int i = 0;
            var head = new Dictionary<string, double>(StringComparer.OrdinalIgnoreCase);
            for (; i < lines.Length && lines[i].Trim() != "" && char.IsLetter(lines[i].Trim()[0]); i++)
            {
                var kv = lines[i].Split((char[])null, StringSplitOptions.RemoveEmptyEntries); head[kv[0]] = double.Parse(kv[1], CultureInfo.InvariantCulture);
            }
            values = string.Join(" ", lines.Skip(i)).Split((char[])null, StringSplitOptions.RemoveEmptyEntries).Select(v => double.Parse(v, CultureInfo.InvariantCulture)).ToArray();
            cols = (int)head["ncols"]; rows = (int)head["nrows"]; size = head["cellsize"];
            x0 = head.TryGetValue("xllcenter", out var xc) ? xc : head["xllcorner"] + size / 2;
            y0 = head.TryGetValue("yllcenter", out var yc) ? yc : head["yllcorner"] + size / 2;
            nodata = head.TryGetValue("nodata_value", out var nd) ? nd : -9999;
            if (port == 0) { var probe = new TcpListener(IPAddress.Loopback, 0); probe.Start(); port = ((IPEndPoint)probe.LocalEndpoint).Port; probe.Stop(); }
            listener.Prefixes.Add($"http://127.0.0.1:{port}/"); listener.Start();
            Url = $"http://127.0.0.1:{port}/api/v1/lookup";
            listener.BeginGetContext(Serve, null);
        }

        /// <summary>The value of column c, row r counted from the bottom (the file lists the top row first).</summary>
        double At(int c, int r) => values[(rows - 1 - r) * cols + c];

        double? Elevation(double lon, double lat)
        {
            double fx = (lon - x0) / size, fy = (lat - y0) / size;
            if (fx < -0.5 || fy < -0.5 || fx > cols - 0.5 || fy > rows - 0.5) return null;
            fx = Math.Max(0, Math.Min(cols - 1, fx)); fy = Math.Max(0, Math.Min(rows - 1, fy));
            int c = (int)fx, r = (int)fy, c1 = Math.Min(c + 1, cols - 1), r1 = Math.Min(r + 1, rows - 1); double u = fx - c, v = fy - r;
            double[] q = { At(c, r), At(c1, r), At(c, r1), At(c1, r1) };
            if (q.Contains(nodata)) return null;
            return (q[0] * (1 - u) + q[1] * u) * (1 - v) + (q[2] * (1 - u) + q[3] * u) * v;
        }

        void Serve(IAsyncResult ar)
        {
            HttpListenerContext c;
            try { c = listener.EndGetContext(ar); listener.BeginGetContext(Serve, null); } catch (Exception) { return; }
            var json = new JavaScriptSerializer { MaxJsonLength = int.MaxValue }; byte[] body;
            try
            {
                using (var rd = new StreamReader(c.Request.InputStream))
                {
                    var locs = ((System.Collections.IEnumerable)json.Deserialize<Dictionary<string, object>>(rd.ReadToEnd())["locations"]).Cast<Dictionary<string, object>>();
                    var res = locs.Select(l => new Dictionary<string, object> { ["latitude"] = l["latitude"], ["longitude"] = l["longitude"],
                        ["elevation"] = Elevation(Convert.ToDouble(l["longitude"], CultureInfo.InvariantCulture), Convert.ToDouble(l["latitude"], CultureInfo.InvariantCulture)) });
                    body = Encoding.UTF8.GetBytes(json.Serialize(new Dictionary<string, object> { ["results"] = res.ToList() }));
                }
                c.Response.ContentType = "application/json";
            }
            catch (Exception e) { c.Response.StatusCode = 400; body = Encoding.UTF8.GetBytes(e.Message); }
            c.Response.ContentLength64 = body.Length;
            c.Response.OutputStream.Write(body, 0, body.Length); c.Response.Close();
        }

        public void Dispose() => listener.Close();
    }
}
