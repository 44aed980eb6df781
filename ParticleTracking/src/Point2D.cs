/* 
    THIS file contains the Point2D class, a 2D position that pairs with Vector2D:
    a point moved by a vector gives a point, and the difference of two points is a vector.
*/


// USING /////////////////////////////////////////////////////////////////////
using System;
// NAMESPACE /////////////////////////////////////////////////////////////////
namespace ParticleTracking
{   // POINT CLASS ///////////////////////////////////////////////////////////////
    public class Point2D
    {
        // FIELDS ////////////////////////////////////////////////////////////////
        /// <summary>
        /// Broken point returned by a step that leaves the field.
        /// </summary>
        public static readonly Point2D NullPoint = new Point2D(float.MaxValue, float.MaxValue);
        public float X { get; private set; }
        public float Y { get; private set; }

        // CONSTRUCTORS //////////////////////////////////////////////////////////
        public Point2D(float x, float y)
        {
            X = x;
            Y = y;
        }

        // METHODS ////////////////////////////////////////////////////////////
        /// <summary>
        /// The midpoint of a broken point is broken too.
        /// </summary>
        public static Point2D Midpoint(Point2D a, Point2D b)
        {
            if (a == NullPoint || b == NullPoint)
                return NullPoint;
            return new Point2D((a.X + b.X) / 2f, (a.Y + b.Y) / 2f);
        }
        public Point2D Move(Vector2D v) { return this + v; }
        /// <summary>
        /// Vector from this point to the other.
        /// </summary>
        public Vector2D To(Point2D other) { return other - this; }
        public float DistTo(Point2D other) { return To(other).Length(); }

        // OPERATORS ///////////////////////////////////////////////////////
        public static Point2D operator +(Point2D p, Vector2D v) { return new Point2D(p.X + v.X, p.Y + v.Y); }
        public static Vector2D operator -(Point2D p1, Point2D p2) { return new Vector2D(p1.X - p2.X, p1.Y - p2.Y); }
        public static bool operator ==(Point2D p1, Point2D p2)
        {
            // Compares by value with null handled.
            if (ReferenceEquals(p1, null) || ReferenceEquals(p2, null))
                return ReferenceEquals(p1, p2);
            return p1.X == p2.X && p1.Y == p2.Y;
        }
        public static bool operator !=(Point2D p1, Point2D p2) { return !(p1 == p2); }

        // OVERRIDES //////////////////////////////////////////////////////////
        public override bool Equals(object obj) { return this == (obj as Point2D); }
        public override int GetHashCode() { return X.GetHashCode() ^ (Y.GetHashCode() * 397); }
    }
}
