/* THIS file contains the Runge-Kutta solvers, particularly for the ODE "dy/dt = f(x, t)"
*/
      
// USING /////////////////////////////////////////////////////////////////////
using System;
// NAMESPACE /////////////////////////////////////////////////////////////////
namespace ParticleTracking
{   
    /// <summary>
    /// Holds one field and a fixed step size. Step advances a point by one step of the chosen order
    /// and returns NullPoint when any sample falls outside the field.
    /// </summary>
    public class VectorRungeKutta : RungeKutta
    {
        // FIELDS ////////////////////////////////////////////////////////////////
        IStaticVelocityField _field;
        float _h;

        // ACCESSORS /////////////////////////////////////////////////////////////
        public IStaticVelocityField Field => _field;
        public float TimeStep => _h;


        // CONSTRUCTORS //////////////////////////////////////////////////////////
        public VectorRungeKutta(RungeKuttaOrder order, IStaticVelocityField field, float timestep) : base(order)
        {
            _field = field;
            _h = timestep;
        }
        public static Point2D Follow(RungeKuttaOrder order, IStaticVelocityField field, Point2D startPos, float totalTime, float timestep)
        {
            // sets up follower object
            VectorRungeKutta follower = new VectorRungeKutta(order, field, timestep);

            // steps through at each timestep
            Point2D cur = startPos;
            // The step count is truncated, so leftover time shorter than one step is not
            // simulated. Example: totalTime 1.0 and timestep 0.3 give 3 steps covering 0.9. A zero
            // or negative totalTime returns startPos unchanged.
            int nIter = (int)(totalTime / timestep);
            for (int i = 0; i < nIter; i++)
            {
                // The loop does not stop at a NullPoint; later steps keep sampling the field from
                // it.
                cur = follower.Step(cur);
            }
            return cur;
        }

        // RUN //////////////////////////////////////////////////////////////////
        public override Point2D Step(Point2D cur)
        {
            if (_order == RungeKuttaOrder.RK2)
                return Step_RK2(cur, _h);
            else if (_order == RungeKuttaOrder.RK4)
                return Step_RK4(cur, _h);
            else if (_order == RungeKuttaOrder.Euler)
                return Step_Euler(cur, _h);

            // Thrown for any order other than the three handled above.
            throw new NotSupportedException();
        }
        private Point2D Step_RK2(Point2D cur, float h)
        {
   
            Vector2D k = _field.GetVelocity(cur);

            // Returning NullPoint when a stage samples outside the field keeps the point from
            // being moved by the float.MaxValue sentinel.
            if (k == Vector2D.NullVelocity)
                return Point2D.NullPoint; // return broken point

            // Midpoint method: velocity is sampled half a step ahead along k, and the full step
            // then uses only that midpoint velocity. Example: h 0.1 and k (2,0) sample at cur +
            // (0.1,0).
            Vector2D curV2 = _field.GetVelocity(cur.Move(k * 0.5f * h));
            if (curV2 == Vector2D.NullVelocity)
                return Point2D.NullPoint; // return broken point

            return cur.Move(curV2 * h);
        }
        private Point2D Step_RK4(Point2D cur, float h)
        {
            Vector2D k = _field.GetVelocity(cur);

            if (k == Vector2D.NullVelocity)
                return Point2D.NullPoint; // return broken point

            Vector2D curV2 = _field.GetVelocity(cur.Move(k * 0.5f * h));
            if (curV2 == Vector2D.NullVelocity)
                return Point2D.NullPoint; // return broken point

            Vector2D curV3 = _field.GetVelocity(cur.Move(curV2 * 0.5f * h));
            if (curV3 == Vector2D.NullVelocity)
                return Point2D.NullPoint; // return broken point

            Vector2D curV4 = _field.GetVelocity(cur.Move(curV3 * h));
            if (curV4 == Vector2D.NullVelocity)
                return Point2D.NullPoint; // return broken point

            // Classic weights 1, 2, 2, 1 divided by 6. Example: with all four stages at (1,0) and
            // h 0.6, the sum (6,0) times 0.1 moves the point by (0.6,0).
            return cur.Move((k + 2 * curV2 + 2 * curV3 + curV4) * (h / 6));
        }
        private Point2D Step_Euler(Point2D cur, float h)
        {
            Vector2D k = _field.GetVelocity(cur);

            if (k == Vector2D.NullVelocity)
                return Point2D.NullPoint; // return broken point

            // Forward Euler uses a single velocity sample per step, making it first-order
            // accurate.
            return cur.Move(k * h);
        }

    }
}
