/*  
   THIS file contains the Array-Based Static Velocity Field class

   Array based Velocity fields are dependent on fixed-size data array, a bounding box, and an exit condition on data request outside
   of that range.
 */


// USING /////////////////////////////////////////////////////////////////////
using System;
using System.IO;
using System.Linq;
// NAMESPACE /////////////////////////////////////////////////////////////////
namespace ParticleTracking
{   
    // CLASS DEFINITION ////////////////////////////////////////////////////
    public class ArrayStaticVelocityField : IStaticVelocityField
    {
        // FIELDS //////////////////////////////////////////////////////////
        BoundingBox _bbox; 
        /// <summary>
        /// Rows come first and columns second. Row 0 is the top edge of the box, because
        /// GetVelocity measures fracY downward from Top. GetLength(0) is the row count (Y) and
        /// GetLength(1) is the column count (X).
        /// </summary>
        Vector2D[,] _velocities;
        
        // CONSTRUCTOR /////////////////////////////////////////////////////
        public ArrayStaticVelocityField(Vector2D[,] velocities, BoundingBox viewWindow)
        {
            // The array and box are stored by reference. Later changes the caller makes to the
            // array's elements show through here.
            _velocities = velocities;
            _bbox = viewWindow;
        }

        // METHODS /////////////////////////////////////////////////////////
        public Vector2D GetVelocity(Point2D point)
        {
            // OOB detection
            if (_bbox.IsOOB(point))
                return Vector2D.NullVelocity;
            
            // Get correspodence
            float fracX = (point.X - _bbox.Left) / _bbox.Width;
            // Y is measured down from Top so that row 0 matches the top edge. Example: Top 10,
            // Height 10 and point.Y 7.5 give fracY 0.25, and with 4 rows indY is floor(1.0) = 1.
            float fracY = (_bbox.Top - point.Y) / _bbox.Height;

            int indX = (int)Math.Floor(fracX * _velocities.GetLength(1));
            int indY = (int)Math.Floor(fracY * _velocities.GetLength(0));

            // IsOOB uses strict comparisons, so a point exactly on Right or Bot is treated as
            // inside. Such a point gives a fraction of 1 and an index equal to the length, and
            // this clamp maps it to the last column or row.
            indX = Math.Min(Math.Max(indX, 0), _velocities.GetLength(1) - 1);
            indY = Math.Min(Math.Max(indY, 0), _velocities.GetLength(0) - 1);

            // Get data field
            return _velocities[indY, indX];
        }

        /// <summary>
        /// Each component goes to its own file as raw 4-byte floats from BinaryWriter. Values are
        /// written row by row from the top row, columns left to right, with no header, so a reader
        /// must know the dimensions separately.
        /// </summary>
        public void ExportFLT(string filenameVX, string filenameVY)
        {
            // delete file if it exists
            File.Delete(filenameVX);
            // File.Delete does nothing for a missing file. Deleting first is what lets
            // FileMode.CreateNew below succeed, since CreateNew throws when the file already
            // exists.
            File.Delete(filenameVY);

            using (FileStream fileX = new FileStream(filenameVX, FileMode.CreateNew))
            {
                using (FileStream fileY = new FileStream(filenameVY, FileMode.CreateNew))
                    using (BinaryWriter writerX = new BinaryWriter(fileX))
                        using (BinaryWriter writerY = new BinaryWriter(fileY))
                        {
                            for (int i = 0; i < _velocities.GetLength(0); i++)
                            {
                                for (int j = 0; j < _velocities.GetLength(1); j++)
                                {
                                    writerX.Write(_velocities[i, j].X);
                                    writerY.Write(_velocities[i, j].Y);
                                }
                            }
                        }
            }




        }


    }
}
