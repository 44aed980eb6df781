using Utility;
using BitMiracle.LibTiff.Classic;

namespace TiffAssist
{
    /// <summary>
    /// Reader base class with methods safe for inheritance.
    /// </summary>
    public class TiffReaderBase : TiffBase
    {
        /// <summary>
        /// Constructor for the *Reader base class.
        /// </summary>
        /// <param name="filename">Filename of the tiff.</param>
        public TiffReaderBase(string filename) : base(filename, "r", false) { }

        /// <summary>
        /// Protected constructor for the *Writer base class.
        /// </summary>
        /// <param name="filename">Tiff filename.</param>
        /// <param name="mode">
        /// LibTiff mode. Must be specified.
        /// </param>
        /// <param name="deleteExistingFile">
        /// If true the existing tiff will be deleted before proceeding.
        /// If false the tiff should exist in the specified directory. True by default.
        /// </param>
        protected TiffReaderBase(string filename, string mode, bool deleteExistingFile = true) :
            base(filename, mode, deleteExistingFile)
        {
        }

        /// <summary>
        /// Re-exposes the protected base query publicly so readers can query any directory by
        /// number; writers instead hide it behind overloads bound to the current directory.
        /// </summary>
        public new int GetImageHeight(int DirectoryNumber)
        {
            return base.GetImageHeight(DirectoryNumber);
        }

        public new int GetImageWidth(int DirectoryNumber)
        {
            return base.GetImageWidth(DirectoryNumber);
        }

        public new int GetNumBitsPerSample(int DirectoryNumber)
        {
            return base.GetNumBitsPerSample(DirectoryNumber);
        }

        public new int GetNumSamplesPerPixel(int DirectoryNumber)
        {
            return base.GetNumSamplesPerPixel(DirectoryNumber);
        }

        public new int GetNumTiles(int DirectoryNumber)
        {
            return base.GetNumTiles(DirectoryNumber);
        }

        public new int GetNumTilesTall(int DirectoryNumber)
        {
            return base.GetNumTilesTall(DirectoryNumber);
        }

        public new int GetNumTilesWide(int DirectoryNumber)
        {
            return base.GetNumTilesWide(DirectoryNumber);
        }

        public new int GetTileHeight(int DirectoryNumber)
        {
            return base.GetTileHeight(DirectoryNumber);
        }

        public new int GetTileWidth(int DirectoryNumber)
        {
            return base.GetTileWidth(DirectoryNumber);
        }

        /// <summary>
        /// ValidWidth and ValidHeight report how much of the tile lies inside the image, which is
        /// less than the tile size for edge tiles.
        /// </summary>
        public new void GetValidRegion(int DirectoryNumber, int TileNumber, out int ValidWidth, out int ValidHeight)
        {
            base.GetValidRegion(DirectoryNumber, TileNumber, out ValidWidth, out ValidHeight);
        }
    }
}
