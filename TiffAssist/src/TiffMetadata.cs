/*
 * Carries the settings a writer is given and a reader recovers for one TIFF image: tile size (256
 * by 256 unless set), descriptive text, compression, nodata value, rounding, an optional histogram
 * bin size and optional reasonable-value limits.
 */
namespace TiffAssist
{
    public class TiffMetadata<T>
        where T : struct
    {
        public bool IsLowResOverlay;
        public string CompressionUsed;
        public int TileWidth = 256;
        public int TileHeight = 256;
        public string Artist = "";
        public string Software = "";
        public string DataType = "";
        public string DataUnits = "";
        public string ImageDescription = "";
        public T NoDataValue;
        public float? HistogramBinSize;
        public RoundTo Rounding;
        /// <summary>
        /// Null means that no limit was given.
        /// </summary>
        public T? MaxReasonableValue;
        public T? MinReasonableValue;
        /// <summary>
        /// Only nodata is required; rounding defaults to None. Everything else keeps the field defaults.
        /// </summary>
        public TiffMetadata(T noDataValue, RoundTo rounding = RoundTo.None)
        {
            this.NoDataValue = noDataValue;
            this.Rounding = rounding;
        }
    }
}
