// Stand-in for the outside Geospatial library, written from its callers: Metadata writes georeferencing
// (geotransform) and projection into raster files through GDAL (libgdal.so.32).
using System;

namespace Geospatial.GDALAssist
{
    public static class Metadata
    {
        /// <summary>Georeferences the file: top-left corner (left, top) and square cells of cellSize, north up.</summary>
        public static void SetLocationInfo(string filename, double left, double top, double cellSize)
        {
            SetLocationInfo(filename, new[] { left, cellSize, 0.0, top, 0.0, -cellSize });
        }

        /// <summary>Writes a GDAL geotransform (origin x, pixel width, row rotation, origin y, column rotation, pixel height).</summary>
        public static void SetLocationInfo(string filename, double[] geoTransform)
        {
            using (var r = GDALRaster.OpenForUpdate(filename))
            {
                if (Gdal.GDALSetGeoTransform(r.Handle, geoTransform) > Gdal.CE_Warning)
                    throw new InvalidOperationException("Could not georeference " + filename + ": " + Gdal.LastError());
            }
        }

        public static void SetProjectionInfo(string filename, Projection projection)
        {
            SetProjectionInfo(filename, projection == null ? "" : projection.GetWKT());
        }

        /// <summary>Writes the projection (WKT) into the file.</summary>
        public static void SetProjectionInfo(string filename, string wkt)
        {
            using (var r = GDALRaster.OpenForUpdate(filename))
            {
                if (Gdal.GDALSetProjection(r.Handle, wkt ?? "") > Gdal.CE_Warning)
                    throw new InvalidOperationException("Could not set the projection of " + filename + ": " + Gdal.LastError());
            }
        }

        /// <summary>The projection (WKT) the file holds, or "".</summary>
        public static string GetProjectionInfo(string filename)
        {
            using (var r = new GDALRaster(filename)) return Gdal.Str(Gdal.GDALGetProjectionRef(r.Handle)) ?? "";
        }
    }
}
