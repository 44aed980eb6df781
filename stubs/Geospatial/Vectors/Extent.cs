// Stand-in for the outside Geospatial library: Geospatial.Vectors.Extent, written from its callers.
using System;

namespace Geospatial.Vectors
{
    /// <summary>An axis-aligned rectangle in map coordinates.</summary>
    public class Extent
    {
        public double Left { get; set; }
        public double Right { get; set; }
        public double Bottom { get; set; }
        public double Top { get; set; }

        /// <summary>Same as Bottom.</summary>
        public double Bot { get => Bottom; set => Bottom = value; }

        public Extent() { }

        public Extent(double left, double right, double bottom, double top)
        {
            Left = left;
            Right = right;
            Bottom = bottom;
            Top = top;
        }

        public Extent(Point lowerLeft, Point upperRight)
            : this(lowerLeft.X, upperRight.X, lowerLeft.Y, upperRight.Y) { }

        /// <summary>An extent large enough to hold any real coordinate, yet finite so arithmetic on it stays finite.</summary>
        public static Extent EffectivelyInfinite => new Extent(-1e30, 1e30, -1e30, 1e30);

        public double Width => Right - Left;
        public double Height => Top - Bottom;

        public Point LowerLeft => new Point(Left, Bottom);
        public Point UpperRight => new Point(Right, Top);
        public Point UpperLeft => new Point(Left, Top);
        public Point LowerRight => new Point(Right, Bottom);
        public Point Center => new Point((Left + Right) / 2.0, (Bottom + Top) / 2.0);

        public bool IsEmpty => !(Right >= Left && Top >= Bottom);

        public bool Contains(double x, double y) => x >= Left && x <= Right && y >= Bottom && y <= Top;
        public bool Contains(Point p) => Contains(p.X, p.Y);

        public bool Intersects(Extent other) =>
            other != null && other.Left <= Right && other.Right >= Left && other.Bottom <= Top && other.Top >= Bottom;

        public Extent Intersection(Extent other)
        {
            if (!Intersects(other)) return null;
            return new Extent(Math.Max(Left, other.Left), Math.Min(Right, other.Right),
                              Math.Max(Bottom, other.Bottom), Math.Min(Top, other.Top));
        }

        public static Extent Union(Extent a, Extent b)
        {
            if (a == null) return b?.Clone();
            if (b == null) return a.Clone();
            return new Extent(Math.Min(a.Left, b.Left), Math.Max(a.Right, b.Right),
                              Math.Min(a.Bottom, b.Bottom), Math.Max(a.Top, b.Top));
        }

        public Extent Clone() => new Extent(Left, Right, Bottom, Top);

        public override string ToString() => $"[{Left}, {Right}] x [{Bottom}, {Top}]";
    }
}
