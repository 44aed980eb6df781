/*
 * Holds one tracked particle: its position and an age counter, which starts at zero unless the
 * caller supplies one.
 */
namespace ParticleTracking
{
    public class Particle
    {
        public int Age { get; set; }
        public Point2D Position { get; set; }



        public Particle(Point2D position)
        {
            Age = 0;
            Position = position;
        }

        public Particle(int age, Point2D position)
        {
            Age = age;
            Position = position;
        }



    }
}
