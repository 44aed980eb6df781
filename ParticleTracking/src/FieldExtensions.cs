/*  
*   THIS file contains static method(s) that are appended to the generic velocity field class that can be applied to any velocity field.
*/
// USING /////////////////////////////////////////////////////////////////////
// NAMESPACE /////////////////////////////////////////////////////////////////
namespace ParticleTracking
{   
    // CLASS DEFINITION //////////////////////////////////////////////////////
    public static class FieldExtensions
    {
        /// <summary>
        /// Build array-based velocity field in Cartesian Units (x, y)
        /// </summary>
        /// <param name="bbox">Bounding box of physical coordinates</param>
        /// <param name="pxWidth">Number of data points to sample horizontally</param>
        /// <param name="pxHeight">Number of data points to sample vertically</param>
        /// <returns></returns>
        public static Vector2D[,] Rasterize(this IStaticVelocityField field, BoundingBox bbox, int pxWidth, int pxHeight)
        {
            // Sized [rows, columns], where row y counts upward from LowerLeft. This is the reverse
            // of the top-down row order ArrayStaticVelocityField uses.
            Vector2D[,] result = new Vector2D[pxHeight, pxWidth];

            // determine size of x component in phys units
            double pixelSizeX = bbox.Width / pxWidth;
            double pixelSizeY = bbox.Height / pxHeight;
            // Each axis uses its own cell size, so the samples fill the box. For example, a box 4
            // wide and 2 high at 2 by 2 pixels gives sizes 2 and 1, and samples at x = 1 and 3,
            // y = 0.5 and 1.5.

            // store in [y,x]
            for (int y = 0; y < pxHeight; y++)
            {
                for (int x = 0; x < pxWidth; x++)
                {
                    // Save position
                    Point2D pos = (bbox.LowerLeft + (new Vector2D((x + 0.5f) * (float)pixelSizeX, (y + 0.5f) * (float)pixelSizeY)));

                    result[y, x] = field.GetVelocity(pos);

                    // Sentinel values are left unscaled so that they still compare equal to
                    // NullVelocity.
                    if (result[y, x] != Vector2D.NullVelocity)
                    {
                        // Converts velocity into pixel units per unit time.
                        result[y, x] = new Vector2D(result[y, x].X / (float)pixelSizeX, result[y, x].Y / (float)pixelSizeY);
                    }
                }
            }

        return result;
        }

    }
}
