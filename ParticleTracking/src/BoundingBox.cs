// USING /////////////////////////////////////////////////////////////////////
using System;
using System.Linq;
// NAMESPACE /////////////////////////////////////////////////////////////////
namespace ParticleTracking
{   
    /// <summary>
    /// Update returns a new box rather than changing this one. The constructor takes the edges as
    /// given, so Width and Height are positive only when top &gt; bot and right &gt; left.
    /// </summary>
    public class BoundingBox
    {
        // PROPERTIES ////////////////////////////////////////////////////////////
        public Point2D UpperLeft { get; private set; }
        public Point2D UpperRight { get; private set; }
        public Point2D LowerLeft { get; private set; }
        public Point2D LowerRight { get; private set; }

        public float Top { get; private set; }
        public float Bot { get; private set; }
        public float Left { get; private set; }
        public float Right { get; private set; }

        public float Width => Right - Left;
        public float Height => Top - Bot;

        // CONSTRUCTORS //////////////////////////////////////////////////////////
        public BoundingBox(float top, float bot, float left, float right)
        {
            Top = top;
            Bot = bot;
            Left = left;
            Right = right;
            UpperLeft = new Point2D(left, top);
            UpperRight = new Point2D(right, top);
            LowerLeft = new Point2D(left, bot);
            LowerRight = new Point2D(right, bot);
        }

        // METHODS ////////////////////////////////////////////////////////////
        public Point2D SelectRandom(double xSample, double ySample)
        {
            // Samples in [0,1] map linearly onto the box: 0 gives Left or Bot, and 1 gives Right
            // or Top. Example: Left 2, Width 4 and xSample 0.25 give x = 3.
            float xPos = Left + Width * (float)xSample;
            float yPos = Bot + Height * (float)ySample;
            return new Point2D(xPos, yPos);
        }

        /// <summary>
        /// Returns true, if the point provided is out of bounds of the box.
        /// </summary>
        /// <param name="point"></param>
        /// <returns></returns>
        public bool IsOOB(Point2D point)
        {
            // Points lying on an edge count as inside. A NaN coordinate fails every comparison
            // here and so also reads as inside.
            if (point.X > Right || point.X < Left || point.Y > Top || point.Y < Bot)
                return true;

            return false;
        }

        public BoundingBox Update(Point2D point)
        {
            // The box grows just enough to include the point. A point already inside yields a new
            // box with the same edges.
            float top = Math.Max(point.Y, Top);
            float bot = Math.Min(point.Y, Bot);
            float left = Math.Min(point.X, Left);
            float right = Math.Max(point.X, Right);
            return new BoundingBox(top, bot, left, right);

        }

    }
}
