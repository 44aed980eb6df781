/*
 * Reads TIFF files as long samples, with all behaviour coming from TiffReader<long>.
 */
namespace TiffAssist
{
    public class LongTiffReader : TiffReader<long>
    {
        public LongTiffReader(string filename) : base(filename) { }
    }

}
