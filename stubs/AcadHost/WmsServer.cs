// Stand-in for a web map server (WMS) on 127.0.0.1, for the plug-in's WMS image import: GetCapabilities lists
// three layers with their geographic bounds; GetMap draws the requested box as an image of the requested size
// and format (a colour band per requested layer, the box written on it). It listens on the port given (or a free
// one); Url is the address to name in WebImgDat.xml. Requests keeps each query it was sent. The runner's script
// line "wms [PORT]" starts it for a run.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Net;
using System.Net.Sockets;
using System.Text;

namespace AcadHost
{
    public sealed class WmsServer : IDisposable
    {
        readonly HttpListener listener = new HttpListener();
        public string Url { get; }
        public readonly List<string> Requests = new List<string>();
        static readonly string[] Layers = { "roads", "parcels", "water" };

        public WmsServer(int port = 0)
        {
            if (port == 0) { var probe = new TcpListener(IPAddress.Loopback, 0); probe.Start(); port = ((IPEndPoint)probe.LocalEndpoint).Port; probe.Stop(); }
            listener.Prefixes.Add($"http://127.0.0.1:{port}/"); listener.Start();
            Url = $"http://127.0.0.1:{port}/wms";
            listener.BeginGetContext(Serve, null);
        }

        void Serve(IAsyncResult ar)
        {
            HttpListenerContext c;
            try { c = listener.EndGetContext(ar); listener.BeginGetContext(Serve, null); } catch (Exception) { return; }
            var q = c.Request.QueryString; lock (Requests) Requests.Add(c.Request.Url.Query);
            byte[] body; string type;
            if (string.Equals(q["REQUEST"], "GetCapabilities", StringComparison.OrdinalIgnoreCase)) { body = Encoding.UTF8.GetBytes(Capabilities()); type = "text/xml"; }
            else if (string.Equals(q["REQUEST"], "GetMap", StringComparison.OrdinalIgnoreCase)) { var png = (q["FORMAT"] ?? "").Contains("png"); body = Map(q["LAYERS"] ?? "", q["BBOX"] ?? "", int.Parse(q["WIDTH"]), int.Parse(q["HEIGHT"]), png); type = png ? "image/png" : "image/jpeg"; }
            else { c.Response.StatusCode = 400; body = Encoding.UTF8.GetBytes("unknown request"); type = "text/plain"; }
            c.Response.ContentType = type; c.Response.ContentLength64 = body.Length;
            c.Response.OutputStream.Write(body, 0, body.Length); c.Response.Close();
        }

        static string Capabilities()
        {
            var sb = new StringBuilder("<?xml version=\"1.0\"?><WMS_Capabilities version=\"1.3.0\"><Capability><Layer><Title>Stand-in</Title>");
            for (int i = 0; i < Layers.Length; i++)
                sb.Append($"<Layer><Name>{Layers[i]}</Name><Title>{char.ToUpper(Layers[i][0]) + Layers[i].Substring(1)}</Title><EX_GeographicBoundingBox>" +
                    $"<westBoundLongitude>{-80 + i}</westBoundLongitude><eastBoundLongitude>{-70 + i}</eastBoundLongitude>" +
                    $"<southBoundLatitude>{40 + i}</southBoundLatitude><northBoundLatitude>{50 + i}</northBoundLatitude></EX_GeographicBoundingBox></Layer>");
            return sb.Append("</Layer></Capability></WMS_Capabilities>").ToString();
        }

        static byte[] Map(string layers, string bbox, int width, int height, bool png)
        {
            using (var bmp = new Bitmap(width, height))
            using (var g = Graphics.FromImage(bmp))
            using (var ms = new System.IO.MemoryStream())
            {
                g.Clear(Color.White);
                var names = layers.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                for (int i = 0; i < names.Length; i++)
                    using (var b = new SolidBrush(Color.FromArgb(80 * (Array.IndexOf(Layers, names[i]) + 1) % 256, 120, 200)))
                        g.FillRectangle(b, 0, i * height / names.Length, width, height / names.Length);
                using (var f = new Font(FontFamily.GenericSansSerif, 8)) g.DrawString(bbox, f, Brushes.Black, 2, 2);
                bmp.Save(ms, png ? ImageFormat.Png : ImageFormat.Jpeg);
                return ms.ToArray();
            }
        }

        public void Dispose() => listener.Close();
    }
}
