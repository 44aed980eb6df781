/*
 * Animates particle trails over a rasterized velocity field and returns one bitmap per Update
 * call. Update first applies settings queued since the last frame. It then moves every particle
 * one integrator step and draws the travelled segment into a persistent particle layer, which
 * stays locked from construction until Dispose. Next it fades that layer's alpha. The faded layer
 * is either copied straight into a new bitmap or alpha-blended over the heatmap texture. Particles
 * live at cell centres of ValidCells, age each frame, and respawn at a random valid cell when they
 * pass the lifetime or sit on a cell with no velocity.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Threading.Tasks;
using System.Drawing.Imaging;

namespace ParticleTracking
{
    public class TracerField : ParticleField
    {
        /// <summary>
        /// Alpha subtracted from every particle-layer pixel each frame; a fully opaque 255 pixel
        /// reaches 0 after 85 frames.
        /// </summary>
        public const byte TAIL_CONST_DECAY = 3;
        public const float DEFAULT_LINE_RADIUS = 0.75f;
        public const RungeKuttaOrder DEFAULT_RK = RungeKuttaOrder.RK2;
        public const float DEFAULT_DENSITY = 1.5f;
        public const int DEFAULT_LIFETIME = 100;
        /// <summary>
        /// 1 selects the three-pass Bresenham line, 2 the anti-aliased line; MoveParticles throws
        /// for any other value.
        /// </summary>
        public const int DEFAULT_METHOD = 2;

        public float LineRadius { get; private set; }
        public RungeKutta RungeKuttaMethod { get; protected set; }
        public int NumParticles => _particles.Count; // NOT valid cells, we do not count those cells with NullVelocity
        public int LineDrawMethod { get; private set; }
        public int ParticleLifetime { get; protected set; }
        public bool HeatmapEnabled { get; private set; }
        public float ParticlesPer1kPixels { get; private set; }
        public bool TimestepRelativeToZoom { get; private set; }

        protected List<Particle> _particles;

        /// <summary>
        /// Each Queue method only stores a pending value and sets its flag; ExecuteUpdateQueue
        /// applies all pending values at the start of the next Update and then clears every flag.
        /// </summary>
        private bool _tsIsQueued;
        private float _tsQueueValue;
        private bool _fieldIsQueued;
        private IStaticVelocityField _fieldQueueValue;
        private bool _densityIsQueued;
        private float _densityQueuedValue;
        private bool _colorIsQueued;
        private bool _methodIsQueued;
        private int _methodQueuedValue;
        private bool _radiusIsQueued;
        private float _radiusQueueValue;
        private bool _lifetimeIsQueued;
        private int _lifetimeQueuedValue;
        private bool _tsRelativeToZoomIsQueued;
        private bool _tsRelativeTOZoomValue;

        protected Random _r;

        /// <summary>
        /// Persistent particle layer whose bits are locked in the constructor and unlocked in
        /// Dispose, so the draw methods write through _particleBmpData.Scan0 across frames.
        /// </summary>
        private Bitmap _particleBmp;
        private System.Drawing.Imaging.BitmapData _particleBmpData;

        /// <summary>
        /// Accumulated stopwatch ticks and frame count for Update, both reset every
        /// DEFAULT_LIFETIME frames.
        /// </summary>
        private long _frameTime;
        private int _frameCount;

        /// <summary>
        /// Copies the faded particle layer into each result bitmap in one call.
        /// </summary>
        [DllImport("msvcrt.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern IntPtr memcpy(IntPtr dest, IntPtr src, int count);

        /// <summary>
        /// Releases the lock taken in the constructor before disposing the layer bitmap.
        /// </summary>
        public override void Dispose()
        {
            _particleBmp.UnlockBits(_particleBmpData);
            _particleBmp.Dispose();
        }

        /// <summary>
        /// Pending channels start from the current tail colour, so queueing one channel leaves the
        /// other two as they were.
        /// </summary>
        private byte _rQ = (byte)TAIL_R;
        private byte _gQ = (byte)TAIL_G;
        private byte _bQ = (byte)TAIL_B;

        private HashSet<Point> _globalColoredPixels = new HashSet<Point>();

        // For the texture mode
        public TracerField(int pxWidth, int pxHeight, BoundingBox viewWindow, IStaticVelocityField field, float timestep, bool enableHeatMap = false)
            : base(field, viewWindow, pxWidth, pxHeight, timestep)
        {
            // These settings are assigned before GenerateParticleList because the particle count
            // depends on ParticlesPer1kPixels and each particle's starting age on
            // ParticleLifetime. The integrator is built from the rasterized Velocities and the
            // current TimeStep.
            ParticleLifetime = DEFAULT_LIFETIME;
            LineDrawMethod = DEFAULT_METHOD;
            ParticlesPer1kPixels = DEFAULT_DENSITY;
            LineRadius = DEFAULT_LINE_RADIUS;
            HeatmapEnabled = enableHeatMap;
            _tsQueueValue = TimeStep;
            RungeKuttaMethod = new RasterRungeKutta(DEFAULT_RK, Velocities, TimeStep);

            GenerateParticleList();

            // Locked once here; the lock stays in place for the object's lifetime.
            _particleBmp = new Bitmap(Width, Height);
            Rectangle rect = new Rectangle(0, 0, Width, Height);
            _particleBmpData = _particleBmp.LockBits(rect, ImageLockMode.ReadWrite, _particleBmp.PixelFormat);

            // UpdateHeatMap runs here and, afterwards, only when a queued field is applied.
            if (HeatmapEnabled)
            {
                _baseBmp = new Bitmap(Width, Height);
                UpdateHeatMap();
            }
        }

        /// <summary>
        /// Wraps a raw velocity array in an ArrayStaticVelocityField over the same view window.
        /// </summary>
        public TracerField(int pxWidth, int pxHeight, BoundingBox viewWindow, Vector2D[,] field, float timestep, bool enableHeatMap = false)
            : this(pxWidth, pxHeight, viewWindow, new ArrayStaticVelocityField(field, viewWindow), timestep, enableHeatMap) { }

        /// <summary>
        /// Particle count is ParticlesPer1kPixels per thousand valid cells, truncated: 1.5 with
        /// 20000 valid cells gives 30.
        /// </summary>
        private void GenerateParticleList()
        {
            int numParticles = (int)(ParticlesPer1kPixels * ValidCells.Count / 1000f);
            _particles = new List<Particle>(numParticles);
            AddNewParticles(numParticles);
        }

        /// <summary>
        /// Trims particles from the end of the list or appends fresh ones, so surviving particles
        /// keep their positions and ages.
        /// </summary>
        private void ResizeParticleList()
        {
            int newSize = (int)((ParticlesPer1kPixels * ValidCells.Count) / 1000f);
            int currentSize = _particles.Count;

            if (currentSize == newSize)
                return;

            if (currentSize > newSize)
            {
                int numToRemove = currentSize - newSize;
                _particles.RemoveRange(currentSize - numToRemove, numToRemove);
            }
            else
            {
                int numToAdd = newSize - currentSize;
                AddNewParticles(numToAdd);
            }
        }

        /// <summary>
        /// _r is first assigned here, and MoveParticles and lifetime updates use it afterwards. It
        /// is reseeded from the clock on every call. Each particle goes to the centre of a random
        /// valid cell with a random age in [0, ParticleLifetime), so respawns are staggered rather
        /// than all falling on one frame. Example: lifetime 100 and rand 0.37 give age 37.
        /// </summary>
        protected void AddNewParticles(int count)
        {
            _r = new Random((int)(DateTime.Now.Ticks % 2000000000L));

            for (int i = 0; i < count; ++i)
            {
                double rand = _r.NextDouble();
                double rand2 = _r.NextDouble();
                // rand2 lies in [0, 1), so the index stays below ValidCells.Count.
                Point pxCell = ValidCells[(int)(rand2 * ValidCells.Count)];
                Point2D randPoint = new Point2D(pxCell.X + 0.5f, pxCell.Y + 0.5f);
                _particles.Add(new Particle((int)(((float)rand) * ParticleLifetime), randPoint));
            }
        }

        // Update queue functions

        public void QueueParticleLifetimeUpdate(int newLifetime)
        {
            _lifetimeIsQueued = true;
            _lifetimeQueuedValue = newLifetime;
        }

        public void QueueRadiusUpdate(float newRadius)
        {
            _radiusIsQueued = true;
            _radiusQueueValue = newRadius;
        }

        public void QueueTimestepUpdate(float newTimestep)
        {
            _tsIsQueued = true;
            _tsQueueValue = newTimestep;
        }

        /// <summary>
        /// Also flags a timestep update so the integrator is rebuilt with the rescaled step.
        /// </summary>
        public void QueueTimestepRelativeToZoomUpdate(bool newValue)
        {
            _tsRelativeToZoomIsQueued = true;
            _tsRelativeTOZoomValue = newValue;
            _tsIsQueued = true;
        }


        public void QueueMethodUpdate(int newMethod)
        {
            _methodIsQueued = true;
            _methodQueuedValue = newMethod;
        }

        public void QueueDensityUpdate(float particlesPer1kPx)
        {
            _densityIsQueued = true;
            _densityQueuedValue = particlesPer1kPx;
        }

        public void QueueRedUpdate(byte r)
        {
            _colorIsQueued = true;
            _rQ = r;
        }

        public void QueueGreenUpdate(byte g)
        {
            _colorIsQueued = true;
            _gQ = g;
        }

        public void QueueBlueUpdate(byte b)
        {
            _colorIsQueued = true;
            _bQ = b;
        }

        public void QueueColorUpdate(byte r, byte g, byte b)
        {
            _colorIsQueued = true;
            _rQ = r;
            _gQ = g;
            _bQ = b;
        }

        public void QueueFieldUpdate(Vector2D[,] field)
        {
            QueueFieldUpdate(new ArrayStaticVelocityField(field, ViewWindow));
        }

        public void QueueFieldUpdate(IStaticVelocityField field)
        {
            _fieldIsQueued = true;
            _fieldQueueValue = field;
        }

        /// <summary>
        /// Applies pending settings in a fixed order: plain properties first, then the
        /// zoom-relative timestep, then work that depends on them. A new field rebuilds Velocities,
        /// the integrator, ValidCells and the whole particle list, which already uses any new
        /// lifetime and density, so the separate lifetime and density handling is skipped in that
        /// case.
        /// </summary>
        private void ExecuteUpdateQueue()
        {
            if (_radiusIsQueued) LineRadius = _radiusQueueValue;
            if (_methodIsQueued) LineDrawMethod = _methodQueuedValue;
            if (_tsIsQueued) TimeStep = _tsQueueValue;
            if (_lifetimeIsQueued) ParticleLifetime = _lifetimeQueuedValue;
            if (_densityIsQueued) ParticlesPer1kPixels = _densityQueuedValue;
            if (_fieldIsQueued) Field = _fieldQueueValue;
            if (_tsRelativeToZoomIsQueued) TimestepRelativeToZoom = _tsRelativeTOZoomValue;

            if (_colorIsQueued)
            {
                // ReinitializeStaticTrackingVariables is called only after all three channels are
                // assigned.
                TAIL_R = _rQ;
                TAIL_G = _gQ;
                TAIL_B = _bQ;
                ReinitializeStaticTrackingVariables();
            }

            // Runs on every frame while enabled and rescales the last queued timestep by pixels
            // per world unit. Example: Width 800 over a 4-unit-wide window gives 200, so a queued
            // step of 1 becomes 0.005. Before any timestep has been queued, _tsQueueValue holds the
            // constructor's timestep.
            if (TimestepRelativeToZoom)
            {
                TimeStep = _tsQueueValue;
                float conversionFactor = Width / ViewWindow.Width;
                TimeStep /= conversionFactor;
            }

            // Order is important here: Since queued fields update corresponding fields, we need to do the RK if h or tau or the field was queued
            if (_tsIsQueued || _fieldIsQueued)
            {
                // The integrator keeps the velocity array and step size it was built with, so it
                // is recreated whenever either may have changed; the method order carries over.
                if (_fieldIsQueued)
                    Velocities = Field.Rasterize(ViewWindow, Width, Height);
                RungeKuttaMethod = new RasterRungeKutta(RungeKuttaMethod.Order, Velocities, TimeStep);
            }
            // Re-randomizes ages against the new lifetime so particles do not all expire together.
            if (_lifetimeIsQueued && !_fieldIsQueued)
            {
                foreach (Particle p in _particles)
                    p.Age = (int)(_r.NextDouble() * ParticleLifetime);
            }
            if (_densityIsQueued && !_fieldIsQueued)
                ResizeParticleList();
            if (_fieldIsQueued)
            {
                ValidCells = GetValidVelocityCells();
                GenerateParticleList();
                if (HeatmapEnabled)
                    UpdateHeatMap();
            }

            // Reset queue
            _fieldIsQueued = false;
            _densityIsQueued = false;
            _lifetimeIsQueued = false;
            _tsIsQueued = false;
            _methodIsQueued = false;
            _radiusIsQueued = false;
            _colorIsQueued = false;
            _tsRelativeToZoomIsQueued = false;
        }

        /// <summary>
        /// Respawns with age 0 at the centre of the valid cell picked by rand; MoveParticles passes
        /// NextDouble values in [0, 1), which keeps the index in range.
        /// </summary>
        protected void ResetParticle(int particleIdx, double rand)
        {
            Point pxCell = ValidCells[(int)(rand * ValidCells.Count)];
            Point2D randPoint = new Point2D(pxCell.X + 0.5f, pxCell.Y + 0.5f);
            _particles[particleIdx] = new Particle(0, randPoint);
        }

        /// <summary>
        /// Maps a world point to integer pixel coordinates with row 0 at ViewWindow.Top. Example:
        /// Left 0, window width 4 and Width 800 send x = 1 to column 200.
        /// </summary>
        private Point ConvertToPixel(Point2D point)
        {
            int w = (int)Math.Floor(Width * ((point.X - ViewWindow.Left) / ViewWindow.Width));
            int h = (int)Math.Floor((ViewWindow.Top - point.Y) / ViewWindow.Height * Height);
            return new Point(w, h);
        }

        /// <summary>
        /// Same mapping as ConvertToPixel, without flooring.
        /// </summary>
        private Point2D ConvertToPartialPixel(Point2D point)
        {
            float w = Width * ((point.X - ViewWindow.Left) / ViewWindow.Width);
            float h = (ViewWindow.Top - point.Y) / ViewWindow.Height * Height;
            return new Point2D(w, h);
        }

        /// <summary>
        /// Inverse mapping to the world position of a pixel's centre, hence the 0.5 offsets.
        /// </summary>
        private Point2D ConvertToReal(Point pixel)
        {
            float x = ViewWindow.Left + ViewWindow.Width * ((pixel.X + 0.5f) / Width);
            float y = ViewWindow.Top - ((pixel.Y + 0.5f) / Height) * ViewWindow.Height;
            return new Point2D(x, y);
        }

        /// <summary>
        /// Queued settings are applied before the stopwatch starts, so it times only moving,
        /// drawing and fading.
        /// </summary>
        public override Bitmap Update()
        {
            ExecuteUpdateQueue();
            var sw = Stopwatch.StartNew();
            Bitmap bmp;
            if (HeatmapEnabled)
                bmp = DrawLinesWithHeatmap();
            else
                bmp = DrawLinesNoHeatmap();
            sw.Stop();
            _frameTime += sw.ElapsedTicks;
            _frameCount++;
            // DEFAULT_LIFETIME doubles as the averaging window: both counters restart every 100
            // frames.
            if (_frameCount == DEFAULT_LIFETIME)
            {
                _frameTime = 0;
                _frameCount = 0;
            }
            return bmp;
        }

        /// <summary>
        /// The heatmap texture is locked only for this frame, while the particle layer is already
        /// locked. The blend writes into a fresh bitmap and only reads _baseBmp.
        /// </summary>
        private unsafe Bitmap DrawLinesWithHeatmap()
        {
            Bitmap resultBitmap = new Bitmap(Width, Height);
            Rectangle rect = new Rectangle(0, 0, Width, Height);
            BitmapData heatmapBmpData = _baseBmp.LockBits(rect, ImageLockMode.ReadWrite, _baseBmp.PixelFormat);
            BitmapData resultBmpData = resultBitmap.LockBits(rect, ImageLockMode.ReadWrite, resultBitmap.PixelFormat);

            byte* particleBytePtr = (byte*)_particleBmpData.Scan0;
            int* particleIntPtr = (int*)_particleBmpData.Scan0;
            byte* heatmapBytePtr = (byte*)heatmapBmpData.Scan0;
            byte* resultBytePtr = (byte*)resultBmpData.Scan0;

            // Particles are drawn before the fade, so a fresh segment already loses
            // TAIL_CONST_DECAY of alpha in the frame it appears.
            MoveParticles(particleIntPtr, particleBytePtr);

            DecayAlphaBlendHeatmap(particleBytePtr, resultBytePtr, heatmapBytePtr);

            _baseBmp.UnlockBits(heatmapBmpData);
            resultBitmap.UnlockBits(resultBmpData);

            return resultBitmap;
        }

        private unsafe Bitmap DrawLinesNoHeatmap()
        {
            Bitmap resultBitmap = new Bitmap(Width, Height);
            Rectangle rect = new Rectangle(0, 0, Width, Height);
            BitmapData bmpData = resultBitmap.LockBits(rect, ImageLockMode.ReadWrite, resultBitmap.PixelFormat);

            byte* particleBytePtr = (byte*)_particleBmpData.Scan0;
            int* particleIntPtr = (int*)_particleBmpData.Scan0;

            MoveParticles(particleIntPtr, particleBytePtr);

            DecayAlphaNoHeatmap(particleBytePtr);

            // Copies Width * Height * 4 bytes, four per pixel, from the particle layer into the
            // new bitmap.
            memcpy(bmpData.Scan0, _particleBmpData.Scan0, Width * Height * 4);

            resultBitmap.UnlockBits(bmpData);

            return resultBitmap;
        }

        /// <summary>
        /// Moves particles in fixed chunks of DEFAULT_LIFETIME on the thread pool, then handles the
        /// leftover tail on the calling thread. Example: 1050 particles give 10 parallel chunks
        /// covering 0 to 999 and a sequential pass over 1000 to 1049.
        /// </summary>
        private unsafe void MoveParticles(int* particleIntPtr, byte* particleBytePtr)
        {
            int particlesPerThread = DEFAULT_LIFETIME;
            int threads = _particles.Count / particlesPerThread;

            // Respawn values are drawn up front on the calling thread because one System.Random
            // instance is not safe to share across the parallel chunks.
            double[] rands = new double[_particles.Count];
            for (int i = 0; i < rands.Length; ++i)
                rands[i] = _r.NextDouble();

            Action<int, int> MoveParticleRange = delegate (int start, int end)
            {
                for (int idx = start; idx < end; ++idx)
                {
                    Particle par = _particles[idx];
                    Point2D cur = par.Position;
                    Vector2D cur_v = GetVelocity(cur);
                    // A particle at NullPoint or on a cell without velocity is respawned without
                    // drawing.
                    if (cur == Point2D.NullPoint || cur_v == Vector2D.NullVelocity)
                    {
                        ResetParticle(idx, rands[idx]);
                        continue;
                    }

                    // When an RK stage leaves the grid, the step falls back to forward Euler with
                    // the velocity already sampled, so the particle still moves.
                    Point2D next = RungeKuttaMethod.Step(cur);
                    if (next == Point2D.NullPoint) // We attempted to compute for a point outside the velocity vectorfield
                        next = cur.Move(cur_v * TimeStep); // Forward Euler

                    if (LineDrawMethod == 1)
                        NaiiveBresenhamThickness(cur, next, particleIntPtr);
                    else if (LineDrawMethod == 2)
                        LineWithAA(cur, next, particleIntPtr, particleBytePtr);
                    else
                        throw new NotSupportedException();

                    // A particle takes ParticleLifetime + 1 steps from age 0: with lifetime 100 it
                    // respawns when Age reaches 101.
                    par.Position = next;
                    par.Age++;
                    if (par.Age > ParticleLifetime)
                        ResetParticle(idx, rands[idx]);
                }
            };

            Parallel.For(0, threads, t =>
            {
                int start = particlesPerThread * t;
                int end = start + particlesPerThread;
                MoveParticleRange(start, end);
            });

            MoveParticleRange(threads * particlesPerThread, _particles.Count);
        }

        /// <summary>
        /// Draws the centre segment, then two copies shifted to either side along the unit
        /// perpendiculars by LineRadius * pxPerUnit * 0.5. Each copy reuses the same direction
        /// vector, so all three are parallel. A radius of 0 leaves only the centre line.
        /// </summary>
        private unsafe void NaiiveBresenhamThickness(Point2D curPos, Point2D nextPos, int* particleIntPtr)
        {
            BresenhamLine(curPos, nextPos, particleIntPtr);
            if (LineRadius != 0f)
            {
                float pxPerUnit = ViewWindow.Width / Width;
                Vector2D dir = nextPos - curPos;
                Vector2D perpPos = dir.Perpendicular(true);
                Vector2D perpNeg = dir.Perpendicular(false);
                perpPos.Normalize();
                perpNeg.Normalize();
                Point2D curPosLeft = curPos + perpPos * LineRadius * pxPerUnit * 0.5f;
                Point2D curPosRight = curPos + perpNeg * LineRadius * pxPerUnit * 0.5f;
                Point2D nextPosLeft = curPosLeft + dir;
                Point2D nextPosRight = curPosRight + dir;
                BresenhamLine(curPosLeft, nextPosLeft, particleIntPtr);
                BresenhamLine(curPosRight, nextPosRight, particleIntPtr);
            }
        }


        /// <summary>
        /// Truncates both ends to cells and draws nothing if the start is out of bounds. Positions
        /// count rows upward from the bottom, so each write goes to bitmap row Height - y - 1 with
        /// TailColors[0]. Single-cell, vertical and horizontal segments get direct loops, and each
        /// loop stops at the first cell whose velocity is NullVelocity.
        /// </summary>
        private unsafe void BresenhamLine(Point2D curPos, Point2D nextPos, int* particleIntPtr)
        {
            Point curPx = new Point((int)curPos.X, (int)curPos.Y);
            Point nextPx = new Point((int)nextPos.X, (int)nextPos.Y);

            if (IsOOB(curPx))
                return;

            int min_y = curPx.Y;
            int max_y = nextPx.Y;
            int min_x = curPx.X;
            int max_x = nextPx.X;

            Action<int, int> SetUintValue = delegate (int x, int y)
            {
                // convert to px space because (x, y) is in real space
                int ypx_space = Height - y - 1;
                particleIntPtr[Width * ypx_space + x] = ParticleField.TailColors[0];
            };

            // We check points before drawing them instead of checking points before adding them.
            // Since most points in a line are in px space, this is slightly faster for the most of the drawing.
            if (curPx == nextPx)
            {
                SetUintValue(curPx.X, curPx.Y);
                return;
            }
            else if (curPx.X == nextPx.X)
            {
                // Vertical, smaller value at the top 
                int min = min_y, max = max_y;
                if (max < min)
                {
                    for (int y = min; y >= max; --y)
                    {
                        if (GetVelocity(min_x, y) == Vector2D.NullVelocity)
                            break;
                        SetUintValue(curPx.X, y);
                    }
                        
                }
                else
                {
                    for (int y = min; y <= max; ++y)
                    {
                        if (GetVelocity(min_x, y) == Vector2D.NullVelocity)
                            break;
                        SetUintValue(curPx.X, y);
                    }

                }
                return;
            }
            else if (curPx.Y == nextPx.Y)
            {
                // Horizontal
                int min = min_x, max = max_x;
                if (max > min)
                {   
                    for (int x = min; x <= max; ++x)
                    {
                        if (GetVelocity(x, min_y) == Vector2D.NullVelocity)
                            break;
                        SetUintValue(x, min_y);
                    }

                }
                else
                {
                    for (int x = min; x >= max; --x)
                    {
                        if (GetVelocity(x, min_y) == Vector2D.NullVelocity)
                            break;
                        SetUintValue(x, min_y);
                    }

                }
                return;
            }

            // https://www.cs.helsinki.fi/group/goa/viewing/leikegrafiikka/s2004/luennot/Bresenham%20Algorithm.pdf

            int x0 = curPx.X, y0 = curPx.Y;
            int x1 = nextPx.X, y1 = nextPx.Y;
            int dx = Math.Abs(x1 - x0);
            int dy = Math.Abs(y1 - y0);
            int sx = x0 < x1 ? 1 : -1;
            int sy = y0 < y1 ? 1 : -1;
            // Integer Bresenham: err tracks the offset from the ideal line and decides at each
            // step whether to move in x, y or both. Example: (0, 0) to (3, 1) gives dx 3, dy 1,
            // err 2 and plots (0, 0), (1, 0), (2, 1), (3, 1).
            int err = dx - dy, e2;

            while (true)
            {
                var cur = new Point(x0, y0);
                // Ends early at the grid edge or at the first cell without velocity, leaving the
                // rest of the segment undrawn.
                if (IsOOB(cur) || GetVelocity(cur) == Vector2D.NullVelocity)
                    break;
                SetUintValue(x0, y0);
                if (x0 == x1 && y0 == y1)
                    break;
                e2 = 2 * err;
                if (e2 > -dy) { err -= dy; x0 += sx; }
                if (e2 < dx) { err += dx; y0 += sy; }
            }

        }

        // https://www.am.ub.edu/~robert/Documents/antialias.pdf We want a weighted area; tails:
        // http://ceur-ws.org/Vol-1732/pdf_polmer.pdf
        // https://ieeexplore.ieee.org/stamp/stamp.jsp?tp=&arnumber=4806302&tag=1
        private unsafe List<Point> LineWithAA(Point2D curPos, Point2D nextPos, int* particleIntPtr, byte* particleBytePtr)
        {
            // Draws in two passes: it first collects candidate cells near the path, then colours
            // each one by its distance to the line. A zero-length step sets one pixel to
            // TailColors[0]. Returns null if the start is out of bounds, otherwise the in-bounds
            // candidates; MoveParticles ignores the result.
            if (curPos == nextPos)
            {
                Point cur = new Point((int)curPos.X, (int)curPos.Y);
                int py = Height - cur.Y - 1;
                particleIntPtr[Width * py + cur.X] = TailColors[0];
                return new List<Point>() { cur };
            }

            double dy = nextPos.Y - curPos.Y;
            double dx = nextPos.X - curPos.X;
            int cur_y = (int)curPos.Y, min_x = (int)curPos.X;
            int next_y = (int)nextPos.Y, max_x = (int)nextPos.X;
            int y_diff = next_y - cur_y, x_diff = max_x - min_x;
            if (IsOOB(min_x, cur_y))
                return null;

            // 0.5 pixel radius & diagonal
            int pxRadius = (int)Math.Ceiling(LineRadius);
            HashSet<Point> candidates = new HashSet<Point>();
            // Start and end in one cell: only the block around that cell.
            if (cur_y == next_y && min_x == max_x)
            {
                for (int y = cur_y - pxRadius; y <= cur_y + pxRadius; ++y)
                    for (int x = min_x - pxRadius; x <= min_x + pxRadius; ++x)
                        candidates.Add(new Point(x, y));
            }
            else if (min_x == max_x) // vertical
            {
                // Vertical run: the y range is widened by pxRadius at both ends and scanned toward
                // the end cell, stopping at the first cell in the column without velocity.
                int min = cur_y, max = next_y;
                if (max > cur_y) // going up: decreasing py/down in real space
                { 
                    min -= pxRadius;
                    max += pxRadius;
                    for (int y = min; y <= max; ++y)
                    {
                        if (GetVelocity(min_x, y) == Vector2D.NullVelocity)
                            break;
                        for (int x = min_x - pxRadius; x <= min_x + pxRadius; ++x)
                            candidates.Add(new Point(x, y));
                    }
                }
                else
                {
                    min += pxRadius;
                    max -= pxRadius;
                    for (int y = min; y >= max; --y)
                    {
                        if (GetVelocity(min_x, y) == Vector2D.NullVelocity)
                            break;
                        for (int x = min_x - pxRadius; x <= min_x + pxRadius; ++x)
                            candidates.Add(new Point(x, y));
                    }
                }
            }
            else if (cur_y == next_y) // horizontal
            {
                // Horizontal run: the x range is widened by pxRadius. The velocity check applies
                // only on the first candidate row, where a null cell ends that row's scan.
                int min = min_x, max = max_x;
                if (max > min)
                {
                    min -= pxRadius;
                    max += pxRadius;
                    for (int y = cur_y - pxRadius; y <= cur_y + pxRadius; ++y)
                        for (int x = min; x <= max; ++x)
                        {
                            if (y == cur_y - pxRadius && GetVelocity(x, cur_y) == Vector2D.NullVelocity)
                                break;
                            candidates.Add(new Point(x, y));
                        }
                }
                else
                {
                    min += pxRadius;
                    max -= pxRadius;
                    for (int y = cur_y - pxRadius; y <= cur_y + pxRadius; ++y)
                        for (int x = min; x >= max; --x)
                        {
                            if (y == cur_y - pxRadius && GetVelocity(x, cur_y) == Vector2D.NullVelocity)
                                break;
                            candidates.Add(new Point(x, y));
                        }
                }       
            }
            else
            {
                // General case: walk the grid cells the segment crosses, from the start cell to
                // the end cell, adding the block around each.
                Action<int, int> AddCandidates = delegate (int x, int y)
                {
                    for (int px = x - pxRadius; px <= x + pxRadius; ++px)
                        for (int py = y - pxRadius; py <= y + pxRadius; ++py)
                            candidates.Add(new Point(px, py));
                };

                int cur_x = min_x, cur_py = cur_y;
                AddCandidates(cur_x, cur_py);

                // Within beginning of the line
                if (x_diff > 0) // to the right
                {
                    if (y_diff >= 0) // going up
                    {
                        while (cur_x != max_x || cur_py != next_y)
                        {
                            if (GetVelocity(cur_x, cur_py) == Vector2D.NullVelocity)
                                break;
                            // verticalDist and horizontalDist are the fractions of the segment at
                            // which it next crosses a horizontal or a vertical cell edge. The walk
                            // steps across whichever comes first, and only in y once the end
                            // column is reached. Example: (0.5, 0.2) to (2.5, 1.8) visits cells
                            // (0, 0), (1, 0), (1, 1), (2, 1).
                            double verticalDist = (cur_py + 1 - curPos.Y) / dy;
                            double horizontalDist = (cur_x + 1 - curPos.X) / dx;
                            if ((verticalDist < horizontalDist && cur_py < next_y) || cur_x == max_x)
                                cur_py++;
                            else
                                cur_x++;
                            AddCandidates(cur_x, cur_py);
                        }
                    }
                    else
                    {
                        while (cur_x != max_x || cur_py != next_y)
                        {
                            if (GetVelocity(cur_x, cur_py) == Vector2D.NullVelocity)
                                break;
                            // Moving down, the next edge is the cell's lower edge at cur_py;
                            // dividing by the negative dy keeps the fraction positive.
                            double verticalDist = (cur_py - curPos.Y) / dy;
                            double horizontalDist = (cur_x + 1 - curPos.X) / dx;
                            if ((verticalDist < horizontalDist && cur_py > next_y) || cur_x == max_x)
                                cur_py--;
                            else
                                cur_x++;
                            AddCandidates(cur_x, cur_py);
                        }
                    }
                }
                else
                {
                    if (y_diff >= 0)
                    {
                        while (cur_x != max_x || cur_py != next_y)
                        {
                            if (GetVelocity(cur_x, cur_py) == Vector2D.NullVelocity)
                                break;
                            double verticalDist = (cur_py + 1 - curPos.Y) / dy;
                            // Moving left, the next vertical edge is cur_x; the negative dx
                            // likewise keeps the fraction positive.
                            double horizontalDist = (cur_x - curPos.X) / dx;
                            if ((verticalDist < horizontalDist && cur_py < next_y) || cur_x == max_x)
                                cur_py++;
                            else
                                cur_x--;
                            AddCandidates(cur_x, cur_py);
                        }
                    }
                    else
                    {
                        while (cur_x != max_x || cur_py != next_y)
                        {
                            if (GetVelocity(cur_x, cur_py) == Vector2D.NullVelocity)
                                break;
                            double verticalDist = (cur_py - curPos.Y) / dy;
                            double horizontalDist = (cur_x - curPos.X) / dx;
                            if ((verticalDist < horizontalDist && cur_py > next_y) || cur_x == max_x)
                                cur_py--;
                            else
                                cur_x--;
                            AddCandidates(cur_x, cur_py);
                        }
                    }
                }
            }

            // The slope picks the threshold table: values between 0.5 and 2 use DiagDivValues, all
            // others VertDivValues.
            double slope = 0.0;
            if (dx != 0)
                slope = Math.Abs(dy / dx);

            // Convert py to real space
            Action<int, int, int> SetUintValue = delegate (int x, int y, int lvl)
            {
                // lvl indexes TailColors by how far the pixel lies from the line.
                int ypx_space = Height - y - 1;
                particleIntPtr[Width * ypx_space + x] = ParticleField.TailColors[lvl];
            };

            List<Point> filteredCandidates = new List<Point>();
            foreach (Point cp in candidates)
            {
                if (IsOOB(cp))
                    continue;
                filteredCandidates.Add(cp);

                // point to line: |Ax + By + C| / sqrt(a^2 + B^2)
                // distance between the two points defining the line is already known, so sqrt(dx^2 + dy^2) is that distance
                // A in (Ax + By + C) = curPos.Y - nextPos.Y = dy (defining line goes backwards)
                // B in (Ax + By + C) = nextPos.X - curPos.X = dx (defining line goes backwards)
                // C in (Ax + By + C) = curPos.X * nextPos.Y - nextPox.X * curPos.Y (cross product, area of trapezoid spanned by the 2 points)
                double dist_xpart = cp.X + 0.5 - curPos.X;
                double dist_ypart = cp.Y + 0.5 - curPos.Y;
                double denom = Math.Sqrt(dx * dx + dy * dy);
                // Distance of the cell centre from the infinite line through both positions.
                // Example: segment (0.5, 0.5) to (3.5, 0.5) and cell (1, 1) give |3 * 1 - 1 * 0| /
                // 3 = 1.
                double distance = Math.Abs((dx * dist_ypart - dist_xpart * dy) / denom);
                // Byte offset of this pixel's alpha in the 32-bit layer after flipping the row; it
                // is read before drawing so it can be compared afterwards.
                int currentPostByte = (Width * (Height - cp.Y - 1) + cp.X) * 4 + 3;
                byte curPointAlpha = particleBytePtr[currentPostByte];
                if (slope > 0.5 && slope < 2)
                {
                    // The first threshold the distance falls under picks the colour level; a pixel
                    // beyond every threshold is left untouched.
                    for (int i = 0; i < DiagDivValues.Length; ++i)
                    {
                        if (distance < LineRadius + DiagDivValues[i])
                        {
                            SetUintValue(cp.X, cp.Y, i);
                            break;
                        }      
                    }
                }
                else
                {
                    for (int i = 0; i < VertDivValues.Length; ++i)
                    {
                        if (distance < LineRadius + VertDivValues[i])
                        {
                            SetUintValue(cp.X, cp.Y, i);
                            break;
                        }
                            
                    }
                }
                // Keeps the larger alpha, so a faint new edge never dims a brighter trail already
                // there; only the alpha byte is restored, and the colour stays as just written.
                byte newPixelAlpha = particleBytePtr[currentPostByte];
                if (curPointAlpha > newPixelAlpha)
                    particleBytePtr[currentPostByte] = curPointAlpha;
            }

            return filteredCandidates;
        }

        // Use heatmap as texture and aplha-blend it with the decaying TailColors
        private unsafe void DecayAlphaBlendHeatmap(byte* particleBytePtr, byte* resultPtr, byte* texturePtr)
        {
            // Fades each pixel's alpha by TAIL_CONST_DECAY, clamping at 0. It then mixes the tail
            // colour and the heatmap texture in proportion to the faded alpha and writes an opaque
            // pixel. Example: alpha 54 fades to 51, so the result is 20% tail colour and 80%
            // texture.
            int w = Width, h = Height;

            int maxPx = w * h;

            // One parallel task per row of Width pixels, four bytes each in B, G, R, A order as
            // the writes below assume.
            int pxPerThread = Width;
            int threads = maxPx / pxPerThread;
            Parallel.For(0, threads, t =>
            {
                int offset = t * pxPerThread * 4;
                int end = offset + 4 * pxPerThread;
                for (int i = offset; i < end; i += 4)
                {
                    byte a = particleBytePtr[i + 3];
                    if (a > TAIL_CONST_DECAY)
                    {
                        a -= TAIL_CONST_DECAY;
                        particleBytePtr[i + 3] = a;
                    }
                    else
                    {
                        a = 0;
                        particleBytePtr[i + 3] = 0;
                    }
                    float perc = a / 255f;
                    float invPerc = 1f - perc;
                    resultPtr[i] = (byte)(ParticleField.TAIL_B * perc + texturePtr[i] * invPerc);
                    resultPtr[i + 1] = (byte)(ParticleField.TAIL_G * perc + texturePtr[i + 1] * invPerc);
                    resultPtr[i + 2] = (byte)(ParticleField.TAIL_R * perc + texturePtr[i + 2] * invPerc);
                    resultPtr[i + 3] = 255;
                }
            });
        }

        /// <summary>
        /// Same per-row fade as the heatmap path, without blending; DrawLinesNoHeatmap then copies
        /// the faded layer out.
        /// </summary>
        private unsafe void DecayAlphaNoHeatmap(byte* particleBytePtr)
        {
            int w = Width, h = Height;
            int maxPx = w * h;

            int pxPerThread = Width;
            int threads = maxPx / pxPerThread;
            Parallel.For(0, threads, t =>
            {
                int offset = t * pxPerThread * 4;
                int end = offset + 4 * pxPerThread;
                for (int i = offset; i < end; i += 4)
                {
                    byte a = particleBytePtr[i + 3];
                    if (a > TAIL_CONST_DECAY)
                    {
                        a -= TAIL_CONST_DECAY;
                        particleBytePtr[i + 3] = a;
                    }
                    else
                    {
                        a = 0;
                        particleBytePtr[i + 3] = 0;
                    }
                }
            });
        }
    }
}
