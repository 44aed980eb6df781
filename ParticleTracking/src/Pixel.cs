// USING /////////////////////////////////////////////////////////////////////
// NAMESPACE /////////////////////////////////////////////////////////////////
namespace ParticleTracking
{   
    // PIXEL STRUCT //////////////////////////////////////////////////////////
    public struct Pixel
    {
        // FIELDS /////////////////////////////////////////////////////////////
        public static int HashVar1 = 6949, HashVar2 = 10009, HashVar3 = 10009;
        /// <summary>
        /// These have no setters, so a Pixel never changes after construction. Equality and hashing
        /// depend on that.
        /// </summary>
        int x;
        int y;

        // ACCESSORS //////////////////////////////////////////////////////////
        public int X => x;
        public int Y => y;

        // OPERATORS //////////////////////////////////////////////////////////
        public Pixel(int x, int y) { this.x = x; this.y = y; }
        public override bool Equals(object obj)
        {
            // Equality goes through operator ==, which compares X and Y, the same two values
            // GetHashCode uses.
            return obj is Pixel && (Pixel)obj == this;
        }
        public override int GetHashCode()
        {
            // HashVar1 to HashVar3 are public, static and writable. Changing them after Pixels are
            // stored in a hash set or dictionary makes those entries unfindable. The products
            // overflow int and wrap in the default unchecked context.
            return ((HashVar1 * HashVar2 + x.GetHashCode()) * HashVar3 + y.GetHashCode());
        }
        public static Pixel operator +(Pixel p1, Pixel p2)
        {
            return new Pixel(p1.X + p2.X, p1.Y + p2.Y);
        }
        public static bool operator ==(Pixel p1, Pixel p2)
        {
            return p1.X == p2.X && p1.Y == p2.Y;
        }
        public static bool operator !=(Pixel p1, Pixel p2)
        {
            return !(p1 == p2);
        }

    }
}
