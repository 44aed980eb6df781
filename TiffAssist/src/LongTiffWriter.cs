/*
 * Writes 64-bit integer rasters to tiled TIFF files, declaring the signed-integer sample format
 * and passing byte copies of the caller's arrays to TiffWriter<long>.
 */
using System;

namespace TiffAssist
{
    public class LongTiffWriter : TiffWriter<long>
    {
        public LongTiffWriter(string filename, int imageWidth, int imageHeight, TiffMetadata<long> metadata, bool deleteExistingFile = true)
            : base(filename, imageWidth, imageHeight, BitMiracle.LibTiff.Classic.SampleFormat.INT, false, metadata, "", deleteExistingFile) { }

        public override void WriteTile(int tileNumber, Int64[] data)
        {
            byte[] convertedData = new byte[data.Length * this.SizeOfT];
            // BlockCopy moves the values' in-memory bytes unchanged, so they reach
            // WriteTileInternal in the machine's byte order, one SizeOfT-wide slot per element.
            Buffer.BlockCopy(data, 0, convertedData, 0, convertedData.Length);
            this.WriteTileInternal(tileNumber, convertedData);
        }

        public override void WriteTile(int tileNumber, Int64[,] data)
        {
            byte[] convertedData = new byte[data.Length * this.SizeOfT];
            // A rectangular array is copied row by row, so data[r, c] lands at element offset r *
            // columns + c of the tile.
            Buffer.BlockCopy(data, 0, convertedData, 0, convertedData.Length);
            this.WriteTileInternal(tileNumber, convertedData);
        }

    }
}
