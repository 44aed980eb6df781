// Stand-in for the outside Geospatial library, written from its callers: NLD would download National Levee
// Database layers. The service protocol is not part of this stand-in, so it says the download can't be done.
using System;
using System.Diagnostics;

namespace Geospatial.GDALAssist
{
    public static class NLD
    {
        /// <summary>
        /// Would download the centerlines, floodwalls and levee areas of the named tables into downloadDirectory
        /// as shapefiles in the projection of srsFilename. Not available here: throws NotSupportedException.
        /// </summary>
        public static void GetNLDLeveesSerial(string[] tableNames, string srsFilename, string downloadDirectory,
                                              ref string[] centerlineFilenames, ref string[] floodwallFilenames, ref string[] leveeAreaFilenames,
                                              Action<int> progress, Func<bool> cancel, Action<Process> setActiveProcess)
        {
            throw new NotSupportedException("Downloading from the National Levee Database is not available in this build.");
        }
    }
}
