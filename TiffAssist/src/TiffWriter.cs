/*
 * Writes single-sample, tiled, deflate-compressed TIFF images whose pixels are a struct type,
 * leaving subclasses to turn typed tiles into bytes through the abstract WriteTile methods. Both
 * constructors open the image through the base class and then call Initialize, which sets the
 * directory's tags and caches the sizes and tile counts. Tiles can be copied from a reader in
 * order, stored as already compressed bytes, or round-tripped to get their compressed form. GDAL
 * metadata items collect in an XML element. The static SetCustomTag reopens a file in append mode
 * to add one custom tag, under a lock because its static fields feed the LibTiff tag extender
 * callback. A cancelled write deletes the file on dispose.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;
using Utility;
using BitMiracle.LibTiff.Classic;
using Utility.Progress;
using Files = Utility.Files;

namespace TiffAssist
{
    /// <summary>
    /// Base class for tiff writers that indicates the type of data contained within the tiff.
    /// </summary>
    /// <typeparam name="T">Struct type that will be written.</typeparam>
    public abstract class TiffWriter<T> : TiffBase where T : struct
    {
        /// <summary>
        /// Serializes SetCustomTag callers, since customTag and customTagValue below are static and
        /// TagExtender reads them while LibTiff opens the file; two threads setting tags at once
        /// would otherwise overwrite each other's values.
        /// </summary>
        protected static object CustomTagLock = new object();
        /// <summary>
        /// Holds the extender that was installed before SetCustomTag registered TagExtender, so
        /// TagExtender can chain to it and the finally block can put it back.
        /// </summary>
        protected new static Tiff.TiffExtendProc m_parentExtender;
        protected static CustomTags customTag;
        protected static object customTagValue;

        /// <summary>
        /// Set in Initialize from GetNumDirectories and used as the directory number for the tile
        /// count queries there.
        /// </summary>
        protected int CurrentDir { get; private set; }
        protected int Width { get; private set; }
        protected int Height { get; private set; }
        protected int TilesWide { get; private set; }
        protected int TilesTall { get; private set; }
        /// <summary>
        /// Byte size of one T from Marshal.SizeOf; times 8 it becomes BITSPERSAMPLE, e.g. 4 bytes
        /// for float gives 32 bits.
        /// </summary>
        protected int SizeOfT { get; private set; }
        protected bool TrackStats { get; private set; }
        protected TiffMetadata<T> Metadata { get; private set; }
        public Dictionary<int, Stats> TileStats { get; private set; }
        protected XElement GdalTag { get; private set; }
        /// <summary>
        /// Set by RequestCancel; Dispose deletes the file when it is true.
        /// </summary>
        private bool _cancelRequested;

        /// <summary>
        /// Tiff writer base constructor.
        /// </summary>
        /// <param name="tiffFilename">The full path to the .tif file on disk.</param>
        /// <param name="imageWidth">Total width of the image.</param>
        /// <param name="imageHeight">Total height of the image.</param>
        /// <param name="dataFormat">The format of the data to be written.</param>
        public TiffWriter(
            string tiffFilename,
            int imageWidth,
            int imageHeight,
            SampleFormat dataFormat,
            bool trackStats,
            TiffMetadata<T> metadata,
            string appendArg = "",
            bool deleteExistingFile = true) : base(
                tiffFilename,
                Files.Paths.FileExistsLong(tiffFilename) && !deleteExistingFile
                    ? "a" + appendArg
                    : "w" + appendArg,
                deleteExistingFile)
        {
            // The base call has already chosen the mode: an existing file kept with
            // deleteExistingFile false opens in append mode, "a" plus appendArg, and anything else
            // opens in write mode, e.g. appendArg "8" on a new file gives "w8".
            Initialize(imageWidth, imageHeight, dataFormat, trackStats, metadata);
        }

        /// <summary>
        /// Writes into a caller-supplied stream instead of a named file; the same Initialize sets
        /// up the tags.
        /// </summary>
        public TiffWriter(
            Stream stream,
            int imageWidth,
            int imageHeight,
            SampleFormat dataFormat,
            bool trackStats,
            TiffMetadata<T> metadata) : base(stream)
        {
            Initialize(imageWidth, imageHeight, dataFormat, trackStats, metadata);
        }

        /// <summary>
        /// Runs once right after the base opens the image, because every SetField here targets the
        /// directory LibTiff is currently building; the layout is fixed at one sample per pixel,
        /// contiguous planes, top-left orientation, min-is-black and deflate compression.
        /// </summary>
        private void Initialize(
            int imageWidth,
            int imageHeight,
            SampleFormat dataFormat,
            bool trackStats,
            TiffMetadata<T> metadata)
        {
            //Setup the size calcs.
            SizeOfT = Marshal.SizeOf(default(T));

            Width = imageWidth;
            Height = imageHeight;
            Metadata = metadata;

            TrackStats = trackStats;
            TileStats = new Dictionary<int, Stats>();
            GdalTag = new XElement("GDALMetadata");

            // Null or empty strings are skipped so no empty ASCII tag is written.
            if (Metadata.Artist != null && Metadata.Artist != "")
                _tiffImage.SetField(TiffTag.ARTIST, Metadata.Artist);

            if (Metadata.Software != null && Metadata.Software != "")
                _tiffImage.SetField(TiffTag.SOFTWARE, Metadata.Software);

            if (Metadata.ImageDescription != null && Metadata.ImageDescription != "")
                _tiffImage.SetField(TiffTag.IMAGEDESCRIPTION, Metadata.ImageDescription);

            _tiffImage.SetField(TiffTag.IMAGEWIDTH, Width);
            _tiffImage.SetField(TiffTag.IMAGELENGTH, Height);
            _tiffImage.SetField(TiffTag.TILEWIDTH, Metadata.TileWidth);
            _tiffImage.SetField(TiffTag.TILELENGTH, Metadata.TileHeight);
            _tiffImage.SetField(TiffTag.SAMPLESPERPIXEL, 1);
            _tiffImage.SetField(TiffTag.BITSPERSAMPLE, SizeOfT * 8);
            _tiffImage.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG);
            _tiffImage.SetField(TiffTag.ORIENTATION, Orientation.TOPLEFT);
            _tiffImage.SetField(TiffTag.SAMPLEFORMAT, dataFormat);
            _tiffImage.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISBLACK);
            _tiffImage.SetField(TiffTag.COMPRESSION, Compression.ADOBE_DEFLATE);
            // ZIPQUALITY 1 is the lowest deflate level, favouring speed over size for every tile
            // written later.
            _tiffImage.SetField(TiffTag.ZIPQUALITY, 1);

            // Overview levels are marked as reduced-resolution images so readers treat them as
            // subfiles of a main image.
            if (Metadata.IsLowResOverlay)
            {
                _tiffImage.SetField(
                    TiffTag.SUBFILETYPE,
                    FileType.REDUCEDIMAGE);
            }

            _tiffImage.SetField(
                TiffTag.FILLORDER,
                FillOrder.MSB2LSB);

            // CurrentDir takes the directory count reported at this point, and the tile counts are
            // then read for that directory number after the size and tile tags above have been
            // set.
            CurrentDir = GetNumDirectories();

            TilesWide = GetNumTilesWide(CurrentDir);
            TilesTall = GetNumTilesTall(CurrentDir);
        }

        /// <summary>
        /// Marks the write as cancelled so that the tiff file is deleted on dispose.
        /// </summary>
        protected void RequestCancel()
        {
            _cancelRequested = true;
        }

        /// <summary>
        /// Each subclass implements storing one tile, given flat or two-dimensional, at the given
        /// tile number.
        /// </summary>
        public abstract void WriteTile(int tileNumber, T[] data);
        public abstract void WriteTile(int tileNumber, T[,] data);

        /// <summary>
        /// Used to dump entire levels of tiffs to another tiff.
        /// </summary>
        /// <param name="reader">The Tiff reader to pull tiles from.</param>
        /// <param name="tileIndices">
        /// List of tile indices in the correct order that should be written directly
        /// to this tiff.
        /// </param>
        /// <param name="level">
        /// Which level of tiffs should be extracted from the reader.
        /// </param>
        /// <param name="noDataTileIndices">No data tiles in the level.</param>
        /// <param name="prog">Progress reporter for the export task.</param>
        public void WriteSubsetTilesFromTiff(
            TiffReader<T> reader,
            IList<int> tileIndices,
            int level,
            HashSet<int> noDataTileIndices = null,
            ProgressReporter prog = null)
        {
            // A missing reporter is replaced so the loop can report and check cancellation without
            // null tests.
            if (prog == null)
                prog = ProgressReporter.None();

            // Tiles are written at position ii in this tiff, not at their index in the reader, so
            // tileIndices sets both which tiles are copied and their order; e.g. indices {7, 8,
            // 12} become tiles 0, 1 and 2.
            for (int ii = 0; ii < tileIndices.Count; ii++)
            {
                // Sets progress unless progress has
                // been cancelled.
                prog.ReportProgress((int)(100.0 * ((double)ii / (double)tileIndices.Count)));

                // Progress is reported before each tile, e.g. tile 3 of 12 gives 25; on cancel the
                // loop returns at once and the file is marked for deletion on dispose.
                if (prog.CancelRequested)
                {
                    RequestCancel();
                    return;
                }

                T[,] tile = null;

                // Tiles listed as no-data are replaced by the reader's no-data tile for the level
                // instead of being read.
                if (noDataTileIndices != null)
                {
                    if (noDataTileIndices.Contains(tileIndices[ii]))
                    {
                        reader.GetNoDataTile(level, ref tile);
                    }
                    else
                    {
                        reader.GetTile(level, tileIndices[ii], ref tile);
                    }
                }
                else
                {
                    reader.GetTile(level, tileIndices[ii], ref tile);
                }

                WriteTile(ii, tile);
            }
        }

        /// <summary>
        /// Hands bytes already laid out for one tile to LibTiff, which compresses them with the
        /// directory's compression.
        /// </summary>
        protected void WriteTileInternal(int TileNumber, byte[] data)
        {
            _tiffImage.WriteEncodedTile(
                TileNumber,
                data,
                data.Length);
        }

        /// <summary>
        /// Compresses a tile by writing it into this tiff, then reads the stored compressed bytes
        /// back into a new array sized by RawTileSize; the tile stays written at
        /// writableTileNumber.
        /// </summary>
        public byte[] GetRawTile(int writableTileNumber, byte[] data)
        {
            _tiffImage.WriteEncodedTile(
                writableTileNumber,
                data,
                data.Length);

            var rawTileSize = _tiffImage.RawTileSize(writableTileNumber);

            data = new byte[rawTileSize];

            _tiffImage.ReadRawTile(
                writableTileNumber,
                data,
                0,
                (int)rawTileSize);

            return data;
        }

        /// <summary>
        /// Useful in compiled (multi-tiff) saving situations when tiffs are used as input.
        /// </summary>
        /// <param name="tileNumber">Number of the tile to be written in level-0 pixels.</param>
        /// <param name="data">Raw data that will be compressed.</param>
        public void WriteRawTile(int tileNumber, byte[] data)
        {
            // The bytes are stored as given with no compression step, so they must already be in
            // the directory's compressed form for that tile.
            _tiffImage.WriteRawTile(tileNumber, data, data.Length);
        }

        /// <summary>
        /// Each setter below stores one GDAL metadata item under a fixed name, replacing any
        /// earlier value for that name.
        /// </summary>
        public void SetGDALTagRounding(string value)
        {
            SetGDALTag(PRECISION_NAME, value);
        }

        public void SetGDALTagQuantiles(string value)
        {
            SetGDALTag(QUANTILES_NAME, value);
        }

        public void SetGDALTagDataType(string value)
        {
            SetGDALTag(TYPE_NAME, value);
        }

        public void SetGDALTagDataUnits(string value)
        {
            SetGDALTag(UNITS_NAME, value);
        }

        public void SetGDALTagMin(string value)
        {
            SetGDALTag(MINIMUM_NAME, value);
        }

        public void SetGDALTagMax(string value)
        {
            SetGDALTag(MAXIMUM_NAME, value);
        }

        public void SetGDALTagFracNodata(string value)
        {
            SetGDALTag(FRACTION_NODATA_NAME, value);
        }

        public void SetGDALTagMean(string value)
        {
            SetGDALTag(MEAN_NAME, value);
        }

        public void SetGDALTagStdDev(string value)
        {
            SetGDALTag(STANDARD_DEVIATION_NAME, value);
        }

        public void SetGDALTagHisto(string value)
        {
            SetGDALTag(HISTOGRAM_NAME, value);
        }

        /// <summary>
        /// Adds an Item element with name and sample "0" attributes and the value as text, after
        /// ClearGDALTag has dropped any Item of the same name, so repeated calls keep one item per
        /// name.
        /// </summary>
        private void SetGDALTag(string name, string value)
        {
            ClearGDALTag(name);

            XElement tag = new XElement("Item");
            tag.SetAttributeValue("name", name);
            tag.SetAttributeValue("sample", "0");
            tag.Value = value;
            GdalTag.Add(tag);
        }

        private void ClearGDALTag(string name)
        {
            // Matches Item children by their name attribute; Remove then detaches every match from
            // GdalTag.
            var elements = GdalTag
                .Elements("Item")
                .Where(el => (string)el.Attribute("name") == name);
            if (elements != null && elements.Count() > 0)
                elements.Remove();
        }

        /// <summary>
        /// Will write the custom tag to the
        /// Tiff as the last step in the write process.
        /// </summary>
        /// <param name="Value">Pass a a value of 4 characters or less.</param>
        public static void SetCustomTag(
            string TiffFilename,
            int DirectoryNumber,
            CustomTags Tag,
            object Value)
        {
            // Everything from setting the static tag and value to restoring the previous extender
            // happens under the lock, because TagExtender reads those statics when LibTiff
            // registers tags for the file opened below.
            lock (CustomTagLock)
            {
                customTag = Tag;
                customTagValue = Value;

                // TagExtender is installed before the file is opened so the custom tag is known to
                // LibTiff by the time SetField is called.
                m_parentExtender =
                    Tiff.SetTagExtender(TagExtender);

                try
                {
                // The mode is passed by reference to TiffOpenCheckMode; append mode reopens the
                // existing file so one directory can be changed.
                string mode = "a";
                using (var tiff = TiffOpenCheckMode(TiffFilename, ref mode))
                {
                    // Go to the directory.
                    tiff.SetDirectory((short)DirectoryNumber);

                    // Strings and byte arrays go in as ASCII values; strings of 5 to 8 characters
                    // get eight null characters appended, e.g. "ABCDE" becomes 13 characters, and
                    // byte arrays of 5 to 8 bytes are copied into a zero-filled 9-byte array, e.g.
                    // 6 bytes followed by three zeros. Shorter or longer values pass through
                    // unchanged.
                    if (Value is string || Value.GetType() == typeof(byte[]))
                    {
                        if (Value is string)
                        {
                            string str = (string)Value;
                            if (str.Length > 4 && str.Length <= 8)
                            {
                                for (int ii = 0; ii < 8; ii++)
                                {
                                    str += "\0";
                                }

                                Value = str;
                            }
                        }

                        if (Value.GetType() == typeof(byte[]))
                        {
                            byte[] data = (byte[])Value;
                            if (data.Length > 4 && data.Length <= 8)
                            {
                                byte[] newBytes = new byte[9];
                                for (int ii = 0; ii < newBytes.Length - 1; ii++)
                                {
                                    if (data.Length > ii)
                                    {
                                        newBytes[ii] = data[ii];
                                    }
                                    else
                                    {
                                        newBytes[ii] = 0;
                                    }
                                }

                                Value = newBytes;
                            }
                        }

                        tiff.SetField((TiffTag)customTag, Value);
                    }
                    else if (Value.GetType() == typeof(Int32))
                    {
                        // Numeric scalars are wrapped in one-element arrays with a count of 1,
                        // matching the count-first SetField form that TagExtender's passCount
                        // registration expects; the array branches pass their own length.
                        tiff.SetField((TiffTag)customTag, 1, new Int32[] { (Int32)customTagValue });
                    }
                    else if (Value.GetType() == typeof(float))
                    {
                        tiff.SetField((TiffTag)customTag, 1, new float[] { (float)customTagValue });
                    }
                    else if (Value.GetType() == typeof(double))
                    {
                        tiff.SetField((TiffTag)customTag, 1, new double[] { (double)customTagValue });
                    }
                    else if (Value.GetType() == typeof(Int32[]))
                    {
                        tiff.SetField((TiffTag)customTag, ((Array)customTagValue).Length, (Int32[])customTagValue);
                    }
                    else if (Value.GetType() == typeof(float[]))
                    {
                        tiff.SetField((TiffTag)customTag, ((Array)customTagValue).Length, (float[])customTagValue);
                    }
                    else if (Value.GetType() == typeof(double[]))
                    {
                        tiff.SetField((TiffTag)customTag, ((Array)customTagValue).Length, (double[])customTagValue);
                    }
                    else
                    {
                        // Any other type, such as short or long, is rejected.
                        throw new Exception("Type not supproted.");
                    }

                    // Writes the updated directory to the file while it is still open.
                    tiff.CheckpointDirectory();
                }
                }
                finally
                {
                // Restores the previous extender even if the write throws, so later opens no
                // longer register this tag.
                Tiff.SetTagExtender(m_parentExtender);
                }
            }
        }

        /// <summary>
        /// Called by LibTiff when a file is opened while this is the installed extender; registers
        /// one field for customTag whose LibTiff type follows the runtime type of customTagValue,
        /// e.g. a double[] value gives a DOUBLE field. The type name is lowercased, so Byte[]
        /// matches "byte[]", Int32 matches "int32" and Single matches "single".
        /// </summary>
        private static void TagExtender(Tiff tif)
        {
            TiffFieldInfo[] extraTags = new TiffFieldInfo[1];

            switch (customTagValue.GetType().Name.ToLower())
            {
                case "byte[]":
                case "string":
                    // ASCII fields take a variable count (-1) on read and write and no passed
                    // count.
                    extraTags[0] = new TiffFieldInfo(
                        (TiffTag)customTag,
                        -1,
                        -1,
                        TiffType.ASCII,
                        FieldBit.Custom,
                        true,
                        false,
                        customTag.ToString());
                    break;

                case "int32":
                case "int32[]":
                    // Numeric fields are registered with passCount true, which is why SetCustomTag
                    // passes a count before each array.
                    extraTags[0] = new TiffFieldInfo(
                        (TiffTag)customTag,
                        2,
                        2,
                        TiffType.SLONG,
                        FieldBit.Custom,
                        false,
                        true,
                        customTag.ToString());
                    break;

                case "float":
                case "float[]":
                case "single":
                case "single[]":
                    extraTags[0] = new TiffFieldInfo(
                        (TiffTag)customTag,
                        2,
                        2,
                        TiffType.FLOAT,
                        FieldBit.Custom,
                        false,
                        true,
                        customTag.ToString());
                    break;

                case "double":
                case "double[]":
                    extraTags[0] = new TiffFieldInfo(
                        (TiffTag)customTag,
                        2,
                        2,
                        TiffType.DOUBLE,
                        FieldBit.Custom,
                        false,
                        true,
                        customTag.ToString());
                    break;

                default:
                    throw new Exception("Type not supported for tiff writes.");
            }

            // Merges the field definition into the opened file, then chains to any previously
            // installed extender so its tags are still registered.
            tif.MergeFieldInfo(extraTags, extraTags.Length);

            if (m_parentExtender != null)
                m_parentExtender(tif);
        }
        #region INHERITED METHODS

        /// <summary>
        /// The parameterless wrappers below query the base class for the directory in the base
        /// _currentDirectory field, which is separate from the CurrentDir property set in
        /// Initialize.
        /// </summary>
        public new int GetImageHeight()
        {
            return GetImageHeight(_currentDirectory);
        }

        public new int GetImageWidth()
        {
            return GetImageWidth(_currentDirectory);
        }

        public new int GetNumBitsPerSample()
        {
            return GetNumBitsPerSample(_currentDirectory);
        }

        public new int GetNumSamplesPerPixel()
        {
            return GetNumSamplesPerPixel(_currentDirectory);
        }

        public new int GetNumTiles()
        {
            return GetNumTiles(_currentDirectory);
        }

        public new int GetNumTilesTall()
        {
            return GetNumTilesTall(_currentDirectory);
        }

        public new int GetNumTilesWide()
        {
            return GetNumTilesWide(_currentDirectory);
        }

        public new int GetTileHeight()
        {
            return GetTileHeight(_currentDirectory);
        }

        public new int GetTileWidth()
        {
            return GetTileWidth(_currentDirectory);
        }

        public new void GetValidRegion(int TileNumber, out int ValidWidth, out int ValidHeight)
        {
            GetValidRegion(_currentDirectory, TileNumber, out ValidWidth, out ValidHeight);
        }
        #endregion INHERITED METHODS

        /// <summary>
        /// Returns the text of an associated HDR file for Idrisi from TIFF.
        /// </summary>
        /// <param name="XLLCorner">X coordinate in UTM for LL corner of the image.</param>
        /// <param name="YLLCorner">Y coordinate in UTM for LL corner of the image.</param>
        /// <param name="CellSize">Number of meters per pixel.</param>
        /// <param name="NoData">Value in the image representing no data.</param>
        public static string GetHDR(
            int NumCols,
            int NumRows,
            double XLLCorner,
            double YLLCorner,
            int CellSize,
            float NoData)
        {
            // Written with "\n" line ends and the invariant number format, so the decimal
            // separator is always a period.
            return
                "ncols\t" + NumCols.ToString() + "\n" +
                "nrows\t" + NumRows.ToString() + "\n" +
                "xllcorner\t" + XLLCorner.ToString(CultureInfo.InvariantCulture) + "\n" +
                "yllcorner\t" + YLLCorner.ToString(CultureInfo.InvariantCulture) + "\n" +
                "cellsize\t" + CellSize.ToString() + "\n" +
                "NODATA_value\t" + NoData.ToString(CultureInfo.InvariantCulture) + "\n" +
                "byteorder\tLSBFIRST";
        }

        /// <summary>
        /// The base dispose runs first so the file is closed before a cancelled write deletes it at
        /// _tiffFileName.
        /// </summary>
        protected override void Dispose(bool isDisposing)
        {
            base.Dispose(isDisposing);

            if (_cancelRequested)
            {
                File.Delete(_tiffFileName);
            }
        }
    }
}
