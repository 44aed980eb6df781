using System;
using System.Collections.Generic;

namespace Utility.Spatial
{
    /// <summary>
    /// Items whose points lie within the index's limit of one another, directly or through a chain
    /// of such points.
    /// </summary>
    public class Neighborhood<T>
    {
        public List<Tuple<Point, T>> Items { get; } = new List<Tuple<Point, T>>();
    }

    /// <summary>
    /// Groups items by the closeness of their points: two points no further apart than the limit
    /// share a neighborhood, and so do all points linked through such pairs.
    /// </summary>
    public class NeighborhoodSpatialIndex<T>
    {
        private readonly double _limit;
        private readonly List<Tuple<Point, T>> _items = new List<Tuple<Point, T>>();

        public NeighborhoodSpatialIndex(double limit)
        {
            _limit = limit;
        }

        public void Add(Point pt, T item)
        {
            _items.Add(new Tuple<Point, T>(pt, item));
        }

        /// <summary>
        /// The neighborhoods of the items added so far, each item in exactly one, in the order of
        /// their first item.
        /// </summary>
        public IEnumerable<Neighborhood<T>> Neighborhoods
        {
            get
            {
                int n = _items.Count;
                var parent = new int[n];
                for (int i = 0; i < n; i++)
                    parent[i] = i;
                int Find(int i)
                {
                    while (parent[i] != i)
                        i = parent[i] = parent[parent[i]];
                    return i;
                }

                // Points are binned in cells of the limit's size, so close pairs are in the same or
                // a neighbouring cell.
                double cell = _limit > 0 ? _limit : 1;
                double limitSq = _limit * _limit;
                var bins = new Dictionary<Tuple<long, long>, List<int>>();
                for (int i = 0; i < n; i++)
                {
                    var p = _items[i].Item1;
                    long cx = (long)System.Math.Floor(p.X / cell), cy = (long)System.Math.Floor(p.Y / cell);
                    for (long dx = -1; dx <= 1; dx++)
                        for (long dy = -1; dy <= 1; dy++)
                        {
                            if (!bins.TryGetValue(Tuple.Create(cx + dx, cy + dy), out var others))
                                continue;
                            foreach (int j in others)
                                if (p.DistanceSquaredTo(_items[j].Item1) <= limitSq)
                                    parent[Find(i)] = Find(j);
                        }
                    var key = Tuple.Create(cx, cy);
                    if (!bins.TryGetValue(key, out var list))
                        bins[key] = list = new List<int>();
                    list.Add(i);
                }

                var groups = new Dictionary<int, Neighborhood<T>>();
                var result = new List<Neighborhood<T>>();
                for (int i = 0; i < n; i++)
                {
                    int root = Find(i);
                    if (!groups.TryGetValue(root, out var hood))
                    {
                        groups[root] = hood = new Neighborhood<T>();
                        result.Add(hood);
                    }
                    hood.Items.Add(_items[i]);
                }
                return result;
            }
        }
    }
}
