/*
 * Advances a point by one time step through a gridded velocity field using forward Euler, midpoint
 * RK2 or classic RK4, chosen by the order kept in the base class. Every stage samples the grid by
 * truncating the position to a cell index. If any stage reads NullVelocity, the whole step returns
 * Point2D.NullPoint so the caller can decide what to do.
 */
using System;

namespace ParticleTracking
{
    public class RasterRungeKutta : RungeKutta
    {
        public float TimeStep { get { return _h; } }

        private float _h;
        /// <summary>
        /// Indexed [row, column], so GetLength(0) is the height and GetLength(1) the width.
        /// </summary>
        private Vector2D[,] _velocities;

        public RasterRungeKutta(RungeKuttaOrder order, Vector2D[,] velocities, float timestep)
            : base(order)
        {
            _velocities = velocities;
            _h = timestep;
        }

        private bool GetPoint(Point2D input, out int x, out int y)
        {
            x = (int)input.X;
            y = (int)input.Y;
            if (x < 0 || x >= _velocities.GetLength(1))
                return false;
            if (y < 0 || y >= _velocities.GetLength(0))
                return false;
            return true;
        }

        /// <summary>
        /// Cells outside the grid give NullVelocity, and a stored NullVelocity cell has the same
        /// effect in the step methods.
        /// </summary>
        private Vector2D GetVelocity(Point2D input)
        {
            int x = (int)input.X;
            int y = (int)input.Y;
            if (x < 0 || x >= _velocities.GetLength(1))// Width
                return Vector2D.NullVelocity;
            if (y < 0 || y >= _velocities.GetLength(0)) // Height
                return Vector2D.NullVelocity;
            return _velocities[y, x];
        }

        /// <summary>
        /// Any order other than the three handled here throws NotSupportedException.
        /// </summary>
        public override Point2D Step(Point2D cur)
        {
            if (_order == RungeKuttaOrder.RK2)
                return Step_RK2(cur, _h);
            if (_order == RungeKuttaOrder.RK4)
                return Step_RK4(cur, _h);
            if (_order == RungeKuttaOrder.Euler)
                return Step_Euler(cur, _h);
            throw new NotSupportedException();
        }

        /// <summary>
        /// Samples at the start, probes half a step along that velocity, then takes the full step
        /// with the midpoint velocity. Example: h 0.1 and k0 (2, 0) probe 0.1 units to the right.
        /// </summary>
        private Point2D Step_RK2(Point2D cur, float h)
        {
            Vector2D k0 = GetVelocity(cur);
            if (k0 == Vector2D.NullVelocity)
                return Point2D.NullPoint;
            Vector2D k1 = GetVelocity(cur.Move(k0 * 0.5f * h));
            if (k1 == Vector2D.NullVelocity)
                return Point2D.NullPoint;
            return cur.Move(k1 * h);
        }

        /// <summary>
        /// Four samples weighted 1, 2, 2, 1 and divided by 6; k1 and k2 are probed half a step
        /// ahead, k3 a full step ahead.
        /// </summary>
        private Point2D Step_RK4(Point2D cur, float h)
        {
            Vector2D k0 = GetVelocity(cur);
            if (k0 == Vector2D.NullVelocity)
                return Point2D.NullPoint;
            Vector2D k1 = GetVelocity(cur.Move(k0 * 0.5f * h));
            if (k1 == Vector2D.NullVelocity)
                return Point2D.NullPoint;
            Vector2D k2 = GetVelocity(cur.Move(k1 * 0.5f * h));
            if (k2 == Vector2D.NullVelocity)
                return Point2D.NullPoint;
            Vector2D k3 = GetVelocity(cur.Move(k2 * h));
            if (k3 == Vector2D.NullVelocity)
                return Point2D.NullPoint;
            return cur.Move((k0 + k1 * 2f + k2 * 2f + k3) * (h / 6f));
        }

        private Point2D Step_Euler(Point2D cur, float h)
        {
            Vector2D k0 = GetVelocity(cur);
            if (k0 == Vector2D.NullVelocity)
                return Point2D.NullPoint;
            return cur.Move(k0 * h);
        }
    }
}
