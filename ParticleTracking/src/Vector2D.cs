/* 
    THIS file contains the Vector2D class, which is fundamental for 
    storing and manipulating 2D data.
*/


// USING /////////////////////////////////////////////////////////////////////
using System;
// NAMESPACE /////////////////////////////////////////////////////////////////
namespace ParticleTracking
{   // VECTOR CLASS /////////////////////////////////////////////////////////////
    /// <summary>
    /// Reference type; X, Y and Normalize change it in place. Sharing an instance, such as
    /// NullVelocity (also named NoData), and changing it changes it for every holder.
    /// </summary>
    public class Vector2D 
    {
        // FIELDS ////////////////////////////////////////////////////////////////
        public static readonly Vector2D NullVelocity = new Vector2D(float.MaxValue, float.MaxValue);
        /// <summary>
        /// The sentinel is (float.MaxValue, float.MaxValue). Because operator == compares by value,
        /// any vector with those components counts as null, not just this instance.
        /// </summary>
        public static readonly Vector2D NoData = NullVelocity;
        public float X { get; set; }
        public float Y { get; set; }
        public float Magnitude { get { return Length(); } }

        // CONSTRUCTORS //////////////////////////////////////////////////////////
        public Vector2D() { }
        public Vector2D(float x, float y) 
        {
            X = x;
            Y = y;
        }

        // METHODS ////////////////////////////////////////////////////////////
        public bool IsCrossProductPositive(Vector2D other)
        {
            // Returns the sign of the cross product's z component: true when other lies
            // counter-clockwise from this by less than 180 degrees, and false for collinear
            // vectors. Example: (1,0) against (0,1) gives 1 > 0, so true.
            return X * other.Y - Y * other.X > 0;
        }
        public Vector2D Perpendicular(bool clockwise)
        {
            if (clockwise)
            {
                // A clockwise 90-degree turn maps (x,y) to (y,-x), and the result is scaled to
                // unit length. Example: (0,1) gives (1,0).
                Vector2D p = new Vector2D(Y, -X);
                p.Normalize();
                return p;
            }
            else
            {
                Vector2D p = new Vector2D(-Y, X);
                p.Normalize();
                return p;
            }
        }

        // Math
        public void Normalize()
        {
            // A zero vector has length 0, so both components become NaN.
            // CircularStaticVelocityField checks for a zero vector before calling Perpendicular,
            // which normalizes.
            float l = Length();
            X /= l;
            Y /= l;
        }
        public float Length()
        {
            return (float)Math.Sqrt(X * X + Y * Y);
        }
        /// <summary>
        /// Uses the value operator == rather than reference identity, so a freshly built
        /// (float.MaxValue, float.MaxValue) vector also reports true.
        /// </summary>
        public bool IsNull() { return this == NullVelocity; }

        // OPERATORS ///////////////////////////////////////////////////////
        public static bool operator ==(Vector2D v1, Vector2D v2)
        {
            if (ReferenceEquals(v1, null) && ReferenceEquals(v2, null))
                return true;
            if (ReferenceEquals(v1, null))
                return false;
            if (ReferenceEquals(v2, null))
                return false;
            // Floats are compared exactly, with no tolerance. A vector with a NaN component is
            // never equal, not even to itself.
            if (v1.X == v2.X && v1.Y == v2.Y)
                return true;

            return false;
        }
        public static bool operator !=(Vector2D v1, Vector2D v2) { return !(v1 == v2); }

        public static Vector2D operator *(Vector2D v, float val) { return new Vector2D(v.X * val, v.Y * val); }
        public static Vector2D operator *(float val, Vector2D v) { return v * val; }
        public static Vector2D operator *(Vector2D v, double val) { return new Vector2D(v.X * (float)val, v.Y * (float)val); }
        public static Vector2D operator *(double val, Vector2D v) { return v * val; }


        public static Vector2D operator +(Vector2D v1, Vector2D v2) { return new Vector2D(v1.X + v2.X, v1.Y + v2.Y); }
        public static Vector2D operator -(Vector2D v1, Vector2D v2) { return new Vector2D(v1.X - v2.X, v1.Y - v2.Y); }
        /// <summary>
        /// Dot product. Example: (1,2) * (3,4) = 3 + 8 = 11.
        /// </summary>
        public static float operator *(Vector2D v1, Vector2D v2) { return v1.X * v2.X + v1.Y * v2.Y; } // dot product
        public static Vector2D operator /(Vector2D v, float val) { return new Vector2D(v.X / val, v.Y / val); }

        // OVERRIDES //////////////////////////////////////////////////////////
        public override int GetHashCode()
        {
            // Equals and GetHashCode use object identity while == compares values. Two vectors
            // with equal values are == but not Equals, and Contains or dictionary lookups follow
            // the identity rule.
            return base.GetHashCode();
        }
        public override bool Equals(object obj)
        {
            return base.Equals(obj);
        }

    }
}
