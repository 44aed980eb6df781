// Stand-in for the outside Geospatial library, written from its callers: GDALSetup registers GDAL's
// drivers (libgdal.so.32) and points GDAL at its data files.
using System;
using System.IO;

namespace Geospatial.GDALAssist
{
    public static class GDALSetup
    {
        private static readonly object _lock = new object();
        private static readonly string[] _resampleNames = { "near", "bilinear", "cubic", "cubicspline", "lanczos", "average", "mode" };
        private static readonly string[] _resampleLabels = { "Nearest Neighbor", "Bilinear", "Cubic", "Cubic Spline", "Lanczos", "Average", "Mode" };

        public static bool IsInitialized { get; private set; }

        /// <summary>
        /// Sets GDAL up from the GDAL folder beside the program: its data folders (share/gdal, share/proj
        /// or gdal-data, proj) are used when present, otherwise the system's. Then every driver is registered.
        /// </summary>
        public static void InitializeMultiplatform(string gdalFolder)
        {
            lock (_lock)
            {
                if (!string.IsNullOrEmpty(gdalFolder) && Directory.Exists(gdalFolder))
                {
                    string data = FirstExisting(gdalFolder, Path.Combine("share", "gdal"), "gdal-data", "gdal_data");
                    if (data != null) Gdal.CPLSetConfigOption("GDAL_DATA", data);
                    string proj = FirstExisting(gdalFolder, Path.Combine("share", "proj"), "proj", "projlib");
                    if (proj != null)
                    {
                        Environment.SetEnvironmentVariable("PROJ_LIB", proj);
                        Environment.SetEnvironmentVariable("PROJ_DATA", proj);
                    }
                    string plugins = FirstExisting(gdalFolder, Path.Combine("lib", "gdalplugins"), "gdalplugins");
                    if (plugins != null) Gdal.CPLSetConfigOption("GDAL_DRIVER_PATH", plugins);
                }
                Gdal.GDALAllRegister();
                if (Gdal.GDALGetDriverCount() == 0)
                    throw new InvalidOperationException("GDAL registered no drivers.");
                IsInitialized = true;
            }
        }

        /// <summary>Same as InitializeMultiplatform; the flag asks for the folder's data files to be used, which is always done.</summary>
        public static void Initialize(string gdalFolder, bool setEnvironment)
        {
            InitializeMultiplatform(gdalFolder);
        }

        /// <summary>Makes sure the drivers are registered even when no program set GDAL up.</summary>
        internal static void EnsureRegistered()
        {
            if (IsInitialized) return;
            lock (_lock)
            {
                if (IsInitialized) return;
                Gdal.GDALAllRegister();
                IsInitialized = true;
            }
        }

        /// <summary>Resampling method names as gdalwarp takes them (-r); the first is the default.</summary>
        public static string[] ResamplingMethodNames() => (string[])_resampleNames.Clone();

        /// <summary>Display labels, in the order of ResamplingMethodNames.</summary>
        public static string[] ResamplingMethodLabels() => (string[])_resampleLabels.Clone();

        private static string FirstExisting(string root, params string[] subs)
        {
            foreach (var s in subs)
            {
                string p = Path.Combine(root, s);
                if (Directory.Exists(p)) return p;
            }
            return null;
        }
    }
}
