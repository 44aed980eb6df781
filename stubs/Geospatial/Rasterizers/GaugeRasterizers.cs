// Stand-in for the outside Geospatial library: rasterizing point gauges (Geospatial.Rasterizers), written from their callers.
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.PairedData;
using Geospatial.Rasters;
using Geospatial.Vectors;
using TimeUnits = Utility.Units.Time;

namespace Geospatial.Rasterizers
{
    /// <summary>A gauge of average rates at a location.</summary>
    public class AccumulatedGauge
    {
        public RateTimeSeries Rates { get; }
        public Point Location { get; }
        public AccumulatedGauge(RateTimeSeries rates, Point location) { Rates = rates; Location = location; }
    }

    /// <summary>A gauge of values over time at a location.</summary>
    public class TimeSeriesGauge
    {
        public TimeSeries Series { get; }
        public Point Location { get; }
        public TimeSeriesGauge(TimeSeries series, Point location) { Series = series; Location = location; }
    }

    /// <summary>How gauge temporal patterns are carried to places between gauges.</summary>
    public enum TimeShiftMethod
    {
        /// <summary>The temporal pattern of the nearest gauge, scaled to the interpolated total.</summary>
        Dasymetric = 0,
    }

    /// <summary>Turns accumulated gauges into gridded rates: each interval between the gauges' combined times becomes one band.</summary>
    public abstract class GaugedAccumulatedResampler
    {
        protected readonly List<AccumulatedGauge> Gauges;
        protected readonly ISpatialInterpolator Interpolator;
        protected readonly List<Point> Locations;
        protected readonly TimeUnits RateUnits;

        protected GaugedAccumulatedResampler(IList<AccumulatedGauge> gauges, ISpatialInterpolator interpolator)
        {
            Gauges = gauges.ToList();
            Interpolator = interpolator;
            Locations = Gauges.Select(g => g.Location).ToList();
            RateUnits = Gauges.Count > 0 ? Gauges[0].Rates.RateUnits : TimeUnits.Hours;
        }

        /// <summary>The time unit the gauge rates are given per.</summary>
        public TimeUnits TimeDenominator => RateUnits;

        protected List<DateTime> AllTimes() =>
            Gauges.SelectMany(g => g.Rates.Times).Distinct().OrderBy(t => t).ToList();

        /// <summary>Depth at each gauge over each interval (times[i-1], times[i]); depths[g][i], i from 1.</summary>
        protected double[][] GaugeDepths(List<DateTime> times)
        {
            var rv = new double[Gauges.Count][];
            for (int g = 0; g < Gauges.Count; g++)
            {
                rv[g] = new double[times.Count];
                for (int i = 1; i < times.Count; i++) rv[g][i] = Gauges[g].Rates.Accumulate(times[i - 1], times[i]);
            }
            return rv;
        }

        /// <summary>Depth of every cell over each interval; result[i][cell].</summary>
        protected abstract float[][] CellDepths(RasterDefinition rd, List<DateTime> times, double[][] gaugeDepths);

        protected List<IList<KeyValuePair<int, double>>> CellWeights(RasterDefinition rd)
        {
            var rv = new List<IList<KeyValuePair<int, double>>>((int)rd.CellCount);
            for (int r = 0; r < rd.Rows; r++)
                for (int c = 0; c < rd.Cols; c++)
                    rv.Add(Interpolator.GetWeights(Locations, rd.CellCenter(r, c)));
            return rv;
        }

        public IAccumulatedRasterizer<float> AsAccumulatedRasterizer(RasterDefinition rd)
        {
            var times = AllTimes();
            var depths = CellDepths(rd, times, GaugeDepths(times));
            var bands = new List<Any<float[]>>();
            for (int i = 0; i < times.Count; i++)
            {
                var rate = new float[rd.CellCount];
                if (i > 0)
                {
                    double units = TimeUnits.Seconds.ConvertTo(RateUnits, (times[i] - times[i - 1]).TotalSeconds);
                    for (long k = 0; k < rate.LongLength; k++) rate[k] = (float)(depths[i][k] / units);
                }
                bands.Add(rate);
            }
            return new AccumulatedRaster(rd, times, bands, RateUnits);
        }
    }

    /// <summary>Each interval's gauge depths interpolated on their own.</summary>
    public class SimpleAccumulatedResampler : GaugedAccumulatedResampler
    {
        public SimpleAccumulatedResampler(IList<AccumulatedGauge> gauges, ISpatialInterpolator interpolator) : base(gauges, interpolator) { }

        protected override float[][] CellDepths(RasterDefinition rd, List<DateTime> times, double[][] gaugeDepths)
        {
            var w = CellWeights(rd);
            var rv = new float[times.Count][];
            for (int i = 0; i < times.Count; i++)
            {
                rv[i] = new float[w.Count];
                if (i == 0) continue;
                for (int k = 0; k < w.Count; k++) rv[i][k] = (float)SpatialInterpolation.Apply(w[k], g => gaugeDepths[g][i]);
            }
            return rv;
        }
    }

    /// <summary>Gauge depths accumulated from the start are interpolated and then differenced, so the total volume
    /// between any two times is that of the interpolated totals.</summary>
    public class VolumeInterpolationAccumulatedResampler : GaugedAccumulatedResampler
    {
        public VolumeInterpolationAccumulatedResampler(IList<AccumulatedGauge> gauges, ISpatialInterpolator interpolator) : base(gauges, interpolator) { }

        protected override float[][] CellDepths(RasterDefinition rd, List<DateTime> times, double[][] gaugeDepths)
        {
            var w = CellWeights(rd);
            var cum = gaugeDepths.Select(d => { var c = new double[d.Length]; for (int i = 1; i < d.Length; i++) c[i] = c[i - 1] + d[i]; return c; }).ToArray();
            var rv = new float[times.Count][];
            var prev = new double[w.Count];
            for (int i = 0; i < times.Count; i++)
            {
                rv[i] = new float[w.Count];
                for (int k = 0; k < w.Count; k++)
                {
                    double now = SpatialInterpolation.Apply(w[k], g => cum[g][i]);
                    if (i > 0) rv[i][k] = (float)(now - prev[k]);
                    prev[k] = now;
                }
            }
            return rv;
        }
    }

    /// <summary>The total storm depth is interpolated; each cell takes its timing from the nearest gauge's pattern
    /// (the share of that gauge's total falling in each interval).</summary>
    public class McCormackAccumulatedResampler : GaugedAccumulatedResampler
    {
        public TimeShiftMethod TimeShift { get; }

        public McCormackAccumulatedResampler(IList<AccumulatedGauge> gauges, ISpatialInterpolator interpolator, TimeShiftMethod timeShift)
            : base(gauges, interpolator)
        {
            TimeShift = timeShift;
        }

        protected override float[][] CellDepths(RasterDefinition rd, List<DateTime> times, double[][] gaugeDepths)
        {
            var w = CellWeights(rd);
            var totals = gaugeDepths.Select(d => d.Sum()).ToArray();
            var rv = new float[times.Count][];
            for (int i = 0; i < times.Count; i++) rv[i] = new float[w.Count];
            int k = 0;
            for (int r = 0; r < rd.Rows; r++)
                for (int c = 0; c < rd.Cols; c++, k++)
                {
                    double total = SpatialInterpolation.Apply(w[k], g => totals[g]);
                    int ng = TinInterpolator.Nearest(Locations, rd.CellCenter(r, c));
                    for (int i = 1; i < times.Count; i++)
                        rv[i][k] = totals[ng] > 0 ? (float)(total * gaugeDepths[ng][i] / totals[ng]) : (float)SpatialInterpolation.Apply(w[k], g => gaugeDepths[g][i]);
                }
            return rv;
        }
    }

    /// <summary>Each cell's temporal pattern blends the gauges' normalized patterns by the interpolation weights
    /// (the weights list sets how much of that blend is used; the rest follows the nearest gauge), scaled to the
    /// interpolated total.</summary>
    public class HydrographMorphologyAccumulatedResampler : GaugedAccumulatedResampler
    {
        private readonly List<double> _weights;

        public HydrographMorphologyAccumulatedResampler(IList<AccumulatedGauge> gauges, IList<double> hydrographWeights, ISpatialInterpolator interpolator)
            : base(gauges, interpolator)
        {
            _weights = hydrographWeights.ToList();
        }

        protected override float[][] CellDepths(RasterDefinition rd, List<DateTime> times, double[][] gaugeDepths)
        {
            var w = CellWeights(rd);
            var totals = gaugeDepths.Select(d => d.Sum()).ToArray();
            double blend = _weights.Count > 0 ? Math.Max(0, Math.Min(1, _weights[0])) : 0.5;
            var rv = new float[times.Count][];
            for (int i = 0; i < times.Count; i++) rv[i] = new float[w.Count];
            int k = 0;
            for (int r = 0; r < rd.Rows; r++)
                for (int c = 0; c < rd.Cols; c++, k++)
                {
                    double total = SpatialInterpolation.Apply(w[k], g => totals[g]);
                    int ng = TinInterpolator.Nearest(Locations, rd.CellCenter(r, c));
                    for (int i = 1; i < times.Count; i++)
                    {
                        double mixed = SpatialInterpolation.Apply(w[k], g => totals[g] > 0 ? gaugeDepths[g][i] / totals[g] : 0);
                        double near = totals[ng] > 0 ? gaugeDepths[ng][i] / totals[ng] : 0;
                        rv[i][k] = (float)(total * (blend * mixed + (1 - blend) * near));
                    }
                }
            return rv;
        }
    }

    /// <summary>Gauge values interpolated onto a grid at every time any gauge has.</summary>
    public class SimpleTimeSeriesResampler
    {
        private readonly List<TimeSeriesGauge> _gauges;
        private readonly ISpatialInterpolator _interpolator;

        public SimpleTimeSeriesResampler(IList<TimeSeriesGauge> gauges, ISpatialInterpolator interpolator)
        {
            _gauges = gauges.ToList();
            _interpolator = interpolator;
        }

        public ITimeSeriesRaster<float> AsTimeSeriesRaster(RasterDefinition rd)
        {
            var times = _gauges.SelectMany(g => g.Series.Times).Distinct().OrderBy(t => t).ToList();
            var locs = _gauges.Select(g => g.Location).ToList();
            var w = new List<IList<KeyValuePair<int, double>>>();
            for (int r = 0; r < rd.Rows; r++)
                for (int c = 0; c < rd.Cols; c++)
                    w.Add(_interpolator.GetWeights(locs, rd.CellCenter(r, c)));
            var bands = new List<Any<float[]>>();
            foreach (var t in times)
            {
                var time = t;
                bands.Add(new Any<float[]>(() =>
                {
                    var gv = _gauges.Select(g => g.Series.ValueAt(time)).ToArray();
                    var vals = new float[w.Count];
                    for (int k = 0; k < w.Count; k++) vals[k] = (float)SpatialInterpolation.Apply(w[k], g => gv[g]);
                    return vals;
                }));
            }
            return new BandedRaster(rd, bands).AsTimeSeriesRaster(times);
        }
    }

    /// <summary>Velocity gauges interpolated component-wise onto a grid.</summary>
    public class GaugedVelocityResampler
    {
        private readonly List<Point> _locations;
        private readonly List<IDiscreteVelocityTimeSeries> _series;
        private readonly ISpatialInterpolator _interpolator;
        private readonly float _noData;

        public GaugedVelocityResampler(IList<Point> locations, IList<IDiscreteVelocityTimeSeries> series, ISpatialInterpolator interpolator, float noData)
        {
            _locations = locations.ToList();
            _series = series.ToList();
            _interpolator = interpolator;
            _noData = noData;
        }

        private static double At(IDiscreteVelocityTimeSeries s, IList<double> comp, DateTime t)
        {
            var ts = new TimeSeries(s.Times, comp);
            return ts.ValueAt(t);
        }

        public IVelocityRasterizer<float> AsVelocityRaster(RasterDefinition rd)
        {
            var times = _series.SelectMany(s => s.Times).Distinct().OrderBy(t => t).ToList();
            var w = new List<IList<KeyValuePair<int, double>>>();
            for (int r = 0; r < rd.Rows; r++)
                for (int c = 0; c < rd.Cols; c++)
                    w.Add(_interpolator.GetWeights(_locations, rd.CellCenter(r, c)));
            Func<bool, List<Any<float[]>>> build = isX =>
            {
                var bands = new List<Any<float[]>>();
                foreach (var t in times)
                {
                    var time = t;
                    bands.Add(new Any<float[]>(() =>
                    {
                        var gv = _series.Select(s => At(s, isX ? s.Vx : s.Vy, time)).ToArray();
                        var vals = new float[w.Count];
                        for (int k = 0; k < w.Count; k++)
                        {
                            double v = SpatialInterpolation.Apply(w[k], g => gv[g]);
                            vals[k] = double.IsNaN(v) ? _noData : (float)v;
                        }
                        return vals;
                    }));
                }
                return bands;
            };
            var vx = new BandedRaster(rd, build(true), _noData).AsTimeSeriesRaster(times);
            var vy = new BandedRaster(rd, build(false), _noData).AsTimeSeriesRaster(times);
            return VelocityRaster.FromVxVy(vx, vy);
        }
    }
}
