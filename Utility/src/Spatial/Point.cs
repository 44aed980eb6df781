namespace Utility.Spatial
{
    /// <summary>
    /// A position in the plane, the key of the spatial indexes in this namespace.
    /// </summary>
    public struct Point
    {
        public double X;
        public double Y;

        public Point(double x, double y)
        {
            X = x;
            Y = y;
        }

        public double DistanceSquaredTo(Point other)
        {
            double dx = other.X - X, dy = other.Y - Y;
            return dx * dx + dy * dy;
        }
    }
}
