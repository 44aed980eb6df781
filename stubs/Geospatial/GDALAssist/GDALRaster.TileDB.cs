// Stand-in for the outside Geospatial library, written from its callers: GDALRaster.CreateOrAddTileDB writes
// map tiles (PNG per web-mercator z/x/y tile) into an SQLite tile database through GDAL/OGR's SQLite driver.
using System;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text;

namespace Geospatial.GDALAssist
{
    public partial class GDALRaster
    {
        private const double MercatorOrigin = 20037508.342789244;
        private const int OFTInteger = 0, OFTReal = 2, OFTString = 4, OFTBinary = 8, wkbNone = 100;

        [DllImport("libgdal.so.32")] private static extern int GDALDatasetStartTransaction(IntPtr ds, int force);
        [DllImport("libgdal.so.32")] private static extern int GDALDatasetCommitTransaction(IntPtr ds);
        [DllImport("libgdal.so.32")] private static extern int GDALDatasetDeleteLayer(IntPtr ds, int index);
        [DllImport("libgdal.so.32")] private static extern void OGR_F_SetFieldDouble(IntPtr feature, int i, double value);

        /// <summary>
        /// Adds one dataset (one table of tiles) to the tile database, creating the file when missing. Tiles are
        /// the web-mercator tiles from zoom 1 to maxZoom that touch the box (in web-mercator metres); the image
        /// of each comes from tileImage(z, x, y) (PNG bytes, Nothing for no tile). The dataset is listed in the
        /// "datasets" table with its names and legend. replaceExisting drops a table of the same name first;
        /// otherwise tiles are added to it.
        /// </summary>
        public static void CreateOrAddTileDB(string filename, Corners mercatorBox, string datasetIdentifier, string projectName, string planName,
                                             string mapTypeName, string legendValuesCSV, string legendColorsCSV, string profileName, int maxZoom,
                                             Func<int, int, int, byte[]> tileImage, bool replaceExisting, Action<int> progress, Func<bool> cancel)
        {
            GDALSetup.EnsureRegistered();
            IntPtr ds;
            if (System.IO.File.Exists(filename))
                ds = Gdal.GDALOpenEx(filename, Gdal.GDAL_OF_VECTOR | Gdal.GDAL_OF_UPDATE, IntPtr.Zero, IntPtr.Zero, IntPtr.Zero);
            else
                ds = Gdal.GDALCreate(Gdal.GDALGetDriverByName("SQLite"), filename, 0, 0, 0, Gdal.GDT_Unknown, null);
            if (ds == IntPtr.Zero) throw new System.IO.IOException("Could not open the tile database " + filename + ": " + Gdal.LastError());
            try
            {
                string table = TableName(datasetIdentifier, profileName);
                if (replaceExisting)
                {
                    int n = Gdal.GDALDatasetGetLayerCount(ds);
                    for (int i = n - 1; i >= 0; i--)
                        if (Gdal.Str(Gdal.OGR_L_GetName(Gdal.GDALDatasetGetLayer(ds, i))) == table) GDALDatasetDeleteLayer(ds, i);
                }

                IntPtr datasets = EnsureLayer(ds, "datasets", new[]
                {
                    Tuple.Create("table_name", OFTString), Tuple.Create("dataset", OFTString), Tuple.Create("project", OFTString),
                    Tuple.Create("plan", OFTString), Tuple.Create("map_type", OFTString), Tuple.Create("profile", OFTString),
                    Tuple.Create("legend_values", OFTString), Tuple.Create("legend_colors", OFTString),
                    Tuple.Create("min_zoom", OFTInteger), Tuple.Create("max_zoom", OFTInteger),
                    Tuple.Create("left", OFTReal), Tuple.Create("right", OFTReal), Tuple.Create("bottom", OFTReal), Tuple.Create("top", OFTReal)
                });
                IntPtr f = Gdal.OGR_F_Create(Gdal.OGR_L_GetLayerDefn(datasets));
                try
                {
                    string[] texts = { table, datasetIdentifier, projectName, planName, mapTypeName, profileName, legendValuesCSV, legendColorsCSV };
                    for (int i = 0; i < texts.Length; i++) Gdal.OGR_F_SetFieldString(f, i, texts[i] ?? "");
                    Gdal.OGR_F_SetFieldInteger(f, 8, 1);
                    Gdal.OGR_F_SetFieldInteger(f, 9, maxZoom);
                    OGR_F_SetFieldDouble(f, 10, mercatorBox.Left);
                    OGR_F_SetFieldDouble(f, 11, mercatorBox.Right);
                    OGR_F_SetFieldDouble(f, 12, mercatorBox.Bottom);
                    OGR_F_SetFieldDouble(f, 13, mercatorBox.Top);
                    if (Gdal.OGR_L_CreateFeature(datasets, f) != 0) throw new InvalidOperationException("Could not list the dataset: " + Gdal.LastError());
                }
                finally { Gdal.OGR_F_Destroy(f); }

                IntPtr tiles = EnsureLayer(ds, table, new[]
                {
                    Tuple.Create("zoom_level", OFTInteger), Tuple.Create("tile_column", OFTInteger),
                    Tuple.Create("tile_row", OFTInteger), Tuple.Create("tile_data", OFTBinary)
                });

                long total = 0, done = 0;
                for (int z = 1; z <= maxZoom; z++)
                {
                    int x0, x1, y0, y1;
                    TileRange(z, mercatorBox, out x0, out x1, out y0, out y1);
                    total += (long)(x1 - x0 + 1) * (y1 - y0 + 1);
                }
                GDALDatasetStartTransaction(ds, 1);
                int lastPct = -1;
                for (int z = 1; z <= maxZoom; z++)
                {
                    int x0, x1, y0, y1;
                    TileRange(z, mercatorBox, out x0, out x1, out y0, out y1);
                    for (int x = x0; x <= x1; x++)
                    {
                        for (int y = y0; y <= y1; y++)
                        {
                            if (cancel != null && cancel()) { GDALDatasetCommitTransaction(ds); return; }
                            byte[] png = tileImage(z, x, y);
                            if (png != null && png.Length > 0)
                            {
                                IntPtr t = Gdal.OGR_F_Create(Gdal.OGR_L_GetLayerDefn(tiles));
                                try
                                {
                                    Gdal.OGR_F_SetFieldInteger(t, 0, z);
                                    Gdal.OGR_F_SetFieldInteger(t, 1, x);
                                    Gdal.OGR_F_SetFieldInteger(t, 2, y);
                                    Gdal.OGR_F_SetFieldBinary(t, 3, png.Length, png);
                                    if (Gdal.OGR_L_CreateFeature(tiles, t) != 0) throw new InvalidOperationException("Could not write a tile: " + Gdal.LastError());
                                }
                                finally { Gdal.OGR_F_Destroy(t); }
                            }
                            done++;
                            int pct = total == 0 ? 100 : (int)(100 * done / total);
                            if (pct != lastPct) { lastPct = pct; progress?.Invoke(pct); }
                        }
                    }
                }
                GDALDatasetCommitTransaction(ds);
            }
            finally { Gdal.GDALClose(ds); }
        }

        private static void TileRange(int z, Corners box, out int x0, out int x1, out int y0, out int y1)
        {
            int n = 1 << z;
            double size = 2 * MercatorOrigin / n;
            Func<double, int> clamp = v => (int)Math.Max(0, Math.Min(n - 1, Math.Floor(v)));
            x0 = clamp((box.Left + MercatorOrigin) / size);
            x1 = clamp((box.Right + MercatorOrigin) / size);
            y0 = clamp((MercatorOrigin - box.Top) / size);
            y1 = clamp((MercatorOrigin - box.Bottom) / size);
        }

        private static string TableName(string dataset, string profile)
        {
            string raw = string.IsNullOrEmpty(profile) ? dataset : dataset + "_" + profile;
            var sb = new StringBuilder("tiles_");
            foreach (char c in raw ?? "") sb.Append(char.IsLetterOrDigit(c) ? char.ToLowerInvariant(c) : '_');
            return sb.ToString();
        }

        private static IntPtr EnsureLayer(IntPtr ds, string name, Tuple<string, int>[] fields)
        {
            IntPtr lyr = Gdal.GDALDatasetGetLayerByName(ds, name);
            if (lyr != IntPtr.Zero) return lyr;
            lyr = Gdal.GDALDatasetCreateLayer(ds, name, IntPtr.Zero, wkbNone, null);
            if (lyr == IntPtr.Zero) throw new InvalidOperationException("Could not create table " + name + ": " + Gdal.LastError());
            foreach (var fd in fields)
            {
                IntPtr fld = Gdal.OGR_Fld_Create(fd.Item1, fd.Item2);
                try
                {
                    if (Gdal.OGR_L_CreateField(lyr, fld, 1) != 0) throw new InvalidOperationException("Could not add column " + fd.Item1 + ": " + Gdal.LastError());
                }
                finally { Gdal.OGR_Fld_Destroy(fld); }
            }
            return lyr;
        }
    }
}
