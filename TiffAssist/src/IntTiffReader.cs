/*
 * Reads TIFF files as int samples, with all behaviour coming from TiffReader<int>.
 */
namespace TiffAssist
{
    public class IntTiffReader : TiffReader<int>
    {
        public IntTiffReader(string TiffFileName) : base(TiffFileName) { }
    }
}
