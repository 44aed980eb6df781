// Stand-in for the outside Geospatial library, written from its callers: Projector moves coordinates
// between spatial reference systems through GDAL's coordinate transformation (OCT, libgdal.so.32).
using System;
using System.Collections.Generic;
using Geospatial.Vectors;

namespace Geospatial.GDALAssist
{
    public static class Projector
    {
        private static readonly Dictionary<string, IntPtr> _shared = new Dictionary<string, IntPtr>();
        private static readonly object _sharedLock = new object();

        /// <summary>
        /// Transforms x, y (and z when given) in place. Points GDAL cannot transform become NaN.
        /// Throws when no transformation between the two systems can be built.
        /// </summary>
        public static void TransformPoints(Projection from, Projection to, double[] x, double[] y, double[] z)
        {
            if (x == null || y == null) throw new ArgumentNullException(x == null ? nameof(x) : nameof(y));
            int n = Math.Min(x.Length, y.Length);
            if (n == 0) return;
            double[] zz = z != null && z.Length >= n ? z : new double[n];
            double[] xs = x, ys = y;
            if (x.Length != n) { xs = new double[n]; Array.Copy(x, xs, n); }
            if (y.Length != n) { ys = new double[n]; Array.Copy(y, ys, n); }
            var ok = new int[n];
            Run(from, to, ct => Gdal.OCTTransformEx(ct, n, xs, ys, zz, ok));
            for (int i = 0; i < n; i++)
            {
                if (ok[i] == 0) { xs[i] = double.NaN; ys[i] = double.NaN; }
            }
            if (!ReferenceEquals(xs, x)) Array.Copy(xs, x, n);
            if (!ReferenceEquals(ys, y)) Array.Copy(ys, y, n);
        }

        public static void TransformPoints(Projection from, Projection to, double[] x, double[] y)
        {
            TransformPoints(from, to, x, y, null);
        }

        /// <summary>Transforms interleaved x, y pairs in place.</summary>
        public static void TransformPoints(Projection from, Projection to, double[] xy)
        {
            int n = xy.Length / 2;
            var x = new double[n];
            var y = new double[n];
            for (int i = 0; i < n; i++) { x[i] = xy[2 * i]; y[i] = xy[2 * i + 1]; }
            TransformPoints(from, to, x, y, null);
            for (int i = 0; i < n; i++) { xy[2 * i] = x[i]; xy[2 * i + 1] = y[i]; }
        }

        /// <summary>Transforms the points in place.</summary>
        public static void TransformPoints(Projection from, Projection to, IList<Point> points)
        {
            int n = points.Count;
            var x = new double[n];
            var y = new double[n];
            for (int i = 0; i < n; i++) { x[i] = points[i].X; y[i] = points[i].Y; }
            TransformPoints(from, to, x, y, null);
            for (int i = 0; i < n; i++) points[i] = new Point(x[i], y[i]);
        }

        /// <summary>
        /// The box in the target system that holds the source box: its edges are walked in
        /// 4 x edgeDivisor points, since projected edges can bend.
        /// </summary>
        public static Corners GetBoundingBox(Corners source, Projection from, Projection to, int edgeDivisor = 6)
        {
            var e = GetBoundingBox(source.Left, source.Right, source.Bottom, source.Top, from, to, edgeDivisor);
            return new Corners(e[3], e[0], e[1], e[2]);
        }

        /// <summary>As above; also gives the target cell size that matches sourceCellSize (same cells over the box).</summary>
        public static Corners GetBoundingBox(Corners source, Projection from, Projection to, double sourceCellSize, ref double targetCellSize)
        {
            Corners box = GetBoundingBox(source, from, to, 6);
            double srcArea = source.Width * source.Height;
            double dstArea = box.Width * box.Height;
            targetCellSize = srcArea > 0 ? sourceCellSize * Math.Sqrt(dstArea / srcArea) : double.NaN;
            return box;
        }

        public static Extent GetBoundingBox(Extent source, Projection from, Projection to, int edgeDivisor = 6)
        {
            var e = GetBoundingBox(source.Left, source.Right, source.Bottom, source.Top, from, to, edgeDivisor);
            return new Extent(e[0], e[1], e[2], e[3]);
        }

        // Returns left, right, bottom, top; NaN when no edge point could be transformed.
        private static double[] GetBoundingBox(double left, double right, double bottom, double top, Projection from, Projection to, int edgeDivisor)
        {
            if (edgeDivisor < 1) edgeDivisor = 1;
            int n = 4 * edgeDivisor;
            var x = new double[n];
            var y = new double[n];
            for (int i = 0; i < edgeDivisor; i++)
            {
                double f = (double)i / edgeDivisor;
                x[i] = left + (right - left) * f; y[i] = top;                                          // top, left to right
                x[edgeDivisor + i] = right; y[edgeDivisor + i] = top + (bottom - top) * f;             // right, top to bottom
                x[2 * edgeDivisor + i] = right + (left - right) * f; y[2 * edgeDivisor + i] = bottom;  // bottom, right to left
                x[3 * edgeDivisor + i] = left; y[3 * edgeDivisor + i] = bottom + (top - bottom) * f;   // left, bottom to top
            }
            TransformPoints(from, to, x, y, null);
            double minX = double.PositiveInfinity, maxX = double.NegativeInfinity, minY = double.PositiveInfinity, maxY = double.NegativeInfinity;
            bool any = false;
            for (int i = 0; i < n; i++)
            {
                if (double.IsNaN(x[i]) || double.IsNaN(y[i]) || double.IsInfinity(x[i]) || double.IsInfinity(y[i])) continue;
                any = true;
                minX = Math.Min(minX, x[i]); maxX = Math.Max(maxX, x[i]);
                minY = Math.Min(minY, y[i]); maxY = Math.Max(maxY, y[i]);
            }
            if (!any) return new[] { double.NaN, double.NaN, double.NaN, double.NaN };
            return new[] { minX, maxX, minY, maxY };
        }

        private static void Run(Projection from, Projection to, Func<IntPtr, int> transform)
        {
            if (from == null || to == null) throw new ArgumentNullException(from == null ? nameof(from) : nameof(to));
            if (Projection.UseGlobalStaticSRSList)
            {
                string key = from.GetWKT() + "\u0001" + to.GetWKT();
                lock (_sharedLock)
                {
                    IntPtr ct;
                    if (!_shared.TryGetValue(key, out ct))
                    {
                        ct = Create(from, to);
                        _shared[key] = ct;
                    }
                    transform(ct);
                }
            }
            else
            {
                IntPtr ct = Create(from, to);
                try { transform(ct); }
                finally { Gdal.OCTDestroyCoordinateTransformation(ct); }
            }
        }

        private static IntPtr Create(Projection from, Projection to)
        {
            IntPtr a = from.CreateHandle();
            IntPtr b = IntPtr.Zero;
            try
            {
                b = to.CreateHandle();
                Gdal.CPLErrorReset();
                IntPtr ct = Gdal.OCTNewCoordinateTransformation(a, b);
                if (ct == IntPtr.Zero) throw new InvalidOperationException("No coordinate transformation between the projections: " + Gdal.LastError());
                return ct;
            }
            finally
            {
                Gdal.OSRDestroySpatialReference(a);
                if (b != IntPtr.Zero) Gdal.OSRDestroySpatialReference(b);
            }
        }
    }
}
