/*
 * Typed TIFF reader for 8-bit byte samples, built on TiffReader.
 */
namespace TiffAssist
{
    public class ByteTiffReader : TiffReader<byte>
    {
        public ByteTiffReader(string filename) : base(filename)
        {
        }
    }

}
