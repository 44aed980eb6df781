// Stand-in for the outside Geospatial library, written from its callers: a set of GDAL rasters held open
// together, a per-file summary of their bands (count, times), and a reader of GDAL's printed progress.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.GDALAssist
{
    /// <summary>Rasters opened together, keyed by the name (file or connection string) they were opened with.</summary>
    public class GdalRasterCollection : IDisposable
    {
        public Dictionary<string, GDALRaster> Rasters { get; } = new Dictionary<string, GDALRaster>();

        /// <summary>Opens each name; names GDAL cannot open are reported and left out.</summary>
        public static GdalRasterCollection Open(IEnumerable<string> names, global::Utility.Progress.ProgressReporter progress)
        {
            var c = new GdalRasterCollection();
            var list = names.ToList();
            for (int i = 0; i < list.Count; i++)
            {
                if (c.Rasters.ContainsKey(list[i])) continue;
                try { c.Rasters.Add(list[i], new GDALRaster(list[i])); }
                catch (Exception ex) { progress?.ReportWarning("Could not open " + list[i] + ": " + ex.Message); }
                progress?.ReportProgress((int)(100.0 * (i + 1) / Math.Max(1, list.Count)));
            }
            return c;
        }

        /// <summary>Closes and drops the named rasters.</summary>
        public void RemoveRange(IEnumerable<string> names)
        {
            foreach (var n in names.ToList())
            {
                GDALRaster r;
                if (Rasters.TryGetValue(n, out r))
                {
                    r.Dispose();
                    Rasters.Remove(n);
                }
            }
        }

        public void Dispose()
        {
            foreach (var r in Rasters.Values) r.Dispose();
            Rasters.Clear();
        }
    }

    /// <summary>One raster of a collection: its band count and each band's valid time and forecast issue time.</summary>
    public class GdalRasterSummary
    {
        public string ConnectionString { get; private set; }
        public int BandCount { get; private set; }
        /// <summary>Valid time of each band; Date's default where the metadata gives none.</summary>
        public DateTime[] BandTimestamps { get; private set; }
        /// <summary>Forecast issue (reference) time of each band; Date's default where none.</summary>
        public DateTime[] ForecastIssueTimes { get; private set; }

        public static List<GdalRasterSummary> ParseCollection(GdalRasterCollection collection)
        {
            var result = new List<GdalRasterSummary>();
            foreach (var kv in collection.Rasters)
            {
                result.Add(new GdalRasterSummary
                {
                    ConnectionString = kv.Key,
                    BandCount = kv.Value.GetBandCount(),
                    BandTimestamps = BandTimes.ValidTimes(kv.Value),
                    ForecastIssueTimes = BandTimes.ReferenceTimes(kv.Value)
                });
            }
            return result;
        }
    }

    /// <summary>Reads percentages from the text GDAL's tools print as they work ("0...10...20...").</summary>
    public class GDALProgressTracker
    {
        private readonly System.Text.StringBuilder _digits = new System.Text.StringBuilder();
        private readonly Action<int> _report;

        public GDALProgressTracker() { }

        public GDALProgressTracker(Action<int> report) { _report = report; }

        /// <summary>The last percentage read.</summary>
        public int Progress { get; private set; }

        /// <summary>Feeds one character; gives the percentage when it completes one, else Nothing.</summary>
        public int? ParseGDALStdOut(char c)
        {
            if (char.IsDigit(c))
            {
                _digits.Append(c);
                // "100" is followed by " - done." rather than dots.
                if (_digits.ToString() == "100") return Complete();
                return null;
            }
            if (_digits.Length > 0) return Complete();
            return null;
        }

        private int? Complete()
        {
            int v;
            bool ok = int.TryParse(_digits.ToString(), out v);
            _digits.Clear();
            if (!ok || v < 0 || v > 100) return null;
            Progress = v;
            return v;
        }

        /// <summary>Feeds one character and passes a completed percentage on.</summary>
        public void ReportProgressChar(char c)
        {
            int? p = ParseGDALStdOut(c);
            if (p.HasValue) _report?.Invoke(p.Value);
        }
    }
}
