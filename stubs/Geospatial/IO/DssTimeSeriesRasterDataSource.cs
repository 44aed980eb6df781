// Stand-in for the outside Geospatial library, written from its callers in RasMapperLib.
// Gridded DSS time series need a DSS reader, which can't be had here (see stubs/Hec.Dss): opening one says so.
using System;
using Geospatial.Rasters;
using Hec.Dss;

namespace Geospatial.IO
{
    /// <summary>The grids of one DSS pathname, one band per time.</summary>
    public class DssTimeSeriesRasterDataSource
    {
        public DssTimeSeriesRasterDataSource(string filename, string path, bool keepAllInMemory)
        {
            throw new DssNotAvailableException(filename);
        }

        public int ProfileCount => throw new DssNotAvailableException("");

        public Grid GetGrid(int index) => throw new DssNotAvailableException("");

        public void UseReader(Action<DssReader> action) => throw new DssNotAvailableException("");

        public ITimeSeriesRaster<float> AsTimeSeriesRasterizer => throw new DssNotAvailableException("");
    }
}
