/*
 * Round-trip tests for the float TIFF writer and reader. Each test writes a small grid through
 * FloatTiffWriter into a per-test temp folder and then reads it back with FloatTiffReader. The
 * tests check tile layout, metadata, rounding, no-data handling, range clipping, the GDAL
 * statistics and culture-independent number formatting.
 */
using System;
using System.Globalization;
using System.IO;
using System.Threading;
using TiffAssist;
using Xunit;

namespace TiffAssist.Tests
{
    public class FloatTiffTests : IDisposable
    {
        /// <summary>
        /// xUnit creates a new instance for each test, so each test gets its own folder, which
        /// Dispose deletes.
        /// </summary>
        readonly string _dir = Path.Combine(Path.GetTempPath(), "tifftest_" + Guid.NewGuid().ToString("N"));

        public FloatTiffTests() { Directory.CreateDirectory(_dir); }
        public void Dispose() { Directory.Delete(_dir, true); }

        [Fact]
        public void FloatGeoTiffRoundTripsValuesAndMetadata()
        {
            string file = Path.Combine(_dir, "depth.tif");
            // 300 x 200 cells: two tiles wide, one tall with 256 tiles, so the edge tiles are padded.
            int width = 300, height = 200;
            // Every cell where (r + c) is a multiple of 7 is no-data; for example, r = 1, c = 2
            // gives 2.01234, expected back as 2.01.
            var data = new float[height, width];
            for (int r = 0; r < height; r++)
                for (int c = 0; c < width; c++)
                    data[r, c] = (r + c) % 7 == 0 ? -9999f : r * 0.01234f + c;
            var md = new TiffMetadata<float>(-9999f, RoundTo.Hundredths) { DataType = "Depth", DataUnits = "Feet", Software = "unit test" };

            FloatTiffWriter.Write(file, data, md);

            Assert.True(TiffBase.IsTiffFile(file));
            Assert.True(TiffBase.IsIEEFPData(file));
            Assert.False(TiffBase.IsBigTiff(file));
            using (var reader = new FloatTiffReader(file))
            {
                Assert.Equal(width, reader.GetImageWidth(0));
                Assert.Equal(height, reader.GetImageHeight(0));
                // 300 / 256 rounds up to 2 tiles across, and 200 / 256 rounds up to 1 tile down.
                Assert.Equal(2, reader.GetNumTilesWide(0));
                Assert.Equal(1, reader.GetNumTilesTall(0));

                var back = reader.GetTiffMetadata(0);
                Assert.Equal(-9999f, back.NoDataValue);
                Assert.Equal("Depth", back.DataType);
                Assert.Equal("Feet", back.DataUnits);
                Assert.Equal(RoundTo.Hundredths, back.Rounding);
                Assert.Equal("unit test", back.Software);
                Assert.Equal(256, back.TileWidth);

                // Every cell comes back rounded to 1/100; no-data stays no-data.
                double min = double.MaxValue, max = double.MinValue;
                int nodata = 0;
                // One full-size buffer is reused for both tiles; only the valid region of each
                // tile is compared.
                var tile = new float[256, 256];
                for (int t = 0; t < 2; t++)
                {
                    reader.GetTile(0, t, ref tile);
                    // The valid region is 256 × 200 for tile 0 and 44 × 200 for tile 1, which
                    // keeps the padding out of the comparison.
                    reader.GetValidRegion(0, t, out int vw, out int vh);
                    for (int r = 0; r < vh; r++)
                        for (int c = 0; c < vw; c++)
                        {
                            // Since there is one tile row, tile rows equal image rows, and tile
                            // column c maps to image column t·256 + c.
                            float expected = data[r, t * 256 + c];
                            if (expected == -9999f) { Assert.Equal(-9999f, tile[r, c]); nodata++; continue; }
                            Assert.Equal((float)Math.Round(expected, 2), tile[r, c]);
                            min = Math.Min(min, tile[r, c]);
                            max = Math.Max(max, tile[r, c]);
                        }
                }

                // The stored statistics must equal the min and max of the rounded values, and the
                // fraction must equal the no-data share of all cells.
                reader.ReadGDALStats(0, out double sMin, out double sMax, out double sMean, out double sStd, out double sFrac);
                Assert.Equal(min, sMin, 3);
                Assert.Equal(max, sMax, 3);
                Assert.Equal((double)nodata / (width * height), sFrac, 3);
            }
        }

        [Fact]
        public void OutOfRangeValuesBecomeNoDataAfterRoundingAndNaNNoDataIsRefused()
        {
            string file = Path.Combine(_dir, "wse.tif");
            var md = new TiffMetadata<float>(-9999f, RoundTo.Tenths) { MinReasonableValue = 0f, MaxReasonableValue = 10f, TileWidth = 16, TileHeight = 16 };
            // Trace with tenths and a range of 0..10: 10.04 → 10.0 kept; 10.06 → 10.1, over the
            // range, so no-data; −0.04 → −0.0, compared as 0 and kept, because rounding comes
            // before the range check; −1 → no-data; 3.333 → 3.3.
            var data = new float[,] { { 10.04f, 10.06f, -0.04f, -1f, -9999f, 3.333f } };

            FloatTiffWriter.Write(file, data, md);

            using (var reader = new FloatTiffReader(file))
            {
                var tile = new float[16, 16];
                reader.GetTile(0, 0, ref tile);
                Assert.Equal(new[] { 10f, -9999f, 0f, -9999f, -9999f, 3.3f }, new[] { tile[0, 0], tile[0, 1], tile[0, 2], tile[0, 3], tile[0, 4], tile[0, 5] });
                // Padding beyond the image is no-data too.
                Assert.Equal(-9999f, tile[1, 0]);
            }

            // NaN cannot serve as a no-data value, because no value compares equal to it.
            Assert.Throws<ArgumentException>(() => FloatTiffWriter.Write(Path.Combine(_dir, "nan.tif"), data, new TiffMetadata<float>(float.NaN, RoundTo.None)));
        }

        [Fact]
        public void StatisticsAndNoDataWrittenUnderCommaCultureReadBack()
        {
            string file = Path.Combine(_dir, "comma.tif");
            var culture = Thread.CurrentThread.CurrentCulture;
            // German culture uses a comma as the decimal separator, so a writer that formatted
            // numbers with the current culture would produce "2,25" where the reader expects 2.25.
            Thread.CurrentThread.CurrentCulture = new CultureInfo("de-DE");
            try
            {
                FloatTiffWriter.Write(file, new float[,] { { 1.5f, 2.25f, -9999.5f } }, new TiffMetadata<float>(-9999.5f, RoundTo.None) { TileWidth = 16, TileHeight = 16 });

                using (var reader = new FloatTiffReader(file))
                {
                    Assert.Equal(-9999.5f, reader.GetNoData(0));
                    reader.ReadGDALStats(0, out double min, out double max, out _, out _, out _);
                    Assert.Equal(1.5, min);
                    Assert.Equal(2.25, max);
                }
            }
            finally
            {
                // The culture is restored in finally so other tests on this thread keep their
                // culture even if this one fails.
                Thread.CurrentThread.CurrentCulture = culture;
            }
        }
    }
}
