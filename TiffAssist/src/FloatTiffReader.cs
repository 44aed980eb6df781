using System.IO;

namespace TiffAssist
{
    public class FloatTiffReader : TiffReader<float>
    {
        /// <summary>
        /// More in depth check that this is a TIFF file that we can open and write stats to without making a new TIFF.
        /// Does NOT check against the projection.
        /// </summary>
        /// <param name="filename"></param>
        /// <returns></returns>
        public static bool IsRASTiff(string filename)
        {
            // Case sensitive: a ".TIF" extension fails this check.
            if (Path.GetExtension(filename) != ".tif")
                return false;
            if (IsBigTiff(filename))
                return false;
            if (!IsIEEFPData(filename))
                return false;
            // Check Histogram.
            int[] hist = GetHistogram(filename);
            // Requires a histogram with at least three entries.
            if (hist == null || hist.Length < 3)
                return false;

            // Check stats.
            ReadGDALStats(filename, 0, out double min, out double max, out double mean, out double stddev, out double nodata);
            // Any NaN among the stored stats, including the noData value, rejects the file.
            if (double.IsNaN(min) || double.IsNaN(max) || double.IsNaN(mean) || double.IsNaN(stddev) || double.IsNaN(nodata))
                return false;

            // Check basic file information.
            using (FloatTiffReader d = new FloatTiffReader(filename))
            {
                if (d.GetNumBitsPerSample(0) != 32)
                    return false;
                if (!d.IsTiled(0))
                    return false;
                // Tiles must be exactly 256 by 256.
                if (d.GetTileHeight(0) != 256 || d.GetTileWidth(0) != 256)
                    return false;
                int dirs = d.GetNumDirectories();
                // Only the last directory is checked; it must hold fewer than 10 tiles.
                if (d.GetNumTiles(dirs - 1) >= 10)
                    return false;
            }
            return true;
        }

        public FloatTiffReader(string TiffFileName) : base(TiffFileName) { }
    }
}
