/*
 * Writes single-band float rasters as tiled TIFFs, and offers static helpers built on that writer.
 * The helpers copy one TIFF into another, convert a raw float grid with a text header, write from
 * a 2D array or a per-pixel callback, and compute a histogram that is stored in the GDAL metadata
 * tag. An instance picks a ROUND delegate in its constructor from the metadata's rounding mode and
 * optional value range. Each WriteTile call applies that delegate to the caller's buffer in place,
 * collects per-tile Stats when TrackStats is set, and passes the bytes to WriteTileInternal.
 * Dispose closes the image first and then writes the NoData tag, the GDAL statistics and the
 * metadata XML back into the file.
 */
using BitMiracle.LibTiff.Classic;
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using Utility;
using Utility.Files;
using Utility.Progress;
using Math = System.Math;

namespace TiffAssist
{
    public class FloatTiffWriter : TiffWriter<float>
    {
        /// <summary>
        /// Copies directory 0 of the source into a new file tile by tile, so tile N of the source
        /// becomes tile N of the output. Source NoData, NaN and infinite values become the
        /// destination NoDataValue, and every other value is multiplied by verticalStretchFactor.
        /// The output writer then applies its own rounding and statistics in WriteTile. A null
        /// reporter is replaced by one that never reports or cancels.
        /// </summary>
        public static void CopyData(string srcFilename, string destFilename, TiffMetadata<float> destMetadata, float verticalStretchFactor, ProgressReporter reporter, string appendArgs = "")
        {
            // Removes any earlier output before the writer is created on the same path.
            File.Delete(destFilename);
            if (reporter == null)
                reporter = ProgressReporter.None();

            using (FloatTiffReader input = new FloatTiffReader(srcFilename))
            {

                int nTilesTall = input.GetNumTilesTall(0);
                int nTilesWide = input.GetNumTilesWide(0);

                int tileHeight = input.GetTileHeight(0);
                int tileWidth = input.GetTileWidth(0);
                int imageWidth = input.GetImageWidth(0);
                int imageHeight = input.GetImageHeight(0);
                float noData = input.GetNoData(0);

                // Tile numbers are copied across unchanged, so both files must have the same tile
                // grid; this check enforces that.
                if (destMetadata.TileWidth != tileWidth || destMetadata.TileHeight != tileHeight)
                    throw new NotImplementedException("Converting to a file with a different tile size is not currently supported.");


                using (FloatTiffWriter output = new FloatTiffWriter(destFilename, imageWidth, imageHeight, true, destMetadata, appendArgs))
                {
                    // One buffer is reused for every tile. Its size comes from the source tile
                    // dimensions, which the check above makes equal to the destination's.
                    float[] arr = new float[input.GetTileHeight(0) * input.GetTileWidth(0)];
                    for (int y = 0; y < nTilesTall; y++)
                    {
                        for (int x = 0; x < nTilesWide; x++)
                        {
                            // Tiles are numbered row-major. With 4 tiles across, y = 2 and x = 1
                            // give tile 9.
                            int tNum = y * nTilesWide + x;
                            input.GetTile(0, tNum, ref arr);
                            for (int i = 0; i < arr.Length; i++)
                            {
                                float val = arr[i];
                                // Invalid values are replaced before the stretch, so that the
                                // NoData marker is never scaled into an ordinary number.
                                if (val == noData || float.IsNaN(val) || float.IsInfinity(val))
                                    arr[i] = destMetadata.NoDataValue;
                            }

                            // Skips the second pass when the factor is exactly 1.
                            if (verticalStretchFactor != 1.0f)
                            {
                                for (int i = 0; i < arr.Length; i++)
                                {
                                    // Any value equal to the destination NoData after the first
                                    // pass is left unscaled, including real data that happened to
                                    // equal it. Other values are scaled, for example 100 with a
                                    // factor of 0.3048 becomes 30.48.
                                    if (arr[i] != destMetadata.NoDataValue)
                                        arr[i] *= verticalStretchFactor;
                                }
                            }

                            // WriteTile may round arr in place. That does no harm here, because
                            // GetTile refills the buffer for the next tile.
                            output.WriteTile(tNum, arr);
                            // Progress and cancellation are checked only on tiles 0, 50, 100 and
                            // so on. Returning here still runs the using blocks, so the writer is
                            // disposed with the tiles written so far.
                            if (tNum % 50 == 0)
                            {
                                if (reporter.CancelRequested)
                                    return;

                                int currTileNumner = y * nTilesWide + x;
                                // Shows the percentage after the current tile. With 200 tiles,
                                // tile 50 gives 100 * 51 / 200 = 25.5, which truncates to 25.
                                int percent = (int)(100.0f * (currTileNumner + 1) / (nTilesTall * nTilesWide));
                                reporter.ReportProgress(percent);
                            }
                        }
                    }
                }
            }
        }

        //this will throw an exception if there is something wrong with the metadata.
        public static void CreateFromFLT(string FLTFileName, string TiffFileName, TiffMetadata<float> Metadata)
        {
            //get the info from the file:

            string hdrName = Path.ChangeExtension(FLTFileName, "hdr");
            // The header is expected next to the data file with the same name and the extension
            // hdr.
            if (!Paths.FileExistsLong(hdrName))
                throw new Exception("No HDR File detected for " + FLTFileName + ", expected file " + hdrName);

            // Each header line is matched by prefix against the constants at the end of the class.
            // Lines matching no key are ignored, and if a key appears twice the later line wins.
            string[] lines = File.ReadAllLines(hdrName);
            // -1 stays in place when the header has no ncols or nrows line.
            int ncols = -1; //width
            int nrows = -1; //height
            // noData is the value written to the output. noDataInFile stays NaN when the header
            // gives no NODATA_value line, and that NaN is what the remapping below tests for.
            float noData = Metadata.NoDataValue;
            float noDataInFile = float.NaN;
            bool swapBytes = false;

            for (int i = 0; i < lines.Length; i++)
            {
                string s = lines[i];
                // The prefix test is case-sensitive. "ncols 500" leaves "500" after the substring
                // and Trim, and that text is then parsed.
                if (s.Length >= NColsHDRTag.Length && s.Substring(0, NColsHDRTag.Length) == NColsHDRTag)
                {
                    s = s.Substring(NColsHDRTag.Length).Trim();
                    ncols = Convert.ToInt32(s);
                }
                else if (s.Length >= NRowsHDRTag.Length && s.Substring(0, NRowsHDRTag.Length) == NRowsHDRTag)
                {
                    s = s.Substring(NRowsHDRTag.Length).Trim();
                    nrows = Convert.ToInt32(s);
                }
                else if (s.Length >= ByteOrderHDRTag.Length && s.Substring(0, ByteOrderHDRTag.Length) == ByteOrderHDRTag)
                {
                    s = s.Substring(ByteOrderHDRTag.Length).Trim();
                    // Swapping is needed when the file's byte order differs from this machine's.
                    // On a little-endian machine MSBFIRST gives true, while any other value, such
                    // as LSBFIRST, gives false.
                    swapBytes = string.Equals(s, "MSBFIRST", StringComparison.OrdinalIgnoreCase) == BitConverter.IsLittleEndian;
                }
                else if (s.Length >= NoDataHDRTag.Length && s.Substring(0, NoDataHDRTag.Length) == NoDataHDRTag)
                {
                    s = s.Substring(NoDataHDRTag.Length).Trim();
                    // Parses with the invariant culture so that "-9999.5" reads the same under any
                    // locale.
                    noDataInFile = Convert.ToSingle(s, CultureInfo.InvariantCulture);
                }
            }

            //now create the empty file:
            try
            {
                // Any failure while removing an existing output is rethrown as one general
                // exception naming the file.
                if (Paths.FileExistsLong(TiffFileName))
                    File.Delete(TiffFileName);
            }
            catch
            {
                // The original exception is not kept as an inner exception.
                throw new Exception("Could not delete file " + TiffFileName);
            }

            // Statistics are turned on for this writer. It is disposed explicitly at the end, and
            // that Dispose call writes the NoData and statistics tags.
            FloatTiffWriter writer = new FloatTiffWriter(TiffFileName, ncols, nrows,
                                                true, Metadata, "");

            // The tile grid comes from the writer and covers the image, so the last row or column
            // of tiles may extend past the data.
            int numTilesAcross = writer.GetNumTilesWide(0);
            int numTilesTall = writer.GetNumTilesTall(0);

            //now read the data from the file:
            using (FileStream filestream = new FileStream(FLTFileName, FileMode.Open))
            {
                // Walks the tiles row-major so that each tile number matches the one passed to
                // WriteTile.
                for (int y = 0; y < numTilesTall; y++)
                    for (int x = 0; x < numTilesAcross; x++)
                    {

                        //read float data into here:
                        float[] byteArr = new float[Metadata.TileWidth * Metadata.TileHeight];

                        for (int i = 0; i < byteArr.Length; i++)
                            byteArr[i] = noData;

                        // This is a byte view of the tile at 4 bytes per float. The BlockCopy
                        // seeds it with the noData byte pattern before the file rows are read over
                        // it.
                        byte[] data = new byte[Metadata.TileWidth * Metadata.TileHeight * 4];
                        Buffer.BlockCopy(byteArr, 0, data, 0, data.Length);

                        // Reads the tile one image row at a time, because the file stores whole
                        // image rows consecutively and a tile row is only part of one.
                        for (int i = 0; i < Metadata.TileHeight; i++)
                        {
                            // Bottom-edge tiles stop at the last image row, so the rest of the
                            // tile stays noData.
                            if ((y * Metadata.TileHeight + i) >= nrows) break;
                            int readWidth = 4 * Metadata.TileWidth;
                            // Clips the read for the rightmost tile. With ncols = 1000, a tile
                            // width of 256 and x = 3, the tile spans 768 + 256 = 1024 > 1000, so
                            // readWidth = 4 * (1000 - 768) = 928 bytes, which is 232 values.
                            if (x * Metadata.TileWidth + Metadata.TileWidth > ncols)
                            {
                                readWidth = 4 * (ncols - (x * Metadata.TileWidth));
                            }
                            // The byte offset is 4 * (row * ncols + column), computed in long
                            // because row * ncols can exceed int for large grids. Row 300 with
                            // ncols = 1000, x = 1 and a tile width of 256 gives 4 * (300000 + 256)
                            // = 1,201,024.
                            filestream.Position = 4L * ((long)(y * Metadata.TileHeight + i) * ncols + x * Metadata.TileWidth);
                            // The row lands at byte offset i * TileWidth * 4 in the tile, which
                            // matches the tile's row-major layout.
                            filestream.Read(data, i * Metadata.TileWidth * 4, readWidth);
                            // Reverses each 4-byte group, but only within the bytes just read. The
                            // noData padding was written in machine order and must not be swapped.
                            if (swapBytes)
                                for (int k = 0; k < readWidth; k += 4)
                                    Array.Reverse(data, i * Metadata.TileWidth * 4 + k, 4);
                        }

                        // Copies the bytes, now in machine order, back into the float tile.
                        Buffer.BlockCopy(data, 0, byteArr, 0, data.Length);
                        // When the header declared its own NODATA_value that differs from the
                        // target, cells holding it are rewritten to the target value.
                        if (!float.IsNaN(noDataInFile) && noDataInFile != noData)
                        {
                            for (int i = 0; i < byteArr.Length; i++)
                                if (byteArr[i] == noDataInFile)
                                    byteArr[i] = noData;
                        }
                        else if (float.IsNaN(noDataInFile) && !float.IsNaN(noData))
                        {
                            for (int i = 0; i < byteArr.Length; i++)
                                if (float.IsNaN(byteArr[i]))
                                    byteArr[i] = noData;
                        }

                        // Passes the row-major tile number, matching the order of the loops.
                        writer.WriteTile(y * numTilesAcross + x, byteArr);
                    }
            }
            // Dispose finishes the file and writes its tags. Without this call the tags would not
            // be written.
            writer.Dispose();
        }

        /// <summary>
        /// Writes a [row, column] array as a complete file. The width is taken from dimension 1 and
        /// the height from dimension 0.
        /// </summary>
        public static void Write(string tiffFilename, float[,] data, TiffMetadata<float> metadata = null)
        {
            // With no metadata supplied, NoData is -9999 and values are not rounded.
            if (metadata == null)
                metadata = new TiffMetadata<float>(-9999, RoundTo.None);

            //write the image:
            int imageWidth = data.GetLength(1);
            int imageHeight = data.GetLength(0);

            // A template tile filled with NoData. It is copied into tileArr before each tile so
            // that edge padding is NoData.
            float[,] initialArray = new float[metadata.TileHeight, metadata.TileWidth];

            for (int i = 0; i < metadata.TileHeight; i++)
                for (int j = 0; j < metadata.TileWidth; j++)
                    initialArray[i, j] = metadata.NoDataValue;

            float[,] tileArr = new float[metadata.TileHeight, metadata.TileWidth];

            using (FloatTiffWriter w = new FloatTiffWriter(tiffFilename, imageWidth, imageHeight, true, metadata, ""))
            {

                int numTileWide = w.GetNumTilesWide(0);
                int numTileTall = w.GetNumTilesTall(0);

                for (int tileYIdx = 0; tileYIdx < numTileTall; tileYIdx++)
                    for (int tileXIdx = 0; tileXIdx < numTileWide; tileXIdx++)
                    {
                        // BlockCopy counts bytes, so tileArr.Length * 4 covers the whole float
                        // tile. The reset is also needed because WriteTile rounds tileArr in
                        // place, and values from the previous tile would otherwise remain at the
                        // edges.
                        Buffer.BlockCopy(initialArray, 0, tileArr, 0, tileArr.Length * 4);

                        //copy the data over from each one to the tileArr.
                        for (int j = 0; j < metadata.TileHeight; j++)
                        {
                            // r and c are image coordinates. The breaks stop at the image edge,
                            // leaving the rest of the tile as NoData.
                            int r = tileYIdx * metadata.TileHeight + j;
                            if (r >= imageHeight) break;
                            for (int i = 0; i < metadata.TileWidth; i++)
                            {
                                //write the tile done:
                                int c = tileXIdx * metadata.TileWidth + i;
                                if (c >= imageWidth) break;
                                tileArr[j, i] = data[r, c];
                            }
                        }

                        // The tile number is row-major, matching the tile loops.
                        w.WriteTile(tileYIdx * numTileWide + tileXIdx, tileArr);
                    }
            }
        }

        /// <summary>
        /// Works like the array overload, but each pixel is fetched through GetData(row, column).
        /// The callback is called once per pixel inside the image, in tile order rather than raster
        /// order. With 256-pixel tiles, for example, (0, 255) is followed by (1, 0).
        /// </summary>
        public static void Write(string tiffFilename, int imageWidth, int imageHeight,
                                Func<int, int, float> GetData, TiffMetadata<float> metadata = null)
        {
            // With no metadata supplied, NoData is -9999 and values are not rounded.
            if (metadata == null)
                metadata = new TiffMetadata<float>(-9999, RoundTo.None);

            //write the image:

            float[,] initialArray = new float[metadata.TileHeight, metadata.TileWidth];

            for (int i = 0; i < metadata.TileHeight; i++)
                for (int j = 0; j < metadata.TileWidth; j++)
                    initialArray[i, j] = metadata.NoDataValue;

            float[,] tileArr = new float[metadata.TileHeight, metadata.TileWidth];

            using (FloatTiffWriter w = new FloatTiffWriter(tiffFilename, imageWidth, imageHeight, true, metadata, ""))
            {
                int numTileWide = w.GetNumTilesWide(0);
                int numTileTall = w.GetNumTilesTall(0);

                for (int tileYIdx = 0; tileYIdx < numTileTall; tileYIdx++)
                    for (int tileXIdx = 0; tileXIdx < numTileWide; tileXIdx++)
                    {
                        // Resets the reused tile by bytes (Length * 4). Both edge padding and
                        // values left in place by WriteTile's rounding depend on this reset.
                        Buffer.BlockCopy(initialArray, 0, tileArr, 0, tileArr.Length * 4);

                        //copy the data over from each one to the tileArr.
                        for (int j = 0; j < metadata.TileHeight; j++)
                        {
                            // Pixels outside the image are never requested from GetData.
                            int r = tileYIdx * metadata.TileHeight + j;
                            if (r >= imageHeight) break;
                            for (int i = 0; i < metadata.TileWidth; i++)
                            {
                                //write the tile done:
                                int c = tileXIdx * metadata.TileWidth + i;
                                if (c >= imageWidth) break;
                                tileArr[j, i] = GetData(r, c);
                            }
                        }

                        // The tile number is row-major across the tile grid.
                        w.WriteTile(tileYIdx * numTileWide + tileXIdx, tileArr);
                    }
            }
        }

        /// <summary>
        /// Builds a histogram of equal-width buckets between the min and max already stored in the
        /// file's GDAL statistics, then stores it as a pipe-separated item in the GDAL metadata tag
        /// of directory 0. The file therefore needs stored statistics first, for example from a
        /// writer with stats enabled.
        /// </summary>
        public static void ComputeSetHistogram(string TiffFilename, int NumBuckets, out int[] Buckets, ProgressReporter reporter)
        {
            if (reporter == null)
                reporter = ProgressReporter.None();

            Buckets = new int[NumBuckets];

            System.Xml.Linq.XElement gdalXML;
            using (FloatTiffReader r = new FloatTiffReader(TiffFilename))
            {
                // Only min and max are used here. They fix the range that the buckets cover.
                r.ReadGDALStats(0, out double min, out double max, out double mean, out double stdev, out double nPercent);
                if (double.IsNaN(min) || double.IsNaN(max))
                    throw new Exception("Target file: " + TiffFilename + " does not have embedded statistics.");

                // For example, min 0, max 100 and 10 buckets give increment 10. 35 then goes to
                // bucket 3, 100 goes to bucket 9 through the upper clamp, and -5 goes to bucket 0.
                // When max equals min, delta is 0 and every value lands in bucket 0.
                double delta = max - min;
                double increment = delta / NumBuckets;
                Func<double, int> BinIndex = (val) =>
                {
                    double valZeroBased = val - min;
                    if (valZeroBased <= 0) return 0;
                    if (valZeroBased >= delta) return NumBuckets - 1;
                    return (int)Math.Floor(valZeroBased / increment);
                };

                int idx = 0;
                int width, height;
                // Only the valid region of each tile is counted, so padding beyond the image edge
                // is excluded.
                int numTiles = r.GetNumTiles(idx);
                int tileWidth = r.GetTileWidth(idx);
                int tileHeight = r.GetTileHeight(idx);
                float noData = r.GetNoData(idx);
                float[,] tile = new float[tileHeight, tileWidth];
                for (int tile_index = 0; tile_index < numTiles; tile_index++)
                {
                    // A cancel returns before the tag is written. Buckets then holds the counts
                    // for the tiles finished so far.
                    if (reporter.CancelRequested)
                        return;
                    r.GetValidRegion(idx, tile_index, out width, out height);
                    r.GetTile(idx, tile_index, ref tile);
                    for (int i = 0; i < height; i++)
                    {
                        for (int j = 0; j < width; j++)
                        {
                            // NoData cells are skipped so they do not fill the lowest bucket.
                            if (tile[i, j] == noData)
                                continue;
                            Buckets[BinIndex(tile[i, j])]++;
                        }
                    }
                    reporter.ReportProgress((int)((float)((tile_index + 1) * 100) / numTiles));
                }

                //recreate the custom XML structure for the GDAL Histogram.
                gdalXML = r.GetGDALXML(0);
                if (gdalXML == null)
                    gdalXML = new System.Xml.Linq.XElement("GDALMetadata");
            }

            // Joins the counts with "|". Counts of 3, 0 and 7 give "3|0|7".
            var sb = new StringBuilder();
            for (int i = 0; i < Buckets.Length; i++)
            {
                sb.Append(Buckets[i].ToString());
                if (i != Buckets.Length - 1)
                    sb.Append("|");
            }

            // Removes any earlier histogram item, so the file holds only one.
            gdalXML.Elements("Item").Where(el => (string)el.Attribute("name") == TiffBase.HISTOGRAM_NAME).Remove();

            System.Xml.Linq.XElement element = new System.Xml.Linq.XElement("Item");
            element.SetAttributeValue("name", TiffBase.HISTOGRAM_NAME);
            element.Value = sb.ToString();
            gdalXML.Add(element);

            // The tag is written after the reader's using block ends, so the file is no longer
            // open for reading when it is rewritten.
            FloatTiffWriter.SetCustomTag(TiffFilename, 0, CustomTags.GDAL_METADATA, gdalXML.ToString());
        }
        /// <summary>
        /// Same as ComputeSetHistogram, but it counts only the listed tile numbers. A tile listed
        /// twice is counted twice.
        /// </summary>
        public static void ComputeSetHistogramPartial(string TiffFilename, int NumBuckets, out int[] Buckets, System.Collections.Generic.List<int> tilesToCount, ProgressReporter reporter)
        {
            if (reporter == null)
                reporter = ProgressReporter.None();

            Buckets = new int[NumBuckets];

            System.Xml.Linq.XElement gdalXML;
            using (FloatTiffReader r = new FloatTiffReader(TiffFilename))
            {
                r.ReadGDALStats(0, out double min, out double max, out double mean, out double stdev, out double nPercent);
                if (double.IsNaN(min) || double.IsNaN(max))
                    throw new Exception("Target file: " + TiffFilename + " does not have embedded statistics.");

                double delta = max - min;
                double increment = delta / NumBuckets;
                Func<double, int> BinIndex = (val) =>
                {
                    double valZeroBased = val - min;
                    if (valZeroBased <= 0) return 0;
                    if (valZeroBased >= delta) return NumBuckets - 1;
                    return (int)Math.Floor(valZeroBased / increment);
                };

                int idx = 0;
                int width, height;
                int numTiles = r.GetNumTiles(idx);
                int tileWidth = r.GetTileWidth(idx);
                int tileHeight = r.GetTileHeight(idx);
                float noData = r.GetNoData(idx);
                float[,] tile = new float[tileHeight, tileWidth];
                // Progress comes from the tile number, not from its position in the list. With 20
                // tiles, the list [10, 3] reports 55 and then 20.
                foreach (var tileNum in tilesToCount)
                {
                    if (reporter.CancelRequested)
                        return;
                    r.GetValidRegion(idx, tileNum, out width, out height);
                    r.GetTile(idx, tileNum, ref tile);
                    for (int i = 0; i < height; i++)
                    {
                        for (int j = 0; j < width; j++)
                        {
                            if (tile[i, j] == noData)
                                continue;
                            Buckets[BinIndex(tile[i, j])]++;
                        }
                    }
                    // Reports (tileNum + 1) * 100 / numTiles after each listed tile.
                    reporter.ReportProgress((int)((float)((tileNum + 1) * 100) / numTiles));
                }

                //recreate the custom XML structure for the GDAL Histogram.
                gdalXML = r.GetGDALXML(0);
                if (gdalXML == null)
                    gdalXML = new System.Xml.Linq.XElement("GDALMetadata");
            }

            // Joins the counts with "|", in bucket order.
            var sb = new StringBuilder();
            for (int i = 0; i < Buckets.Length; i++)
            {
                sb.Append(Buckets[i].ToString());
                if (i != Buckets.Length - 1)
                    sb.Append("|");
            }

            // Replaces any earlier histogram item rather than adding a second one.
            gdalXML.Elements("Item").Where(el => (string)el.Attribute("name") == TiffBase.HISTOGRAM_NAME).Remove();

            System.Xml.Linq.XElement element = new System.Xml.Linq.XElement("Item");
            element.SetAttributeValue("name", TiffBase.HISTOGRAM_NAME);
            element.Value = sb.ToString();
            gdalXML.Add(element);

            FloatTiffWriter.SetCustomTag(TiffFilename, 0, CustomTags.GDAL_METADATA, gdalXML.ToString());
        }
        /// <summary>
        /// Same result as ComputeSetHistogram. Rows inside each tile are counted in parallel, each
        /// into its own bucket array, and the arrays are summed once the tile is done.
        /// </summary>
        public static void ComputeSetHistogramParallelSimple(string TiffFilename, int NumBuckets, out int[] Buckets, ProgressReporter reporter)
        {
            if (reporter == null)
                reporter = ProgressReporter.None();

            Buckets = new int[NumBuckets];

            System.Xml.Linq.XElement gdalXML;
            using (FloatTiffReader r = new FloatTiffReader(TiffFilename))
            {
                r.ReadGDALStats(0, out double min, out double max, out double mean, out double stdev, out double nPercent);
                if (double.IsNaN(min) || double.IsNaN(max))
                    throw new Exception("Target file: " + TiffFilename + " does not have embedded statistics.");

                double delta = max - min;
                double increment = delta / NumBuckets;
                Func<double, int> BinIndex = (val) =>
                {
                    double valZeroBased = val - min;
                    if (valZeroBased <= 0) return 0;
                    if (valZeroBased >= delta) return NumBuckets - 1;
                    return (int)Math.Floor(valZeroBased / increment);
                };

                int idx = 0;
                int numTiles = r.GetNumTiles(idx);
                int tileWidth = r.GetTileWidth(idx);
                int tileHeight = r.GetTileHeight(idx);
                float noData = r.GetNoData(idx);
                // The tile buffer is only read by the parallel rows, so it can be shared.
                float[,] tile = new float[tileHeight, tileWidth];
                for (int tile_index = 0; tile_index < numTiles; tile_index++)
                {
                    if (reporter.CancelRequested)
                        return;

                    r.GetValidRegion(idx, tile_index, out int validWidth, out int validHeight);

                    r.GetTile(idx, tile_index, ref tile);

                    //multithreaded. each row gets its own histogram, then join them altogether after
                    //the parallel portion is done.
                    var bucketList = new System.Collections.Generic.List<int[]>(validHeight);
                    // Each row gets a private array, so the counting needs no locking. Only the
                    // Add to the shared list is locked.
                    System.Threading.Tasks.Parallel.For(0, validHeight, (i) =>
                    {
                        var localBucket = new int[NumBuckets];

                        for (int j = 0; j < validWidth; j++)
                        {
                            if (tile[i, j] == noData)
                                continue;
                            int bucketIndex = BinIndex(tile[i, j]);

                            localBucket[bucketIndex]++;
                        }

                        lock (bucketList)
                            bucketList.Add(localBucket);
                    });

                    //pic all the histograms together
                    foreach (var bucket in bucketList)
                        for (int i = 0; i < bucket.Length; i++)
                            Buckets[i] += bucket[i];

                    // Progress is reported once per tile, after its rows are merged.
                    reporter.ReportProgress((int)((float)((tile_index + 1) * 100) / numTiles));
                }

                //recreate the custom XML structure for the GDAL Histogram.
                gdalXML = r.GetGDALXML(0);
                if (gdalXML == null)
                    gdalXML = new System.Xml.Linq.XElement("GDALMetadata");
            }

            // Joins the counts with "|", in bucket order.
            var sb = new StringBuilder();
            for (int i = 0; i < Buckets.Length; i++)
            {
                sb.Append(Buckets[i].ToString());
                if (i != Buckets.Length - 1)
                    sb.Append("|");
            }

            gdalXML.Elements("Item").Where(el => (string)el.Attribute("name") == TiffBase.HISTOGRAM_NAME).Remove();

            System.Xml.Linq.XElement element = new System.Xml.Linq.XElement("Item");
            element.SetAttributeValue("name", TiffBase.HISTOGRAM_NAME);
            element.Value = sb.ToString();
            gdalXML.Add(element);

            TiffWriter<float>.SetCustomTag(TiffFilename, 0, CustomTags.GDAL_METADATA, gdalXML.ToString());
        }
        /// <summary>
        /// Parallel variant with no progress reporting or cancellation. TileFeed supplies each
        /// tile, every tile is counted into its own array, and the arrays are summed at the end.
        /// </summary>
        public static void ComputeSetHistogramParallel(string TiffFilename, int NumBuckets, out int[] Buckets)
        {
            Buckets = new int[NumBuckets];

            System.Xml.Linq.XElement gdalXML;
            using (FloatTiffReader r = new FloatTiffReader(TiffFilename))
            {
                r.ReadGDALStats(0, out double min, out double max, out double mean, out double stdev, out double nPercent);
                if (double.IsNaN(min) || double.IsNaN(max))
                    throw new Exception("Target file: " + TiffFilename + " does not have embedded statistics.");

                double delta = max - min;
                double increment = delta / NumBuckets;
                Func<double, int> BinIndex = (val) =>
                {
                    double valZeroBased = val - min;
                    if (valZeroBased <= 0) return 0;
                    if (valZeroBased >= delta) return NumBuckets - 1;
                    return (int)Math.Floor(valZeroBased / increment);
                };

                int idx = 0;
                int numTiles = r.GetNumTiles(idx);
                int tileWidth = r.GetTileWidth(idx);
                int tileHeight = r.GetTileHeight(idx);
                float noData = r.GetNoData(idx);
                // The valid sizes are collected up front into a list indexed by tile number, so
                // the callback can look up its tile's valid region by t.
                var validWidthHeights = new System.Collections.Generic.List<Tuple<int, int>>(numTiles);
                for (int i = 0; i < numTiles; i++)
                {
                    r.GetValidRegion(idx, i, out int w, out int h);
                    validWidthHeights.Add(new Tuple<int, int>(w, h));
                }

                var hists = new System.Collections.Generic.List<int[]>();
                // The callback receives the tile number t and the tile data. The lock around the
                // shared list keeps the Add correct if callbacks run on several threads.
                TileFeed<float>.ForEach(r, (t, tile) =>
                {
                    int validWidth = validWidthHeights[t].Item1;
                    int validHeight = validWidthHeights[t].Item2;
                    //each tile gets its own histogram
                    int[] tileBucket = new int[NumBuckets];
                    for (int i = 0; i < validHeight; i++)
                    {
                        for (int j = 0; j < validWidth; j++)
                        {
                            if (tile[i, j] == noData)
                                continue;
                            int bucketIndex = BinIndex(tile[i, j]);

                            tileBucket[bucketIndex]++;
                        }
                    }

                    // Only the Add is locked. Counting happens in the tile's own array.
                    lock (hists)
                        hists.Add(tileBucket);
                });


                //marge all the histograms together
                foreach (var bucket in hists)
                    for (int i = 0; i < bucket.Length; i++)
                        Buckets[i] += bucket[i];


                //recreate the custom XML structure for the GDAL Histogram.
                gdalXML = r.GetGDALXML(0);
                if (gdalXML == null)
                    gdalXML = new System.Xml.Linq.XElement("GDALMetadata");
            }

            // Joins the summed counts with "|", in bucket order.
            var sb = new StringBuilder();
            for (int i = 0; i < Buckets.Length; i++)
            {
                sb.Append(Buckets[i].ToString());
                if (i != Buckets.Length - 1)
                    sb.Append("|");
            }

            // Removes any earlier histogram item before the new one is added.
            gdalXML.Elements("Item").Where(el => (string)el.Attribute("name") == TiffBase.HISTOGRAM_NAME).Remove();

            System.Xml.Linq.XElement element = new System.Xml.Linq.XElement("Item");
            element.SetAttributeValue("name", TiffBase.HISTOGRAM_NAME);
            element.Value = sb.ToString();
            gdalXML.Add(element);

            // Written after the reader has been disposed.
            TiffWriter<float>.SetCustomTag(TiffFilename, 0, CustomTags.GDAL_METADATA, gdalXML.ToString());
        }




        /// <summary>
        /// These header keys are matched as case-sensitive prefixes of a line, so a line such as
        /// "NCOLS 500" would not match.
        /// </summary>
        private const string NColsHDRTag = "ncols";
        private const string NRowsHDRTag = "nrows";
        private const string ByteOrderHDRTag = "byteorder";
        private const string NoDataHDRTag = "NODATA_value";

        /// <summary>
        /// Transform applied to each non-NoData value in a tile's valid region before it is
        /// written. Null means values are written unchanged.
        /// </summary>
        private Func<float, float> ROUND;
        /// <summary>
        /// Builds the writer over a file. A NaN NoDataValue is rejected because the tile code finds
        /// NoData cells with != comparisons, and NaN never compares equal.
        /// </summary>
        public FloatTiffWriter(string tiffFilename, int imageWidth, int imageHeight, bool ComputeStats, TiffMetadata<float> metadata, string appendArg = "", bool deleteExistingFile = true)
            : base(tiffFilename, imageWidth, imageHeight, SampleFormat.IEEEFP,
                     ComputeStats, metadata, appendArg, deleteExistingFile)
        {
            if (float.IsNaN(metadata.NoDataValue))
                throw new ArgumentException("Cannot have input value NaN for NoData.");


            // If either bound is given, the missing one defaults to the float extreme. With only
            // MaxReasonableValue = 1000, the range becomes [float.MinValue, 1000].
            if (metadata.MaxReasonableValue != null || metadata.MinReasonableValue != null)
            {
                float replaceMin = float.MinValue;
                float replaceMax = float.MaxValue;
                if (metadata.MaxReasonableValue != null)
                    replaceMax = (float)metadata.MaxReasonableValue;
                if (metadata.MinReasonableValue != null)
                    replaceMin = (float)metadata.MinReasonableValue;

                InitializeRounding(metadata.Rounding, replaceMax, replaceMin, metadata.NoDataValue);
            }
            else
            {
                InitializeRounding(metadata.Rounding);
            }
        }
        /// <summary>
        /// Builds the writer over a stream. Here the range clamp is set up only when both bounds
        /// are given; otherwise only rounding applies.
        /// </summary>
        public FloatTiffWriter(Stream stream, int imageWidth, int imageHeight, bool computeStats, TiffMetadata<float> metadata)
            : base(stream, imageWidth, imageHeight, SampleFormat.IEEEFP, computeStats, metadata)
        {
            if (float.IsNaN(metadata.NoDataValue))
                throw new ArgumentException("Cannot have input value NaN for NoData.");

            if (metadata.MaxReasonableValue != null && metadata.MinReasonableValue != null)
            {
                InitializeRounding(metadata.Rounding, (float)metadata.MaxReasonableValue, (float)metadata.MinReasonableValue, metadata.NoDataValue);
            }
            else
            {
                InitializeRounding(metadata.Rounding);
            }
        }
        /// <summary>
        /// Chooses a rounding-only delegate. Fractional modes scale, round and divide: with
        /// Sixteenths, 2.03 * 16 = 32.48 rounds to 32, giving 2.0. Math.Round sends midpoints to
        /// the even integer, so 0.03125 * 16 = 0.5 becomes 0.
        /// </summary>
        private void InitializeRounding(RoundTo rounding)
        {
            switch (rounding)
            {
                case RoundTo.None:
                    this.ROUND = null;
                    break;
                case RoundTo.Tenths:
                    this.ROUND = (f) => (float)Math.Round(f, 1);
                    break;
                case RoundTo.Hundredths:
                    this.ROUND = (f) => (float)Math.Round(f, 2);
                    break;
                case RoundTo.Thousandths:
                    this.ROUND = (f) => (float)Math.Round(f, 3);
                    break;
                case RoundTo.Sixteenths:
                    this.ROUND = (f) => (float)(Math.Round(f * 16) / 16.0);
                    break;
                case RoundTo.ThirtySeconds:
                    this.ROUND = (f) => (float)(Math.Round(f * 32) / 32.0);
                    break;
                case RoundTo.SixtyFourths:
                    this.ROUND = (f) => (float)(Math.Round(f * 64) / 64.0);
                    break;
                case RoundTo.HundredTwentyEighths:
                    this.ROUND = (f) => (float)(Math.Round(f * 128) / 128.0);
                    break;
                case RoundTo.ThousandTwentyFourths:
                    this.ROUND = (f) => (float)(Math.Round(f * 1024) / 1024.0);
                    break;
                default:
                    // Any RoundTo value not listed above is rejected here, so an unsupported mode
                    // fails at construction rather than when tiles are written.
                    throw new Exception("Round Type not supported.");
            }
        }
        /// <summary>
        /// Rounding followed by a range check. The check runs on the rounded value, so with max 10
        /// and Tenths, 10.04 rounds to 10.0 and is kept, while 10.06 rounds to 10.1 and becomes
        /// noDataValue.
        /// </summary>
        private void InitializeRounding(RoundTo rounding, float replaceMax, float replaceMin, float noDataValue)
        {
            switch (rounding)
            {
                case RoundTo.None:
                    // With no rounding the delegate is not null, so every value still passes the
                    // range check.
                    this.ROUND = (f) => ((f > replaceMax || f < replaceMin) ? noDataValue : f);
                    break;
                case RoundTo.Tenths:
                    this.ROUND = (f) =>
                    {
                        float tmp = (float)Math.Round(f, 1);
                        return (tmp > replaceMax || tmp < replaceMin) ? noDataValue : tmp;
                    };
                    break;
                case RoundTo.Hundredths:
                    this.ROUND = (f) =>
                    {
                        float tmp = (float)Math.Round(f, 2);
                        return (tmp > replaceMax || tmp < replaceMin) ? noDataValue : tmp;
                    };
                    break;
                case RoundTo.Thousandths:
                    this.ROUND = (f) =>
                    {
                        float tmp = (float)Math.Round(f, 3);
                        return (tmp > replaceMax || tmp < replaceMin) ? noDataValue : tmp;
                    };
                    break;
                case RoundTo.Sixteenths:
                    this.ROUND = (f) =>
                    {
                        float tmp = (float)(Math.Round(f * 16) / 16.0);
                        return (tmp > replaceMax || tmp < replaceMin) ? noDataValue : tmp;
                    };
                    break;
                case RoundTo.ThirtySeconds:
                    this.ROUND = (f) =>
                    {
                        float tmp = (float)(Math.Round(f * 32) / 32.0);
                        return (tmp > replaceMax || tmp < replaceMin) ? noDataValue : tmp;
                    };
                    break;
                case RoundTo.SixtyFourths:
                    this.ROUND = (f) =>
                    {
                        float tmp = (float)(Math.Round(f * 64) / 64.0);
                        return (tmp > replaceMax || tmp < replaceMin) ? noDataValue : tmp;
                    };
                    break;
                case RoundTo.HundredTwentyEighths:
                    this.ROUND = (f) =>
                    {
                        float tmp = (float)(Math.Round(f * 128) / 128.0);
                        return (tmp > replaceMax || tmp < replaceMin) ? noDataValue : tmp;
                    };
                    break;
                case RoundTo.ThousandTwentyFourths:
                    this.ROUND = (f) =>
                    {
                        float tmp = (float)(Math.Round(f * 1024) / 1024.0);
                        return (tmp > replaceMax || tmp < replaceMin) ? noDataValue : tmp;
                    };
                    break;
                default:
                    throw new Exception("Round Type not supported.");
            }

        }


        /// <summary>
        /// Rounds the caller's buffer in place, so the array holds the written values afterwards.
        /// Stats are stored per tile number, which means writing the same tile again replaces its
        /// entry.
        /// </summary>
        public override void WriteTile(int TileNumber, float[] data)
        {
            if (this.TrackStats)
            {
                var stat = RoundTileWithStats(data, TileNumber);
                this.TileStats[TileNumber] = stat;
            }
            else
                RoundTileNoStats(data, TileNumber);

            //copy in the data to a byte array.
            byte[] dataToWrite = new byte[data.Length * SizeOfT];
            // Converts the floats to their raw bytes, SizeOfT per value, for WriteTileInternal.
            Buffer.BlockCopy(data, 0, dataToWrite, 0, dataToWrite.Length);

            WriteTileInternal(TileNumber, dataToWrite);
        }
        /// <summary>
        /// 2D overload. The [row, column] array is copied to bytes in row-major order, which
        /// matches the tile layout.
        /// </summary>
        public override void WriteTile(int TileNumber, float[,] data)
        {
            if (this.TrackStats)
            {
                var stat = RoundTileWithStats(data, TileNumber);
                this.TileStats[TileNumber] = stat;
            }
            else
                RoundTileNoStats(data, TileNumber);

            //copy in the data to a byte array.
            byte[] dataToWrite = new byte[data.Length * SizeOfT];
            Buffer.BlockCopy(data, 0, dataToWrite, 0, dataToWrite.Length);

            WriteTileInternal(TileNumber, dataToWrite);
        }


        //once the max and the min are determined, we do a rounding operation that disallows
        //Values to be above or below a certain threshold to just be the nodataValue
        //also, if necessary we round the values here at the same time.
        void RoundTileNoStats(float[] tile, int TileNumber)
        {
            int width, height;
            GetValidRegion(this.CurrentDir, TileNumber, out width, out height);
            int actualWidth = this.Metadata.TileWidth;
            // With no ROUND delegate there is nothing to change, so the method returns before any
            // work.
            if (this.ROUND == null) return;
            float noData = this.Metadata.NoDataValue;
            Action<int> process = (i) =>
            {
                for (int j = 0; j < width; j++)
                {
                    int tmpIdx = i * actualWidth + j;
                    if (tile[tmpIdx] != noData)
                        tile[tmpIdx] = ROUND(tile[tmpIdx]);
                }
            };
            // Rows run in parallel, and each writes only its own elements.
            System.Threading.Tasks.Parallel.For(0, height, process);
        }
        /// <summary>
        /// 2D version of the same in-place rounding over the valid region.
        /// </summary>
        void RoundTileNoStats(float[,] tile, int TileNumber)
        {
            int width, height;
            GetValidRegion(this.CurrentDir, TileNumber, out width, out height);
            int actualWidth = this.Metadata.TileWidth;
            if (this.ROUND == null) return;
            float noData = this.Metadata.NoDataValue;
            Action<int> process = (i) =>
            {
                for (int j = 0; j < width; j++)
                {
                    if (tile[i, j] != noData)
                        tile[i, j] = ROUND(tile[i, j]);
                }
            };
            System.Threading.Tasks.Parallel.For(0, height, process);
        }
        /// <summary>
        /// Rounds each valid row and then adds that row's values to a per-row Stats, so the
        /// statistics describe the values actually written. The row results go into a concurrent
        /// bag and are combined into one Stats for the tile.
        /// </summary>
        Stats RoundTileWithStats(float[] tile, int TileNumber)
        {
            int width, height;
            GetValidRegion(this.CurrentDir, TileNumber, out width, out height);
            int actualWidth = this.Metadata.TileWidth;

            //This portion is done multithreaded
            var rows = new System.Collections.Concurrent.ConcurrentBag<Stats>();
            Action<int> process = new Action<int>((i) =>
            {
                float noData = this.Metadata.NoDataValue;
                Stats tileStat = new Stats(noData);

                for (int j = 0; j < width; j++)
                {
                    int tmpIdx = i * actualWidth + j;
                    if (ROUND != null && tile[tmpIdx] != noData)
                        tile[tmpIdx] = ROUND(tile[tmpIdx]);
                }

                //if rounding happened, then the range changed.
                tileStat.InsertRange(tile, i * actualWidth, width);

                rows.Add(tileStat);
            });
            System.Threading.Tasks.Parallel.For(0, height, process);

            // Combine merges the per-row results, so the order in which rows finish does not
            // matter.
            return Stats.Combine(rows.ToArray());
        }
        /// <summary>
        /// 2D version. Each valid cell, NoData included, is passed to a Stats built with the NoData
        /// value.
        /// </summary>
        Stats RoundTileWithStats(float[,] tile, int TileNumber)
        {
            int width, height;
            GetValidRegion(this.CurrentDir, TileNumber, out width, out height);
            int actualWidth = this.Metadata.TileWidth;
            int tileHeight = this.Metadata.TileHeight;

            //This portion is done multithreaded
            var rows = new System.Collections.Concurrent.ConcurrentBag<Stats>();
            float noData = this.Metadata.NoDataValue;
            Action<int> process = new Action<int>((i) =>
            {
                Stats tileStat = new Stats(this.Metadata.NoDataValue);

                for (int j = 0; j < width; j++)
                {
                    if (ROUND != null && tile[i, j] != noData)
                        tile[i, j] = ROUND(tile[i, j]);

                    tileStat.Insert(tile[i, j]);
                }

                //if rounding happened, then the range changed.
                rows.Add(tileStat);
            });
            // Rows run in parallel, and each adds its Stats to the concurrent bag.
            System.Threading.Tasks.Parallel.For(0, height, process);

            return Stats.Combine(rows.ToArray());
        }

        //only works when TrackingStats is true:
        public bool RasterHasData()
        {
            // Without TrackStats there are no per-tile Stats to merge, so the call throws.
            if (!this.TrackStats)
                throw new NotImplementedException();

            var stat = Stats.Combine(this.TileStats.Values.ToArray());
            if (stat.CountValid == 0)
                return false;
            return true;
        }

        protected override void Dispose(bool isDisposing)
        {
            // Returns early when already disposed or when no image was opened.
            if (this._isDisposed || this._tiffImage == null)
                return;

            // The directory count is read while the image is still open. That number is then
            // passed as the directory index to each SetCustomTag call below.
            int currDir = GetNumDirectories();
            // Closes the image before the tags are rewritten through the file path.
            base.Dispose(isDisposing);

            //This is now done on Dispose, so that it can be deleted without closing the driver.
            if (Paths.FileExistsLong(this._tiffFileName) && this._tiffFileName != StreamName)
            {
                //first add the no data:
                if (this.Metadata.NoDataValue == float.MinValue)
                {
                    string op = "-3.40282347E+38";
                    FloatTiffWriter.SetCustomTag(this._tiffFileName, currDir, CustomTags.NODATA, op);
                }
                else
                {
                    // The invariant culture keeps '.' as the decimal separator whatever the
                    // locale.
                    FloatTiffWriter.SetCustomTag(this._tiffFileName, currDir, CustomTags.NODATA, this.Metadata.NoDataValue.ToString(CultureInfo.InvariantCulture));
                }
                //This is the GDAL version of NoData in MOST cases. (Not Band 1)


                if (this.TrackStats)
                {
                    // Merges every tile's Stats into one set of image-wide values.
                    var stats = Utility.Stats.Combine(TileStats.Values.ToArray());
                    // Values use the invariant culture. These setters run before GdalTag is
                    // serialized below, so anything they record is included in the written tag.
                    this.SetGDALTagMin(stats.Min.ToString(CultureInfo.InvariantCulture));
                    this.SetGDALTagMax(stats.Max.ToString(CultureInfo.InvariantCulture));
                    this.SetGDALTagMean(stats.Mean.ToString(CultureInfo.InvariantCulture));
                    this.SetGDALTagStdDev(stats.StdDev.ToString(CultureInfo.InvariantCulture));
                    this.SetGDALTagFracNodata(stats.FractionNoData.ToString(CultureInfo.InvariantCulture));
                    this.SetGDALTagDataType(this.Metadata.DataType);
                    this.SetGDALTagDataUnits(this.Metadata.DataUnits);
                    // The rounding mode is stored by its enum name, alongside the data type and
                    // units.
                    this.SetGDALTagRounding(this.Metadata.Rounding.ToString());
                }

                //Sets the GDAL_METADATA tag to contain all the information that is currently stored in the 
                //GdalTag XML element.
                FloatTiffWriter.SetCustomTag(this._tiffFileName, currDir, CustomTags.GDAL_METADATA, this.GdalTag.ToString());
            }
        }
    }
}
