// Stand-in for the outside Geospatial library: banded and time-series rasters (Geospatial.Rasters), written from their callers.
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.PairedData;
using Geospatial.Transformers;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    /// <summary>A grid with one band of values per time.</summary>
    public interface ITimeSeriesRaster<T> where T : struct
    {
        IList<DateTime> Times { get; }
        /// <summary>The grid the values are stored on (in the raster's own space).</summary>
        RasterDefinition RasterDefinition { get; }
        /// <summary>The area holding data, in the space the raster is viewed in.</summary>
        Extent ValidExtent { get; }
        T? NoDataValue { get; }
        int ProfileCount { get; }
        /// <summary>Values of one time on the target grid of args.</summary>
        void Resample(ResampleArgs args, int profileIndex, ref T[] values);
        /// <summary>Stored values of one time, on RasterDefinition.</summary>
        void GetProfile(int profileIndex, ref T[] values);
        /// <summary>The values at a point over all times (NaN where the point holds no data).</summary>
        TimeSeries SamplePointTimeSeries(Point pt);
        ITimeSeriesRaster<T> WithTransformer_Raster(ISpatialTransformer spatialTransformer, IValueTransformer valueTransformer = null);
    }

    /// <summary>Values per time on a grid; optionally reads the grid through a different one.</summary>
    public interface IResample<T> where T : struct
    {
        void Resample(ResampleArgs args, ref T[] values);
    }

    /// <summary>A grid with several bands of values.</summary>
    public class BandedRaster<T> where T : struct
    {
        private readonly IList<Any<T[]>> _bands;

        public RasterDefinition RasterDefinition { get; }
        public T? NoDataValue { get; }

        public BandedRaster(RasterDefinition rd, IList<Any<T[]>> bands, T? noDataValue = null)
        {
            RasterDefinition = rd;
            _bands = bands;
            NoDataValue = noDataValue;
        }

        protected BandedRaster(RasterDefinition rd, T? noDataValue)
        {
            RasterDefinition = rd;
            NoDataValue = noDataValue;
        }

        public virtual int ProfileCount => _bands.Count;

        /// <summary>Values of one band (0-based), on RasterDefinition.</summary>
        public virtual T[] GetBand(int index) => _bands[index].Value;

        internal T NoData => NoDataValue ?? Num<T>.DefaultNoData;

        /// <summary>The value of one cell (row-major index) in every band.</summary>
        public virtual T[] GetCellValues(long cellIndex)
        {
            var rv = new T[ProfileCount];
            for (int b = 0; b < rv.Length; b++) rv[b] = GetBand(b)[cellIndex];
            return rv;
        }

        public T[] Resample(ResampleArgs args, int profileIndex)
        {
            T[] rv = null;
            Resample(args, profileIndex, ref rv);
            return rv;
        }

        public void Resample(ResampleArgs args, int profileIndex, ref T[] values)
        {
            GridResampler.Resample(RasterDefinition, GetBand(profileIndex), NoData, args, null, null, ref values);
        }

        /// <summary>The bands paired with times (one time per band).</summary>
        public ITimeSeriesRaster<T> AsTimeSeriesRaster(IList<DateTime> times)
        {
            if (times.Count != ProfileCount) throw new ArgumentException("One time is needed per band.");
            return new TimeSeriesRaster<T>(this, times.ToList(), null, null);
        }
    }

    /// <summary>Single-precision banded raster.</summary>
    public class BandedRaster : BandedRaster<float>
    {
        public BandedRaster(RasterDefinition rd, IList<Any<float[]>> bands, float? noDataValue = null) : base(rd, bands, noDataValue) { }
    }

    /// <summary>One band of values held in memory.</summary>
    public class MemoryRaster<T> : IResample<T> where T : struct
    {
        public RasterDefinition RasterDefinition { get; }
        public T[] Data { get; }
        public T? NoDataValue { get; set; }

        public MemoryRaster(RasterDefinition rd, T[] data, T? noDataValue = null)
        {
            if (data.LongLength != rd.CellCount) throw new ArgumentException("The buffer does not fit the raster definition.");
            RasterDefinition = rd;
            Data = data;
            NoDataValue = noDataValue;
        }

        public static MemoryRaster<TT> FromBuffer<TT>(RasterDefinition rd, TT[] data) where TT : struct => new MemoryRaster<TT>(rd, data);

        public void Resample(ResampleArgs args, ref T[] values) =>
            GridResampler.Resample(RasterDefinition, Data, NoDataValue ?? Num<T>.DefaultNoData, args, null, null, ref values);
    }

    /// <summary>Bands whose values come from a function of (band, cell centre) inside a valid extent.</summary>
    public class FunctionalBandedResampler<T> where T : struct
    {
        private readonly int _count;
        private readonly Extent _validExtent;
        private readonly T? _noData;
        private readonly Func<int, Point, T> _f;

        public FunctionalBandedResampler(int count, Extent validExtent, T? noDataValue, Func<int, Point, T> valueAt)
        {
            _count = count;
            _validExtent = validExtent;
            _noData = noDataValue;
            _f = valueAt;
        }

        public BandedRaster<T> AsBandedRaster(RasterDefinition rd)
        {
            var bands = new List<Any<T[]>>();
            T nd = _noData ?? Num<T>.DefaultNoData;
            for (int b = 0; b < _count; b++)
            {
                int band = b;
                bands.Add(new Any<T[]>(() =>
                {
                    var vals = new T[rd.CellCount];
                    for (int r = 0; r < rd.Rows; r++)
                        for (int c = 0; c < rd.Cols; c++)
                        {
                            var p = rd.CellCenter(r, c);
                            vals[(long)r * rd.Cols + c] = _validExtent == null || _validExtent.Contains(p) ? _f(band, p) : nd;
                        }
                    return vals;
                }));
            }
            return new BandedRaster<T>(rd, bands, _noData);
        }
    }

    /// <summary>A banded raster with a time per band, seen through optional spatial and value transformers.</summary>
    public class TimeSeriesRaster<T> : ITimeSeriesRaster<T> where T : struct
    {
        private readonly BandedRaster<T> _bands;
        private readonly ISpatialTransformer _spatial;
        private readonly IValueTransformer _value;

        public IList<DateTime> Times { get; }

        public TimeSeriesRaster(BandedRaster<T> bands, IList<DateTime> times, ISpatialTransformer spatial, IValueTransformer value)
        {
            _bands = bands;
            Times = times;
            _spatial = spatial;
            _value = value;
        }

        public RasterDefinition RasterDefinition => _bands.RasterDefinition;
        public Extent ValidExtent => GridResampler.TransformExtent(_bands.RasterDefinition.Extent, _spatial);
        public T? NoDataValue => _bands.NoDataValue;
        public int ProfileCount => _bands.ProfileCount;

        private T ApplyValue(T v)
        {
            if (_value == null || Num<T>.IsNoData(v, _bands.NoData)) return v;
            return Num<T>.FromD(_value.Transform(Num<T>.ToD(v)));
        }

        public void Resample(ResampleArgs args, int profileIndex, ref T[] values) =>
            GridResampler.Resample(_bands.RasterDefinition, _bands.GetBand(profileIndex), _bands.NoData, args, _spatial, _value, ref values);

        public void GetProfile(int profileIndex, ref T[] values)
        {
            var band = _bands.GetBand(profileIndex);
            if (values == null || values.Length != band.Length) values = new T[band.Length];
            for (int i = 0; i < band.Length; i++) values[i] = ApplyValue(band[i]);
        }

        public TimeSeries SamplePointTimeSeries(Point pt)
        {
            double[] xs = { pt.X }, ys = { pt.Y };
            _spatial?.Inverse(xs, ys);
            var rd = _bands.RasterDefinition;
            var vals = new List<double>(ProfileCount);
            if (double.IsNaN(xs[0]) || double.IsNaN(ys[0]) || !rd.TryGetCell(xs[0], ys[0], out int row, out int col))
            {
                for (int b = 0; b < ProfileCount; b++) vals.Add(double.NaN);
                return new TimeSeries(Times, vals);
            }
            foreach (T v in _bands.GetCellValues((long)row * rd.Cols + col))
                vals.Add(Num<T>.IsNoData(v, _bands.NoData) ? double.NaN : Num<T>.ToD(ApplyValue(v)));
            return new TimeSeries(Times, vals);
        }

        public ITimeSeriesRaster<T> WithTransformer_Raster(ISpatialTransformer spatialTransformer, IValueTransformer valueTransformer = null) =>
            new TimeSeriesRaster<T>(_bands, Times, spatialTransformer ?? _spatial, Chain(_value, valueTransformer));

        internal static IValueTransformer Chain(IValueTransformer first, IValueTransformer second)
        {
            if (first == null) return second;
            if (second == null) return first;
            return new ChainedValueTransformer(first, second);
        }

        private class ChainedValueTransformer : IValueTransformer
        {
            private readonly IValueTransformer _a, _b;
            public ChainedValueTransformer(IValueTransformer a, IValueTransformer b) { _a = a; _b = b; }
            public double Transform(double value) => _b.Transform(_a.Transform(value));
        }
    }

    /// <summary>Several time-series rasters read as one: their times in order, each time served by the raster holding it.</summary>
    public class MergedTimeSeriesRasterizer<T> : ITimeSeriesRaster<T> where T : struct
    {
        private readonly List<ITimeSeriesRaster<T>> _rasters;
        private readonly List<Tuple<int, int>> _index = new List<Tuple<int, int>>();

        public IList<DateTime> Times { get; }

        public MergedTimeSeriesRasterizer(IList<ITimeSeriesRaster<T>> rasters)
        {
            _rasters = rasters.ToList();
            var all = new List<Tuple<DateTime, int, int>>();
            for (int r = 0; r < _rasters.Count; r++)
                for (int b = 0; b < _rasters[r].Times.Count; b++)
                    all.Add(Tuple.Create(_rasters[r].Times[b], r, b));
            var ordered = all.OrderBy(t => t.Item1).ThenBy(t => t.Item2).ToList();
            Times = ordered.Select(t => t.Item1).ToList();
            _index = ordered.Select(t => Tuple.Create(t.Item2, t.Item3)).ToList();
        }

        public RasterDefinition RasterDefinition => _rasters[0].RasterDefinition;

        public Extent ValidExtent
        {
            get
            {
                Extent e = null;
                foreach (var r in _rasters) e = Extent.Union(e, r.ValidExtent);
                return e;
            }
        }

        public T? NoDataValue => _rasters[0].NoDataValue;
        public int ProfileCount => Times.Count;

        public void Resample(ResampleArgs args, int profileIndex, ref T[] values)
        {
            var ix = _index[profileIndex];
            _rasters[ix.Item1].Resample(args, ix.Item2, ref values);
        }

        public void GetProfile(int profileIndex, ref T[] values)
        {
            var ix = _index[profileIndex];
            _rasters[ix.Item1].GetProfile(ix.Item2, ref values);
        }

        public TimeSeries SamplePointTimeSeries(Point pt)
        {
            var per = _rasters.Select(r => r.SamplePointTimeSeries(pt)).ToList();
            return new TimeSeries(Times, _index.Select(ix => per[ix.Item1].Values[ix.Item2]));
        }

        public ITimeSeriesRaster<T> WithTransformer_Raster(ISpatialTransformer spatialTransformer, IValueTransformer valueTransformer = null) =>
            new MergedTimeSeriesRasterizer<T>(_rasters.Select(r => r.WithTransformer_Raster(spatialTransformer, valueTransformer)).ToList());
    }
}
