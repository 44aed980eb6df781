// Stand-in for the outside Geospatial library: time-series rasters stored in HDF5 (Geospatial.IO), written from its callers.
// Layout: one 2D float dataset, a row per time and a column per cell (row-major over the grid), with the grid,
// times and no-data value as attributes of the dataset.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using Geospatial.Rasters;
using Geospatial.Vectors;
using H5Assist;
using Utility.Progress;

namespace Geospatial.IO
{
    public static class H5RasterWriter
    {
        public const string TimesAttribute = "Times";
        public const string NoDataAttribute = "NoData";
        public const string LeftAttribute = "Raster Left";
        public const string TopAttribute = "Raster Top";
        public const string CellSizeAttribute = "Raster Cell Size";
        public const string RowsAttribute = "Raster Rows";
        public const string ColsAttribute = "Raster Cols";
        public const string TimeFormat = "yyyy-MM-dd HH:mm:ss";

        /// <summary>Writes every time of the raster (its stored grid) as one row; no-data cells (and NaN) become noData.
        /// An existing dataset of that name is replaced.</summary>
        public static void WriteTimeSeriesRaster(H5Writer hw, ITimeSeriesRaster<float> raster, string datasetName, float noData, ProgressReporter prog)
        {
            if (prog == null) prog = ProgressReporter.None();
            var rd = raster.RasterDefinition;
            if (hw.ExistsAsDataset(datasetName)) hw.Delete(datasetName);
            int slash = datasetName.TrimEnd('/').LastIndexOf('/');
            if (slash > 0)
            {
                string group = datasetName.Substring(0, slash);
                if (!hw.ExistsAsGroup(group)) hw.CreateGroup(group);
            }
            int cols = (int)rd.CellCount;
            hw.Create2dExtendibleDataset<float>(datasetName, 1, cols);
            float? nd = raster.NoDataValue;
            float[] values = null;
            int count = raster.ProfileCount;
            using (var ds = hw.OpenDataset(datasetName, 26214400))
            {
                for (int i = 0; i < count; i++)
                {
                    raster.GetProfile(i, ref values);
                    for (int k = 0; k < values.Length; k++)
                        if (float.IsNaN(values[k]) || (nd.HasValue && values[k] == nd.Value)) values[k] = noData;
                    hw.AddRow(ds, values);
                    prog.ReportProgress((int)(100.0 * (i + 1) / Math.Max(1, count)));
                }
            }
            hw.WriteAttribute(datasetName, TimesAttribute, raster.Times.Select(t => t.ToString(TimeFormat, CultureInfo.InvariantCulture)).ToArray());
            hw.WriteAttribute(datasetName, NoDataAttribute, noData);
            hw.WriteAttribute(datasetName, LeftAttribute, rd.UpperLeft.X);
            hw.WriteAttribute(datasetName, TopAttribute, rd.UpperLeft.Y);
            hw.WriteAttribute(datasetName, CellSizeAttribute, rd.CellSize);
            hw.WriteAttribute(datasetName, RowsAttribute, rd.Rows);
            hw.WriteAttribute(datasetName, ColsAttribute, rd.Cols);
        }

        /// <summary>Rewrites the dataset with chunks that hold every time for a block of cells, so the series of one
        /// cell is read from few chunks. Attributes are kept.</summary>
        public static void OptimizeForVerticalReading(H5Writer hw, string datasetName, ProgressReporter prog)
        {
            if (prog == null) prog = ProgressReporter.None();
            var dims = hw.GetDatasetDimensions(datasetName);
            int rows = (int)dims[0], cols = (int)dims[1];
            if (rows == 0 || cols == 0) return;
            int chunkRows = Math.Min(rows, 1024);
            int chunkCols = Math.Max(1, Math.Min(cols, 262144 / chunkRows));
            string temp = datasetName + "__VERTICAL__";
            if (hw.ExistsAsDataset(temp)) hw.Delete(temp);
            hw.Create2dExtendibleDataset<float>(temp, chunkRows, chunkCols);
            const int block = 64;
            float[,] buf = null;
            for (int start = 0; start < rows; start += block)
            {
                int n = Math.Min(block, rows - start);
                hw.ReadRows(datasetName, start, n, ref buf);
                hw.AddRows(temp, buf, n);
                prog.ReportProgress((int)(100.0 * (start + n) / rows));
            }
            hw.CopyAttributesTo(datasetName, temp);
            hw.Delete(datasetName);
            hw.CopyTo(temp, datasetName);
            hw.Delete(temp);
        }

        /// <summary>Opens a dataset written by WriteTimeSeriesRaster. Returns Nothing (and reports why) when the file,
        /// the dataset or its grid attributes are missing. With loadIntoMemory every time is read at once; otherwise
        /// each time is read from the file when first used.</summary>
        public static H5TimeSeriesRasterDataSource<T> TryReadTimeSeriesRaster<T>(string filename, string datasetName, bool loadIntoMemory, ProgressReporter prog) where T : struct
        {
            if (prog == null) prog = ProgressReporter.None();
            try
            {
                if (!System.IO.File.Exists(filename))
                {
                    prog.ReportError("File not found: " + filename);
                    return null;
                }
                using (var hr = new H5Reader(filename))
                {
                    if (!hr.ExistsAsDataset(datasetName))
                    {
                        prog.ReportError("Dataset not found: " + datasetName);
                        return null;
                    }
                    double left = double.NaN, top = double.NaN, cell = double.NaN;
                    int rows = 0, cols = 0;
                    float nd = float.NaN;
                    string[] times = null;
                    bool ok = hr.TryReadAttributeScalar(datasetName, LeftAttribute, ref left)
                              & hr.TryReadAttributeScalar(datasetName, TopAttribute, ref top)
                              & hr.TryReadAttributeScalar(datasetName, CellSizeAttribute, ref cell)
                              & hr.TryReadAttributeScalar(datasetName, RowsAttribute, ref rows)
                              & hr.TryReadAttributeScalar(datasetName, ColsAttribute, ref cols)
                              & hr.TryReadAttribute(datasetName, TimesAttribute, ref times);
                    hr.TryReadAttributeScalar(datasetName, NoDataAttribute, ref nd);
                    if (!ok)
                    {
                        prog.ReportError("Dataset " + datasetName + " has no raster grid or times.");
                        return null;
                    }
                    var rd = new RasterDefinition(new Point(left, top), cell, rows, cols);
                    var dts = times.Select(s => DateTime.ParseExact(s, TimeFormat, CultureInfo.InvariantCulture)).ToList();
                    var src = new H5TimeSeriesRasterDataSource<T>(filename, datasetName, rd, dts, float.IsNaN(nd) ? (T?)null : Num<T>.FromD(nd));
                    if (loadIntoMemory) src.LoadAll();
                    return src;
                }
            }
            catch (Exception ex)
            {
                prog.ReportError("Could not read " + datasetName + " from " + filename + ": " + ex.Message);
                return null;
            }
        }

        /// <summary>Opens a dataset of precipitation as an accumulated raster. Rows hold average rates per hour over the
        /// interval ending at their time, or, when the dataset's "Data Type" attribute names period-cumulative data,
        /// the depth over that interval. Problems are appended to errors and give Nothing.</summary>
        public static IAccumulatedRasterizer<float> TryReadAccumulatedRaster(string filename, string datasetName, StringBuilder errors)
        {
            var prog = errors == null ? ProgressReporter.None() : ProgressReporter.BuildString(errors);
            var src = TryReadTimeSeriesRaster<float>(filename, datasetName, false, prog);
            if (src == null) return null;
            string dataType = "";
            using (var hr = new H5Reader(filename)) dataType = hr.TryReadStringAttributeScalar(datasetName, "Data Type", "");
            var bands = Enumerable.Range(0, src.Times.Count).Select(i => new Any<float[]>(() => src.ReadRow(i))).ToList();
            bool cumulative = dataType.IndexOf("cum", StringComparison.OrdinalIgnoreCase) >= 0;
            return cumulative
                ? AccumulatedRaster.FromPeriodCumulativeData(src.RasterDefinition, src.Times, bands, Utility.Units.Time.Hours)
                : new AccumulatedRaster(src.RasterDefinition, src.Times, bands, Utility.Units.Time.Hours);
        }
    }

    /// <summary>A time-series raster dataset in an HDF5 file; rows are read when used (all at once when loaded into memory).</summary>
    public class H5TimeSeriesRasterDataSource<T> where T : struct
    {
        private readonly string _filename, _dataset;
        private readonly Dictionary<int, T[]> _rows = new Dictionary<int, T[]>();
        private bool _keepAll;

        public RasterDefinition RasterDefinition { get; }
        public IList<DateTime> Times { get; }
        public T? NoDataValue { get; }
        public int ProfileCount => Times.Count;

        internal H5TimeSeriesRasterDataSource(string filename, string dataset, RasterDefinition rd, IList<DateTime> times, T? noData)
        {
            _filename = filename;
            _dataset = dataset;
            RasterDefinition = rd;
            Times = times;
            NoDataValue = noData;
        }

        internal T[] ReadRow(int index)
        {
            lock (_rows)
            {
                if (_rows.TryGetValue(index, out var v)) return v;
                T[] values = null;
                using (var hr = new H5Reader(_filename)) hr.ReadRow(_dataset, index, ref values);
                // Unless everything was loaded, only the row read last is kept.
                if (!_keepAll) _rows.Clear();
                _rows[index] = values;
                return values;
            }
        }

        internal void LoadAll()
        {
            _keepAll = true;
            for (int i = 0; i < ProfileCount; i++) ReadRow(i);
        }

        /// <summary>One cell over every time: a column of the dataset.</summary>
        internal T[] ReadColumn(long cellIndex)
        {
            lock (_rows)
            {
                if (_keepAll) return Enumerable.Range(0, ProfileCount).Select(i => _rows[i][cellIndex]).ToArray();
            }
            T[] values = null;
            using (var hr = new H5Reader(_filename)) hr.ReadColumn(_dataset, (int)cellIndex, ref values);
            return values;
        }

        public ITimeSeriesRaster<T> AsTimeSeriesRasterizer => new Bands(this).AsTimeSeriesRaster(Times);

        /// <summary>The dataset's rows as bands; a cell's series is read as one column.</summary>
        private class Bands : BandedRaster<T>
        {
            private readonly H5TimeSeriesRasterDataSource<T> _src;
            public Bands(H5TimeSeriesRasterDataSource<T> src) : base(src.RasterDefinition, src.NoDataValue) { _src = src; }
            public override int ProfileCount => _src.ProfileCount;
            public override T[] GetBand(int index) => _src.ReadRow(index);
            public override T[] GetCellValues(long cellIndex) => _src.ReadColumn(cellIndex);
        }
    }
}
