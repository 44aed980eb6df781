// Stand-in for the outside Geospatial library: IntegerTiffDataSource (Geospatial.Rasters.Classifications), a class-ID
// raster file read through GDALRaster, written from its callers.
using System;
using Geospatial.GDALAssist;
using Geospatial.Vectors;

namespace Geospatial.Rasters.Classifications
{
    /// <summary>A raster file of integer class IDs (band 1).</summary>
    public class IntegerTiffDataSource
    {
        public string Filename { get; }

        public IntegerTiffDataSource(string filename)
        {
            Filename = filename;
        }

        /// <summary>The grid at a pyramid level: level 0 is full resolution, each level above halves rows and columns.</summary>
        public Level PyramidLevel(int level) => new Level(this, level);

        public class Level
        {
            private readonly IntegerTiffDataSource _source;
            public int Index { get; }

            internal Level(IntegerTiffDataSource source, int index)
            {
                _source = source;
                Index = index;
            }

            /// <summary>Reads the level's IDs into memory; cells without data get 0 (no class).</summary>
            public IntegerRasterizer AsRasterizer()
            {
                using (var r = new GDALRaster(_source.Filename))
                {
                    var full = r.GetNativeRaster();
                    int factor = 1 << Index;
                    int cols = Math.Max(1, full.Cols / factor), rows = Math.Max(1, full.Rows / factor);
                    var rd = new RasterDefinition(full.UpperLeft, full.CellSize * full.Cols / cols, rows, cols);
                    var grid = new int[cols, rows];
                    r.ReadBand(1, 0, 0, full.Cols, full.Rows, cols, rows, grid);
                    double nd = r.GetNoData()[0];
                    var data = new int[(long)rows * cols];
                    for (int y = 0; y < rows; y++)
                        for (int x = 0; x < cols; x++)
                        {
                            int v = grid[x, y];
                            data[(long)y * cols + x] = !double.IsNaN(nd) && v == nd ? 0 : v;
                        }
                    return new IntegerRasterizer(new MemoryRaster<int>(rd, data, 0));
                }
            }
        }
    }

    /// <summary>Class IDs held in memory, resampled by nearest cell.</summary>
    public class IntegerRasterizer : IResample<int>, IHasValidExtent
    {
        private readonly MemoryRaster<int> _raster;
        internal IntegerRasterizer(MemoryRaster<int> raster) { _raster = raster; }

        public RasterDefinition RasterDefinition => _raster.RasterDefinition;
        public Extent ValidExtent => _raster.RasterDefinition.Extent;

        public void Resample(ResampleArgs args, ref int[] values) =>
            _raster.Resample(new ResampleArgs(args.Target, InterpolationMode.NearestNeighbor), ref values);
    }
}
