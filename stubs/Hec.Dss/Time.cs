// Stand-in for the outside library Hec.Dss (HEC date and time text), written from its callers in
// RasMapperLib. HEC dates read like "08MAY1990", times like "11:15:50" or "1115"; hour 24
// is midnight at the end of the day.
using System;
using System.Globalization;

namespace Hec.Dss
{
    public static class Time
    {
        /// <summary>Writes dt as a HEC date ("14DEC2026") and time ("23:16:28"); midnight is 24:00:00 of the day before.</summary>
        public static void DateTimeToHecDateTime(DateTime dt, out string date, out string time)
        {
            DateTime day = dt;
            string clock = dt.ToString("HH:mm:ss", CultureInfo.InvariantCulture);
            if (dt.TimeOfDay == TimeSpan.Zero && dt > DateTime.MinValue)
            {
                day = dt.AddDays(-1);
                clock = "24:00:00";
            }
            date = day.ToString("ddMMMyyyy", CultureInfo.InvariantCulture).ToUpperInvariant();
            time = clock;
        }

        /// <summary>Reads "ddMMMyyyy" followed by an optional time (HH:mm[:ss[.fff]] or HHmm[ss]); false when the text is not one.</summary>
        public static bool TryConvertFromHecDateTime(string text, out DateTime dt)
        {
            dt = DateTime.MinValue;
            if (string.IsNullOrWhiteSpace(text))
                return false;
            string s = text.Trim();
            if (s.Length < 9 || !DateTime.TryParseExact(s.Substring(0, 9), "ddMMMyyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime day))
                return false;

            string clock = s.Substring(9).Trim().TrimStart(',').Trim();
            double millis = 0;
            int dot = clock.IndexOf('.');
            if (dot >= 0)
            {
                if (!double.TryParse("0" + clock.Substring(dot), NumberStyles.Float, CultureInfo.InvariantCulture, out double frac))
                    return false;
                millis = frac * 1000.0;
                clock = clock.Substring(0, dot);
            }
            clock = clock.Replace(":", "");
            if (clock.Length != 0 && clock.Length != 4 && clock.Length != 6)
                return false;
            int hours = 0, minutes = 0, seconds = 0;
            if (clock.Length >= 4 && !(int.TryParse(clock.Substring(0, 2), NumberStyles.None, CultureInfo.InvariantCulture, out hours)
                                      && int.TryParse(clock.Substring(2, 2), NumberStyles.None, CultureInfo.InvariantCulture, out minutes)))
                return false;
            if (clock.Length == 6 && !int.TryParse(clock.Substring(4, 2), NumberStyles.None, CultureInfo.InvariantCulture, out seconds))
                return false;
            if (hours > 24 || minutes > 59 || seconds > 59)
                return false;

            dt = day.AddHours(hours).AddMinutes(minutes).AddSeconds(seconds).AddMilliseconds(millis);
            return true;
        }
    }
}
