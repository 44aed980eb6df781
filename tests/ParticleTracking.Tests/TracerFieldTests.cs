using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using ParticleTracking;
using Xunit;

namespace ParticleTracking.Tests
{
    public class TracerFieldTests
    {
        // Lets the test see where the field's particles are.
        class WatchedTracerField : TracerField
        {
            public WatchedTracerField(int w, int h, BoundingBox box, IStaticVelocityField field, float timestep)
                : base(w, h, box, field, timestep) { }
            public List<Point2D> Positions => _particles.Select(p => p.Position).ToList();
        }

        [Fact]
        public void TracerFieldAdvancesParticlesAlongAnArrayVelocityField()
        {
            // A 100 x 100 pixel view of a 200 x 200 world where water flows east at 4 units per
            // unit time, that is 2 pixels per unit time, as VelocityController builds it.
            var east = new Vector2D[10, 10];
            for (int r = 0; r < 10; r++)
                for (int c = 0; c < 10; c++)
                    east[r, c] = new Vector2D(4f, 0f);
            var box = new BoundingBox(200f, 0f, 0f, 200f);
            var field = new ArrayStaticVelocityField(east, box);

            using (var tracer = new WatchedTracerField(100, 100, box, field, 1f))
            {
                tracer.QueueDensityUpdate(5f);
                tracer.QueueTimestepUpdate(0.5f);
                // Long lives, so that no particle is respawned for age during the test.
                tracer.QueueParticleLifetimeUpdate(1000000);
                Bitmap first = tracer.Update();
                Assert.Equal(50, tracer.NumParticles);

                var before = tracer.Positions;
                Bitmap second = tracer.Update();
                var after = tracer.Positions;

                // Each particle in the view moved one pixel east (0.5 time x 2 px), none moved north
                // or south; those that left the view on the first frame were respawned inside.
                int moved = 0;
                for (int i = 0; i < before.Count; i++)
                {
                    Assert.InRange(after[i].X, 0f, 101f);
                    if (before[i].X >= 100f)
                        continue;
                    moved++;
                    Assert.Equal(before[i].X + 1f, after[i].X, 3);
                    Assert.Equal(before[i].Y, after[i].Y);
                }

                // The trails are drawn: the newest segment of each particle is visible.
                Assert.True(moved > 40);
                foreach (var p in before.Where(b => b.X < 100f))
                {
                    int x = (int)p.X, y = 100 - (int)p.Y - 1;
                    Assert.True(second.GetPixel(x, y).A > 0, "no trail at " + x + "," + y);
                }
                first.Dispose();
                second.Dispose();
            }
        }

        [Fact]
        public void DryCellsGetNoParticlesAndParticlesThatEnterThemAreRespawned()
        {
            // West half dry (no velocity), east half flowing west at 10 pixels per frame.
            var v = new Vector2D[10, 10];
            for (int r = 0; r < 10; r++)
                for (int c = 0; c < 10; c++)
                    v[r, c] = c < 5 ? Vector2D.NullVelocity : new Vector2D(-4f, 0f);
            var box = new BoundingBox(200f, 0f, 0f, 200f);

            using (var tracer = new WatchedTracerField(100, 100, box, new ArrayStaticVelocityField(v, box), 5f))
            {
                Assert.All(tracer.Positions, p => Assert.True(p.X >= 50f));
                tracer.QueueDensityUpdate(5f);
                tracer.Update().Dispose();
                var prev = tracer.Positions;
                for (int frame = 0; frame < 12; frame++)
                {
                    tracer.Update().Dispose();
                    var now = tracer.Positions;
                    Assert.Equal(25, now.Count);
                    for (int i = 0; i < now.Count; i++)
                    {
                        if (prev[i].X < 50f)
                            Assert.True(now[i].X >= 50f, "a particle stayed on a dry cell");
                        else
                            Assert.True(now[i].X >= 40f);
                    }
                    prev = now;
                }
            }
        }
    }
}
