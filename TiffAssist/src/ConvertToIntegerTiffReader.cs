/*
 * Opens an integer TIFF and exposes its tiles as int arrays, whatever the stored sample width. The
 * constructor checks that the file exists and rejects non-integer sample formats. It records
 * whether the samples are unsigned and opens one of three typed readers for 8, 16 or 32 bits per
 * sample. GetReader and GetTileFillOOB both dispatch to whichever reader field is non-null.
 * Dispose releases that reader.
 */
using BitMiracle.LibTiff.Classic;
using System;
using System.IO;
using Utility.Files;

namespace TiffAssist
{
    /// <summary>
    /// Class to read data in an integer GeoTiff into an <see cref="int"/> type.
    /// </summary>
    public class ConvertToIntegerTiffReader : IDisposable
    {
        ByteTiffReader _btr;
        TiffReader<short> _str;
        bool _unsigned;
        IntTiffReader _itr;

        public ConvertToIntegerTiffReader(string filename)
        {
            if (!Paths.FileExistsLong(filename))
                throw new FileNotFoundException(filename);

            SampleFormat format = TiffBase.GetFormat(filename);
            if (format != SampleFormat.INT && format != SampleFormat.UINT)
                throw new NotImplementedException("File needs to be an integer type (byte/short/int/long) at the moment.");
            // Only the 16-bit path uses this flag, because short cannot hold unsigned values above
            // 32767.
            _unsigned = format == SampleFormat.UINT;

            int bits = TiffBase.BitsPerSample(filename);
            // Any other sample width, for example 64 bits, throws NotSupportedException, so
            // exactly one reader field is set after construction.
            if (bits == 8)
                _btr = new ByteTiffReader(filename);
            else if (bits == 16)
                _str = new TiffReader<short>(filename);
            else if (bits == 32)
                _itr = new IntTiffReader(filename);
            else
                throw new NotSupportedException();
        }

        public TiffReaderBase GetReader()
        {
            if (_btr != null)
                return _btr;
            else if (_str != null)
                return _str;
            else if (_itr != null)
                return _itr;
            else
                throw new NotSupportedException();
        }

        /// <summary>
        /// Reads a tile through the active reader and widens it into arr, with out-of-bounds cells
        /// filled with fillValue cast to that reader's type.
        /// </summary>
        public void GetTileFillOOB(int DirectoryNumber, int TileNumber, int fillValue, ref int[] arr)
        {
            if (_btr != null)
            {
                byte[] _byte = null;
                // The fill value is narrowed to byte, so it wraps when it lies outside 0..255; for
                // example, 300 becomes 44.
                _btr.GetTileFillOOB(DirectoryNumber, TileNumber, (byte)fillValue, ref _byte);
                // The caller's array is reused when its length already matches the tile and is
                // replaced otherwise, so passing the same array across calls avoids reallocating.
                if (arr == null || arr.Length != _byte.Length)
                    arr = new int[_byte.Length];

                for (int i = 0; i < _byte.Length; i++)
                    arr[i] = _byte[i];
            }
            else if (_str != null)
            {
                short[] _short = null;
                _str.GetTileFillOOB(DirectoryNumber, TileNumber, (short)fillValue, ref _short);
                if (arr == null || arr.Length != _short.Length)
                    arr = new int[_short.Length];

                for (int i = 0; i < _short.Length; i++)
                    arr[i] = _unsigned ? (ushort)_short[i] : _short[i];
            }
            else if (_itr != null)
                _itr.GetTileFillOOB(DirectoryNumber, TileNumber, fillValue, ref arr);
            else
                throw new NotSupportedException();
        }

        /// <summary>
        /// Null-conditional calls are used because only one of the three readers was ever created.
        /// </summary>
        public void Dispose()
        {
            _btr?.Dispose();
            _str?.Dispose();
            _itr?.Dispose();
        }
    }
}
