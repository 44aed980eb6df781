// Stand-in for the outside Geospatial library, written from its callers: WebMapServices reads a GDAL web-map
// service description (GDAL_WMS XML) and fetches the server's icon.
using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Net;
using System.Xml.Linq;

namespace Geospatial.GDALAssist
{
    public static class WebMapServices
    {
        /// <summary>The icon (favicon.ico) of the server the description names; Nothing when it cannot be had.</summary>
        public static Bitmap GetServerIcon(string wmsFilename)
        {
            try
            {
                XDocument doc = XDocument.Load(wmsFilename);
                string url = doc.Descendants().FirstOrDefault(e => e.Name.LocalName == "ServerUrl" || e.Name.LocalName == "ServerURL")?.Value?.Trim();
                if (string.IsNullOrEmpty(url)) return null;
                url = url.Replace("${", "").Replace("$", "");
                Uri server;
                if (!Uri.TryCreate(url, UriKind.Absolute, out server)) return null;
                var iconUri = new Uri(server.GetLeftPart(UriPartial.Authority) + "/favicon.ico");
                var req = (HttpWebRequest)WebRequest.Create(iconUri);
                req.Timeout = 5000;
                using (var resp = req.GetResponse())
                using (var s = resp.GetResponseStream())
                using (var ms = new MemoryStream())
                {
                    s.CopyTo(ms);
                    ms.Position = 0;
                    try
                    {
                        using (var icon = new Icon(ms)) return icon.ToBitmap();
                    }
                    catch (ArgumentException)
                    {
                        ms.Position = 0;
                        using (var img = Image.FromStream(ms)) return new Bitmap(img);
                    }
                }
            }
            catch (Exception)
            {
                return null;
            }
        }
    }
}
