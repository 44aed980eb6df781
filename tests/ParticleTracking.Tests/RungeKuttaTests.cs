using ParticleTracking;
using Xunit;

namespace ParticleTracking.Tests
{
    public class RungeKuttaTests
    {
        [Fact]
        public void AStepWhoseProbeLeavesTheGridIsBrokenExceptForEuler()
        {
            // Three cells in a row, flow east at 1 cell per unit time except 3 in the middle cell.
            var v = new[,] { { new Vector2D(1f, 0f), new Vector2D(3f, 0f), new Vector2D(1f, 0f) } };
            var start = new Point2D(0.5f, 0.5f);

            // RK2 takes the midpoint sample (x = 0.75 at h = 0.5, still cell 0). RK4 at h = 1
            // samples x = 0.5, 1.0, 2.0, 1.5, so k0..k3 = 1, 3, 1, 3 and (1 + 6 + 2 + 3) / 6 = 2.
            Assert.Equal(new Point2D(1.0f, 0.5f), new RasterRungeKutta(RungeKuttaOrder.RK2, v, 0.5f).Step(start));
            Assert.Equal(new Point2D(1.0f, 0.5f), new RasterRungeKutta(RungeKuttaOrder.Euler, v, 0.5f).Step(start));
            var rk4 = new RasterRungeKutta(RungeKuttaOrder.RK4, v, 1f).Step(start);
            Assert.Equal(2.5f, rk4.X, 4);

            // From the last cell the half-step probe lands outside the grid.
            var edge = new Point2D(2.9f, 0.5f);
            Assert.Equal(Point2D.NullPoint, new RasterRungeKutta(RungeKuttaOrder.RK2, v, 1f).Step(edge));
            Assert.Equal(Point2D.NullPoint, new RasterRungeKutta(RungeKuttaOrder.RK4, v, 1f).Step(edge));
            Assert.Equal(new Point2D(3.9f, 0.5f), new RasterRungeKutta(RungeKuttaOrder.Euler, v, 1f).Step(edge));
        }
    }
}
