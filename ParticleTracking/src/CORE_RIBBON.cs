/* 
    THIS file contains the Segment and Ribbon classes, used in defining traces to be measured. 
*/

// USING /////////////////////////////////////////////////////////////////////
using System;
using System.Collections.Generic;
using System.Linq;
// NAMESPACE /////////////////////////////////////////////////////////////////
namespace ParticleTracking
{   
    // RIBBON CLASS //////////////////////////////////////////////////////////
    public class Ribbon
    {
        // AUTO-PROPERTIES ////////////////////////////////////////////////////////
        public List<Point2D> Points { get; set; }
        public List<Point2D> Midpoints { get; private set; }

        // CONSTRUCTORS ///////////////////////////////////////////////////////////
        public Ribbon(List<Point2D> segments)
        {
            SetPointsAndMidpoints(segments);
        }

        // METHODS ////////////////////////////////////////////////////////
        /// <summary>
        /// Sets the points in the ribbon to the list provided and calculates midpoints between each.
        /// </summary>
        /// <param name="pts"></param>
        public void SetPointsAndMidpoints(List<Point2D> pts)
        {
            // Stores the caller's list by reference, not a copy. Midpoints always ends up with one
            // fewer entry than Points, or none when there are fewer than two points.
            Points = pts;

            // set midpoints
            Midpoints = new List<Point2D>();
            for (int i = 0; i < Points.Count - 1; i++)
                Midpoints.Add(Point2D.Midpoint(Points[i], Points[i + 1]));
        }
        /// <summary>
        /// Recomputes any midpoint entry that equals NullPoint as the geometric midpoint of its two
        /// neighbouring points. This relies on Midpoints[i] lying between Points[i] and Points[i +
        /// 1].
        /// </summary>
        public void FixBrokenMidpoints()
        {
            for (int i = 0; i < Midpoints.Count; i++)
            {
                if (Midpoints[i] == Point2D.NullPoint)
                    Midpoints[i] = Point2D.Midpoint(Points[i], Points[i + 1]);
            }
        }
        /// <summary>
        /// Wherever a stored midpoint drifts from the geometric midpoint by more than the threshold
        /// in X or Y, that stored midpoint becomes a new point and the interval is split in two.
        /// Expects Points to have at least one entry, because Last() is called.
        /// </summary>
        public void AdjustComputationPoints(float thresholdXY = 1f)
        {
            List<Point2D> ptsAdj = new List<Point2D>();
            List<Point2D> midsAdj = new List<Point2D>();

            for (int i = 0; i < Points.Count - 1; i++)
            {
                ptsAdj.Add(Points[i]);

                Point2D mid1 = Point2D.Midpoint(Points[i], Points[i + 1]);
                Point2D mid2 = Midpoints[i];

                // For example, points (0,0) and (2,0) with a stored midpoint of (1,3) and a
                // threshold of 1 are split, because the Y difference of 3 exceeds 1.
                if (Math.Abs(mid1.X - mid2.X) > thresholdXY || Math.Abs(mid1.Y - mid2.Y) > thresholdXY)
                {
                    // if there is an acceptable midpoint so that there are
                    // (3 pts, 1 mid) ---> (4 pts, 2 mids)

                    // new points
                    ptsAdj.Add(mid2);

                    // new midpoints
                    midsAdj.Add(Point2D.Midpoint(Points[i], mid2));
                    midsAdj.Add(Point2D.Midpoint(mid2, Points[i + 1]));
                }
                else // no adjustment is required
                    midsAdj.Add(mid2);

            }
            ptsAdj.Add(Points.Last());
            Points = ptsAdj;
            Midpoints = midsAdj;
        }
        /// <summary>
        /// Returns only the pieces between removed indices. An empty index list returns no pieces
        /// at all, not the whole ribbon. The argument list is sorted in place.
        /// </summary>
        public List<Ribbon> Split(List<int> indicesToRemove)
        {
            // define new ribbons
            if (indicesToRemove.Count == 0)
                return new List<Ribbon>();

            List<Ribbon> newParts = new List<Ribbon>();

            // sort removal indices
            indicesToRemove.Sort();

            // start splitting ribbons
            int start = 0;
            for (int i = 0; i < indicesToRemove.Count; i++)
            {
                int ind = indicesToRemove[i];
                int diff = ind - start;
                // Runs of fewer than two points between removals are dropped and do not become
                // ribbons.
                if (diff < 2)
                {
                    start = ind + 1;
                    continue;
                }

                // add this ribbon to new ribbons
                List<Point2D> subRange = Points.GetRange(start, diff);
                newParts.Add(new Ribbon(subRange));

                // redefine start
                start = ind + 1;
            }

            // check last chunk
            if (start < Points.Count - 1)
            {
                var subRange = Points.GetRange(start, Points.Count - start);
                newParts.Add(new Ribbon(subRange));
            }

            return newParts;
        }
    }

    // SEGMENT CLASS /////////////////////////////////////////////////////////
    public class Segment
    {
        public Point2D A { get; private set; }
        public Point2D B { get; private set; }

        public Segment(Point2D a, Point2D b)
        {
            A = a; B = b;
        }
        /// <summary>
        /// Returns divs + 1 evenly spaced points from A to B inclusive. The last point is B itself,
        /// not the result of accumulated steps. For example, divs 2 from (0,0) to (4,0) gives x =
        /// 0, 2, 4.
        /// </summary>
        public List<Point2D> Split(int divs)
        {
            List<Point2D> pts = new List<Point2D>(divs + 1);

            // calculate segment length
            float xSegLength = (B.X - A.X) / divs;
            float ySegLength = (B.Y - A.Y) / divs;

            for (int i = 0; i < divs; i++)
            {
                Point2D pt = new Point2D(A.X + xSegLength * i, A.Y + ySegLength * i);
                pts.Add(pt);
            }

            // add end point
            pts.Add(B);
            return pts;
        }

    }

}
