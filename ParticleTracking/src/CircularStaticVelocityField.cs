/*  
   THIS file contains an (old) class for defining a circular velocity field.
   Radial velocity is zero everywhere.
   Angular velocity is v = w * r, where w is the angular velocity and r is the distance from the center of rotation
*/


// USING /////////////////////////////////////////////////////////////////////
using System;
using System.Linq;
// NAMESPACE /////////////////////////////////////////////////////////////////
namespace ParticleTracking
{   
    // CLASS DEFINITION ////////////////////////////////////////////////////
    public class CircularStaticVelocityField : IStaticVelocityField
    {
        /// <summary>
        /// Rotation about Center with a speed equal to the distance from Center.
        /// </summary>
        public Point2D Center { get; private set; }

        public CircularStaticVelocityField(Point2D center) { Center = center;}
        public Vector2D GetVelocity(Point2D point)
        {
            Vector2D distVector = Center.To(point);
            float mag = distVector.Length();

            // Check for dividing by zero
            if (distVector.X == 0 && distVector.Y == 0)
                return distVector;

            // Perpendicular already returns unit length, and the second Normalize keeps it at unit
            // length.
            Vector2D perp = distVector.Perpendicular(true);
            perp.Normalize();

            return perp * mag;
        }

        public Point2D GetPosition(Point2D start, float time)
        {
            int clockwise = 1;

            // The angle, position and radius are all taken about Center.
            Vector2D rel = Center.To(start);
            double ogAng = Math.Atan2(rel.Y, rel.X);

            double ogDist = Center.DistTo(start);

            double length = 2 * Math.PI * ogDist;

            double position = GetVelocity(start).Length() * time / length;

            double moveAng = (position - Math.Truncate(position)) * 2 * Math.PI;


            double nextAng = double.NaN;
            if (clockwise != 0)
                nextAng = ogAng - moveAng;
            else
                nextAng = ogAng + moveAng;

            // define next position
            double xNew = Math.Cos(nextAng) * ogDist;
            double yNew = Math.Sin(nextAng) * ogDist;

            return new Point2D((float)(Center.X + xNew), (float)(Center.Y + yNew));
        }

    }
}
