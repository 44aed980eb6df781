/*
 * Typed TIFF reader for 64-bit floating-point samples, built on TiffReader.
 */
namespace TiffAssist
{
    public class DoubleTiffReader : TiffReader<double>
    {
        public DoubleTiffReader(string filename) : base(filename)
        {
        }
    }
}
