// Stand-in for the outside Geospatial library: accumulated (precipitation-style) and velocity rasters, written from their callers.
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.PairedData;
using Geospatial.Transformers;
using Geospatial.Vectors;
using TimeUnits = Utility.Units.Time;

namespace Geospatial.Rasters
{
    /// <summary>Rates over time that can be read as rates at a time or as depths accumulated over a span.</summary>
    public interface IAccumulatedResampler<T> where T : struct
    {
        /// <summary>The rate series at a point.</summary>
        RateTimeSeries SampleRateTimeSeries(Point pt);
        /// <summary>Depth accumulated from start to end, on the target grid of args.</summary>
        void ResampleAccumulated(ResampleArgs args, DateTime start, DateTime end, ref T[] values);
        /// <summary>Rate in force at a time, on the target grid of args.</summary>
        void ResampleRates(ResampleArgs args, DateTime time, ref T[] values);
    }

    /// <summary>An accumulated resampler stored on a grid.</summary>
    public interface IAccumulatedRasterizer<T> : IAccumulatedResampler<T> where T : struct
    {
        IList<DateTime> Times { get; }
        RasterDefinition RasterDefinition { get; }
        Extent ValidExtent { get; }
        /// <summary>Depth accumulated from band startBand to band endBand (the intervals after startBand up to endBand), on RasterDefinition.</summary>
        void ResampleAccumulated(int startBand, int endBand, ref T[] values);
        IAccumulatedRasterizer<T> WithTransformer(ISpatialTransformer transformer);
        /// <summary>Values changed by the transformer, and rates given per the new time unit.</summary>
        IAccumulatedRasterizer<T> WithValueTransformer_Raster(IValueTransformer transformer, TimeUnits rateUnits);
    }

    /// <summary>Average rates on a grid: band i holds the rate over the interval (Times(i-1), Times(i)]. Band 0 covers no interval.</summary>
    public class AccumulatedRaster : IAccumulatedRasterizer<float>
    {
        private readonly BandedRaster<float> _rates;
        private readonly TimeUnits _rateUnits;
        private readonly ISpatialTransformer _spatial;
        private readonly IValueTransformer _value;

        public IList<DateTime> Times { get; }

        public AccumulatedRaster(RasterDefinition rd, IList<DateTime> times, IList<Any<float[]>> rates, TimeUnits rateUnits)
            : this(new BandedRaster<float>(rd, rates), times, rateUnits, null, null) { }

        private AccumulatedRaster(BandedRaster<float> rates, IList<DateTime> times, TimeUnits rateUnits, ISpatialTransformer spatial, IValueTransformer value)
        {
            if (times.Count != rates.ProfileCount) throw new ArgumentException("One time is needed per band.");
            _rates = rates;
            Times = times.ToList();
            _rateUnits = rateUnits;
            _spatial = spatial;
            _value = value;
        }

        /// <summary>From depths per interval (band i = depth fallen over (Times(i-1), Times(i)]): each becomes the average rate
        /// per rateUnits over its interval. The first band has no interval and becomes zero.</summary>
        public static AccumulatedRaster FromPeriodCumulativeData(RasterDefinition rd, IList<DateTime> times, IList<Any<float[]>> depths, TimeUnits rateUnits)
        {
            var rates = new List<Any<float[]>>();
            for (int i = 0; i < depths.Count; i++)
            {
                int band = i;
                if (band == 0)
                {
                    rates.Add(new Any<float[]>(() => new float[depths[0].Value.Length]));
                    continue;
                }
                double units = TimeUnits.Seconds.ConvertTo(rateUnits, (times[band] - times[band - 1]).TotalSeconds);
                rates.Add(new Any<float[]>(() =>
                {
                    var d = depths[band].Value;
                    var r = new float[d.Length];
                    for (int k = 0; k < d.Length; k++) r[k] = (float)(d[k] / units);
                    return r;
                }));
            }
            return new AccumulatedRaster(rd, times, rates, rateUnits);
        }

        public RasterDefinition RasterDefinition => _rates.RasterDefinition;
        public Extent ValidExtent => GridResampler.TransformExtent(_rates.RasterDefinition.Extent, _spatial);

        private double UnitsBetween(DateTime a, DateTime b) => TimeUnits.Seconds.ConvertTo(_rateUnits, (b - a).TotalSeconds);

        /// <summary>The band whose interval holds the time, or -1.</summary>
        private int BandAt(DateTime time)
        {
            for (int i = 1; i < Times.Count; i++)
                if (time > Times[i - 1] && time <= Times[i]) return i;
            return -1;
        }

        private float Value(float v) => _value == null || float.IsNaN(v) ? v : (float)_value.Transform(v);

        public void ResampleRates(ResampleArgs args, DateTime time, ref float[] values)
        {
            int band = BandAt(time);
            if (band < 0)
            {
                // No interval holds the time: zero rate wherever the grid has data.
                float[] any = null;
                GridResampler.Resample(_rates.RasterDefinition, _rates.GetBand(0), float.NaN, args, _spatial, null, ref any);
                for (int i = 0; i < any.Length; i++) if (!float.IsNaN(any[i])) any[i] = 0f;
                values = any;
                return;
            }
            GridResampler.Resample(_rates.RasterDefinition, _rates.GetBand(band), float.NaN, args, _spatial, _value, ref values);
        }

        public void ResampleAccumulated(ResampleArgs args, DateTime start, DateTime end, ref float[] values)
        {
            long n = args.Target.CellCount;
            var sum = new double[n];
            var seen = new bool[n];
            float[] buf = null;
            for (int i = 1; i < Times.Count; i++)
            {
                DateTime a = Times[i - 1] > start ? Times[i - 1] : start;
                DateTime b = Times[i] < end ? Times[i] : end;
                if (b <= a) continue;
                double dur = UnitsBetween(a, b);
                GridResampler.Resample(_rates.RasterDefinition, _rates.GetBand(i), float.NaN, args, _spatial, _value, ref buf);
                for (long k = 0; k < n; k++)
                    if (!float.IsNaN(buf[k])) { sum[k] += buf[k] * dur; seen[k] = true; }
            }
            if (values == null || values.LongLength != n) values = new float[n];
            if (buf == null)
            {
                // The span holds no interval: zero where the grid has data.
                GridResampler.Resample(_rates.RasterDefinition, _rates.GetBand(0), float.NaN, args, _spatial, null, ref buf);
                for (long k = 0; k < n; k++) values[k] = float.IsNaN(buf[k]) ? float.NaN : 0f;
                return;
            }
            for (long k = 0; k < n; k++) values[k] = seen[k] ? (float)sum[k] : float.NaN;
        }

        public void ResampleAccumulated(int startBand, int endBand, ref float[] values)
        {
            long n = _rates.RasterDefinition.CellCount;
            if (values == null || values.LongLength != n) values = new float[n];
            var sum = new double[n];
            for (int i = Math.Max(1, startBand + 1); i <= endBand && i < Times.Count; i++)
            {
                double dur = UnitsBetween(Times[i - 1], Times[i]);
                var band = _rates.GetBand(i);
                for (long k = 0; k < n; k++) sum[k] += Value(band[k]) * dur;
            }
            for (long k = 0; k < n; k++) values[k] = (float)sum[k];
        }

        public RateTimeSeries SampleRateTimeSeries(Point pt)
        {
            double[] xs = { pt.X }, ys = { pt.Y };
            _spatial?.Inverse(xs, ys);
            var rates = new List<double>();
            for (int i = 0; i < Times.Count; i++)
            {
                float v = GridResampler.Sample(_rates.RasterDefinition, _rates.GetBand(i), float.NaN, xs[0], ys[0], InterpolationMode.NearestNeighbor);
                rates.Add(float.IsNaN(v) ? double.NaN : Value(v));
            }
            return new RateTimeSeries(_rateUnits, Times, rates);
        }

        public IAccumulatedRasterizer<float> WithTransformer(ISpatialTransformer transformer) =>
            new AccumulatedRaster(_rates, Times, _rateUnits, transformer, _value);

        public IAccumulatedRasterizer<float> WithValueTransformer_Raster(IValueTransformer transformer, TimeUnits rateUnits)
        {
            // A rate per old unit times (new unit / old unit) is the rate per new unit.
            double perNew = _rateUnits.ConvertTo(rateUnits, 1.0);
            IValueTransformer unit = perNew == 1.0 ? null : new ScaleValueTransformer(1.0 / perNew);
            var v = TimeSeriesRaster<float>.Chain(TimeSeriesRaster<float>.Chain(_value, transformer), unit);
            return new AccumulatedRaster(_rates, Times, rateUnits, _spatial, v);
        }
    }

    /// <summary>Velocity vectors on a grid over time.</summary>
    public interface IVelocityRasterizer<T> where T : struct
    {
        IList<DateTime> Times { get; }
        RasterDefinition RasterDefinition { get; }
        Extent ValidExtent { get; }
        /// <summary>The x and y components at a point over all times.</summary>
        void SamplePointVxVy(Point pt, ref T[] vx, ref T[] vy);
        /// <summary>Components and magnitude of one time on the target grid of args.</summary>
        void ResampleVxVy(ResampleArgs args, int profileIndex, ref T[] vx, ref T[] vy, ref T[] velMag);
        /// <summary>Stored components and magnitude of one time, on RasterDefinition.</summary>
        void GetProfileVxVy(int profileIndex, ref T[] vx, ref T[] vy, ref T[] velMag);
        IVelocityRasterizer<T> WithTransformer_Raster(ISpatialTransformer transformer);
    }

    /// <summary>Velocity from two time-series rasters: x/y components, or magnitude and direction
    /// (degrees clockwise from north of where the flow comes from, as VelocityMath).</summary>
    public class VelocityRaster : IVelocityRasterizer<float>
    {
        private readonly ITimeSeriesRaster<float> _a, _b;
        private readonly bool _magDir;

        private VelocityRaster(ITimeSeriesRaster<float> a, ITimeSeriesRaster<float> b, bool magDir)
        {
            _a = a;
            _b = b;
            _magDir = magDir;
        }

        public static VelocityRaster FromVxVy(ITimeSeriesRaster<float> vx, ITimeSeriesRaster<float> vy) => new VelocityRaster(vx, vy, false);
        public static VelocityRaster FromMagnitudeDirection(ITimeSeriesRaster<float> magnitude, ITimeSeriesRaster<float> direction) => new VelocityRaster(magnitude, direction, true);

        public IList<DateTime> Times => _a.Times;
        public RasterDefinition RasterDefinition => _a.RasterDefinition;
        public Extent ValidExtent => _a.ValidExtent;

        /// <summary>The no-data value of the components: that of the first raster, else NaN.</summary>
        private float NoData => _a.NoDataValue ?? float.NaN;

        private bool IsNoData(float v) => float.IsNaN(v) || v == NoData;

        private void ToComponents(float[] a, float[] b, ref float[] vx, ref float[] vy)
        {
            int n = a.Length;
            if (vx == null || vx.Length != n) vx = new float[n];
            if (vy == null || vy.Length != n) vy = new float[n];
            float nd = NoData;
            for (int i = 0; i < n; i++)
            {
                if (IsNoData(a[i]) || IsNoData(b[i])) { vx[i] = nd; vy[i] = nd; continue; }
                if (!_magDir) { vx[i] = a[i]; vy[i] = b[i]; continue; }
                VelocityMath.ToComponents(a[i], b[i], out double x, out double y);
                vx[i] = (float)x;
                vy[i] = (float)y;
            }
        }

        private float[] Magnitude(float[] vx, float[] vy)
        {
            var m = new float[vx.Length];
            for (int i = 0; i < m.Length; i++)
                m[i] = IsNoData(vx[i]) || IsNoData(vy[i]) ? NoData : (float)Math.Sqrt((double)vx[i] * vx[i] + (double)vy[i] * vy[i]);
            return m;
        }

        public void SamplePointVxVy(Point pt, ref float[] vx, ref float[] vy)
        {
            var a = _a.SamplePointTimeSeries(pt).Values.Select(v => (float)v).ToArray();
            var b = _b.SamplePointTimeSeries(pt).Values.Select(v => (float)v).ToArray();
            ToComponents(a, b, ref vx, ref vy);
        }

        public void ResampleVxVy(ResampleArgs args, int profileIndex, ref float[] vx, ref float[] vy, ref float[] velMag)
        {
            float[] a = null, b = null;
            _a.Resample(args, profileIndex, ref a);
            _b.Resample(args, profileIndex, ref b);
            ToComponents(a, b, ref vx, ref vy);
            velMag = Magnitude(vx, vy);
        }

        public void GetProfileVxVy(int profileIndex, ref float[] vx, ref float[] vy, ref float[] velMag)
        {
            float[] a = null, b = null;
            _a.GetProfile(profileIndex, ref a);
            _b.GetProfile(profileIndex, ref b);
            ToComponents(a, b, ref vx, ref vy);
            velMag = Magnitude(vx, vy);
        }

        public IVelocityRasterizer<float> WithTransformer_Raster(ISpatialTransformer transformer) =>
            new VelocityRaster(_a.WithTransformer_Raster(transformer), _b.WithTransformer_Raster(transformer), _magDir);
    }
}
