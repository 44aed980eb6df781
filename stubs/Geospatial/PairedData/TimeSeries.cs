// Stand-in for the outside Geospatial library: time series and paired data (Geospatial.PairedData), written from their callers.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.PairedData
{
    /// <summary>How values between two stored times are found.</summary>
    public enum InterpolationMethod
    {
        /// <summary>The value of the next stored time holds over the whole interval before it.</summary>
        Step = 0,
        Linear = 1,
    }

    /// <summary>A discrete series: one value per time.</summary>
    public interface IDiscreteTimeSeries
    {
        IList<DateTime> Times { get; }
        IList<double> Values { get; }
    }

    /// <summary>A discrete series of velocity vectors.</summary>
    public interface IDiscreteVelocityTimeSeries
    {
        IList<DateTime> Times { get; }
        IList<double> Vx { get; }
        IList<double> Vy { get; }
    }

    /// <summary>Values at increasing times.</summary>
    public class TimeSeries : IDiscreteTimeSeries
    {
        public IList<DateTime> Times { get; } = new List<DateTime>();
        public IList<double> Values { get; } = new List<double>();
        public InterpolationMethod Interpolation { get; set; } = InterpolationMethod.Linear;

        public TimeSeries() { }

        public TimeSeries(IEnumerable<DateTime> times, IEnumerable<double> values)
        {
            Times = times.ToList();
            Values = values.ToList();
            if (Times.Count != Values.Count) throw new ArgumentException("Times and values differ in count.");
        }

        public int Count => Times.Count;

        public virtual void Add(DateTime time, double value)
        {
            Times.Add(time);
            Values.Add(value);
        }

        /// <summary>Value at a time; NaN outside the series.</summary>
        public double ValueAt(DateTime time)
        {
            if (Count == 0 || time < Times[0] || time > Times[Count - 1]) return double.NaN;
            for (int i = 0; i < Count; i++)
            {
                if (Times[i] == time) return Values[i];
                if (Times[i] > time)
                {
                    if (Interpolation == InterpolationMethod.Step) return Values[i];
                    double f = (time - Times[i - 1]).TotalSeconds / (Times[i] - Times[i - 1]).TotalSeconds;
                    return Values[i - 1] + f * (Values[i] - Values[i - 1]);
                }
            }
            return Values[Count - 1];
        }
    }

    /// <summary>Average rates: the value at a time is the rate over the interval since the previous time,
    /// per unit of time (e.g. inches per hour).</summary>
    public class RateTimeSeries : TimeSeries
    {
        public Utility.Units.Time RateUnits { get; }

        public RateTimeSeries(Utility.Units.Time rateUnits, InterpolationMethod interpolation)
        {
            RateUnits = rateUnits;
            Interpolation = interpolation;
        }

        public RateTimeSeries(Utility.Units.Time rateUnits, IEnumerable<DateTime> times, IEnumerable<double> rates)
            : base(times, rates)
        {
            RateUnits = rateUnits;
            Interpolation = InterpolationMethod.Step;
        }

        private double UnitsIn(TimeSpan span) => Utility.Units.Time.Seconds.ConvertTo(RateUnits, span.TotalSeconds);

        /// <summary>Rate in force at a time: that of the interval (t[i-1], t[i]] holding it; 0 outside.</summary>
        public double RateAt(DateTime time)
        {
            for (int i = 1; i < Count; i++)
                if (time > Times[i - 1] && time <= Times[i]) return Values[i];
            return 0.0;
        }

        /// <summary>Depth accumulated from the first time up to each time.</summary>
        public IList<double> AccumulatedValues
        {
            get
            {
                var rv = new List<double>(Count);
                double sum = 0;
                for (int i = 0; i < Count; i++)
                {
                    if (i > 0) sum += Values[i] * UnitsIn(Times[i] - Times[i - 1]);
                    rv.Add(sum);
                }
                return rv;
            }
        }

        /// <summary>The depth fallen over each interval (the first time gets 0). The depth unit is that of the rates;
        /// lengthUnits is accepted for callers that name one and may be Nothing.</summary>
        public PeriodCumulativeTimeSeries ConvertToPeriodCumulative(object lengthUnits)
        {
            var rv = new PeriodCumulativeTimeSeries();
            for (int i = 0; i < Count; i++)
                rv.Add(Times[i], i == 0 ? 0.0 : Values[i] * UnitsIn(Times[i] - Times[i - 1]));
            return rv;
        }

        /// <summary>Depth accumulated from start to end (rate times duration, summed over the overlapped intervals).</summary>
        public double Accumulate(DateTime start, DateTime end)
        {
            double sum = 0;
            for (int i = 1; i < Count; i++)
            {
                DateTime a = Times[i - 1] > start ? Times[i - 1] : start;
                DateTime b = Times[i] < end ? Times[i] : end;
                if (b > a) sum += Values[i] * UnitsIn(b - a);
            }
            return sum;
        }
    }

    /// <summary>Depths: the value at a time is the depth fallen over the interval since the previous time.</summary>
    public class PeriodCumulativeTimeSeries : TimeSeries
    {
        public PeriodCumulativeTimeSeries()
        {
            Interpolation = InterpolationMethod.Step;
        }

        /// <summary>The same series as average rates per the given time unit. The first time has no interval and gets rate 0.</summary>
        public RateTimeSeries ToPeriodAverage(Utility.Units.Time rateUnits)
        {
            var rv = new RateTimeSeries(rateUnits, InterpolationMethod.Step);
            for (int i = 0; i < Count; i++)
            {
                if (i == 0) { rv.Add(Times[0], 0.0); continue; }
                double units = Utility.Units.Time.Seconds.ConvertTo(rateUnits, (Times[i] - Times[i - 1]).TotalSeconds);
                rv.Add(Times[i], Values[i] / units);
            }
            return rv;
        }
    }

    /// <summary>Velocity vectors (x and y components) at increasing times.</summary>
    public class VelocityTimeSeries : IDiscreteVelocityTimeSeries
    {
        public IList<DateTime> Times { get; }
        public IList<double> Vx { get; }
        public IList<double> Vy { get; }

        public VelocityTimeSeries(IEnumerable<DateTime> times, IEnumerable<double> vx, IEnumerable<double> vy)
        {
            Times = times.ToList();
            Vx = vx.ToList();
            Vy = vy.ToList();
            if (Times.Count != Vx.Count || Times.Count != Vy.Count) throw new ArgumentException("Times and components differ in count.");
        }

        /// <summary>From speeds and directions (degrees clockwise from north of where the flow comes from).</summary>
        public static VelocityTimeSeries FromMagnitudeDirection(IEnumerable<DateTime> times, IEnumerable<double> magnitudes, IEnumerable<double> directions)
        {
            var m = magnitudes.ToList();
            var d = directions.ToList();
            var vx = new double[m.Count];
            var vy = new double[m.Count];
            for (int i = 0; i < m.Count; i++)
                VelocityMath.ToComponents(m[i], d[i], out vx[i], out vy[i]);
            return new VelocityTimeSeries(times, vx, vy);
        }
    }
}

namespace Geospatial
{
    /// <summary>Conversions between velocity components and magnitude/direction.</summary>
    public static class VelocityMath
    {
        // Directions follow the wind convention of the callers: degrees clockwise from north (+y toward +x) of
        // where the motion comes from, so direction 0 (from the north) is the vector (0, -m) and 90 is (-m, 0).

        public static void ToComponents(double magnitude, double directionDegrees, out double vx, out double vy)
        {
            double rad = directionDegrees * Math.PI / 180.0;
            vx = -magnitude * Math.Sin(rad);
            vy = -magnitude * Math.Cos(rad);
        }

        /// <summary>Direction (0 to 360) the vector comes from.</summary>
        public static double ToDirection(double vx, double vy)
        {
            double deg = Math.Atan2(-vx, -vy) * 180.0 / Math.PI;
            if (deg < 0) deg += 360.0;
            if (deg >= 360.0) deg -= 360.0;
            return deg;
        }

        /// <summary>Fills directions and magnitudes from the components; entries where a component is noData (or NaN) are left as they are.</summary>
        public static void ConvertToMagDir(float[] vx, float[] vy, float[] directions, float[] magnitudes, float noData)
        {
            for (int i = 0; i < vx.Length; i++)
            {
                if (vx[i] == noData || vy[i] == noData || float.IsNaN(vx[i]) || float.IsNaN(vy[i])) continue;
                if (magnitudes != null) magnitudes[i] = (float)Math.Sqrt((double)vx[i] * vx[i] + (double)vy[i] * vy[i]);
                if (directions != null) directions[i] = (float)ToDirection(vx[i], vy[i]);
            }
        }

        /// <summary>Rescales each (vx, vy) to the magnitude in velMag, keeping its direction. Vectors of zero length,
        /// and entries whose new magnitude is NaN or -9999 (no data), are left as they are.</summary>
        public static void ChangeMagnitude(float[] vx, float[] vy, float[] velMag)
        {
            for (int i = 0; i < vx.Length; i++)
            {
                float m = velMag[i];
                if (float.IsNaN(m) || m == -9999f) continue;
                double old = Math.Sqrt((double)vx[i] * vx[i] + (double)vy[i] * vy[i]);
                if (old == 0 || double.IsNaN(old)) continue;
                vx[i] = (float)(vx[i] * m / old);
                vy[i] = (float)(vy[i] * m / old);
            }
        }

        /// <summary>velMag(i) = |(vx(i), vy(i))|; cells where either component is noData get noData.</summary>
        public static void ComputeMagnitude(float[] vx, float[] vy, ref float[] velMag, float noData)
        {
            if (velMag == null || velMag.Length != vx.Length) velMag = new float[vx.Length];
            for (int i = 0; i < vx.Length; i++)
            {
                if (vx[i] == noData || vy[i] == noData || float.IsNaN(vx[i]) || float.IsNaN(vy[i])) velMag[i] = noData;
                else velMag[i] = (float)Math.Sqrt((double)vx[i] * vx[i] + (double)vy[i] * vy[i]);
            }
        }
    }
}
