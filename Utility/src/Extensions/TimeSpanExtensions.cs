/*
 * Formats a TimeSpan in its largest unit that exceeds one, and adds a value in a chosen time unit
 * to a DateTime.
 */
using System;

namespace Utility.Extensions
{
	public static class TimeSpanExtensions
	{
		public static string ToPrettyString(this TimeSpan ts)
		{
			// The tests are strict, so 90 seconds gives "1.5m" and exactly one hour gives "60m";
			// ToString uses the current culture's decimal separator.
			if (ts.TotalHours > 1.0)
			{
				return System.Math.Round(ts.TotalHours, 2).ToString() + "h";
			}

			if (ts.TotalMinutes > 1.0)
			{
				return System.Math.Round(ts.TotalMinutes, 2).ToString() + "m";
			}

			if (ts.TotalSeconds > 1.0)
			{
				return System.Math.Round(ts.TotalSeconds, 2).ToString() + "s";
			}

			return System.Math.Round(ts.TotalMilliseconds).ToString() + "ms";
		}

		public static DateTime AddUnits(this DateTime input, Units.Time timeUnits, double timeValue)
		{
			if (timeUnits == Units.Time.Seconds)
			{
				return input.AddSeconds(timeValue);
			}
			else if (timeUnits == Units.Time.Minutes)
			{
				return input.AddMinutes(timeValue);
			}
			else if (timeUnits == Units.Time.Hours)
			{
				return input.AddHours(timeValue);
			}
			else if (timeUnits == Units.Time.Days)
			{
				return input.AddDays(timeValue);
			}

			// Any unit other than seconds, minutes, hours or days throws.
			throw new NotImplementedException();
		}

	}
}
