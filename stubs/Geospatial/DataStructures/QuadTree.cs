// Stand-in for the outside Geospatial library: Geospatial.DataStructures.QuadTree and Bin, written from their callers.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Geospatial.Vectors;

namespace Geospatial.DataStructures
{
    /// <summary>A square node of a point quadtree. Leaves hold items; inner nodes hold four child quadrants.</summary>
    public class Bin<T>
    {
        internal List<Point> Coordinates;

        public Point Center { get; }
        public double SideLen { get; }
        public Bin<T> Parent { get; }
        public int Depth { get; }

        /// <summary>The values held by a leaf; Nothing for an inner node.</summary>
        public List<T> Items { get; internal set; }

        /// <summary>Upper-right quadrant.</summary>
        public Bin<T> FirstQuadrant { get; private set; }
        /// <summary>Upper-left quadrant.</summary>
        public Bin<T> SecondQuadrant { get; private set; }
        /// <summary>Lower-left quadrant.</summary>
        public Bin<T> ThirdQuadrant { get; private set; }
        /// <summary>Lower-right quadrant.</summary>
        public Bin<T> FourthQuadrant { get; private set; }

        public bool IsLeafNode => FirstQuadrant == null;

        internal Bin(Point center, double sideLen, Bin<T> parent)
        {
            Center = center;
            SideLen = sideLen;
            Parent = parent;
            Depth = parent == null ? 0 : parent.Depth + 1;
            Items = new List<T>();
            Coordinates = new List<Point>();
        }

        public double Left => Center.X - SideLen / 2;
        public double Right => Center.X + SideLen / 2;
        public double Bottom => Center.Y - SideLen / 2;
        public double Top => Center.Y + SideLen / 2;

        public IEnumerable<Bin<T>> AllChildren()
        {
            if (IsLeafNode) yield break;
            yield return FirstQuadrant;
            yield return SecondQuadrant;
            yield return ThirdQuadrant;
            yield return FourthQuadrant;
        }

        internal void Split()
        {
            double h = SideLen / 2, q = SideLen / 4;
            FirstQuadrant = new Bin<T>(new Point(Center.X + q, Center.Y + q), h, this);
            SecondQuadrant = new Bin<T>(new Point(Center.X - q, Center.Y + q), h, this);
            ThirdQuadrant = new Bin<T>(new Point(Center.X - q, Center.Y - q), h, this);
            FourthQuadrant = new Bin<T>(new Point(Center.X + q, Center.Y - q), h, this);
            var items = Items;
            var coords = Coordinates;
            Items = null;
            Coordinates = null;
            for (int i = 0; i < items.Count; i++)
            {
                var child = ChildFor(coords[i].X, coords[i].Y);
                child.Items.Add(items[i]);
                child.Coordinates.Add(coords[i]);
            }
        }

        internal Bin<T> ChildFor(double x, double y)
        {
            if (x >= Center.X) return y >= Center.Y ? FirstQuadrant : FourthQuadrant;
            return y >= Center.Y ? SecondQuadrant : ThirdQuadrant;
        }

        internal bool Intersects(double l, double b, double r, double t) => l <= Right && r >= Left && b <= Top && t >= Bottom;
        internal bool Within(double l, double b, double r, double t) => Left >= l && Right <= r && Bottom >= b && Top <= t;

        public override string ToString() => $"Bin({Center}, {SideLen})";
    }

    /// <summary>A point quadtree: values are stored at coordinates; a leaf splits when it holds more than its capacity.</summary>
    public class QuadTree<T>
    {
        private readonly Bin<T> _root;
        private readonly int _binCapacity;
        private readonly double _minSideLen;

        /// <summary>The shared tree of an empty point set; it holds nothing and finds nothing.</summary>
        public static QuadTree<T> NullQuadTree { get; } = new QuadTree<T>(new Point(0, 0), new Point(0, 0), 1, int.MaxValue, 1);

        /// <summary>True when the bins have changed since GetAllNeighborsOfBins was last called.</summary>
        public bool Dirty { get; private set; } = true;

        /// <param name="lowerLeft">Lower-left corner of the indexed area.</param>
        /// <param name="upperRight">Upper-right corner of the indexed area.</param>
        /// <param name="initialBins">Number of leaf bins the root is split into at the start (rounded down to a power of 4).</param>
        /// <param name="binCapacity">Items a leaf holds before it is split.</param>
        /// <param name="maxSideDivisions">How many times smaller than the root side the smallest bin side may get.</param>
        public QuadTree(Point lowerLeft, Point upperRight, double initialBins, int binCapacity, double maxSideDivisions)
        {
            double side = Math.Max(upperRight.X - lowerLeft.X, upperRight.Y - lowerLeft.Y);
            if (!(side > 0)) side = 1.0;
            // A small margin keeps points on the upper and right edges inside the root.
            side *= 1.0000001;
            _root = new Bin<T>(new Point(lowerLeft.X + side / 2, lowerLeft.Y + side / 2), side, null);
            _binCapacity = Math.Max(1, binCapacity);
            _minSideLen = side / Math.Max(1.0, maxSideDivisions);
            int levels = 0;
            for (double b = 4; b <= initialBins; b *= 4) levels++;
            SplitTo(_root, levels);
        }

        private static void SplitTo(Bin<T> bin, int levels)
        {
            if (levels <= 0) return;
            bin.Split();
            foreach (var c in bin.AllChildren().ToList()) SplitTo(c, levels - 1);
        }

        private Bin<T> LeafFor(double x, double y)
        {
            var b = _root;
            while (!b.IsLeafNode) b = b.ChildFor(x, y);
            return b;
        }

        public void Insert(double x, double y, T value)
        {
            var leaf = LeafFor(x, y);
            leaf.Items.Add(value);
            leaf.Coordinates.Add(new Point(x, y));
            while (leaf != null && leaf.Items.Count > _binCapacity && leaf.SideLen / 2 >= _minSideLen)
            {
                leaf.Split();
                Dirty = true;
                // Keep splitting while every point landed in one child.
                leaf = leaf.AllChildren().FirstOrDefault(c => c.Items.Count > _binCapacity);
            }
        }

        /// <summary>Removes every item stored within tolerance of (x, y). Returns the number removed.</summary>
        public int RemoveCoordinate(double x, double y, double tolerance = 0.0)
        {
            int removed = 0;
            foreach (var leaf in LeavesIntersecting(x - tolerance, y - tolerance, x + tolerance, y + tolerance))
            {
                for (int i = leaf.Items.Count - 1; i >= 0; i--)
                {
                    var p = leaf.Coordinates[i];
                    if (Math.Abs(p.X - x) <= tolerance && Math.Abs(p.Y - y) <= tolerance)
                    {
                        leaf.Items.RemoveAt(i);
                        leaf.Coordinates.RemoveAt(i);
                        removed++;
                    }
                }
            }
            return removed;
        }

        /// <summary>Replaces every stored value by modify(value), leaves in parallel.</summary>
        public void ModifyKeysParallel(Func<T, T> modify)
        {
            var leaves = GetAllLeafBins();
            Parallel.ForEach(leaves, leaf =>
            {
                for (int i = 0; i < leaf.Items.Count; i++) leaf.Items[i] = modify(leaf.Items[i]);
            });
        }

        private IEnumerable<Bin<T>> LeavesIntersecting(double l, double b, double r, double t)
        {
            var stack = new Stack<Bin<T>>();
            stack.Push(_root);
            while (stack.Count > 0)
            {
                var bin = stack.Pop();
                if (!bin.Intersects(l, b, r, t)) continue;
                if (bin.IsLeafNode) yield return bin;
                else foreach (var c in bin.AllChildren()) stack.Push(c);
            }
        }

        public List<T> GetAllValuesWithinRectangle(double left, double bottom, double right, double top)
        {
            var rv = new List<T>();
            foreach (var leaf in LeavesIntersecting(left, bottom, right, top))
            {
                bool all = leaf.Within(left, bottom, right, top);
                for (int i = 0; i < leaf.Items.Count; i++)
                {
                    var p = leaf.Coordinates[i];
                    if (all || (p.X >= left && p.X <= right && p.Y >= bottom && p.Y <= top)) rv.Add(leaf.Items[i]);
                }
            }
            return rv;
        }

        public List<Tuple<T, Point>> GetAllValuesAndCoordinatesWithinCircle(double x, double y, double radius)
        {
            var rv = new List<Tuple<T, Point>>();
            double r2 = radius * radius;
            foreach (var leaf in LeavesIntersecting(x - radius, y - radius, x + radius, y + radius))
            {
                for (int i = 0; i < leaf.Items.Count; i++)
                {
                    var p = leaf.Coordinates[i];
                    double dx = p.X - x, dy = p.Y - y;
                    if (dx * dx + dy * dy <= r2) rv.Add(Tuple.Create(leaf.Items[i], new Point(p.X, p.Y)));
                }
            }
            return rv;
        }

        public List<T> GetAllValuesWithinCircle(double x, double y, double radius) =>
            GetAllValuesAndCoordinatesWithinCircle(x, y, radius).Select(t => t.Item1).ToList();

        public List<Bin<T>> GetAllLeafBins() =>
            LeavesIntersecting(double.MinValue, double.MinValue, double.MaxValue, double.MaxValue).ToList();

        /// <summary>Splits the leaves touching the rectangle into those lying wholly inside it and those only partly inside.</summary>
        public void QueryRectangle(double left, double bottom, double right, double top, ref List<Bin<T>> partialBins, ref List<Bin<T>> completeBins)
        {
            partialBins = new List<Bin<T>>();
            completeBins = new List<Bin<T>>();
            foreach (var leaf in LeavesIntersecting(left, bottom, right, top))
            {
                if (leaf.Within(left, bottom, right, top)) completeBins.Add(leaf);
                else partialBins.Add(leaf);
            }
        }

        /// <summary>For every leaf, the leaves that share an edge or a corner with it. Clears Dirty.</summary>
        public Dictionary<Bin<T>, List<Bin<T>>> GetAllNeighborsOfBins()
        {
            var leaves = GetAllLeafBins();
            var rv = new Dictionary<Bin<T>, List<Bin<T>>>();
            foreach (var leaf in leaves)
            {
                double eps = leaf.SideLen * 1e-9;
                rv[leaf] = LeavesIntersecting(leaf.Left - eps, leaf.Bottom - eps, leaf.Right + eps, leaf.Top + eps)
                    .Where(o => !ReferenceEquals(o, leaf)).ToList();
            }
            Dirty = false;
            return rv;
        }
    }
}
