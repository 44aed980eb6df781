// Stand-in for the outside Geospatial library, written from its callers: KML writes a vector file (shapefile,
// GML, anything OGR reads) as Google Earth KML, with geometry reprojected to WGS 84 through GDAL/OGR.
using System;
using System.Globalization;
using System.IO;
using System.Security;
using System.Text;

namespace Geospatial.GDALAssist
{
    public class KML
    {
        /// <summary>How KML places heights.</summary>
        public enum AltitudeMode
        {
            ClampToGround = 0,
            RelativeToGround = 1,
            Absolute = 2
        }

        /// <summary>
        /// Writes every feature of the vector file as a KML placemark. The file's own projection is used, or
        /// the one in srsFilename when it has none. Colours are KML's aabbggrr hex; polygons are filled with
        /// fillColor when isPolygon. Numeric attributes are rounded to decimalPlaces.
        /// </summary>
        public static void GMLToKML(string inputFilename, string srsFilename, bool isPolygon, string lineColor, int lineWidth,
                                    string fillColor, int decimalPlaces, string outputFilename,
                                    AltitudeMode altitudeMode = AltitudeMode.ClampToGround)
        {
            GDALSetup.EnsureRegistered();
            IntPtr ds = Gdal.GDALOpenEx(inputFilename, Gdal.GDAL_OF_VECTOR, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
            if (ds == IntPtr.Zero) throw new IOException("GDAL could not open " + inputFilename + ": " + Gdal.LastError());
            IntPtr wgs = IntPtr.Zero, fileSrs = IntPtr.Zero;
            var ct = IntPtr.Zero;
            string mode = altitudeMode == AltitudeMode.ClampToGround ? "clampToGround" : altitudeMode == AltitudeMode.RelativeToGround ? "relativeToGround" : "absolute";
            try
            {
                var sb = new StringBuilder();
                sb.AppendLine("<?xml version=\"1.0\" encoding=\"UTF-8\"?>");
                sb.AppendLine("<kml xmlns=\"http://www.opengis.net/kml/2.2\">");
                sb.AppendLine("<Document>");
                sb.AppendLine("<name>" + SecurityElement.Escape(Path.GetFileNameWithoutExtension(outputFilename)) + "</name>");
                sb.AppendLine("<Style id=\"style1\">");
                sb.AppendLine("<LineStyle><color>" + SecurityElement.Escape(lineColor) + "</color><width>" + lineWidth.ToString(CultureInfo.InvariantCulture) + "</width></LineStyle>");
                sb.AppendLine("<PolyStyle><color>" + SecurityElement.Escape(fillColor) + "</color><fill>" + (isPolygon ? "1" : "0") + "</fill><outline>1</outline></PolyStyle>");
                sb.AppendLine("</Style>");

                Projection target = WellKnownProjections.WGS84;
                wgs = target.CreateHandle();
                int layers = Gdal.GDALDatasetGetLayerCount(ds);
                for (int li = 0; li < layers; li++)
                {
                    IntPtr lyr = Gdal.GDALDatasetGetLayer(ds, li);
                    IntPtr srs = Gdal.OGR_L_GetSpatialRef(lyr);
                    if (srs == IntPtr.Zero && !string.IsNullOrEmpty(srsFilename) && File.Exists(srsFilename))
                    {
                        var prj = new ESRIProjection(srsFilename);
                        if (prj.HasSrs) { if (fileSrs == IntPtr.Zero) fileSrs = prj.CreateHandle(); srs = fileSrs; }
                    }
                    if (srs != IntPtr.Zero)
                    {
                        IntPtr src = Gdal.OSRClone(srs);
                        Gdal.OSRSetAxisMappingStrategy(src, 0);
                        ct = Gdal.OCTNewCoordinateTransformation(src, wgs);
                        Gdal.OSRDestroySpatialReference(src);
                        if (ct == IntPtr.Zero) throw new InvalidOperationException("No transformation to WGS 84: " + Gdal.LastError());
                    }
                    sb.AppendLine("<Folder><name>" + SecurityElement.Escape(Gdal.Str(Gdal.OGR_L_GetName(lyr))) + "</name>");
                    IntPtr defn = Gdal.OGR_L_GetLayerDefn(lyr);
                    int nf = Gdal.OGR_FD_GetFieldCount(defn);
                    Gdal.OGR_L_ResetReading(lyr);
                    IntPtr feat;
                    while ((feat = Gdal.OGR_L_GetNextFeature(lyr)) != IntPtr.Zero)
                    {
                        try
                        {
                            IntPtr geom = Gdal.OGR_F_GetGeometryRef(feat);
                            if (geom == IntPtr.Zero) continue;
                            IntPtr g = Gdal.OGR_G_Clone(geom);
                            try
                            {
                                if (ct != IntPtr.Zero && Gdal.OGR_G_Transform(g, ct) != 0) continue;
                                sb.AppendLine("<Placemark>");
                                sb.AppendLine("<styleUrl>#style1</styleUrl>");
                                if (nf > 0)
                                {
                                    sb.AppendLine("<ExtendedData>");
                                    for (int fi = 0; fi < nf; fi++)
                                    {
                                        IntPtr fd = Gdal.OGR_FD_GetFieldDefn(defn, fi);
                                        string name = Gdal.Str(Gdal.OGR_Fld_GetNameRef(fd));
                                        string value = "";
                                        if (Gdal.OGR_F_IsFieldSetAndNotNull(feat, fi) != 0)
                                        {
                                            int type = Gdal.OGR_Fld_GetType(fd);
                                            value = type == 2 // OFTReal
                                                ? Math.Round(Gdal.OGR_F_GetFieldAsDouble(feat, fi), Math.Max(0, Math.Min(15, decimalPlaces))).ToString(CultureInfo.InvariantCulture)
                                                : Gdal.Str(Gdal.OGR_F_GetFieldAsString(feat, fi));
                                        }
                                        sb.AppendLine("<Data name=\"" + SecurityElement.Escape(name) + "\"><value>" + SecurityElement.Escape(value) + "</value></Data>");
                                    }
                                    sb.AppendLine("</ExtendedData>");
                                }
                                sb.AppendLine(Gdal.TakeStr(Gdal.OGR_G_ExportToKML(g, mode)));
                                sb.AppendLine("</Placemark>");
                            }
                            finally { Gdal.OGR_G_DestroyGeometry(g); }
                        }
                        finally { Gdal.OGR_F_Destroy(feat); }
                    }
                    sb.AppendLine("</Folder>");
                    if (ct != IntPtr.Zero) { Gdal.OCTDestroyCoordinateTransformation(ct); ct = IntPtr.Zero; }
                }
                sb.AppendLine("</Document>");
                sb.AppendLine("</kml>");
                File.WriteAllText(outputFilename, sb.ToString(), new UTF8Encoding(false));
            }
            finally
            {
                if (ct != IntPtr.Zero) Gdal.OCTDestroyCoordinateTransformation(ct);
                if (wgs != IntPtr.Zero) Gdal.OSRDestroySpatialReference(wgs);
                if (fileSrs != IntPtr.Zero) Gdal.OSRDestroySpatialReference(fileSrs);
                Gdal.GDALClose(ds);
            }
        }
    }
}
