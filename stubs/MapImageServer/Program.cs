// Stand-in for the web map image servers MapView asks for demand maps (a WMS GetMap with BBOX, a
// centred image with CentreX/CentreY, a static map with center=lat,lng). It listens on 127.0.0.1
// at the port given on its command line and answers every request with a JPEG of the size asked
// for: a grid over the requested area, labelled with its coordinates.
using System;
using System.Collections.Specialized;
using System.Drawing;
using System.Drawing.Imaging;
using System.Globalization;
using System.IO;
using System.Net;
using System.Web;

namespace MapImageServer
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            int port = args.Length > 0 ? int.Parse(args[0]) : 8765;
            HttpListener listener = new HttpListener();
            listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            listener.Start();
            Console.WriteLine("Map image server on http://127.0.0.1:" + port + "/");
            while (true)
            {
                HttpListenerContext context = listener.GetContext();
                byte[] image = Render(HttpUtility.ParseQueryString(context.Request.Url.Query));
                context.Response.ContentType = "image/jpeg";
                context.Response.ContentLength64 = image.Length;
                context.Response.OutputStream.Write(image, 0, image.Length);
                context.Response.Close();
            }
        }

        /// <summary>
        /// The image for one request: its size from WIDTH/HEIGHT or size=WxH, its area from BBOX,
        /// CentreX/CentreY or center.
        /// </summary>
        public static byte[] Render(NameValueCollection query)
        {
            int width = 640, height = 640;
            string size = Get(query, "size");
            if (size != null && size.Contains("x"))
            {
                width = int.Parse(size.Split('x')[0], CultureInfo.InvariantCulture);
                height = int.Parse(size.Split('x')[1], CultureInfo.InvariantCulture);
            }
            if (Get(query, "width") != null)
                width = int.Parse(Get(query, "width"), CultureInfo.InvariantCulture);
            if (Get(query, "height") != null)
                height = int.Parse(Get(query, "height"), CultureInfo.InvariantCulture);

            string area = Get(query, "bbox") ?? Get(query, "center")
                ?? (Get(query, "centrex") != null ? Get(query, "centrex") + "," + Get(query, "centrey") : "?");
            using (Bitmap bitmap = new Bitmap(width, height))
            using (Graphics g = Graphics.FromImage(bitmap))
            using (Font font = new Font(FontFamily.GenericSansSerif, Math.Max(8, width / 40)))
            {
                g.Clear(Color.FromArgb(230, 240, 220));
                using (Pen pen = new Pen(Color.FromArgb(150, 170, 140)))
                    for (int i = 0; i <= 8; i++)
                    {
                        g.DrawLine(pen, i * width / 8, 0, i * width / 8, height);
                        g.DrawLine(pen, 0, i * height / 8, width, i * height / 8);
                    }
                g.DrawString(area, font, Brushes.DarkGreen, 4, 4);
                using (MemoryStream ms = new MemoryStream())
                {
                    bitmap.Save(ms, ImageFormat.Jpeg);
                    return ms.ToArray();
                }
            }
        }

        private static string Get(NameValueCollection query, string name)
        {
            foreach (string key in query.AllKeys)
                if (key != null && key.Equals(name, StringComparison.OrdinalIgnoreCase))
                    return query[key];
            return null;
        }
    }
}
