// USING /////////////////////////////////////////////////////////////////////
using System.Collections.Generic;
using System.Linq;
// NAMESPACE /////////////////////////////////////////////////////////////////
namespace ParticleTracking
{   
    // CELL CLASS //////////////////////////////////////////////////////////////////
    public class Cell : IEnumerable<Point2D>
    {
        // FIELDS /////////////////////////////////////////////////////////////////
        List<Point2D> _points;
        /// <summary>
        /// Count includes points passed to the constructor, although Box stays null until the first
        /// Add.
        /// </summary>
        public long Count => _points.Count;
        public BoundingBox Box { get; private set; }

        // CONSTRUCTORS ///////////////////////////////////////////////////////////
        public Cell(List<Point2D> points)
        {
            // The caller's list is copied element by element, so later changes to that list don't
            // reach this cell.
            _points = new List<Point2D>();
            foreach (Point2D point in points)
                _points.Add(point);
        }

        // METHODS ////////////////////////////////////////////////////////////////
        public void Add(Point2D point)
        {
            _points.Add(point);
            if (Box == null)
            {
                // The first Add scans every stored point, including those from the constructor, so
                // the box covers them all. Every later Add only widens the box by the new point
                // through Update.
                float minX = _points.Min(val => val.X);
                float minY = _points.Min(val => val.Y);
                float maxX = _points.Max(val => val.X);
                float maxY = _points.Max(val => val.Y);

                Box = new BoundingBox(maxY, minY, minX, maxX);
            }
            else
            {
                Box = Box.Update(point);
            }
        }
        public Point2D this[int i] => _points[i];

        // ENUMERATOR methods ////////////////////////////////////////////////////
        public IEnumerator<Point2D> GetEnumerator()
        {
            return _points.GetEnumerator();
        }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
        
    }
}
