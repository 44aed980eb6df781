// Stand-in for the outside library HECTerrain, written from its callers in RasMapperLib
// (TerrainLayer, Terrain/RasterFileInfo). A terrain HDF file holds one group "Terrain/<raster>"
// per source GeoTIFF, with per-level datasets "<group>/<level>/Mask" and ".../Perimeter" that
// TerrainLayer reads by those paths; the names below follow the same layout.
using System.IO;

namespace HECTerrain
{
    public static class Terrain
    {
        private const string Root = "Terrain";

        /// <summary>The group of one source raster: "Terrain/" and the raster's file name without extension.</summary>
        private static string GroupName(string rasterFilename)
        {
            return Root + "/" + Path.GetFileNameWithoutExtension(rasterFilename);
        }

        /// <summary>Per-tile minimum, maximum and no-data flag of one pyramid level.</summary>
        public static string GetMinMaxName(string rasterFilename, int level)
        {
            return GroupName(rasterFilename) + "/" + level + "/MinMax";
        }

        /// <summary>Per-tile cell mask of one pyramid level.</summary>
        public static string GetMaskName(string rasterFilename, int level)
        {
            return GroupName(rasterFilename) + "/" + level + "/Mask";
        }

        /// <summary>Level-0 stitch segments between rasters (rows of x0, y0, z0, x1, y1, z1, m).</summary>
        public static string GetStitchesName()
        {
            return Root + "/Stitches";
        }

        /// <summary>Prefix of the stitch TIN's " Points" and " Triangles" datasets.</summary>
        public static string GetStitchTinName()
        {
            return Root + "/Stitch TIN";
        }
    }

    public static class Raster
    {
        /// <summary>
        /// Builds the (cols + 1) x (rows + 1) row-major grid of a tile and its perimeter. The perimeter
        /// row holds the extra column first (rows values, top to bottom), then the extra row
        /// (cols + 1 values, left to right, ending with the corner).
        /// </summary>
        public static void CombineTileWithPerim(float[] tile, float[,] perimeter, int cols, int rows, ref float[] result)
        {
            int outCols = cols + 1;
            int count = outCols * (rows + 1);
            if (result == null || result.Length != count)
                result = new float[count];

            for (int r = 0; r < rows; r++)
            {
                System.Array.Copy(tile, r * cols, result, r * outCols, cols);
                result[r * outCols + cols] = perimeter[0, r];
            }
            int lastRow = rows * outCols;
            for (int c = 0; c <= cols; c++)
                result[lastRow + c] = perimeter[0, rows + c];
        }
    }
}
