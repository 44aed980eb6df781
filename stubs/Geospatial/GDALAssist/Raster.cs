// Stand-in for the outside Geospatial library, written from its callers: Raster's resampling methods (GDAL's
// RasterIO resampling, in GDAL's order) and BandTimes, which reads the time of each band from GDAL metadata.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Geospatial.GDALAssist
{
    public class Raster
    {
        /// <summary>GDAL's RasterIO resampling methods, numbered as GDAL numbers them.</summary>
        public enum GROA_GROIK_ResampleMethod
        {
            nearest = 0,
            bilinear = 1,
            cubic = 2,
            cubicspline = 3,
            lanczos = 4,
            average = 5,
            mode = 6
        }

        /// <summary>The gdalwarp name (-r) of a method.</summary>
        internal static string Name(GROA_GROIK_ResampleMethod method)
        {
            return method == GROA_GROIK_ResampleMethod.nearest ? "near" : method.ToString();
        }
    }

    /// <summary>Reads band times from GDAL metadata: "Timestamp" items, GRIB valid/reference times and netCDF time values.</summary>
    internal static class BandTimes
    {
        private static readonly string[] _stampFormats =
        {
            "ddMMMyyyy HH:mm:ss", "ddMMMyyyy HH:mm:ss.fff", "ddMMMyyyy HHmm", "ddMMMyyyy:HHmm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-ddTHH:mm:ss",
            "yyyy-MM-ddTHH:mm:ssZ", "yyyyMMddHHmm", "yyyyMMdd HH:mm"
        };

        public static DateTime[] ValidTimes(GDALRaster r) => Times(r, "GRIB_VALID_TIME");

        public static DateTime[] ReferenceTimes(GDALRaster r) => Times(r, "GRIB_REF_TIME");

        private static DateTime[] Times(GDALRaster r, string gribKey)
        {
            int n = r.GetBandCount();
            var result = new DateTime[n];
            Dictionary<string, string> dsMeta = r.GetMetadataDictionary("");
            for (int b = 1; b <= n; b++)
            {
                var md = r.GetMetadataDictionary(b, "");
                string v;
                DateTime t;
                if (gribKey == "GRIB_VALID_TIME" && md.TryGetValue("Timestamp", out v) && TryStamp(v, out t)) result[b - 1] = t;
                else if (md.TryGetValue(gribKey, out v) && TryEpochSeconds(v, out t)) result[b - 1] = t;
                else if (gribKey == "GRIB_VALID_TIME" && md.TryGetValue("NETCDF_DIM_time", out v) && TryNetCdf(v, dsMeta, out t)) result[b - 1] = t;
            }
            return result;
        }

        public static bool TryStamp(string s, out DateTime t)
        {
            s = s.Trim();
            if (DateTime.TryParseExact(s, _stampFormats, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out t))
                return true;
            return false;
        }

        private static bool TryEpochSeconds(string s, out DateTime t)
        {
            t = default(DateTime);
            string num = new string(s.Trim().TakeWhile(c => char.IsDigit(c) || c == '-').ToArray());
            long secs;
            if (!long.TryParse(num, NumberStyles.Integer, CultureInfo.InvariantCulture, out secs)) return false;
            t = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddSeconds(secs);
            return true;
        }

        // netCDF: the value counts units given in "time#units", e.g. "hours since 1970-01-01 00:00:00".
        private static bool TryNetCdf(string value, Dictionary<string, string> dsMeta, out DateTime t)
        {
            t = default(DateTime);
            string units;
            double v;
            if (!dsMeta.TryGetValue("time#units", out units) ||
                !double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out v)) return false;
            int since = units.IndexOf(" since ", StringComparison.OrdinalIgnoreCase);
            if (since < 0) return false;
            string unit = units.Substring(0, since).Trim().ToLowerInvariant();
            DateTime origin;
            if (!DateTime.TryParse(units.Substring(since + 7).Trim().Replace(" UTC", ""), CultureInfo.InvariantCulture,
                                   DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out origin)) return false;
            switch (unit)
            {
                case "seconds": case "second": case "s": t = origin.AddSeconds(v); return true;
                case "minutes": case "minute": case "min": t = origin.AddMinutes(v); return true;
                case "hours": case "hour": case "h": t = origin.AddHours(v); return true;
                case "days": case "day": case "d": t = origin.AddDays(v); return true;
                default: return false;
            }
        }
    }
}
