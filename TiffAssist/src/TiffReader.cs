/*
 * Reads a TIFF file's tiles and tags as values of the struct type T. LibTiff decodes each tile
 * into a byte buffer, and those bytes are copied straight into T arrays with Buffer.BlockCopy. One
 * byte buffer per reader is reused for every tile read and handed back to callers, and caller
 * arrays passed by ref are reused when their shape already fits. Nodata, GDAL XML metadata and
 * other custom tags are read from the current directory through GetCustomTagValue. The static
 * helpers open their own short-lived reader or handle for a file name.
 */
using BitMiracle.LibTiff.Classic;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;

namespace TiffAssist
{
    public class TiffReader<T> : TiffReaderBase
        where T : struct
    {
        #region Properties

        /// <summary>
        /// Shared by GetTile and GetTileRaw and returned to callers directly, so the array a caller
        /// receives is overwritten or replaced by the next read on this reader.
        /// </summary>
        protected byte[] _buffer;

        #endregion

        protected int SizeOfT { get;private set; }

        public TiffReader(string TiffFileName)
            : base(TiffFileName, "r", false)
        {
            // Size in bytes of one T, used to turn tile byte counts into element counts; for float
            // it is 4.
            this.SizeOfT = System.Runtime.InteropServices.Marshal.SizeOf(new T());
        }


        /// <summary>
        /// If returns !exist or Unreadable, should just return NaN - error is
        /// signalled by bool, nodata of float/double type is set to NaN on error.
        /// </summary>
        /// <param name="DirectoryNumber"></param>
        /// <returns></returns>
        public T GetNoData(int DirectoryNumber)
        {
            // Example: a NODATA tag holding the ASCII text -9999 becomes -9999 of type T through
            // an invariant-culture conversion, so a decimal point is always read as '.'.
            try
            {
                byte[] bytes = this.GetCustomTagValue(DirectoryNumber, CustomTags.NODATA);
                if (bytes == null) { return this.GetNaNOrDefault(); }

                var ASCII = new System.Text.ASCIIEncoding();
                string strVal = ASCII.GetString(bytes);
                return (T)Convert.ChangeType(strVal, typeof(T), System.Globalization.CultureInfo.InvariantCulture);
            }
            catch
            {
                return this.GetNaNOrDefault();
            }
        }

        /// <summary>
        /// Unlike GetNoData, this leaves nodata untouched when the tag is missing or cannot be
        /// parsed, so the caller's value survives a false result.
        /// </summary>
        public bool TryGetNoData(int dirNumber, ref T nodata)
        {
            try
            {
                var rawbytes = this.GetCustomTagValue(dirNumber, CustomTags.NODATA);
                if (rawbytes == null) { return false; }

                var ASCII = new System.Text.ASCIIEncoding();
                string strVal = ASCII.GetString(rawbytes);
                nodata = (T)Convert.ChangeType(strVal, typeof(T), System.Globalization.CultureInfo.InvariantCulture);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// float and double get NaN; every other T gets default(T), which for the numeric types is
        /// 0.
        /// </summary>
        private T GetNaNOrDefault()
        {
            var type = typeof(T);
            if (type == typeof(float))
            {
                return (T)Convert.ChangeType(Single.NaN, typeof(T));
            }
            else if (type == typeof(double))
            {
                return (T)Convert.ChangeType(double.NaN, typeof(T));
            }
            else
            {
                return default(T);
            }
        }

        /// <summary>
        /// Starts from default nodata and no rounding, then overwrites each field only when its
        /// source is present. TYPE, UNITS and DECIMAL_PRECISION come from the GDAL XML; the text
        /// tags, tile sizes and compression come from the directory. Absent tags keep
        /// TiffMetadata's defaults, so an image without tile tags still reports 256 by 256 tiles
        /// and CompressionUsed stays null.
        /// </summary>
        public TiffMetadata<T> GetTiffMetadata(int DirectoryNumber)
        {
            SetDirectory((Int16)DirectoryNumber);
            var metdata = new TiffMetadata<T>(default(T), RoundTo.None);
            var gdalMetadataXML = this.GetGDALXML(DirectoryNumber);

            if (gdalMetadataXML != null)
            {
                metdata.DataType = ParseGdalXMLString(gdalMetadataXML, TiffBase.TYPE_NAME);
                metdata.DataUnits = ParseGdalXMLString(gdalMetadataXML, TiffBase.UNITS_NAME);
                var precision = ParseGdalXMLString(gdalMetadataXML, TiffBase.PRECISION_NAME);
                if (!string.IsNullOrEmpty(precision))
                {
                    // Matches RoundTo names without regard to case; if the match fails, TryParse
                    // still writes the enum's default value into Rounding.
                    Enum.TryParse(precision, true, out metdata.Rounding);
                }
            }
            
            var tags = _tiffImage.GetField(TiffTag.ARTIST);
            if (tags != null && tags.Length != 0)
            {
                metdata.Artist = tags[0].ToString();
            }

            tags = _tiffImage.GetField(TiffTag.SOFTWARE);
            if (tags != null && tags.Length != 0)
            {
                metdata.Software = tags[0].ToString();
            }

            tags = _tiffImage.GetField(TiffTag.IMAGEDESCRIPTION);
            if (tags != null && tags.Length != 0)
            {
                metdata.ImageDescription = tags[0].ToString();
            }

            tags = _tiffImage.GetField(TiffTag.TILELENGTH);
            if (tags != null && tags.Length != 0)
            {
                metdata.TileHeight = tags[0].ToInt();
            }

            tags = _tiffImage.GetField(TiffTag.TILEWIDTH);
            if (tags != null && tags.Length != 0)
            {
                metdata.TileWidth = tags[0].ToInt();
            }

            tags = _tiffImage.GetField(TiffTag.COMPRESSION);
            if (tags != null && tags.Length != 0)
            {
                metdata.CompressionUsed = tags[0].ToString();
            }

            //this is 'reasonably' safe, although a gdal file has better metadata for this.
            metdata.NoDataValue = this.GetNoData(DirectoryNumber);

            return metdata;
        }

        /// <summary>
        /// Decodes one tile of the current directory into _buffer, sized by TileSize() for a full
        /// tile, so edge tiles come back at full size including the part outside the image. Tile
        /// numbers at or beyond the directory's count throw. The returned array is the shared
        /// buffer, not a copy.
        /// </summary>
        protected byte[] GetTile(int DirectoryNumber, int TileNumber)
        {
            SetDirectory((Int16)DirectoryNumber);
            int numTiles = _tiffImage.NumberOfTiles();
            if (TileNumber >= numTiles)
            {
                throw new Exception("Requested tile doesn't exist in this directory.");
            }

            long tileSize = _tiffImage.TileSize(); //This is in Bytes

            //buffer reuse!
            if (_buffer == null || _buffer.Length != tileSize) {_buffer = new byte[tileSize];}

            //Apparently this overwrites the entire tile's worth in memory - 
            //borders that are 'bad' are padded with garbage! - which you can then 
            //'fake' happens again

            if (_tiffImage.ReadEncodedTile(TileNumber, _buffer, 0, (int)tileSize) == -1)
            {
                throw new Exception("Tile not read correctly: " + _tiffFileName);
            }
            return _buffer;
        }

        /// <summary>
        /// Returns the tile's stored bytes without decoding. RawTileSize varies from tile to tile,
        /// so the shared buffer is often reallocated, and a later GetTile may reallocate it back.
        /// </summary>
        public byte[] GetTileRaw(int DirectoryNumber, int TileNumber)
        {
            SetDirectory((Int16)DirectoryNumber);
            int numTiles = _tiffImage.NumberOfTiles();
            if (TileNumber >= numTiles)
            {
                throw new Exception("Requested tile doesn't exist in this directory.");
            }

            long rawTileSize = _tiffImage.RawTileSize(TileNumber); //This is in Bytes

            if (_buffer == null || _buffer.Length != rawTileSize) { _buffer = new byte[rawTileSize]; }

            if (_tiffImage.ReadRawTile(TileNumber, _buffer, 0, (Int32)rawTileSize) == -1)
            {
                throw new Exception("Tile not read correctly: " + _tiffFileName);
            }
            return _buffer;
        }

        public void GetTile(int DirectoryNumber, int TileNumber, ref T[] arr)
        {
            var buffer = this.GetTile(DirectoryNumber, TileNumber);
            // The element count is the byte count rounded up: a 256x256 float tile of 262144 bytes
            // gives 65536 elements. The whole buffer, including the part outside the image, is
            // copied.
            var arraySize = (int)Math.Ceiling(buffer.Length / (float)SizeOfT);
            if (arr == null || arr.Length != arraySize) { arr = new T[arraySize]; }
            System.Buffer.BlockCopy(buffer, 0, arr, 0, buffer.Length);
        }

        /// <summary>
        /// Fills a [height, width] tile array with the directory's nodata, which is NaN for float
        /// or double when no nodata tag exists. An array of the right shape is filled in place.
        /// </summary>
        public void GetNoDataTile(int DirectoryNumber, ref T[,] arr)
        {
            T nodata = GetNoData(DirectoryNumber);
            int l = this.GetTileHeight(DirectoryNumber);
            int w = this.GetTileWidth(DirectoryNumber);
            if (arr == null || arr.GetLength(0) != l || arr.GetLength(1) != w) { arr = new T[l, w]; }
            for (int i = 0; i < arr.GetLength(0); i++)
            {
                for (int j = 0; j < arr.GetLength(1); j++)
                {
                    arr[i, j] = nodata;
                }
            }
        }

        /// <summary>
        /// Copies row by row, so buffer element r*tileWidth + c lands at arr[r, c]. The tile must
        /// hold at most one T per pixel; a longer buffer makes BlockCopy throw, because the array
        /// is smaller than the bytes being copied.
        /// </summary>
        public void GetTile(int DirectoryNumber, int TileNumber, ref T[,] arr)
        {

            int tileHeight = this.GetTileHeight(DirectoryNumber);
            int tileWidth = this.GetTileWidth(DirectoryNumber);
            byte[] buffer = this.GetTile(DirectoryNumber, TileNumber);
            if (arr == null || arr.GetLength(0) != tileHeight || arr.GetLength(1) != tileWidth) { arr = new T[tileHeight, tileWidth]; }
            System.Buffer.BlockCopy(buffer, 0, arr, 0, buffer.Length);
        }

        /// <summary>
        /// Copies the decoded tile, then overwrites everything outside the image with fillValue:
        /// first the rows from validHeight down, then the columns from validWidth across. In the
        /// 1000x600 image with 256x256 tiles, tile 7 keeps columns 0..231 and gets fillValue in
        /// columns 232..255 of every row. Interior tiles return right after the copy.
        /// </summary>
        public void GetTileFillOOB(int DirectoryNumber, int TileNumber, T fillValue, 
            ref T[] arr)
        {
            var buffer = this.GetTile(DirectoryNumber, TileNumber);
            var arraySize = (int)Math.Ceiling(buffer.Length / (float)this.SizeOfT);
            if (arr == null || arr.Length != arraySize) { arr = new T[arraySize]; }
            Buffer.BlockCopy(buffer, 0, arr, 0, buffer.Length);

            int validWidth, validHeight;
            this.GetValidRegion(DirectoryNumber, TileNumber, out validWidth, out validHeight);
            var tileWidth = this.GetTileWidth(DirectoryNumber);
            var tileHeight = this.GetTileHeight(DirectoryNumber);

            if (validWidth == tileWidth && validHeight == tileHeight) { return; }

            //could combine, but this seems more clear
            for (int i = validHeight; i < tileHeight; i++)
            {
                for (int j = 0; j < tileWidth; j++)
                {
                    // The flat index assumes one T per pixel and rows that are tileWidth long.
                    arr[i * tileWidth + j] = fillValue;
                }
            }

            for (int i = 0; i < tileHeight; i++)
            {
                for (int j = validWidth; j < tileWidth; j++)
                {
                    arr[i * tileWidth + j] = fillValue;
                }
            }
        }

        /// <summary>
        /// Same filling as the flat overload, on a [tileHeight, tileWidth] array.
        /// </summary>
        public void GetTileFillOOB(int DirectoryNumber, int TileNumber, T fillValue,
            ref T[,] arr)
        {
            var tileHeight = this.GetTileHeight(DirectoryNumber);
            var tileWidth = this.GetTileWidth(DirectoryNumber);
            var buffer = this.GetTile(DirectoryNumber, TileNumber);
            if (arr == null || arr.GetLength(0) != tileHeight 
                || arr.GetLength(1) != tileWidth) 
            { arr = new T[tileHeight, tileWidth]; }
            Buffer.BlockCopy(buffer, 0, arr, 0, buffer.Length);

            int validWidth, validHeight;
            this.GetValidRegion(DirectoryNumber, TileNumber, out validWidth, out validHeight);
            
            if (validWidth == tileWidth && validHeight == tileHeight) 
            { return; }

            for (int i = validHeight; i < tileHeight; i++)
            {
                for (int j = 0; j < tileWidth; j++)
                {
                    arr[i, j] = fillValue;
                }
            }

            for (int i = 0; i < tileHeight; i++)
            {
                for (int j = validWidth; j < tileWidth; j++)
                {
                    arr[i, j] = fillValue;
                }
            }
        }

        public bool IsTiled(int DirectoryNumber)
        {
            SetDirectory((Int16)DirectoryNumber);
            return _tiffImage.IsTiled();
        }

        #region gdalTiff
        /// <summary>
        /// Gets gdal metadata from image.  The 42112 tag returns a byte array which
        /// is the ASCII decoded xml from the tag. 'TIFFTAG_GDAL_METADATA' is the
        /// key, if needed.
        /// </summary>
        /// <param name="DirectoryNumber"></param>
        /// <returns></returns>
        public System.Xml.Linq.XElement GetGDALXML(int DirectoryNumber)
        {
            byte[] gdalMD = this.GetCustomTagValue(DirectoryNumber, CustomTags.GDAL_METADATA);
            if (gdalMD == null) { return null; }

            byte[] output = null;
            // Drops one trailing NUL terminator of the ASCII tag, since NUL is not a legal XML
            // character.
            if (gdalMD[gdalMD.Length - 1] == 0)
            {
                output = new byte[gdalMD.Length - 1];
                Buffer.BlockCopy(gdalMD, 0, output, 0, (gdalMD.Length - 1));
            }
            else
            {
                output = gdalMD;
            }

            System.Xml.Linq.XElement xmlfile = null;
            using (MemoryStream m = new MemoryStream(output))
            {
                // DTDs are ignored and no resolver is set, so only the tag's own bytes are read;
                // malformed XML throws from Load.
                var settings = new System.Xml.XmlReaderSettings { DtdProcessing = System.Xml.DtdProcessing.Ignore, XmlResolver = null };
                using (var xmlReader = System.Xml.XmlReader.Create(m, settings))
                {
                    xmlfile = System.Xml.Linq.XElement.Load(xmlReader);
                }
            }
            return xmlfile;
        }

        protected static double ParseGdalXMLDouble(System.Xml.Linq.XElement root, string matchingName)
        {
            // Exactly one matching item is required. Zero or duplicates give NaN, as does text
            // that does not parse under the invariant culture.
            var xlem = root.Elements("Item").Where(el => (string)el.Attribute("name") == matchingName);
            if (xlem.Count() == 1)
            {
                double result;
                // The Float style accepts exponent notation, so the text 5.89829230188518612E-01
                // parses to about 0.5898.
                if (double.TryParse(xlem.ElementAt(0).Value, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out result))
                {
                    return result;
                }
                else
                {
                    return Double.NaN;
                }
            }
            else
            {
                return Double.NaN;
            }
        }

        protected static string ParseGdalXMLString(System.Xml.Linq.XElement root, string matchingName)
        {
            // Looks only at Item children directly under root. No match gives the empty string,
            // and when there are duplicates the first one wins.
            var xlem = root.Elements("Item").Where(el => (string)el.Attribute("name") == matchingName);
            if (xlem.Count() == 0)
            {
                return "";
            }
            else
            {
                return Convert.ToString(xlem.ElementAt(0).Value);
            }
        }


        public static void ReadGDALStats(string TiffFilename, int DirectoryNumber,
                out double Min, out double Max, out double Mean, out double StdDev,
                out double FractionNodata)
        {
            // A FloatTiffReader is created for the file whatever T is, and it is disposed once the
            // statistics are read.
            using (FloatTiffReader reader = new FloatTiffReader(TiffFilename))
            {
                reader.ReadGDALStats(DirectoryNumber, out Min, out Max, out Mean,
                    out StdDev, out FractionNodata);
            }
        }

        /// <summary>
        /// Returns values as double
        /// </summary>
        /// <param name="DirectoryNumber"></param>
        /// <param name="Minimum"></param>
        /// <param name="Maximum"></param>
        /// <param name="Mean"></param>
        /// <param name="StandardDeviation"></param>
        /// <param name="FractionNodata"></param>
        public void ReadGDALStats(int DirectoryNumber, 
                out double Minimum, out double Maximum, out double Mean, out double StandardDeviation,
                out double FractionNodata)
        {
            // Every output starts as NaN, so a missing XML tag, or any missing or unparsable item,
            // yields NaN.
            Minimum = Double.NaN;
            Maximum = Double.NaN;
            Mean = Double.NaN;
            StandardDeviation = Double.NaN;
            FractionNodata = Double.NaN;

            var gdalmd = this.GetGDALXML(DirectoryNumber);

            if (gdalmd != null)
            {

                /*
                        <Item name="STATISTICS_MEAN">5.89829230188518612E-01</Item><Item name="STATISTICS_MINIMUM">3.80859283515801941E-15</Item<>Item name="STATISTICS_MAXIMUM">2.15735536813735962E+00</Item><Item name="STATISTICS_STDDEV">5.72834848034693143E-01</Item>
                        <Item name="STATISTICS_VALID_PERCENT">84.8480326834862862</Item>
                        <Item name="DECIMAL_PRECISION">2.0</Item><Item name="HISTOGRAM">278|8|1308|3766|5309|7278|9222|
                        10235|17788|23683|31006|27641|31294|23031|14090|11242|28062</Item><Item name="QUANTILES">
                        <Quantile pvalue="0">3.80858993530273438E-15</Quantile>
                        <Quantile pvalue="0.25">0.3492509500980377</Quantile>
                        <Quantile pvalue="0.5">0.57135032117366791</Quantile>
                        <Quantile pvalue="0.75">0.87404200434684753</Quantile>
                        <Quantile pvalue="1">2.15735530853271484</Quantile>
                        </Item>
                */

                Mean = TiffReader<T>.ParseGdalXMLDouble(gdalmd, TiffBase.MEAN_NAME);
                Minimum = TiffReader<T>.ParseGdalXMLDouble(gdalmd, TiffBase.MINIMUM_NAME);
                Maximum = TiffReader<T>.ParseGdalXMLDouble(gdalmd, TiffBase.MAXIMUM_NAME);
                StandardDeviation = TiffReader<T>.ParseGdalXMLDouble(gdalmd, TiffBase.STANDARD_DEVIATION_NAME);
                FractionNodata = TiffReader<T>.ParseGdalXMLDouble(gdalmd, TiffBase.FRACTION_NODATA_NAME);
            }
        }

        /// <summary>
        /// Reads the HISTOGRAM item of directory 0 and splits it on '|', dropping empty pieces, so
        /// 278|8|1308 gives [278, 8, 1308]. Missing XML or a missing item gives an empty array; a
        /// piece that is not an integer throws from Convert.ToInt32.
        /// </summary>
        public static int[] GetHistogram(string tiffFilename)
        {
            using (FloatTiffReader reader = new FloatTiffReader(tiffFilename))
            {
                var gdalXml = reader.GetGDALXML(0);
                if (gdalXml == null) { return new int[0]; }
                var gdalMetadataString = ParseGdalXMLString(gdalXml, TiffBase.HISTOGRAM_NAME);
                var splitString = gdalMetadataString.Split(new char[]{'|'}, StringSplitOptions.RemoveEmptyEntries);
                var retList = new List<int>();
                for (int i = 0; i < splitString.Length; i++)
                {
                    retList.Add(Convert.ToInt32(splitString[i]));
                }
                return retList.ToArray();
            }
        }

        /// <summary>
        /// Reinterprets the tag bytes as K values in the machine's byte order. The element count is
        /// truncated, but BlockCopy copies every byte, so the byte count must be a multiple of K's
        /// size. For example, 10 bytes read as int give a 2-element array, and BlockCopy throws on
        /// the 10-byte copy.
        /// </summary>
        public static K[] GetCustomTagValues<K>(string tiffFilename, int DirectoryNumber, 
            CustomTags CustomTag) where K : struct
        {
            var rawBytes = TiffReader<T>.GetCustomTagValueAsBytes(tiffFilename, DirectoryNumber, CustomTag);
            if (rawBytes == null) { return new K[0]; }
            var retVal = new K[rawBytes.Length / System.Runtime.InteropServices.Marshal.SizeOf(new K())];
            Buffer.BlockCopy(rawBytes, 0, retVal, 0, rawBytes.Length);
            return retVal;
        }

        public static string GetCustomTagValueAsString(string Filename, int DirectoryNumber,
                    CustomTags CustomTag)
        {
            var bytes = TiffReader<T>.GetCustomTagValueAsBytes(Filename, DirectoryNumber, CustomTag);
            // A missing tag gives null here, while GetCustomTagValues gives an empty array.
            if (bytes == null) { return null; }
            var ASCII = new System.Text.ASCIIEncoding();
            return ASCII.GetString(bytes);
        }

        /// <summary>
        /// This returns a byte array, where who knows how long the array is.
        /// </summary>
        /// <param name="DirectoryNumber"></param>
        /// <param name="CustomTag"></param>
        /// <returns></returns>
        public byte[] GetCustomTagValue(int DirectoryNumber, CustomTags CustomTag)
        {
            // GetField reads the current directory, so the directory is set first.
            SetDirectory((Int16)DirectoryNumber);
            var CustomTagInfo = _tiffImage.GetField((TiffTag)CustomTag);

            //This returns the actual NoData value, no matter what type it is
            //yah, this is hokey, but it is what it is!
            //for GDAL_METADATA, nodata was returning [0] as 42113 of count 7,
            //an odd ASCII value, but ugly, [1] is as type byte[], [2] is an int
            //sized 0.  It seems like [1] contains the value.
            if (CustomTagInfo == null ) { return null; }

            return CustomTagInfo[1].ToByteArray();
        }

        /// <summary>
        /// Uses a separate handle of its own, so it leaves any open reader's current directory
        /// alone. Mode "r" has no 'w', so TiffOpenCheckMode never deletes the file here, but it
        /// still checks the header and throws for an existing non-TIFF file. Unlike the
        /// constructors, this path does not register the error handler.
        /// </summary>
        public static byte[] GetCustomTagValueAsBytes(string Filename, int DirectoryNumber, CustomTags CustomTag)
        {
            string mode = "r";
            using (var tiffReader = TiffOpenCheckMode(Filename, ref mode))
            {
                tiffReader.SetDirectory((Int16)DirectoryNumber);
                var CustomTagInfo = tiffReader.GetField((TiffTag)CustomTag);

                if (CustomTagInfo == null) { return null; }

                return CustomTagInfo[1].ToByteArray();
            }
        }

        /// <summary>
        /// For each directory, writes every tag number below 65535 that GetField finds set. Each
        /// returned value gets a line with the tag name and a line with its type and value; a blank
        /// line follows each tag, and a dashed line separates directories. Any existing output file
        /// is deleted first. The loop moves through directories with SetDirectory, so the cached
        /// directory stays accurate.
        /// </summary>
        public void PrintDebugInfo(string FileNameOut)
        {
            File.Delete(FileNameOut);

            //read directory
            short DirectoryNumber = base._tiffImage.NumberOfDirectories();
            using (StreamWriter writer = new StreamWriter(FileNameOut))
            {
                for (short j = 0; j < DirectoryNumber; j++)
                {
                    //separate each directory with some extra spacing
                    if (j != 0) { writer.WriteLine("---------------------------------"); }

                    this.SetDirectory(j);
                    //read info from each directory
                    writer.WriteLine("Image {0}, page {1} has following tags set:\n", base._tiffFileName, j);

                    for (ushort i = 0; i < UInt16.MaxValue; i++)
                    {
                        var tag = (TiffTag)i;
                        var info = base._tiffImage.GetField(tag);
                        if (info != null)
                        {
                            for (int f = 0; f < info.Length; f++)
                            {
                                writer.WriteLine("{0}", tag.ToString());
                                writer.WriteLine("{0} : {1}", info[f].Value.GetType().ToString(), info[f].ToString());
                            }
                            writer.WriteLine();
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Drops the shared buffer only on explicit disposal; the finalizer path just releases the
        /// handle through the base.
        /// </summary>
        protected override void Dispose(bool isDisposing)
        {
            if (_isDisposed) { return; }
            base.Dispose(isDisposing);
            if (isDisposing) { _buffer = null; }
        }

        #endregion gdalTiff
    }
}
