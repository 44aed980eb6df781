using System;
using System.IO;
using Geospatial.GDALAssist;
using TiffAssist;

namespace RasProcess.Tests
{
    /// <summary>
    /// A scratch folder per test class, with the small input files the commands read, made through the
    /// project's own writers.
    /// </summary>
    public class Inputs : IDisposable
    {
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "rasprocesstest_" + Guid.NewGuid().ToString("N"));

        public Inputs()
        {
            Directory.CreateDirectory(Dir);
            GDALSetup.InitializeMultiplatform(Path.Combine(ProgramRunner.BinFolder, "GDAL"));
        }

        public string PathOf(string name) => Path.Combine(Dir, name);

        /// <summary>
        /// A tiled float GeoTIFF (TiffAssist) of cols x rows cells valued f(row, col), placed at (left, top) with
        /// square cells and the projection given (GDALAssist.Metadata), the way TerrainComputable writes its own.
        /// </summary>
        public string GeoTiff(string name, int cols, int rows, Func<int, int, float> f, Projection projection,
                              double left = 500000, double top = 4000000, double cellSize = 10)
        {
            string file = PathOf(name);
            FloatTiffWriter.Write(file, cols, rows, f, new TiffMetadata<float>(-9999, RoundTo.None));
            Metadata.SetLocationInfo(file, left, top, cellSize);
            Metadata.SetProjectionInfo(file, projection);
            return file;
        }

        public void Dispose()
        {
            try { Directory.Delete(Dir, true); } catch { }
        }
    }
}
