/*
 * Tracks ribbons, which are polylines of points carried through a rasterized velocity field, and
 * renders them as antialiased tails over an optional speed heatmap. StartNewRibbon seeds a ribbon
 * from a screen-space segment. Each Update call advances every point by one call to the
 * Runge-Kutta stepper and splits ribbons wherever they cross cells without a velocity. It then
 * draws each remaining segment into a new bitmap and, when the heatmap is on, blends that bitmap
 * with it. Ribbon points use y-up pixel units with 0.5 at a pixel centre, and each bitmap write
 * flips the row; because every split pass rebuilds the ribbon list, ribbons can vanish or multiply
 * between frames.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Threading.Tasks;

namespace ParticleTracking
{
    public class RibbonField : ParticleField
    {

        /// <summary>
        /// Line half-width in pixels; its ceiling, 2, is the search radius around each traversed
        /// cell, and it also anchors the per-level distance thresholds.
        /// </summary>
        public const float DEFAULT_LINE_RADIUS = 1.75f;

        public float LineRadius { get; private set; }

        public const RungeKuttaOrder DEFAULT_RK = RungeKuttaOrder.RK2;

        public RungeKutta RungeKuttaMethod { get; private set; }

        public bool HeatmapEnabled { get; private set; }


        /// <summary>
        /// CleanRibbons reassigns this list as a whole rather than editing it, while MoveRibbons
        /// updates the point coordinates inside each ribbon.
        /// </summary>
        private List<Ribbon> _ribbons;

        public RibbonField(int pxWidth, int pxHeight, BoundingBox viewWindow, IStaticVelocityField field, float timestep, bool enableHeatMap = false)
            : base(field, viewWindow, pxWidth, pxHeight, timestep)
        {
            _ribbons = new List<Ribbon>();
            LineRadius = DEFAULT_LINE_RADIUS;
            // The stepper is given the same Velocities grid that drawing and splitting read.
            RungeKuttaMethod = new RasterRungeKutta(DEFAULT_RK, Velocities, timestep);
            HeatmapEnabled = enableHeatMap;

            // The velocity field is static, so the heatmap is painted once here and later Update
            // calls only read it.
            if (HeatmapEnabled)
            {
                _baseBmp = new Bitmap(Width, Height);
                UpdateHeatMap();
            }
        }


        /// <summary> Adds a new Ribbon to the field at the provided screen location. </summary>
        /// <param name="startPixelX"> Starting x pixel value. </param>
        /// <param name="startPixelY"> Starting y pixel value. </param>
        public void StartNewRibbon(int startPixelX, int startPixelY, int endPixelX, int endPixelY)
        {
            // Converts screen pixels (y down) to field coordinates (y up, pixel centres at .5);
            // with Height 100, pixel (10, 10) becomes (10.5, 89.5).
            Point2D startP = new Point2D(startPixelX + .5f, Height - startPixelY - 1 + .5f);
            Point2D endP = new Point2D(endPixelX + .5f, Height - endPixelY - 1 + .5f);

            Segment s = new Segment(startP, endP);
            List<Point2D> points = s.Split(50);
            _ribbons.Add(new Ribbon(points));
            // Splitting right away removes seed points that lie in invalid cells. A seed line that
            // crosses an invalid region therefore yields several ribbons, and one lying wholly
            // inside such a region yields none.
            CleanRibbons();
        }

        /// <summary>
        /// Thins a ribbon by keeping every even-indexed point and keeping the odd point between two
        /// kept neighbours only if it sits in a different pixel from their midpoint. Example:
        /// neighbours (0.5, 0.5) and (2.5, 0.5) have midpoint (1.5, 0.5) in pixel (1, 0), so an odd
        /// point at (1.7, 0.9) is dropped while one at (1.2, 5.7) is kept.
        /// </summary>
        private void DynamicSuperMultiply(Ribbon r)
        {
            List<Point2D> oldPoints = r.Points;
            List<Point2D> newPoints = new List<Point2D>();
            for (int i = 0; i < oldPoints.Count; i++)
            {
                newPoints.Add(RungeKuttaMethod.Step(oldPoints[i]));
            }
            List<Point2D> midPoints = new List<Point2D>();
            for (int i = 0; i < oldPoints.Count; i += 2)
            {
                midPoints.Add(oldPoints[i]);
                if (i >= oldPoints.Count - 2)
                {
                    break;
                }
                Point2D a = Point2D.Midpoint(oldPoints[i], oldPoints[i + 2]);
                Point2D b = oldPoints[i + 1];
                // When either point is NullPoint, the odd point is left out.
                if (a == Point2D.NullPoint || b == Point2D.NullPoint)
                {
                    continue;
                }
                if (((int)a.X != (int)b.X) || ((int)a.Y != (int)b.Y))
                {
                    midPoints.Add(oldPoints[i + 1]);
                }
            }
            r.Points = midPoints;
        }

        /// <summary>
        /// First doubles the density, so n points become 2n - 1, with the originals at even indices
        /// and the inserted midpoints at odd ones. The even-index walk then keeps an inserted point
        /// only when its pixel differs from the pixel of the midpoint of its even neighbours.
        /// </summary>
        private void DynamicSubdivision(Ribbon r)
        {
            List<Point2D> oldPoints = r.Points;
            List<Point2D> newPoints = new List<Point2D>();
            for (int i = 0; i < oldPoints.Count; i++)
            {
                newPoints.Add(oldPoints[i]);
                if (i != oldPoints.Count - 1)
                {
                    newPoints.Add(Point2D.Midpoint(oldPoints[i], oldPoints[i + 1]));
                }
            }
            List<Point2D> steppedPoints = new List<Point2D>();
            for (int i = 0; i < newPoints.Count; i++)
            {
                steppedPoints.Add(RungeKuttaMethod.Step(newPoints[i]));
            }
            List<Point2D> culledPoints = new List<Point2D>();
            for (int i = 0; i < newPoints.Count; i += 2)
            {
                culledPoints.Add(newPoints[i]);
                // newPoints has an odd count, so the last point sits at an even index and ends the
                // walk, and i + 2 exists whenever the loop gets past this check.
                if (i == newPoints.Count - 1)
                {
                    break;
                }
                Point2D a = Point2D.Midpoint(newPoints[i], newPoints[i + 2]);
                Point2D b = newPoints[i + 1];
                if (a == Point2D.NullPoint || b == Point2D.NullPoint)
                {
                    continue;
                }
                if (((int)a.X != (int)b.X) || ((int)a.Y != (int)b.Y))
                {
                    culledPoints.Add(newPoints[i + 1]);
                }
            }
            r.Points = culledPoints;
        }

        /// <summary>
        /// Advances each point and each Midpoints entry by one stepper call, writing back in place.
        /// It then re-splits, so points carried into invalid cells are removed before drawing.
        /// </summary>
        private void MoveRibbons()
        {
            foreach (var r in _ribbons)
            {
                for (int i = 0; i < r.Points.Count; i++)
                {
                    r.Points[i] = RungeKuttaMethod.Step(r.Points[i]);
                }
                for (int i = 0; i < r.Midpoints.Count; i++)
                {
                    r.Midpoints[i] = RungeKuttaMethod.Step(r.Midpoints[i]);
                }
            }
            CleanRibbons();
        }

        private void CleanRibbons()
        {
            var newRibbons = new List<Ribbon>();
            foreach (Ribbon r in _ribbons)
            {
                // A ribbon with fewer than two valid points in a row contributes nothing, and one
                // can also come back as several.
                var split = SplitRibbon(r);
                newRibbons.AddRange(split);
            }
            _ribbons = newRibbons;
        }


        /// <summary>
        /// Builds a fresh frame on each call; ribbons are moved and split before drawing, so every
        /// drawn segment uses this frame's positions.
        /// </summary>
        public unsafe override Bitmap Update()
        {
            var ret = new Bitmap(Width, Height);
            var window = new Rectangle(0, 0, Width, Height);
            var bitmapData = ret.LockBits(window, ImageLockMode.ReadWrite, ret.PixelFormat);

            byte* particlePtr = (byte*)bitmapData.Scan0;
            // Both pointers alias the same locked buffer: the int view writes whole pixels and the
            // byte view reads and restores alpha. Neither is valid after UnlockBits.
            int* particleIntPtr = (int*)bitmapData.Scan0;
            
           
            MoveRibbons();

            foreach (var r in _ribbons)
                DrawRibbon(r, particleIntPtr, particlePtr);

            // Update maps here
            if (HeatmapEnabled)
            {
                // The heatmap is locked only for the blend and released before the result is
                // unlocked; the blend reads it but never writes to it.
                var heatData = _baseBmp.LockBits(window, ImageLockMode.ReadWrite, _baseBmp.PixelFormat);
                byte* heatPtr = (byte*)heatData.Scan0;
                Blend(particlePtr, heatPtr);
                _baseBmp.UnlockBits(heatData);
            }

            ret.UnlockBits(bitmapData);
            return ret;
        }

        /// <summary>
        /// Composites each pixel using its ribbon alpha a as the weight: out = tail colour * a +
        /// heatmap * (1 - a), with alpha forced to 255. Example: a = 155 over a heatmap blue of 200
        /// gives 255 * 0.608 + 200 * 0.392 ≈ 233. The colour comes straight from TAIL_R, TAIL_G and
        /// TAIL_B, so only the alpha of the ribbon bitmap matters here.
        /// </summary>
        private unsafe void Blend(byte* bmp, byte* heatmap)
        {
            
            var bucketSize = Width * Height;
            // Runs one parallel iteration per row, Width pixels each over Height iterations, so
            // the iterations touch disjoint byte ranges.
            var pxPerThread = Width;
            var threads = bucketSize / pxPerThread;
            Parallel.For(0, threads, t =>
            {
                int pix_id = t * pxPerThread * 4;
                for (int i = pix_id, end_id = pix_id + 4 * pxPerThread; i < end_id; i += 4)
                {
                    // bgra adjust for a
                    float ratio = (bmp[i + 3] / 255f);
                    float ratio1 = 1 - ratio;
                    bmp[i] = (byte)(TAIL_B * ratio + heatmap[i] * ratio1);
                    bmp[i + 1] = (byte)(TAIL_G * ratio + heatmap[i + 1] * ratio1);
                    bmp[i + 2] = (byte)(TAIL_R * ratio + heatmap[i + 2] * ratio1);
                    bmp[i + 3] = 255;
                }
            });
        }

        /// <summary>
        /// Draws each consecutive pair of points as one segment; a ribbon with fewer than two
        /// points draws nothing.
        /// </summary>
        private unsafe void DrawRibbon(Ribbon r, int* intPtr, byte* bytePtr)
        {
            for (int i = 0; i < r.Points.Count - 1; i++)
            {
                LineWithAA(r.Points[i], r.Points[i + 1], intPtr, bytePtr);
            }
        }

        private void SplitTheRibbons()
        {
            var newRibbons = new List<Ribbon>();
            foreach (var r in _ribbons)
            {
                var toRemove = new List<int>();
                for (int i = 0; i < r.Points.Count; i++)
                {
                    if (GetVelocity(r.Points[i]) == Vector2D.NullVelocity)
                    {
                        toRemove.Add(i);
                    }
                }
            }
        }

        /// <summary>
        /// Cuts a ribbon at every segment whose crossed pixels include an invalid cell and drops
        /// points that are invalid themselves; runs of fewer than two points are discarded.
        /// Example: for A, B, C, D where only B to C crosses an invalid cell, the result is the
        /// ribbons [A, B] and [C, D].
        /// </summary>
        private List<Ribbon> SplitRibbon(Ribbon r)
        {
            var split = new List<Ribbon>();
            var currentPoints = new List<Point2D>();

            for (int i = 0; i < r.Points.Count - 1; ++i)
            {
                if (GetVelocity(r.Points[i]) != Vector2D.NullVelocity)
                    currentPoints.Add(r.Points[i]);
                if (PixelsIntersected(r.Points[i], r.Points[i + 1]).Where(p => GetVelocity(p) == Vector2D.NullVelocity).Count() > 0)
                {
                    if (currentPoints.Count > 1)
                        split.Add(new Ribbon(currentPoints));
                    currentPoints = new List<Point2D>();
                }
            }

            // The loop treats only points 0 to Count - 2 as segment starts, so the final point is
            // checked here.
            if (GetVelocity(r.Points.Last()) != Vector2D.NullVelocity)
                currentPoints.Add(r.Points.Last());

            if (currentPoints.Count > 1)
                split.Add(new Ribbon(currentPoints));

            return split;
        }

        /// <summary>
        /// Lists the pixels walked from the cell of curPos to the cell of nextPos, one step in x or
        /// y at a time. The same-cell, same-column and same-row cases are filled directly.
        /// Otherwise each step compares the line parameter at the next horizontal cell boundary
        /// (slope_y) with the one at the next vertical boundary (slope_x), and crosses whichever
        /// comes first.
        /// </summary>
        private List<Point> PixelsIntersected(Point2D curPos, Point2D nextPos)
        {
            // xDist holds the Y difference and yDist the X difference, and the parameter formulas
            // below divide by them in that way.
            var xDist = nextPos.Y - curPos.Y;
            var yDist = nextPos.X - curPos.X;
            var currentY = (int)curPos.Y;
            var currentX = (int)curPos.X;
            var nextY = (int)nextPos.Y;
            var nextX = (int)nextPos.X;
            var yDelta = nextY - currentY;
            var xDelta = nextX - currentX;
            var ret = new List<Point>();
            if (currentY == nextY && currentX == nextX)
                ret.Add(new Point(currentX, currentY));
            else if (currentX == nextX)
            {
                if (nextY > currentY)
                    for (int i = currentY; i <= nextY; ++i)
                        ret.Add(new Point(currentX, i));
                else
                    for (int i = currentY; i >= nextY; --i)
                        ret.Add(new Point(currentX, i));
            }
            else if (currentY == nextY)
            {
                if (nextX > currentX)
                    for (int i = currentX; i <= nextX; ++i)
                        ret.Add(new Point(i, currentY));
                else
                    for (int i = currentX; i >= nextX; --i)
                        ret.Add(new Point(i, currentY));
            }
            else
            {
                // Both index differences are nonzero here, so both divisions are defined. The walk
                // stops only after it has entered a cell with no velocity, which is already in the
                // list, and that is how SplitRibbon detects the crossing.
                int x = currentX;
                int y = currentY;
                ret.Add(new Point(x, y));
                if (xDelta > 0)
                {
                    if (yDelta < 0)
                        while (x != nextX || y != nextY)
                        {
                            if (GetVelocity(x, y) == Vector2D.NullVelocity)
                                break;
                            var slope_y = (y - curPos.Y) / xDist;
                            var slope_x = (x + 1 - curPos.X) / yDist;
                            // && binds tighter than ||, so once the target column is reached, y
                            // steps no matter what the comparison says.
                            if (slope_y < slope_x && y > nextY || x == nextX) --y;
                            else ++x;
                            ret.Add(new Point(x, y));
                        }
                    else
                        while (x != nextX || y != nextY)
                        {
                            if (GetVelocity(x, y) == Vector2D.NullVelocity)
                                break;
                            // Worked example from (0.5, 0.5) to (2.5, 1.5): first slope_y 0.5
                            // exceeds slope_x 0.25, so x steps; next 0.5 < 0.75, so y steps; then
                            // 1.5 > 0.75, so x steps. The cells visited are (0, 0), (1, 0), (1, 1)
                            // and (2, 1).
                            var slope_y = (y + 1 - curPos.Y) / xDist;
                            var slope_x = (x + 1 - curPos.X) / yDist;
                            if (slope_y < slope_x && y < nextY || x == nextX) ++y;
                            else ++x;
                            ret.Add(new Point(x, y));
                        }
                }
                else
                {
                    if (yDelta < 0)
                        while (x != nextX || y != nextY)
                        {
                            if (GetVelocity(x, y) == Vector2D.NullVelocity)
                                break;
                            // Moving left and down, the next boundaries are the cell's own lower
                            // and left edges, which is why y and x appear without + 1.
                            var slope_y = (y - curPos.Y) / xDist;
                            var slope_x = (x - curPos.X) / yDist;
                            if (slope_y < slope_x && y > nextY || x == nextX) --y;
                            else --x;
                            ret.Add(new Point(x, y));
                        }
                    else
                        while (x != nextX || y != nextY)
                        {
                            if (GetVelocity(x, y) == Vector2D.NullVelocity)
                                break;
                            var slope_y = (y + 1 - curPos.Y) / xDist;
                            var slope_x = (x - curPos.X) / yDist;
                            if (slope_y < slope_x && y < nextY || x == nextX) ++y;
                            else --x;
                            ret.Add(new Point(x, y));
                        }
                }
            }
            return ret;
        }

        /// <summary>
        /// Draws a segment about 2 * LineRadius wide with antialiasing. It gathers candidate pixels
        /// in a square of radius ceil(LineRadius) around each cell the segment crosses, then gives
        /// each in-bounds candidate the tail level that matches its distance from the line. It
        /// returns the in-bounds candidates, or null when the starting cell lies outside the
        /// bitmap.
        /// </summary>
        private unsafe List<Point> LineWithAA(Point2D curPos, Point2D nextPos, int* particleIntPtr, byte* particleBytePtr)
        {
            if (curPos == nextPos)
            {
                Point p = new Point((int)curPos.X, (int)curPos.Y);
                // Field y points up while bitmap rows run down, so each write flips the row.
                int flip = Height - p.Y - 1;
                particleIntPtr[Width * flip + p.X] = TailColors[0];
                return new List<Point> { p };
            }
            var xDist = nextPos.Y - curPos.Y;
            var yDist = nextPos.X - curPos.X;
            var currentY = (int)curPos.Y;
            var currentX = (int)curPos.X;
            var nextY = (int)nextPos.Y;
            var nextX = (int)nextPos.X;

            var yDelta = nextY - currentY;
            var xDelta = nextX - currentX;

            if (this.IsOOB(currentX, currentY))
                return null;

            int pxRadius = (int)Math.Ceiling(LineRadius);            
            // A set is used because the squares around neighbouring cells overlap heavily, and
            // this way each pixel is shaded once per segment.
            var candidates = new HashSet<Point>();

            if (currentY == nextY && currentX == nextX)
            {
                for (int c_y = currentY - pxRadius; c_y <= currentY + pxRadius; ++c_y)
                    for (int c_x = currentX - pxRadius; c_x <= currentX + pxRadius; ++c_x)
                        candidates.Add(new Point(c_x, c_y));
            }
            else if (currentX == nextX)
            {
                int start_y = currentY;
                int end_y = nextY;
                if (nextY > currentY)
                {
                    start_y -= pxRadius;
                    end_y += pxRadius;
                    for (int cur_y = start_y; cur_y <= end_y; ++cur_y)
                    {
                        // Only adds them while within the valid velocity window
                        if (GetVelocity(currentX, cur_y) == Vector2D.NullVelocity)
                            break;
                        for (int j = currentX - pxRadius; j <= currentX + pxRadius; ++j)
                            candidates.Add(new Point(j, cur_y));
                    }
                }
                else
                {
                    start_y += pxRadius;
                    end_y -= pxRadius;
                    for (int cur_y = start_y; cur_y >= end_y; --cur_y)
                    {
                        if (GetVelocity(currentX, cur_y) == Vector2D.NullVelocity)
                            break;
                        for (int j = currentX - pxRadius; j <= currentX + pxRadius; ++j)
                            candidates.Add(new Point(j, cur_y));
                    }
                }
            }
            else if (currentY == nextY)
            {
                int start_x = currentX;
                int end_x = nextX;
                if (nextX > currentX)
                {
                    start_x -= pxRadius;
                    end_x += pxRadius;
                    for (int cur_y = currentY - pxRadius; cur_y <= currentY + pxRadius; ++cur_y)
                        for (int cur_x = start_x; cur_x <= end_x; ++cur_x)
                        {
                            if (cur_y == currentY - pxRadius && GetVelocity(cur_x, currentY) == Vector2D.NullVelocity)
                                break;
                            candidates.Add(new Point(cur_x, cur_y));
                        }
                }
                else
                {
                    start_x += pxRadius;
                    end_x -= pxRadius;
                    for (int cur_y = currentY - pxRadius; cur_y <= currentY + pxRadius; ++cur_y)
                        for (int cur_x = start_x; cur_x >= end_x; --cur_x)
                        {
                            if (cur_y == currentY - pxRadius && GetVelocity(cur_x, currentY) == Vector2D.NullVelocity)
                                break;
                            candidates.Add(new Point(cur_x, cur_y));
                        }
                }
            }
            else
            {
                // Adds the (2 * pxRadius + 1) square centred on a traversed cell, which is 5 by 5
                // for the default radius.
                Action<int, int> addCandidates = (int x, int y) =>
                {
                    for (int c_x = x - pxRadius; c_x <= x + pxRadius; ++c_x)
                        for (int c_y = y - pxRadius; c_y <= y + pxRadius; ++c_y)
                            candidates.Add(new Point(c_x, c_y));
                };
                int currX = currentX;
                int currY = currentY;
                addCandidates(currX, currY);
                // Same cell walk as in PixelsIntersected, except that each visited cell is widened
                // into its square.
                if (xDelta > 0)
                {
                    if (yDelta < 0)
                        while (currX != nextX || currY != nextY)
                        {
                            if (GetVelocity(currX, currY) == Vector2D.NullVelocity)
                                break;
                            var slope_y = (currY - curPos.Y) / xDist;
                            var slope_x = (currX + 1 - curPos.X) / yDist;
                            if (slope_y < slope_x && currY > nextY || currX == nextX) --currY;
                            else ++currX;
                            addCandidates(currX, currY);
                        }
                    else
                        while (currX != nextX || currY != nextY)
                        {
                            if (GetVelocity(currX, currY) == Vector2D.NullVelocity)
                                break;
                            var slope_y = (currY + 1 - curPos.Y) / xDist;
                            var slope_x = (currX + 1 - curPos.X) / yDist;
                            if (slope_y < slope_x && currY < nextY || currX == nextX) ++currY;
                            else ++currX;
                            addCandidates(currX, currY);
                        }
                }
                else
                {
                    if (yDelta < 0)
                        while (currX != nextX || currY != nextY)
                        {
                            if (GetVelocity(currX, currY) == Vector2D.NullVelocity)
                                break;
                            var slope_y = (currY - curPos.Y) / xDist;
                            var slope_x = (currX - curPos.X) / yDist;
                            if (slope_y < slope_x && currY > nextY || currX == nextX) --currY;
                            else --currX;
                            addCandidates(currX, currY);
                        }
                    else
                        while (currX != nextX || currY != nextY)
                        {
                            if (GetVelocity(currX, currY) == Vector2D.NullVelocity)
                                break;
                            var slope_y = (currY + 1 - curPos.Y) / xDist;
                            var slope_x = (currX - curPos.X) / yDist;
                            if (slope_y < slope_x && currY < nextY || currX == nextX) ++currY;
                            else --currX;
                            addCandidates(currX, currY);
                        }
                }
            }

            // slope is |ΔY / ΔX| and stays 0 for a vertical segment, which then falls to the Vert
            // table.
            var slope = 0d;
            if (yDist != 0)
            {
                slope = Math.Abs(xDist / yDist);
            }
            // Writes a whole BGRA pixel, colour and alpha together, as one packed int.
            Action<int,int,int> SetColor = (int x, int y, int lvl) =>
            {
                int flip = Height - y - 1;
                particleIntPtr[Width * flip + x] = TailColors[lvl];
            };

            var ret = new List<Point>();
            foreach (Point candidate in candidates)
            {
                if (!IsOOB(candidate))
                {
                    ret.Add(candidate);
                    // http://mathworld.wolfram.com/Circle-LineIntersection.html
                    // Vector from the current position to the centre of the pixel
                    double x_1 = candidate.X + .5 - curPos.X;
                    double y_1 = candidate.Y + .5 - curPos.Y;
                    // dx is the perpendicular distance from the pixel centre to the infinite line
                    // through both points: the size of the cross product of the direction and the
                    // offset, divided by the length of the direction.
                    double dr = Math.Sqrt(yDist * yDist + xDist * xDist);
                    double dx = Math.Abs(yDist * y_1 - xDist * x_1) / dr;
                    // 4 elements per pixel BGRA, [3] is opacity
                    var alpha_index = (Width * (Height - candidate.Y - 1) + candidate.X) * 4 + 3;
                    byte old_alpha = particleBytePtr[alpha_index];
                    // Slopes between 0.5 and 2 use the wider Diag thresholds, which run from 1.043
                    // to 2.457 at the default radius. The first level whose threshold exceeds dx
                    // wins, and past the last threshold the pixel is left as it is. The Vert
                    // thresholds run from 1.25 to 2.25, so a pixel at dx 1.6 gets level 9, with
                    // alpha 127.
                    if (slope > .5 && slope <2)
                    {
                        for (int i = 0; i < DiagDivValues.Length; i++)
                        {
                            if (dx < LineRadius + DiagDivValues[i])
                            {
                                SetColor(candidate.X, candidate.Y, i);
                                break;
                            }
                        }
                    }
                    else
                    {
                        for (int i = 0; i < VertDivValues.Length; i++)
                        {
                            if (dx < LineRadius + VertDivValues[i])
                            {
                                SetColor(candidate.X, candidate.Y, i);
                                break;
                            }
                        }
                    }
                    // All levels share one RGB, so restoring the higher earlier alpha fully undoes
                    // a fainter overwrite where segments overlap, and each pixel keeps its most
                    // opaque coverage.
                    byte new_alpha = particleBytePtr[alpha_index];
                    if (old_alpha > new_alpha)
                        particleBytePtr[alpha_index] = old_alpha;
                }
            }
            return ret;
        }

        public override void Dispose()
        {
        }
    }
}
