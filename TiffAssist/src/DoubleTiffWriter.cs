/*
 * Writes double-precision floating-point tiles. It can round each valid non-NoData cell to a
 * decimal place or a binary fraction chosen by the metadata. Both WriteTile overloads round the
 * caller's array in place. When TrackStats is set, they also collect per-row Stats in parallel and
 * combine them into TileStats for that tile. The doubles are then copied into a byte buffer and
 * passed to WriteTileInternal.
 */
using System;
using System.Collections.Concurrent;
using System.Threading.Tasks;
using BitMiracle.LibTiff.Classic;
using Utility;
using Math = System.Math;
using Parallel = System.Threading.Tasks.Parallel;



namespace TiffAssist
{
    public class DoubleTiffWriter : TiffWriter<double>
    {
        // Variable function for rounding.
        readonly Func<double, double> ROUND;

        public DoubleTiffWriter(string filename, int imageWidth, int imageHeight, TiffMetadata<double> metadata, bool deleteExistingFile = true)
            : base(filename, imageWidth, imageHeight, SampleFormat.IEEEFP, false, metadata, "", deleteExistingFile)
        {
            // NaN is rejected because NaN never compares equal, so the tile[index] != noData
            // checks would treat NaN NoData cells as data and round them.
            if (double.IsNaN(metadata.NoDataValue))
                throw new ArgumentException("Cannot have input value NaN for NoData.");

            // Decimal modes use Math.Round with a digit count. Binary modes scale, round and
            // rescale; for sixteenths, 2.03 * 16 = 32.48 rounds to 32, giving 2.0. Math.Round's
            // default midpoint rule rounds to even.
            switch (Metadata.Rounding)
            {
                case RoundTo.None:
                    ROUND = null;
                    break;
                case RoundTo.Tenths:
                    ROUND = (f) => Math.Round(f, 1);
                    break;
                case RoundTo.Hundredths:
                    ROUND = (f) => Math.Round(f, 2);
                    break;
                case RoundTo.Thousandths:
                    ROUND = (f) => Math.Round(f, 3);
                    break;
                case RoundTo.Sixteenths:
                    ROUND = (f) => Math.Round(f * 16) / 16.0;
                    break;
                case RoundTo.ThirtySeconds:
                    ROUND = (f) => Math.Round(f * 32) / 32.0;
                    break;
                case RoundTo.SixtyFourths:
                    ROUND = (f) => Math.Round(f * 64) / 64.0;
                    break;
                case RoundTo.HundredTwentyEighths:
                    ROUND = (f) => Math.Round(f * 128) / 128.0;
                    break;
                case RoundTo.ThousandTwentyFourths:
                    ROUND = (f) => Math.Round(f * 1024) / 1024.0;
                    break;
                default:
                    throw new Exception("Round Type not supported.");
            }
        }

        /// <summary>
        /// Rounding mutates the caller's array, so the data passed in holds the rounded values
        /// after the call.
        /// </summary>
        public override void WriteTile(int TileNumber, double[] data)
        {
            if (this.TrackStats)
            {
                Stats stats = this.RoundTileWithStats(data, TileNumber);
                this.TileStats[TileNumber] = stats;
            }
            else
            {
                this.RoundTileNoStats(data, TileNumber);
            }

            // Write in bytes.
            byte[] tmp = new byte[data.Length * this.SizeOfT];
            Buffer.BlockCopy(data, 0, tmp, 0, tmp.Length);
            this.WriteTileInternal(TileNumber, tmp);
        }

        public override void WriteTile(int TileNumber, double[,] data)
        {
            if (this.TrackStats)
            {
                Stats stats = this.RoundTileWithStats(data, TileNumber);
                this.TileStats[TileNumber] = stats;
            }
            else
            {
                this.RoundTileNoStats(data, TileNumber);
            }

            // Write in bytes.
            byte[] tmp = new byte[data.Length * this.SizeOfT];
            Buffer.BlockCopy(data, 0, tmp, 0, tmp.Length);
            this.WriteTileInternal(TileNumber, tmp);
        }

        private void RoundTileNoStats(double[] tile, int TileNumber)
        {
            if (this.ROUND == null)
                return;

            double noData = this.Metadata.NoDataValue;
            int actualWidth = this.Metadata.TileWidth;
            // Only the valid width and height of this tile are visited, while actualWidth stays
            // the row stride. In a partial edge tile, the padding columns past validWidth keep
            // their values.
            this.GetValidRegion(this.CurrentDir, TileNumber, out int validWidth, out int tileHeight);

            // Each parallel iteration writes only its own row, so no locking is needed.
            Parallel.For(0, tileHeight, (i) =>
            {
                for (int j = 0; j < validWidth; j++)
                {
                    int index = i * actualWidth + j;
                    if (tile[index] != noData)
                        tile[index] = ROUND(tile[index]);
                }
            });
        }

        private void RoundTileNoStats(double[,] tile, int TileNumber)
        {
            if (this.ROUND == null)
                return;

            double noData = this.Metadata.NoDataValue;
            this.GetValidRegion(this.CurrentDir, TileNumber, out int validWidth, out int tileHeight);

            // In the 2D array the row is the first index, so no stride is needed and only the
            // valid region is rounded.
            Parallel.For(0, tileHeight, (i) =>
            {
                for (int j = 0; j < validWidth; j++)
                {
                    if (tile[i, j] != noData)
                        tile[i, j] = ROUND(tile[i, j]);
                }
            });
        }

        /*********************************************************************************************/

        private Stats RoundTileWithStats(double[] tile, int TileNumber)
        {
            double noData = this.Metadata.NoDataValue;
            int actualWidth = this.Metadata.TileWidth;
            // Unlike the no-stats path, this runs even when ROUND is null, because statistics are
            // still needed; the null check moves inside the loop.
            this.GetValidRegion(this.CurrentDir, TileNumber, out int validWidth, out int tileHeight);

            // Each row builds its own Stats to avoid shared mutable state across threads. The
            // thread-safe bag gathers them for a single Combine at the end.
            var rows = new ConcurrentBag<Stats>();
            {
                Parallel.For(0, tileHeight, (i) =>
                {
                    Stats myStats = new Stats(noData);
                    for (int j = 0; j < validWidth; j++)
                    {
                        int index = i * actualWidth + j;
                        if (ROUND != null && tile[index] != noData)
                            tile[index] = ROUND(tile[index]);
                    }
                    // The row slice is inserted after it has been rounded, so the statistics
                    // describe the values that will be written; padding past validWidth is
                    // excluded.
                    myStats.InsertRange(tile, i * actualWidth, validWidth);
                    rows.Add(myStats);
                });
            }
            return Stats.Combine(rows.ToArray());
        }

        private Stats RoundTileWithStats(double[,] tile, int TileNumber)
        {
            double noData = this.Metadata.NoDataValue;
            this.GetValidRegion(this.CurrentDir, TileNumber, out int validWidth, out int tileHeight);

            var rows = new ConcurrentBag<Stats>();
            {
                Parallel.For(0, tileHeight, (i) =>
                {
                    Stats myStats = new Stats(this.Metadata.NoDataValue);
                    for (int j = 0; j < validWidth; j++)
                    {
                        if (ROUND != null && tile[i, j] != noData)
                            tile[i, j] = ROUND(tile[i, j]);

                        // Each valid cell is inserted, NoData cells included, leaving their
                        // handling to the Stats instance built with the NoData value.
                        myStats.Insert(tile[i, j]);
                    }
                    rows.Add(myStats);
                });
            }
            // Row order in the bag is arbitrary, so Combine receives the per-row results in no
            // fixed order.
            return Stats.Combine(rows.ToArray());
        }


    }
}
