// Stand-in for the outside Geospatial library: Geospatial.Vectors point collections and shapes, written from their callers.
using System;
using System.Collections.Generic;

namespace Geospatial.Vectors
{
    /// <summary>An ordered list of points, the base of lines and rings.</summary>
    public class PointCollection : List<Point>
    {
        public bool HasZ { get; }
        public bool HasM { get; }

        public PointCollection() { }

        public PointCollection(int capacity, bool hasZ, bool hasM) : base(capacity)
        {
            HasZ = hasZ;
            HasM = hasM;
        }

        public PointCollection(IEnumerable<Point> points) : base(points) { }

        public Extent Extent
        {
            get
            {
                if (Count == 0) return null;
                double l = double.MaxValue, r = double.MinValue, b = double.MaxValue, t = double.MinValue;
                foreach (var p in this)
                {
                    if (p.X < l) l = p.X;
                    if (p.X > r) r = p.X;
                    if (p.Y < b) b = p.Y;
                    if (p.Y > t) t = p.Y;
                }
                return new Extent(l, r, b, t);
            }
        }
    }

    /// <summary>An open line through its points.</summary>
    public class Polyline : PointCollection
    {
        public Polyline() { }
        public Polyline(PointCollection points) : base(points) { }
        public Polyline(IEnumerable<Point> points) : base(points) { }

        public double Length
        {
            get
            {
                double len = 0;
                for (int i = 1; i < Count; i++) len += this[i - 1].DistanceTo(this[i]);
                return len;
            }
        }
    }

    /// <summary>A closed ring; the first point is not repeated at the end.</summary>
    public class Polygon : PointCollection
    {
        public Polygon() { }
        public Polygon(PointCollection points) : base(points) { }
        public Polygon(IEnumerable<Point> points) : base(points) { }

        /// <summary>Signed area by the shoelace formula (positive when counter-clockwise).</summary>
        public double SignedArea
        {
            get
            {
                double a = 0;
                for (int i = 0, j = Count - 1; i < Count; j = i++)
                    a += this[j].X * this[i].Y - this[i].X * this[j].Y;
                return a / 2.0;
            }
        }

        public double Area => Math.Abs(SignedArea);

        /// <summary>Even-odd point-in-ring test.</summary>
        public bool Contains(double x, double y)
        {
            bool inside = false;
            for (int i = 0, j = Count - 1; i < Count; j = i++)
            {
                Point pi = this[i], pj = this[j];
                if ((pi.Y > y) != (pj.Y > y) && x < (pj.X - pi.X) * (y - pi.Y) / (pj.Y - pi.Y) + pi.X)
                    inside = !inside;
            }
            return inside;
        }
    }

    /// <summary>A polygon made of several rings (outer rings and holes).</summary>
    public class ComplexPolygon
    {
        public List<Polygon> Rings { get; } = new List<Polygon>();

        public ComplexPolygon() { }
        public ComplexPolygon(IEnumerable<Polygon> rings) { Rings.AddRange(rings); }

        /// <summary>Even-odd test over all rings, so holes are excluded.</summary>
        public bool Contains(double x, double y)
        {
            bool inside = false;
            foreach (var r in Rings) if (r.Contains(x, y)) inside = !inside;
            return inside;
        }
    }
}
