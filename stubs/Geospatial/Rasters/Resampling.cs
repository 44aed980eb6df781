// Stand-in for the outside Geospatial library: resampling of gridded values (Geospatial.Rasters), written from its callers.
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Transformers;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    /// <summary>How a value is read from a grid between cell centres.</summary>
    public enum InterpolationMode
    {
        NearestNeighbor = 0,
        /// <summary>Same as NearestNeighbor (old spelling).</summary>
        NearestNeigbor = 0,
        /// <summary>No interpolation: the value of the cell holding the point.</summary>
        None = 0,
        Bilinear = 1,
        /// <summary>Same as Bilinear.</summary>
        Linear = 1,
        Default = 1,
        DefaultMethod = 1,
    }

    /// <summary>The grid to resample onto and how to read values.</summary>
    public class ResampleArgs
    {
        public RasterDefinition Target { get; }
        public InterpolationMode Mode { get; }

        public ResampleArgs(RasterDefinition target, InterpolationMode mode = InterpolationMode.NearestNeighbor)
        {
            Target = target;
            Mode = mode;
        }
    }

    /// <summary>A value that is either held or computed when first asked for.</summary>
    public class Any<T>
    {
        private T _value;
        private Func<T> _factory;
        private readonly object _lock = new object();

        public Any(T value) { _value = value; }
        public Any(Func<T> factory) { _factory = factory; }

        public T Value
        {
            get
            {
                if (_factory == null) return _value;
                lock (_lock)
                {
                    if (_factory != null)
                    {
                        _value = _factory();
                        _factory = null;
                    }
                    return _value;
                }
            }
        }

        public static implicit operator Any<T>(T value) => new Any<T>(value);
        public static implicit operator Any<T>(Func<T> factory) => new Any<T>(factory);
    }

    /// <summary>Conversions between a numeric cell type and double.</summary>
    internal static class Num<T>
    {
        public static readonly Func<T, double> ToD;
        public static readonly Func<double, T> FromD;

        static Num()
        {
            var t = typeof(T);
            if (t == typeof(float)) { ToD = (Func<T, double>)(object)(Func<float, double>)(v => v); FromD = (Func<double, T>)(object)(Func<double, float>)(v => (float)v); }
            else if (t == typeof(double)) { ToD = (Func<T, double>)(object)(Func<double, double>)(v => v); FromD = (Func<double, T>)(object)(Func<double, double>)(v => v); }
            else if (t == typeof(int)) { ToD = (Func<T, double>)(object)(Func<int, double>)(v => v); FromD = (Func<double, T>)(object)(Func<double, int>)(v => (int)Math.Round(v)); }
            else if (t == typeof(short)) { ToD = (Func<T, double>)(object)(Func<short, double>)(v => v); FromD = (Func<double, T>)(object)(Func<double, short>)(v => (short)Math.Round(v)); }
            else if (t == typeof(byte)) { ToD = (Func<T, double>)(object)(Func<byte, double>)(v => v); FromD = (Func<double, T>)(object)(Func<double, byte>)(v => (byte)Math.Round(v)); }
            else { ToD = v => Convert.ToDouble(v); FromD = v => (T)Convert.ChangeType(v, t); }
        }

        /// <summary>The no-data fill when none is given: NaN for floating types, else the type's minimum.</summary>
        public static T DefaultNoData
        {
            get
            {
                var t = typeof(T);
                if (t == typeof(float)) return (T)(object)float.NaN;
                if (t == typeof(double)) return (T)(object)double.NaN;
                if (t == typeof(int)) return (T)(object)int.MinValue;
                if (t == typeof(short)) return (T)(object)short.MinValue;
                return default(T);
            }
        }

        public static bool IsNoData(T v, T noData)
        {
            double d = ToD(v);
            if (double.IsNaN(d)) return true;
            return EqualityComparer<T>.Default.Equals(v, noData);
        }
    }

    /// <summary>Resamples one band of a grid onto another grid.</summary>
    public static class GridResampler
    {
        /// <summary>Cell-centre coordinates of the target grid, taken back into the source grid's space.</summary>
        internal static void TargetCentersInSource(RasterDefinition target, ISpatialTransformer transformer, out double[] xs, out double[] ys)
        {
            long n = target.CellCount;
            xs = new double[n];
            ys = new double[n];
            for (int r = 0; r < target.Rows; r++)
            {
                double y = target.UpperLeft.Y - (r + 0.5) * target.CellSize;
                for (int c = 0; c < target.Cols; c++)
                {
                    long i = (long)r * target.Cols + c;
                    xs[i] = target.UpperLeft.X + (c + 0.5) * target.CellSize;
                    ys[i] = y;
                }
            }
            transformer?.Inverse(xs, ys);
        }

        /// <summary>Value of the source grid at (x, y); noData outside it or where the cell holds no data.</summary>
        public static T Sample<T>(RasterDefinition src, T[] data, T noData, double x, double y, InterpolationMode mode) where T : struct
        {
            if (double.IsNaN(x) || double.IsNaN(y)) return noData;
            double fc = (x - src.UpperLeft.X) / src.CellSize;
            double fr = (src.UpperLeft.Y - y) / src.CellSize;
            int c = (int)Math.Floor(fc), r = (int)Math.Floor(fr);
            if (r < 0 || r >= src.Rows || c < 0 || c >= src.Cols) return noData;
            T nearest = data[(long)r * src.Cols + c];
            if (mode != InterpolationMode.Bilinear || Num<T>.IsNoData(nearest, noData)) return nearest;

            // Bilinear between the four surrounding cell centres; at the edges and next to
            // no-data cells the nearest value is kept.
            double gx = fc - 0.5, gy = fr - 0.5;
            int c0 = (int)Math.Floor(gx), r0 = (int)Math.Floor(gy);
            if (c0 < 0 || r0 < 0 || c0 + 1 >= src.Cols || r0 + 1 >= src.Rows) return nearest;
            double tx = gx - c0, ty = gy - r0;
            T v00 = data[(long)r0 * src.Cols + c0], v01 = data[(long)r0 * src.Cols + c0 + 1];
            T v10 = data[(long)(r0 + 1) * src.Cols + c0], v11 = data[(long)(r0 + 1) * src.Cols + c0 + 1];
            if (Num<T>.IsNoData(v00, noData) || Num<T>.IsNoData(v01, noData) || Num<T>.IsNoData(v10, noData) || Num<T>.IsNoData(v11, noData))
                return nearest;
            double top = Num<T>.ToD(v00) * (1 - tx) + Num<T>.ToD(v01) * tx;
            double bot = Num<T>.ToD(v10) * (1 - tx) + Num<T>.ToD(v11) * tx;
            return Num<T>.FromD(top * (1 - ty) + bot * ty);
        }

        /// <summary>Fills output (sized to the target grid) from the source grid.</summary>
        public static void Resample<T>(RasterDefinition src, T[] data, T noData, ResampleArgs args, ISpatialTransformer transformer,
                                       IValueTransformer valueTransformer, ref T[] output) where T : struct
        {
            var target = args.Target;
            long n = target.CellCount;
            if (output == null || output.LongLength != n) output = new T[n];
            TargetCentersInSource(target, transformer, out var xs, out var ys);
            var outp = output;
            System.Threading.Tasks.Parallel.For(0, target.Rows, r =>
            {
                for (int c = 0; c < target.Cols; c++)
                {
                    long i = (long)r * target.Cols + c;
                    T v = Sample(src, data, noData, xs[i], ys[i], args.Mode);
                    if (valueTransformer != null && !Num<T>.IsNoData(v, noData))
                        v = Num<T>.FromD(valueTransformer.Transform(Num<T>.ToD(v)));
                    outp[i] = v;
                }
            });
        }

        /// <summary>The bounding box of an extent carried forward by the transformer (edges sampled, so curved edges are covered).</summary>
        public static Extent TransformExtent(Extent ext, ISpatialTransformer transformer)
        {
            if (transformer == null || ext == null) return ext;
            const int steps = 20;
            var xs = new List<double>();
            var ys = new List<double>();
            for (int i = 0; i <= steps; i++)
            {
                double fx = ext.Left + (ext.Right - ext.Left) * i / steps;
                double fy = ext.Bottom + (ext.Top - ext.Bottom) * i / steps;
                xs.Add(fx); ys.Add(ext.Bottom);
                xs.Add(fx); ys.Add(ext.Top);
                xs.Add(ext.Left); ys.Add(fy);
                xs.Add(ext.Right); ys.Add(fy);
            }
            var ax = xs.ToArray();
            var ay = ys.ToArray();
            transformer.Forward(ax, ay);
            double l = double.MaxValue, r = double.MinValue, b = double.MaxValue, t = double.MinValue;
            for (int i = 0; i < ax.Length; i++)
            {
                if (double.IsNaN(ax[i]) || double.IsNaN(ay[i])) continue;
                l = Math.Min(l, ax[i]); r = Math.Max(r, ax[i]);
                b = Math.Min(b, ay[i]); t = Math.Max(t, ay[i]);
            }
            return l > r ? null : new Extent(l, r, b, t);
        }
    }

    /// <summary>
    /// Resampling of float grids onto an output grid; source cells holding noData (-9999 unless
    /// given) count as empty. Only output cells that get a value are written, so several grids
    /// can be laid into one output in turn.
    /// </summary>
    public static class RasterOperations
    {
        public static void Resample(RasterDefinition src, float[] data, ResampleArgs args, float[] output, float noData = -9999f)
        {
            Write(src, data, args, null, output, noData);
        }

        /// <summary>The transformer takes output coordinates to source coordinates (Forward).</summary>
        public static void WarpData(RasterDefinition src, float[] data, RasterDefinition target, float[] output, ISpatialTransformer transformer, float noData = -9999f)
        {
            Write(src, data, new ResampleArgs(target), transformer, output, noData);
        }

        private static void Write(RasterDefinition src, float[] data, ResampleArgs args, ISpatialTransformer targetToSource, float[] output, float noData)
        {
            GridResampler.TargetCentersInSource(args.Target, null, out var xs, out var ys);
            targetToSource?.Forward(xs, ys);
            System.Threading.Tasks.Parallel.For(0L, xs.LongLength, i =>
            {
                float v = GridResampler.Sample(src, data, noData, xs[i], ys[i], args.Mode);
                if (v != noData && !float.IsNaN(v)) output[i] = v;
            });
        }
    }
}
