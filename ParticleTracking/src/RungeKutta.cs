/*
 * Base for integrators that move a point one step; subclasses supply Step and read the stored
 * order.
 */
namespace ParticleTracking
{
    public abstract class RungeKutta
    {
        public RungeKuttaOrder Order { get { return _order; } }

        protected RungeKuttaOrder _order;


        protected RungeKutta(RungeKuttaOrder order)
        {
            _order = order;
        }

        public abstract Point2D Step(Point2D cur);
    }
}
