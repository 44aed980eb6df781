// Stand-in for the outside Geospatial library: TIN and scattered-point interpolators (Geospatial.Vectors), written from their callers.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Vectors
{
    /// <summary>What a TIN interpolator does at points outside the triangulation.</summary>
    public enum TinExtrapolationMethod
    {
        /// <summary>No value outside the triangulation.</summary>
        None = 0,
        /// <summary>The value of the nearest known point.</summary>
        NearestNeighbor = 1,
        /// <summary>Same as NearestNeighbor.</summary>
        Nearest = 1,
        /// <summary>Linear along the nearest hull edge, at the closest point on it.</summary>
        NearestSegment = 2,
        /// <summary>The plane of the nearest triangle, extended.</summary>
        NearestTriangle = 3,
    }

    /// <summary>Gives, for a location, the weights of known points whose weighted sum is the interpolated value.</summary>
    public interface ISpatialInterpolator
    {
        /// <summary>(index into known, weight) pairs summing to 1; empty where no value can be given.</summary>
        IList<KeyValuePair<int, double>> GetWeights(IList<Point> known, Point at);
    }

    /// <summary>Inverse-distance weighting over all known points.</summary>
    public class InverseDistanceInterpolator : ISpatialInterpolator
    {
        public double Power { get; }
        public InverseDistanceInterpolator(double power) { Power = power; }

        public IList<KeyValuePair<int, double>> GetWeights(IList<Point> known, Point at) =>
            Idw(Enumerable.Range(0, known.Count), known, at, Power);

        internal static IList<KeyValuePair<int, double>> Idw(IEnumerable<int> indexes, IList<Point> known, Point at, double power)
        {
            var w = new List<KeyValuePair<int, double>>();
            double sum = 0;
            foreach (int i in indexes)
            {
                double d = known[i].DistanceTo(at);
                if (d == 0) return new[] { new KeyValuePair<int, double>(i, 1.0) };
                double wi = 1.0 / Math.Pow(d, power);
                w.Add(new KeyValuePair<int, double>(i, wi));
                sum += wi;
            }
            return w.Select(kv => new KeyValuePair<int, double>(kv.Key, kv.Value / sum)).ToList();
        }
    }

    /// <summary>A triangulated irregular network: points and triangles as triples of point indexes.</summary>
    public class Tin
    {
        public List<Point> Points { get; }
        public int[,] Triangles { get; }
        public int TriangleCount => Triangles.GetLength(0);

        public Tin(List<Point> points, int[,] triangles)
        {
            Points = points;
            Triangles = triangles;
        }

        /// <summary>Delaunay triangulation of the points (Bowyer-Watson).</summary>
        public static Tin Delaunay(IList<Point> pts)
        {
            var tris = new List<int[]>();
            int n = pts.Count;
            if (n >= 3)
            {
                double minX = pts.Min(p => p.X), maxX = pts.Max(p => p.X), minY = pts.Min(p => p.Y), maxY = pts.Max(p => p.Y);
                double d = Math.Max(maxX - minX, maxY - minY) * 20 + 1;
                double cx = (minX + maxX) / 2, cy = (minY + maxY) / 2;
                var all = pts.ToList();
                all.Add(new Point(cx - d, cy - d));
                all.Add(new Point(cx + d, cy - d));
                all.Add(new Point(cx, cy + d));
                tris.Add(new[] { n, n + 1, n + 2 });
                for (int i = 0; i < n; i++)
                {
                    var p = all[i];
                    var bad = tris.Where(t => InCircumcircle(all[t[0]], all[t[1]], all[t[2]], p)).ToList();
                    var edges = new List<Tuple<int, int>>();
                    foreach (var t in bad)
                        for (int e = 0; e < 3; e++)
                        {
                            int a = t[e], b = t[(e + 1) % 3];
                            int shared = edges.FindIndex(x => (x.Item1 == b && x.Item2 == a) || (x.Item1 == a && x.Item2 == b));
                            if (shared >= 0) edges.RemoveAt(shared); else edges.Add(Tuple.Create(a, b));
                        }
                    foreach (var t in bad) tris.Remove(t);
                    foreach (var e in edges) tris.Add(new[] { e.Item1, e.Item2, i });
                }
                tris.RemoveAll(t => t[0] >= n || t[1] >= n || t[2] >= n);
                // Drop degenerate (collinear) triangles.
                tris.RemoveAll(t => Math.Abs(Cross(pts[t[0]], pts[t[1]], pts[t[2]])) < 1e-12);
            }
            var arr = new int[tris.Count, 3];
            for (int i = 0; i < tris.Count; i++) { arr[i, 0] = tris[i][0]; arr[i, 1] = tris[i][1]; arr[i, 2] = tris[i][2]; }
            return new Tin(pts.ToList(), arr);
        }

        internal static double Cross(Point a, Point b, Point c) => (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X);

        private static bool InCircumcircle(Point a, Point b, Point c, Point p)
        {
            if (Cross(a, b, c) < 0) { var t = b; b = c; c = t; }
            double ax = a.X - p.X, ay = a.Y - p.Y, bx = b.X - p.X, by = b.Y - p.Y, cx = c.X - p.X, cy = c.Y - p.Y;
            double det = (ax * ax + ay * ay) * (bx * cy - cx * by) - (bx * bx + by * by) * (ax * cy - cx * ay) + (cx * cx + cy * cy) * (ax * by - bx * ay);
            return det > 0;
        }

        /// <summary>Barycentric coordinates of p in triangle t.</summary>
        internal void Barycentric(int t, Point p, out double w0, out double w1, out double w2)
        {
            Point a = Points[Triangles[t, 0]], b = Points[Triangles[t, 1]], c = Points[Triangles[t, 2]];
            double area = Cross(a, b, c);
            w0 = Cross(p, b, c) / area;
            w1 = Cross(a, p, c) / area;
            w2 = 1 - w0 - w1;
        }

        /// <summary>Index of the triangle holding p, or -1.</summary>
        public int FindTriangle(Point p)
        {
            const double eps = -1e-9;
            for (int t = 0; t < TriangleCount; t++)
            {
                Barycentric(t, p, out double w0, out double w1, out double w2);
                if (w0 >= eps && w1 >= eps && w2 >= eps) return t;
            }
            return -1;
        }

        /// <summary>Edges used by exactly one triangle (the hull).</summary>
        internal List<Tuple<int, int>> HullEdges()
        {
            var count = new Dictionary<Tuple<int, int>, int>();
            for (int t = 0; t < TriangleCount; t++)
                for (int e = 0; e < 3; e++)
                {
                    int a = Triangles[t, e], b = Triangles[t, (e + 1) % 3];
                    var key = a < b ? Tuple.Create(a, b) : Tuple.Create(b, a);
                    count[key] = count.TryGetValue(key, out int c) ? c + 1 : 1;
                }
            return count.Where(kv => kv.Value == 1).Select(kv => kv.Key).ToList();
        }
    }

    /// <summary>Linear interpolation on the Delaunay triangulation of the known points.</summary>
    public class TinInterpolator : ISpatialInterpolator
    {
        private IList<Point> _lastKnown;
        private Tin _tin;

        public TinExtrapolationMethod ExtrapolationMethod { get; }

        public TinInterpolator(TinExtrapolationMethod extrapolationMethod)
        {
            ExtrapolationMethod = extrapolationMethod;
        }

        protected Tin GetTin(IList<Point> known)
        {
            if (!ReferenceEquals(known, _lastKnown))
            {
                _tin = Tin.Delaunay(known);
                _lastKnown = known;
            }
            return _tin;
        }

        public virtual IList<KeyValuePair<int, double>> GetWeights(IList<Point> known, Point at)
        {
            if (known.Count == 0) return new KeyValuePair<int, double>[0];
            var tin = GetTin(known);
            int t = tin.FindTriangle(at);
            if (t >= 0) return TriangleWeights(tin, t, at);
            return Extrapolate(tin, known, at);
        }

        internal static IList<KeyValuePair<int, double>> TriangleWeights(Tin tin, int t, Point at)
        {
            tin.Barycentric(t, at, out double w0, out double w1, out double w2);
            return new[]
            {
                new KeyValuePair<int, double>(tin.Triangles[t, 0], w0),
                new KeyValuePair<int, double>(tin.Triangles[t, 1], w1),
                new KeyValuePair<int, double>(tin.Triangles[t, 2], w2),
            };
        }

        internal static int Nearest(IList<Point> known, Point at)
        {
            int best = 0;
            double bd = double.MaxValue;
            for (int i = 0; i < known.Count; i++)
            {
                double d = known[i].DistanceTo(at);
                if (d < bd) { bd = d; best = i; }
            }
            return best;
        }

        protected IList<KeyValuePair<int, double>> Extrapolate(Tin tin, IList<Point> known, Point at)
        {
            switch (ExtrapolationMethod)
            {
                case TinExtrapolationMethod.None:
                    return new KeyValuePair<int, double>[0];
                case TinExtrapolationMethod.NearestSegment:
                {
                    var hull = tin.HullEdges();
                    if (hull.Count == 0) break;
                    double bd = double.MaxValue, bt = 0;
                    Tuple<int, int> best = null;
                    foreach (var e in hull)
                    {
                        Point a = known[e.Item1], b = known[e.Item2];
                        double dx = b.X - a.X, dy = b.Y - a.Y, len2 = dx * dx + dy * dy;
                        double tt = len2 == 0 ? 0 : Math.Max(0, Math.Min(1, ((at.X - a.X) * dx + (at.Y - a.Y) * dy) / len2));
                        double d = new Point(a.X + tt * dx, a.Y + tt * dy).DistanceTo(at);
                        if (d < bd) { bd = d; bt = tt; best = e; }
                    }
                    return new[] { new KeyValuePair<int, double>(best.Item1, 1 - bt), new KeyValuePair<int, double>(best.Item2, bt) };
                }
                case TinExtrapolationMethod.NearestTriangle:
                {
                    if (tin.TriangleCount == 0) break;
                    int bestT = 0;
                    double bd = double.MaxValue;
                    for (int t = 0; t < tin.TriangleCount; t++)
                    {
                        var c = new Point((known[tin.Triangles[t, 0]].X + known[tin.Triangles[t, 1]].X + known[tin.Triangles[t, 2]].X) / 3,
                                          (known[tin.Triangles[t, 0]].Y + known[tin.Triangles[t, 1]].Y + known[tin.Triangles[t, 2]].Y) / 3);
                        double d = c.DistanceTo(at);
                        if (d < bd) { bd = d; bestT = t; }
                    }
                    return TriangleWeights(tin, bestT, at);
                }
            }
            return new[] { new KeyValuePair<int, double>(Nearest(known, at), 1.0) };
        }
    }

    /// <summary>Inverse-distance weighting over the corners of the TIN triangle holding the point.</summary>
    public class TinRestrictedInverseDistanceInterpolator : TinInterpolator
    {
        public double Power { get; }

        public TinRestrictedInverseDistanceInterpolator(TinExtrapolationMethod extrapolationMethod, double power) : base(extrapolationMethod)
        {
            Power = power;
        }

        public override IList<KeyValuePair<int, double>> GetWeights(IList<Point> known, Point at)
        {
            if (known.Count == 0) return new KeyValuePair<int, double>[0];
            var tin = GetTin(known);
            int t = tin.FindTriangle(at);
            if (t < 0) return Extrapolate(tin, known, at);
            return InverseDistanceInterpolator.Idw(new[] { tin.Triangles[t, 0], tin.Triangles[t, 1], tin.Triangles[t, 2] }, known, at, Power);
        }
    }

    /// <summary>Helpers to apply interpolation weights.</summary>
    public static class SpatialInterpolation
    {
        /// <summary>Weighted sum of the values; NaN when there are no weights or a weighted value is NaN.</summary>
        public static double Apply(IList<KeyValuePair<int, double>> weights, Func<int, double> valueOf)
        {
            if (weights.Count == 0) return double.NaN;
            double s = 0;
            foreach (var kv in weights)
            {
                if (kv.Value == 0) continue;
                s += kv.Value * valueOf(kv.Key);
            }
            return s;
        }
    }
}
