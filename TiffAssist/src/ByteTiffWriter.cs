/*
 * Writes 8-bit unsigned integer tiles to a TIFF through the base writer, passing the bytes through
 * unchanged and refusing any metadata that asks for rounding.
 */
using System;
using BitMiracle.LibTiff.Classic;

namespace TiffAssist
{
    /// <summary>
    /// A writer for a bytemap. This will not support rounding.
    /// </summary>
    public class ByteTiffWriter : TiffWriter<byte>
    {
        public ByteTiffWriter(string filename, int imageWidth, int imageHeight, TiffMetadata<byte> metadata, bool deleteExistingFile = true)
            : base(filename, imageWidth, imageHeight, SampleFormat.UINT, false, metadata, "", deleteExistingFile)
        {
            // Byte samples are never rounded, so any Rounding value other than None makes
            // construction fail.
            if (metadata.Rounding != RoundTo.None)
                throw new ArgumentException("No rounding is supported for ByteTiffReader.");
        }

        public override void WriteTile(int tileNumber, byte[] data)
        {
            this.WriteTileInternal(tileNumber, data);
        }

        public override void WriteTile(int tileNumber, byte[,] data)
        {
            // BlockCopy copies the rectangular array in row-major order, so row i of the tile
            // starts at offset i times the row length in tmp.
            byte[] tmp = new byte[data.Length * this.SizeOfT];
            Buffer.BlockCopy(data, 0, tmp, 0, tmp.Length);
            this.WriteTileInternal(tileNumber, tmp);
        }
    }
}
