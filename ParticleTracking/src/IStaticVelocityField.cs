/*
 * Contract for looking up a velocity vector at a given 2D point.
 */
using Utility.Core;

namespace ParticleTracking
{
    public interface IStaticVelocityField
    {
        Vector2D GetVelocity(Point2D point);
    }
}
