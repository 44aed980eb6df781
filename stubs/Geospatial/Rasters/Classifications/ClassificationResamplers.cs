// Stand-in for the outside Geospatial library: resamplers of classified (integer ID) rasters, written from their callers.
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors;

namespace Geospatial.Rasters.Classifications
{
    /// <summary>Gives class IDs on a grid, together with the classification they belong to.</summary>
    public interface IClassificationResampler : IResample<int>, IHasValidExtent
    {
        IClassification Classification { get; }
    }

    /// <summary>A source that knows the area where it holds data.</summary>
    public interface IHasValidExtent
    {
        Extent ValidExtent { get; }
    }

    /// <summary>The same value in every cell.</summary>
    public class ConstantValueResampler<T> : IResample<T>, IHasValidExtent where T : struct
    {
        public Extent ValidExtent => Extent.EffectivelyInfinite;

        public T Value { get; }
        public ConstantValueResampler(T value) { Value = value; }

        /// <summary>Every cell gets the type's default (0: no class).</summary>
        public static ConstantValueResampler<T> None() => new ConstantValueResampler<T>(default(T));

        public void Resample(ResampleArgs args, ref T[] values)
        {
            long n = args.Target.CellCount;
            if (values == null || values.LongLength != n) values = new T[n];
            for (long i = 0; i < n; i++) values[i] = Value;
        }
    }

    /// <summary>Class IDs from a source resampler, tagged with their classification. Override polygons, each with a
    /// class ID, replace the source's ID in the cells whose centres they hold; the first polygon in the list holding a
    /// cell wins.</summary>
    public class ClassificationResampler : IClassificationResampler
    {
        private readonly IResample<int> _source;
        private readonly List<Tuple<Polygon, int>> _polygons;
        public IClassification Classification { get; }

        public ClassificationResampler(IResample<int> source, IClassification classification)
            : this(source, null, classification) { }

        public ClassificationResampler(IResample<int> source, IList<Tuple<Polygon, int>> polygons, IClassification classification)
        {
            _source = source;
            _polygons = polygons?.ToList() ?? new List<Tuple<Polygon, int>>();
            Classification = classification;
        }

        public Extent ValidExtent
        {
            get
            {
                Extent e = (_source as IHasValidExtent)?.ValidExtent;
                foreach (var p in _polygons) e = Extent.Union(e, p.Item1.Extent);
                return e;
            }
        }

        public void Resample(ResampleArgs args, ref int[] values)
        {
            _source.Resample(args, ref values);
            if (_polygons.Count == 0) return;
            var rd = args.Target;
            var exts = _polygons.Select(p => p.Item1.Extent).ToList();
            for (int r = 0; r < rd.Rows; r++)
                for (int c = 0; c < rd.Cols; c++)
                {
                    var pt = rd.CellCenter(r, c);
                    for (int i = 0; i < _polygons.Count; i++)
                    {
                        if (exts[i] == null || !exts[i].Contains(pt)) continue;
                        if (!_polygons[i].Item1.Contains(pt.X, pt.Y)) continue;
                        values[(long)r * rd.Cols + c] = _polygons[i].Item2;
                        break;
                    }
                }
        }
    }

    /// <summary>Two classified sources combined cell by cell: each pair of IDs becomes one merged ID.</summary>
    public class MergedClassificationResampler : IClassificationResampler
    {
        private readonly IResample<int> _first, _second;
        private readonly MergedClassification _merged;

        public MergedClassificationResampler(IResample<int> first, IResample<int> second, MergedClassification merged)
        {
            _first = first;
            _second = second;
            _merged = merged;
        }

        public IClassification Classification => _merged;

        public Extent ValidExtent =>
            Extent.Union((_first as IHasValidExtent)?.ValidExtent, (_second as IHasValidExtent)?.ValidExtent);

        public void Resample(ResampleArgs args, ref int[] values)
        {
            int[] a = null, b = null;
            _first.Resample(args, ref a);
            _second.Resample(args, ref b);
            if (values == null || values.Length != a.Length) values = new int[a.Length];
            for (int i = 0; i < a.Length; i++) values[i] = _merged.GetOrAdd(a[i], b[i]);
        }
    }
}
