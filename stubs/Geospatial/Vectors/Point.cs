// Stand-in for the outside Geospatial library: Geospatial.Vectors.Point, written from its callers.
using System;

namespace Geospatial.Vectors
{
    /// <summary>A planar map coordinate.</summary>
    public class Point
    {
        public double X { get; set; }
        public double Y { get; set; }

        public Point() { }

        public Point(double x, double y)
        {
            X = x;
            Y = y;
        }

        public double DistanceTo(Point other)
        {
            double dx = other.X - X, dy = other.Y - Y;
            return Math.Sqrt(dx * dx + dy * dy);
        }

        public override string ToString() => $"({X}, {Y})";
    }
}
