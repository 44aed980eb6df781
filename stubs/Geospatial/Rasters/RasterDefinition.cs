// Stand-in for the outside Geospatial library: Geospatial.Rasters.RasterDefinition, written from its callers.
using System;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    /// <summary>The grid of a raster: upper-left corner, square cell size, rows and columns.</summary>
    public class RasterDefinition
    {
        public Point UpperLeft { get; }
        public double CellSize { get; }
        public int Rows { get; }
        public int Cols { get; }

        /// <summary>Cell size comes before rows and columns.</summary>
        public RasterDefinition(Point upperLeft, double cellSize, int rows, int cols)
        {
            UpperLeft = new Point(upperLeft.X, upperLeft.Y);
            CellSize = cellSize;
            Rows = rows;
            Cols = cols;
        }

        /// <summary>A grid of rows x cols over the extent; the cell size is taken from the width.</summary>
        public RasterDefinition(Extent extent, int rows, int cols)
            : this(extent.UpperLeft, extent.Width / cols, rows, cols) { }

        public Extent Extent => new Extent(UpperLeft.X, UpperLeft.X + Cols * CellSize, UpperLeft.Y - Rows * CellSize, UpperLeft.Y);

        public long CellCount => (long)Rows * Cols;

        /// <summary>True when the grid has cells and a positive finite cell size.</summary>
        public bool IsValid => Rows > 0 && Cols > 0 && CellSize > 0 && !double.IsInfinity(CellSize) && !double.IsNaN(CellSize);

        /// <summary>Column of the cell holding x (may be outside 0..Cols-1).</summary>
        public int Col(double x) => (int)Math.Floor((x - UpperLeft.X) / CellSize);

        /// <summary>Row of the cell holding y (may be outside 0..Rows-1).</summary>
        public int Row(double y) => (int)Math.Floor((UpperLeft.Y - y) / CellSize);

        public bool TryGetCell(double x, double y, out int row, out int col)
        {
            row = Row(y);
            col = Col(x);
            return row >= 0 && row < Rows && col >= 0 && col < Cols;
        }

        public Point CellCenter(int row, int col) =>
            new Point(UpperLeft.X + (col + 0.5) * CellSize, UpperLeft.Y - (row + 0.5) * CellSize);

        public override bool Equals(object obj) =>
            obj is RasterDefinition o && o.Rows == Rows && o.Cols == Cols && o.CellSize == CellSize &&
            o.UpperLeft.X == UpperLeft.X && o.UpperLeft.Y == UpperLeft.Y;

        public override int GetHashCode() => Rows ^ (Cols << 16) ^ CellSize.GetHashCode();
    }
}
