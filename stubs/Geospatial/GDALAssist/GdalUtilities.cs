// Stand-in for the outside Geospatial library, written from its callers: namespace-level GDALAssist functions
// (VB sees a StandardModule's members at namespace level) — Translate, gdal_translate through libgdal.so.32.
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Geospatial.GDALAssist
{
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static class GdalUtilities
    {
        /// <summary>
        /// gdal_translate of the window (maxX, maxY, minX, minY, in the source's coordinates) of the source into a
        /// GeoTIFF (or the format given by "-of" in options), with any further gdal_translate options.
        /// </summary>
        public static void Translate(string sourceFilename, string targetFilename, double maxX, double maxY, double minX, double minY,
                                     string[] Options = null)
        {
            GDALSetup.EnsureRegistered();
            IntPtr src = Gdal.GDALOpenEx(sourceFilename, Gdal.GDAL_OF_RASTER, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
            if (src == IntPtr.Zero) throw new System.IO.IOException("GDAL could not open " + sourceFilename + ": " + Gdal.LastError());
            try
            {
                var args = new List<string>();
                if (Options == null || Array.IndexOf(Options, "-of") < 0) { args.Add("-of"); args.Add("GTiff"); }
                args.Add("-projwin");
                foreach (double v in new[] { minX, maxY, maxX, minY }) args.Add(v.ToString("R", CultureInfo.InvariantCulture));
                if (Options != null) args.AddRange(Options);
                IntPtr ds = GDALRaster.RunTranslate(targetFilename, src, args);
                Gdal.GDALClose(ds);
            }
            finally { Gdal.GDALClose(src); }
        }
    }
}
