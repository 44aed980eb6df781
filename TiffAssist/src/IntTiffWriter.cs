/*
 * Writes int rasters to tiled TIFF files, declaring the signed-integer sample format and passing
 * byte copies of the caller's arrays to TiffWriter<int>.
 */
using System;

namespace TiffAssist
{
    public class IntTiffWriter : TiffWriter<int>
    {
        public IntTiffWriter(string filename, int imageWidth, int imageHeight, TiffMetadata<int> metadata, bool deleteExistingFile=true)
            : base(filename, imageWidth, imageHeight, BitMiracle.LibTiff.Classic.SampleFormat.INT, false, metadata, "", deleteExistingFile) { }

        public override void WriteTile(int tileNumber, Int32[] data)
        {
            byte[] convertedData = new byte[data.Length * this.SizeOfT];
            // BlockCopy moves the values' in-memory bytes unchanged, so they reach
            // WriteTileInternal in the machine's byte order, one SizeOfT-wide slot per element.
            Buffer.BlockCopy(data, 0, convertedData, 0, convertedData.Length);
            this.WriteTileInternal(tileNumber, convertedData);
        }

        public override void WriteTile(int tileNumber, Int32[,] data)
        {
            byte[] convertedData = new byte[data.Length * this.SizeOfT];
            // A rectangular array is copied row by row, so data[r, c] lands at element offset r *
            // columns + c of the tile.
            Buffer.BlockCopy(data, 0, convertedData, 0, convertedData.Length);
            this.WriteTileInternal(tileNumber, convertedData);
        }
    } //IntTiffWriter
}
