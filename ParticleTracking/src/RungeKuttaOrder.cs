/*
 * Integration orders for stepping; Euler has the same value as RK1.
 */
namespace ParticleTracking
{
    public enum RungeKuttaOrder { RK1, RK2, RK4, Euler = RK1 };
}
