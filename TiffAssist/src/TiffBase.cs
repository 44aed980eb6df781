/*
 * Holds one LibTiff handle, opened from a path or a stream, together with the number of the
 * directory it was last moved to. Every geometry getter goes through SetDirectory, so the handle
 * is repositioned only when the directory changes. Static helpers probe a file on disk, either by
 * opening a short-lived TiffReader<byte> or by reading the header bytes directly. Tile arithmetic
 * turns image and tile sizes into tile counts and into the in-image part of edge tiles. One error
 * handler is registered the first time any instance is built, and Dispose or the finalizer
 * releases the handle once.
 */
using BitMiracle.LibTiff.Classic;
using System;
using System.IO;
using System.Linq;
using System.Text;

namespace TiffAssist
{
    public abstract class TiffBase : IDisposable
    {
        /// <summary>
        /// Used as the handle name, and reported by Filename, when the source is a stream rather
        /// than a path.
        /// </summary>
        protected const string StreamName = "InMemory";
        protected Tiff _tiffImage;
        protected string _tiffFileName;
        /// <summary>
        /// Starts at -1 after opening, so the first request for any directory always reaches the
        /// handle.
        /// </summary>
        protected Int16 _currentDirectory;

        /// <summary>
        /// Order matters: the file is removed and its parent folder created before the handle is
        /// opened. Any failure to open ends in an exception, so a constructed instance always holds
        /// a non-null handle. With deleteExistingFile false, an existing file is still deleted by
        /// TiffOpenCheckMode when the mode contains 'w'.
        /// </summary>
        protected TiffBase(string filename, string mode, bool deleteExistingFile=true)
        {
            if (deleteExistingFile)
            {
                if (Utility.Files.Paths.FileExistsLong(filename))
                {
                    File.Delete(filename);
                }
            }

            string directory = Path.GetDirectoryName(filename);
            if (!string.IsNullOrEmpty(directory) && !Directory.Exists(directory))
            {
                Directory.CreateDirectory(directory);
            }

            // CEH is static, so only the first instance builds and registers the handler; later
            // instances reuse it.
            if (CEH == null)
            {
                CEH = new CustomErrorHandler();
                Tiff.SetErrorHandler(CEH);
            }
            _tiffFileName = filename;

            // mode is passed by reference and may gain an '8'; this constructor does not use the
            // changed value afterwards.
            _tiffImage = TiffOpenCheckMode(filename, ref mode);
            _currentDirectory = -1;
            if (_tiffImage == null)
            {
                throw new Exception("Could not open " + filename);
            }
        }

        /// <summary>
        /// For an existing file, an append mode on a BigTIFF file gets the LibTiff '8' flag added.
        /// Because of the else, any other mode containing 'w' deletes the file first, including 'w'
        /// on a BigTIFF file. IsBigTiff throws when the header is not TIFF, so an existing non-TIFF
        /// path fails here before LibTiff is called. A missing file goes straight to Tiff.Open with
        /// the mode unchanged.
        /// </summary>
        protected static Tiff TiffOpenCheckMode(string filename, ref string mode)
        {
            if (Utility.Files.Paths.FileExistsLong(filename))
            {
                if (IsBigTiff(filename) && mode.Contains('a') && !mode.Contains('8'))
                {
                    mode += '8';
                }
                else if (mode.Contains('w'))
                {
                    File.Delete(filename);
                }
            }

            return Tiff.Open(filename, mode);
        }

        protected static CustomErrorHandler CEH = null;

        /// <summary>
        /// Set by Dispose(bool), so repeated disposal, including from the finalizer, releases the
        /// handle only once.
        /// </summary>
        protected bool _isDisposed;

        /// <summary>
        /// Always opens for writing. It deletes no file and creates no folder, and the stream
        /// reaches LibTiff through a TiffStream adapter.
        /// </summary>
        protected TiffBase(Stream stream)
        {
            if (CEH == null)
            {
                CEH = new CustomErrorHandler();
                Tiff.SetErrorHandler(CEH);
            }
            _tiffFileName = StreamName;

            _tiffImage = Tiff.ClientOpen(StreamName, "w", stream, new TiffStream());
            _currentDirectory = -1;
            if (_tiffImage == null)
            {
                throw new Exception("Could not open source stream.");
            }
        }

        #region Public

        public string Filename
        { 
            get{ return _tiffFileName;} 
        }

        /// <summary>
        /// Reads the DescriptionAttribute on the enum member named by Rounding; a member without
        /// one returns its own name.
        /// </summary>
        public static string GetDescription(RoundTo Rounding)
        {
            var attributes = (System.ComponentModel.DescriptionAttribute[])Rounding.GetType().GetField(Rounding.ToString()).GetCustomAttributes(typeof(System.ComponentModel.DescriptionAttribute), false);
            if (attributes.Length == 0)
            {
                return Rounding.ToString();
            }

            return attributes[0].Description;
        }

        /// <summary>
        /// Item names looked up in the GDAL XML metadata by the readers' statistics, histogram and
        /// metadata parsing.
        /// </summary>
        public static readonly string MINIMUM_NAME = "STATISTICS_MINIMUM";
        public static readonly string MAXIMUM_NAME = "STATISTICS_MAXIMUM";
        public static readonly string MEAN_NAME = "STATISTICS_MEAN";
        public static readonly string STANDARD_DEVIATION_NAME = "STATISTICS_STDDEV";
        public static readonly string HISTOGRAM_NAME = "HISTOGRAM";
        public static readonly string PRECISION_NAME = "DECIMAL_PRECISION";
        public static readonly string QUANTILES_NAME = "QUANTILES";
        public static readonly string FRACTION_NODATA_NAME = "FRACTION_NODATA";
        public static readonly string UNITS_NAME = "UNITS";
        public static readonly string TYPE_NAME = "TYPE";



        /// <summary>
        /// Opens the file as a byte reader only to read SAMPLEFORMAT from the directory that is
        /// current after opening. Only the tag handling is inside the try, so a file that cannot be
        /// opened still throws from the reader's constructor. A missing tag, or a value that will
        /// not cast, gives false.
        /// </summary>
        public static bool IsIEEFPData(string Filename)
        {
            using (var tiffReader = new TiffAssist.TiffReader<byte>(Filename))
            {
                FieldValue[] info = tiffReader._tiffImage.GetField(TiffTag.SAMPLEFORMAT);
                try
                {
                    if (info == null || info.Length == 0){
                        return false;
                    }else{
                        if ((SampleFormat)info[0].Value == SampleFormat.IEEEFP){
                            return true;
                        }else{
                            return false;
                        }
                    }
                }catch{
                    return false;
                }
            }
        }


        /// <summary>
        /// Same probe as IsIEEFPData, but returns the format itself, with VOID for a missing or
        /// unreadable tag.
        /// </summary>
        internal static SampleFormat GetFormat(string filename)
        {
            using (var tiffReader = new TiffAssist.TiffReader<byte>(filename))
            {
                FieldValue[] info = tiffReader._tiffImage.GetField(TiffTag.SAMPLEFORMAT);
                try
                {
                    if (info == null || info.Length == 0)
                    {
                        return SampleFormat.VOID;
                    }
                    else
                    {
                        return (SampleFormat)info[0].Value;
                    }
                }
                catch
                {
                    return SampleFormat.VOID;
                }
            }
        }

        /// <summary>
        /// Returns 0 when BITSPERSAMPLE is absent or its boxed value is not an Int16, because the
        /// unboxing cast then throws and is caught.
        /// </summary>
        public static int BitsPerSample(string filename)
        {
            using (var tiffReader = new TiffAssist.TiffReader<byte>(filename))
            {
                FieldValue[] info = tiffReader._tiffImage.GetField(TiffTag.BITSPERSAMPLE);
                try
                {
                    if (info == null || info.Length == 0)
                    {
                        return 0;
                    }
                    else
                    {
                        return (Int16)info[0].Value;
                    }
                }
                catch
                {
                    return 0;
                }
            }
        }

        /// <summary>
        /// A TIFF header starts with two byte-order characters, 'II' or 'MM', followed by a 16-bit
        /// version: 42 for classic TIFF and 43 for BigTIFF. The low byte of the version comes first
        /// for 'II' and second for 'MM', so isTiff64 is set only for 'MM' and only decides whether
        /// one more byte is skipped. Example: the bytes M, M, 0, 43 return true. Any other pattern
        /// throws.
        /// </summary>
        public static bool IsBigTiff(string filename)
        {
            using (var reader = new StreamReader(filename, Encoding.UTF8))
            {
                bool isTiff64 = false;
                var val = reader.Read();
                switch (val)
                {
                    case 'I':
                        break;
                    case 'M':
                        isTiff64 = true;
                        break;
                    default:
                        throw new Exception("Bad tiff format.");
                }

                val = reader.Read();
                if ((!isTiff64 && val != 'I') || (isTiff64 && val != 'M'))
                {
                    throw new Exception("Bad tiff format.");
                }
                val = reader.Read();
                if (isTiff64)
                {
                    val = reader.Read();
                }

                if (val == 43)
                {
                    return true;
                }
                else if (val == 42)
                {
                    return false;
                }
                else
                {
                    throw new Exception("Bad tiff format.");
                }
            }
        }


        /// <summary>
        /// Walks the header the same way as IsBigTiff, but a mismatch returns false instead of
        /// throwing, and both 42 and 43 return true. Opening the file is outside any check, so a
        /// missing file still throws.
        /// </summary>
        public static bool IsTiffFile(string filename)
        {
            using (var reader = new StreamReader(filename, Encoding.UTF8))
            {
                bool isTiff64 = false;
                var val = reader.Read();
                switch (val)
                {
                    case 'I':
                        break;
                    case 'M':
                        isTiff64 = true;
                        break;
                    default:
                        return false;;
                }

                val = reader.Read();
                if ((!isTiff64 && val != 'I') || (isTiff64 && val != 'M'))
                {
                    return false;
                }
                val = reader.Read();
                if (isTiff64)
                {
                    val = reader.Read();
                }

                if (val == 43)
                {
                    return true;
                }
                else if (val == 42)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }

        #endregion public stuff

        #region Protected stuff
        /// <summary>
        /// LibTiff field reads apply to the current directory, so every getter below calls this
        /// first. The cache stays correct only while nothing else moves _tiffImage to another
        /// directory.
        /// </summary>
        protected void SetDirectory(Int16 directoryNumber)
        {
            if (_currentDirectory != directoryNumber)
            {
                _tiffImage.SetDirectory(directoryNumber);
                _currentDirectory = directoryNumber;
            }
        }


        /// <summary>
        /// Returns number of directories
        /// </summary>
        /// <returns></returns>
        public int GetNumDirectories()
        {
            return _tiffImage.NumberOfDirectories();
        }

        /// <summary>
        /// Get number of samples per pixel (i.e. bands)
        /// </summary>
        /// <param name="DirectoryNumber"></param>
        /// <returns></returns>
        protected int GetNumSamplesPerPixel(int DirectoryNumber)
        {
            this.SetDirectory((Int16)DirectoryNumber);
            // Like the other single-tag getters here, this takes value [0] with no null check, so
            // a directory that lacks the tag throws.
            return  _tiffImage.GetField(TiffTag.SAMPLESPERPIXEL)[0].ToInt();
        }

        protected int GetNumBitsPerSample(int DirectoryNumber)
        {
            this.SetDirectory((Int16)DirectoryNumber);
            return _tiffImage.GetField(TiffTag.BITSPERSAMPLE)[0].ToInt();
        }

        protected int GetNumTilesWide(int DirectoryNumber)
        {
            int ImgWidth = this.GetImageWidth(DirectoryNumber);
            int tileWidth = this.GetTileWidth(DirectoryNumber);
            return GetNumTilesWide(ImgWidth, tileWidth);
        }

        /// <summary>
        /// Rounds up so a partial column of tiles still counts: 1000 pixels with 256-pixel tiles
        /// gives 3.906, so 4 tiles.
        /// </summary>
        protected static int GetNumTilesWide(int imgWidth, int tileWidth)
        {
            return Convert.ToInt32(Math.Ceiling(imgWidth / (double)tileWidth));
        }

        protected int GetNumTilesTall(int DirectoryNumber)
        {
            int ImgHeight = this.GetImageHeight(DirectoryNumber);
            int tileHeight = this.GetTileHeight(DirectoryNumber);
            // Rounds up the same way for rows: 600 pixels with 256-pixel tiles gives 2.34, so 3
            // rows.
            return Convert.ToInt32(Math.Ceiling(ImgHeight / (double)tileHeight)); 
        }

        protected int GetNumTiles(int DirectoryNumber)
        {
            this.SetDirectory((Int16)DirectoryNumber);
            return _tiffImage.NumberOfTiles();
        }

        protected int GetImageWidth(int DirectoryNumber)
        {
            this.SetDirectory((Int16)DirectoryNumber);
            return _tiffImage.GetField(TiffTag.IMAGEWIDTH)[0].ToInt();
        }

        protected int GetImageHeight(int DirectoryNumber)
        {
            this.SetDirectory((Int16)DirectoryNumber);
            return _tiffImage.GetField(TiffTag.IMAGELENGTH)[0].ToInt();
        }

        protected int GetTileWidth(int DirectoryNumber)
        {
            this.SetDirectory((Int16)DirectoryNumber);
            return _tiffImage.GetField(TiffTag.TILEWIDTH)[0].ToInt();
        }

        protected int GetTileHeight(int DirectoryNumber)
        {
            this.SetDirectory((Int16)DirectoryNumber);
            return _tiffImage.GetField(TiffTag.TILELENGTH)[0].ToInt();
        }


        protected int GetNumValidCells(int DirectoryNumber, int tileIdx)
        {
            int ValidWidth, ValidHeight;
            GetValidRegion(DirectoryNumber, tileIdx, out ValidWidth, out ValidHeight);
            return ValidWidth * ValidHeight;
        }

        /// <summary>
        /// returns the valid width/height for a tile - as opposed to the 'hanging' over the edge width/height
        /// </summary>
        /// <param name="DirectoryNumber"></param>
        /// <param name="TileNumber"></param>
        /// <param name="ValidWidth"></param>
        /// <param name="ValidHeight"></param>
        public void GetValidRegion(int DirectoryNumber, int TileNumber,
                out int ValidWidth, out int ValidHeight)
        {
            int tileWidth = this.GetTileWidth(DirectoryNumber);
            int tileHeight = this.GetTileHeight(DirectoryNumber);
            int stats_NumTilesWide = GetNumTilesWide(DirectoryNumber);

            int imgWidth = this.GetImageWidth(DirectoryNumber);
            int imgHeight = this.GetImageHeight(DirectoryNumber);

            GetValidRegionThreadsafe(tileWidth, tileHeight, imgWidth, imgHeight, TileNumber, out ValidWidth, out ValidHeight);
        }

        /// <summary>
        /// Uses only its arguments, with no handle or cached directory. Tiles are numbered row by
        /// row. With 1000x600 pixels and 256x256 tiles there are 4 tiles per row, so tile 7 is
        /// column 3, row 1. It overhangs by 4*256-1000 = 24 pixels, giving validWidth 232. Since
        /// 2*256-600 is negative, validHeight stays 256.
        /// </summary>
        public static void GetValidRegionThreadsafe(int tileWidth, int tileHeight, int imgWidth, int imgHeight, int tileNumber, out int validWidth, out int validHeight)
        {
            int numTilesWide = GetNumTilesWide(imgWidth, tileWidth);

            int TileX = tileNumber % numTilesWide;
            int TileY = tileNumber / numTilesWide;

            int XPlus = (TileX + 1) * tileWidth - imgWidth;
            int YPlus = (TileY + 1) * tileHeight - imgHeight;

            if (XPlus > 0)
            {
                validWidth = tileWidth - XPlus;
            }
            else
            {
                validWidth = tileWidth;
            }

            if (YPlus > 0)
            {
                validHeight = tileHeight - YPlus;
            }
            else
            {
                validHeight = tileHeight;
            }
        }

        /// <summary>
        /// Normalizes the color map to 0 to 255
        /// </summary>
        /// <param name="DirectoryNumber"></param>
        /// <returns></returns>
        public System.Tuple<byte, byte, byte>[] GetColorMap(int DirectoryNumber)
        {
            SetDirectory((Int16)DirectoryNumber);
            FieldValue[] value = _tiffImage.GetField(TiffTag.COLORMAP);           ;

            // LibTiff reports the colour map as three arrays: red, green, blue. Any other count, a
            // non-Int16 array, or arrays of unequal length yields null rather than a partial map.
            if (value == null || value.Length != 3) { return null; }
            Int16[] red_m = value[0].Value as Int16[];
            if (red_m == null) { return null; }
            Int16[] green_m = value[1].Value as Int16[];
            if (green_m == null) { return null; }
            Int16[] blue_m = value[2].Value as Int16[];
            if (blue_m == null) { return null; }

            if (red_m.Length != blue_m.Length || red_m.Length != green_m.Length) { return null; }
            float norm = 65535;
            int l = red_m.Length;

            Tuple<byte, byte, byte>[] retVal = new Tuple<byte, byte, byte>[l];

            for (int i = 0; i < l; i++)
            {
                // Entries are 16-bit unsigned intensities stored in Int16, so they are read as
                // UInt16 before scaling to 0..255. For example, 65535 becomes 255, and 32768 gives
                // 255*32768/65535 = 127.50, which rounds to 128.
                byte red = (byte)Math.Round(255 * (UInt16)red_m[i] / norm);
                byte green = (byte)Math.Round(255 * (UInt16)green_m[i] / norm);
                byte blue = (byte)Math.Round(255 * (UInt16)blue_m[i] / norm);
                retVal[i] = new Tuple<byte, byte, byte>(red, green, blue);
            }

            return retVal;
        }

        /// <summary>
        /// Opens the file briefly as a byte reader and writes its tag dump through the instance
        /// method.
        /// </summary>
        public static void PrintDebugInfo(string tiffFilename, string debugInfoFilename)
        {
            using (var tiff = new TiffReader<byte>(tiffFilename))
            {
                tiff.PrintDebugInfo(debugInfoFilename);
            }
        }

        #endregion protected

        #region Disposal
        /// <summary>
        /// Dispose is virtual so I can override
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            // The disposing flag is not consulted, so the handle is released both on explicit
            // Dispose and from the finalizer.
            if (!_isDisposed)
            {
                if (_tiffImage != null)
                {
                    _tiffImage.Dispose();
                }
                _isDisposed = true;
            }
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        ~TiffBase()
        {
            this.Dispose(false);
        }

        #endregion disposal
    }
}
