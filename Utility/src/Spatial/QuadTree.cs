using System;
using System.Collections.Generic;

namespace Utility.Spatial
{
    /// <summary>
    /// Point quadtree. A bin holds up to its capacity of items, then splits into four quadrants,
    /// down to the depth limit; the root doubles outward to take points beyond it.
    /// </summary>
    public class QuadTree<T>
    {
        private class Bin
        {
            public double MinX, MinY, Side;
            public int Depth;
            public List<Tuple<Point, T>> Items = new List<Tuple<Point, T>>();
            public Bin[] Children;

            public bool Contains(double x, double y) =>
                x >= MinX && x < MinX + Side && y >= MinY && y < MinY + Side;
        }

        private Bin _root;
        private readonly int _binCapacity;
        private readonly int _maxDepth;

        /// <param name="lowerLeft">Lower-left corner of the first bin.</param>
        /// <param name="upperRight">Upper-right corner of the first bin; the bin is a square whose side is
        /// the larger of the two spans, and at least minimumSide.</param>
        /// <param name="minimumSide">Smallest side of the first bin.</param>
        /// <param name="binCapacity">Items a bin holds before it splits.</param>
        /// <param name="maxDepth">Splits stop at this depth.</param>
        public QuadTree(Point lowerLeft, Point upperRight, double minimumSide, int binCapacity, int maxDepth)
        {
            double side = System.Math.Max(minimumSide, System.Math.Max(upperRight.X - lowerLeft.X, upperRight.Y - lowerLeft.Y));
            _root = new Bin { MinX = lowerLeft.X, MinY = lowerLeft.Y, Side = side > 0 ? side : 1 };
            _binCapacity = System.Math.Max(1, binCapacity);
            _maxDepth = maxDepth;
        }

        public void Insert(double x, double y, T item)
        {
            while (!_root.Contains(x, y))
                Grow(x, y);
            var bin = _root;
            while (bin.Children != null)
                bin = Child(bin, x, y);
            bin.Items.Add(new Tuple<Point, T>(new Point(x, y), item));
            if (bin.Items.Count > _binCapacity && bin.Depth < _maxDepth)
                Split(bin);
        }

        private void Grow(double x, double y)
        {
            // The root doubles towards the point; the old root becomes one of the new quadrants.
            var old = _root;
            double minX = x < old.MinX ? old.MinX - old.Side : old.MinX;
            double minY = y < old.MinY ? old.MinY - old.Side : old.MinY;
            _root = new Bin { MinX = minX, MinY = minY, Side = old.Side * 2 };
            Split(_root);
            int index = (old.MinX > minX ? 1 : 0) + (old.MinY > minY ? 2 : 0);
            _root.Children[index] = old;
            Deepen(old);
        }

        private static void Deepen(Bin bin)
        {
            bin.Depth++;
            if (bin.Children != null)
                foreach (var c in bin.Children)
                    Deepen(c);
        }

        private static Bin Child(Bin bin, double x, double y)
        {
            double half = bin.Side / 2;
            int index = (x >= bin.MinX + half ? 1 : 0) + (y >= bin.MinY + half ? 2 : 0);
            return bin.Children[index];
        }

        private void Split(Bin bin)
        {
            double half = bin.Side / 2;
            bin.Children = new Bin[4];
            for (int i = 0; i < 4; i++)
                bin.Children[i] = new Bin { MinX = bin.MinX + (i % 2) * half, MinY = bin.MinY + (i / 2) * half, Side = half, Depth = bin.Depth + 1 };
            foreach (var it in bin.Items)
                Child(bin, it.Item1.X, it.Item1.Y).Items.Add(it);
            bin.Items.Clear();
        }
    }
}
