// Stand-in for the outside Geospatial library: GdalBandedRaster (Geospatial.GDALAssist), the bands of a raster file
// read through GDALRaster as a BandedRaster, written from its callers.
using System;
using Geospatial.Rasters;

namespace Geospatial.GDALAssist
{
    /// <summary>Every band of a GDAL-readable raster, read when first asked for.</summary>
    public class GdalBandedRaster<T> : BandedRaster<T> where T : struct
    {
        private readonly string _filename;
        private readonly int _bandCount;
        private readonly object _lock = new object();
        private int _lastIndex = -1;
        private T[] _last;

        public GdalBandedRaster(string filename) : this(Open(filename), true) { }

        /// <summary>The raster is only read for its layout here; bands are read later from its file.</summary>
        public GdalBandedRaster(GDALRaster raster) : this(raster, false) { }

        private GdalBandedRaster(GDALRaster raster, bool dispose)
            : base(raster.GetNativeRaster(), NoDataOf(raster))
        {
            try
            {
                _filename = raster.Filename;
                _bandCount = raster.GetBandCount();
            }
            finally
            {
                if (dispose) raster.Dispose();
            }
        }

        private static GDALRaster Open(string filename) => new GDALRaster(filename);

        private static T? NoDataOf(GDALRaster raster)
        {
            var nd = raster.GetNoData();
            if (nd.Length == 0 || double.IsNaN(nd[0])) return null;
            return Num<T>.FromD(nd[0]);
        }

        public override int ProfileCount => _bandCount;

        /// <summary>Values of band index + 1 (GDAL counts bands from 1). Only the band read last is kept.</summary>
        public override T[] GetBand(int index)
        {
            lock (_lock)
            {
                if (index == _lastIndex) return _last;
                T[] values = null;
                using (var r = new GDALRaster(_filename)) r.ReadBand(index + 1, ref values);
                _last = values;
                _lastIndex = index;
                return values;
            }
        }
    }
}

namespace Geospatial.Rasters
{
    /// <summary>A banded raster with one time per band.</summary>
    public class RasterTimeSeries : TimeSeriesRaster<float>
    {
        public RasterTimeSeries(BandedRaster<float> bands, System.Collections.Generic.IList<DateTime> times)
            : base(bands, times, null, null) { }
    }
}
