/*
 * Provides the shared base for particle fields drawn into fixed-size bitmaps over a static
 * velocity field. Construction rasterizes the field once over the view window into the Velocities
 * grid and then lists the cells that have a usable velocity. Every later velocity lookup reads
 * that grid, and a lookup outside it yields Vector2D.NullVelocity, just as a cell outside the
 * field's domain does. A static constructor builds shared tables of tail colours and distance
 * thresholds that derived classes use for antialiased drawing. UpdateHeatMap paints a
 * speed-coloured background into _baseBmp, which a derived class must create before calling it,
 * while Update and Dispose are left to derived classes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Threading.Tasks;

namespace ParticleTracking
{
    public class Something<T> : List<T>
    {
        public Something()
        {

        }
    }

    /// <summary>
    /// Abstract class representing a field in which particles may be tracked
    /// </summary>
    public abstract class ParticleField : IDisposable
    {
        /// <summary> Width of assigned bitmaps </summary>
        public int Width { get; private set; }
        /// <summary> Height of assigned bitmaps </summary>
        public int Height { get; private set; }

        /// <summary> The underlying velocity field </summary>
        public IStaticVelocityField Field { get; protected set; }
        /// <summary> The view window </summary>
        public BoundingBox ViewWindow { get; private set; }

        /// <summary> Time step to employ when updating particle positions </summary>
        public float TimeStep { get; protected set; }


        /// <summary>
        /// Alpha of the innermost tail level; each later level of TailColors loses 3.1 from it.
        /// </summary>
        public const byte TAIL_START_ALPHA = 155;
        /// <summary>
        /// The tail colour channels are baked into TailColors only when
        /// ReinitializeStaticTrackingVariables runs, so a later change needs another call before
        /// TailColors reflects it.
        /// </summary>
        public static int TAIL_R = 255;
        public static int TAIL_G = 255;
        public static int TAIL_B = 255;


        protected List<Point> ValidCells;
        /// <summary>
        /// Number of antialiasing levels, which sets the length of TailColors, VertDivValues and
        /// DiagDivValues alike.
        /// </summary>
        private const int NUM_COLOR_DIVS = 25;

        /// <summary>
        /// Packed ARGB colour per level, shared by all instances; level 0 is the most opaque.
        /// </summary>
        protected static int[] TailColors;
        /// <summary>
        /// Offsets added to a line radius to give each level's distance threshold; the Vert table
        /// serves shallow or steep lines and the Diag table serves slopes between 0.5 and 2.
        /// </summary>
        protected static float[] VertDivValues;
        protected static float[] DiagDivValues;

        protected Bitmap _baseBmp;
        /// <summary>
        /// Indexed [row, col] with row as the y-up pixel coordinate; NullVelocity marks cells
        /// outside the field's domain.
        /// </summary>
        protected Vector2D[,] Velocities;


        #region Constructors

        /// <summary>
        /// Rebuilds the three tables level by level. Alpha runs 155, 151 (from 151.9, truncated by
        /// the byte cast) and so on, down to 80 at level 24 (155 - 24 * 3.1 = 80.6). VertDivValues
        /// rises evenly from -0.5 to 0.5 and DiagDivValues from -0.707 to 0.707. Color.FromArgb
        /// throws if any TAIL_ channel lies outside 0 to 255.
        /// </summary>
        public static void ReinitializeStaticTrackingVariables()
        {
            TailColors = new int[NUM_COLOR_DIVS];
            VertDivValues = new float[NUM_COLOR_DIVS];
            DiagDivValues = new float[NUM_COLOR_DIVS];

            var alphaDelta = 6.2f; alphaDelta /= 2;
            var vertDelta = -0.5f;
            var diagDelta = -0.707f;
            var vertDivDelta = 0.041666668f;
            var diagDivDelta = 0.05891667f;

            for (int i = 0; i < TailColors.Length; i++)
            {
                Color c = Color.FromArgb((byte)Math.Max(0, TAIL_START_ALPHA - (i * alphaDelta)), TAIL_R, TAIL_G, TAIL_B);
                TailColors[i] = c.ToArgb();
                VertDivValues[i] = vertDelta + i * vertDivDelta;
                DiagDivValues[i] = diagDelta + i * diagDivDelta;
            }
        }

        /// <summary>
        /// Runs before the first use of the type, so the tables exist before any field draws.
        /// </summary>
        static ParticleField()
        {
            ReinitializeStaticTrackingVariables();
        }

        /// <summary>
        /// Velocities must be assigned before GetValidVelocityCells runs, because that scan reads
        /// it directly over Height rows and Width columns without a bounds check.
        /// </summary>
        protected ParticleField(IStaticVelocityField field, BoundingBox viewWindow, int pxWidth, int pxHeight, float timestep)
        {
            Width = pxWidth;
            Height = pxHeight;
            this.ViewWindow = viewWindow;
            Field = field;
            this.ViewWindow = viewWindow;
            TimeStep = timestep;

            Velocities = Field.Rasterize(viewWindow, pxWidth, pxHeight);
            ValidCells = GetValidVelocityCells();
        }

        /// <summary> Gets the pixel cells that lay within the valid input domain of the velocity field </summary>
        /// <returns> A list of valid cells </returns>
        protected List<Point> GetValidVelocityCells()
        {
            // Points hold (column, row), so X is the column and Y is the y-up row.
            var ret = new List<Point>();
            for (int row = 0; row < Height; row++)
                for (int col = 0; col < Width; col++)
                    if (Velocities[row, col] != Vector2D.NullVelocity)
                        ret.Add(new Point(col, row));
            return ret;
        }

        #endregion


        /// <summary> Updates the internal state of the particle field by advancing the particles by time step </summary>
        /// <returns> The latest snapshot of the particle field </returns>
        public abstract Bitmap Update();

        /// <summary>
        /// Paints every pixel of _baseBmp from the velocity magnitudes in two parallel passes. The
        /// first pass gathers the magnitudes and each row's extremes, and the second maps each
        /// magnitude linearly from a blue end to a red end. The byte offsets assume a 32-bit BGRA
        /// layout with a stride of Width * 4.
        /// </summary>
        protected unsafe void UpdateHeatMap()
        {
            var window = new Rectangle(0, 0, Width, Height);
            var bitmapData = _baseBmp.LockBits(window, ImageLockMode.ReadWrite, _baseBmp.PixelFormat);

            byte* texturePtr = (byte*)bitmapData.Scan0;


            float[,] mag = new float[Height, Width];
            // Each row gets its own slot, so parallel rows never share a running min or max; the
            // slots are reduced after the loop.
            float[] max_arr = new float[Height];
            float[] min_arr = new float[Height];


            Parallel.For(0, Height, row =>
            {
                // Bitmap row 0 is the top while velocity row 0 is the bottom, so velocities are
                // read flipped and mag is stored in bitmap order.
                int r = Height - row - 1;
                // A row with no valid cell keeps these sentinels, which cannot win the overall Max
                // or Min unless every row is empty.
                float row_min = float.MaxValue;
                float row_max = float.MinValue;
                for (int col = 0; col < Width; col++)
                {
                    var v = GetVelocity(col, r);
                    if (v == Vector2D.NullVelocity)
                    {
                        // float.MaxValue marks an invalid cell for the second pass, which paints
                        // it opaque black.
                        mag[row, col] = float.MaxValue;
                    }
                    else
                    {
                        var mag_v = v.Length();
                        mag[row, col] = mag_v;
                        row_max = Math.Max(row_max, mag_v);
                        row_min = Math.Min(row_min, mag_v);
                    }
                }
                max_arr[row] = row_max;
                min_arr[row] = row_min;
            });
            var max_vel = max_arr.Max();
            var min_vel = min_arr.Min();
            // If every valid cell has the same speed the range is zero and every valid cell is
            // drawn in the minimum colour.
            var range = max_vel - min_vel;

            // Example: with speeds from 2 to 6, a speed of 4 gives val 0.5 and the colour R 125, G
            // 35, B 110, while speed 2 gives (50, 50, 200) and speed 6 gives (200, 20, 20).
            byte min_r = 50, min_g = 50, min_b = 200;
            byte max_r = 200, max_g = 20, max_b = 20;
            Parallel.For(0, Height, row =>
            {

                for (int col = 0; col < Width; col++)
                {
                    var pix_id = 4 * (row * Width + col);

                    if (mag[row, col] == float.MaxValue)
                    {
                        texturePtr[pix_id] = 0;
                        texturePtr[pix_id + 1] = 0;
                        texturePtr[pix_id + 2] = 0;
                        texturePtr[pix_id + 3] = 255;
                    }
                    else
                    {
                        float val = range > 0 ? (mag[row, col] - min_vel) / range : 0;

                        byte r = (byte)Math.Min(255, Math.Max(0, val * max_r + (1 - val) * min_r));
                        byte g = (byte)Math.Min(255, Math.Max(0, val * max_g + (1 - val) * min_g));
                        byte b = (byte)Math.Min(255, Math.Max(0, val * max_b + (1 - val) * min_b));

                        // Bytes lie in memory as blue, green, red, alpha.
                        texturePtr[pix_id] = b;
                        texturePtr[pix_id + 1] = g;
                        texturePtr[pix_id + 2] = r;
                        texturePtr[pix_id + 3] = 255;
                    }
                
                }
            }
            );

            _baseBmp.UnlockBits(bitmapData);
        }



        #region Helper Methods

        protected bool IsOOB(Point point)
        {
            return IsOOB(point.X, point.Y);
        }

        /// <summary>
        /// Checks against the bitmap size Width by Height, whereas GetVelocity checks against the
        /// size of the Velocities array.
        /// </summary>
        protected bool IsOOB(int x, int y)
        {
            if (x >= Width || x < 0 || y >= Height || y < 0)
                return true;
            return false;
        }

        /// <summary>
        /// The int casts truncate toward zero, so a coordinate between -1 and 0 reads index 0.
        /// Anything outside the raster returns NullVelocity, which lets callers treat the edge like
        /// an invalid cell.
        /// </summary>
        protected Vector2D GetVelocity(Point2D input)
        {
            var x = (int)input.X;
            var y = (int)input.Y;

            if (x < 0 || x >= Velocities.GetLength(1))
                return Vector2D.NullVelocity;
            if (y < 0 || y >= Velocities.GetLength(0))
                return Vector2D.NullVelocity;

            return Velocities[y, x];
        }

        protected Vector2D GetVelocity(Point input)
        {
            if (input.X < 0 || input.X >= Velocities.GetLength(1))
                return Vector2D.NullVelocity;
            if (input.Y < 0 || input.Y >= Velocities.GetLength(0))
                return Vector2D.NullVelocity;

            return Velocities[input.Y, input.X];
        }

        protected Vector2D GetVelocity(int x, int y)
        {
            if (x < 0 || x >= Velocities.GetLength(1))
                return Vector2D.NullVelocity;
            if (y < 0 || y >= Velocities.GetLength(0))
                return Vector2D.NullVelocity;

            return Velocities[y, x];
        }


        #endregion

        #region Interface Implementation


        public abstract void Dispose();

        #endregion


    }
}
