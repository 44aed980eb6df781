/*
 * Defines time units with seconds as the reference, since Seconds carries no conversion lambdas.
 * Helpers map those units to TimeSpan ticks and values, convert to and from Unix seconds, and
 * parse timestamps in the default format. The larger part builds date axes: DateAxis divides the
 * span by the desired tick count, and ClosestTick snaps that to the nearest entry from
 * PossibleTicks. NearestTarget then aligns the first tick to a round boundary through Nearest and
 * Add, and Add steps forward until the end time is passed. TryMakeDateAxis wraps DateAxis so a
 * failure returns false instead of throwing.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;

namespace Utility.Units {
    public class Time : BaseUnitType {
        /// <summary>
        /// Used both for CurrentDateFormatted output and as the only format
        /// TryParseFormattedDateTimes accepts, so changing it changes both.
        /// </summary>
        public const string DefaultDatetimeFormat = "yyyy-MM-dd HH:mm:ss";
        public const string DatetimeFormatSeconds = "yyyy-MMM-dd HH:mm:ss";
        public const string DatetimeFormatMinutes = "yyyy-MMM-dd HH:mm";
        public const string DatetimeFormatHours = "yyyy-MMM-dd HH:mm";
        public const string DatetimeFormatDays = "yyyy-MMM-dd";
        public const string DatetimeFormatMonths = "yyyy-MMM";
        public const string DatetimeFormatYears = "yyyy-MMM";

        /// <summary>
        /// Built without a DateTimeKind, so it is Unspecified; DateTime subtraction ignores Kind,
        /// so ConvertToUnixTime can subtract it from a UTC value.
        /// </summary>
        public static readonly DateTime UnixEpoch = new DateTime(1970, 1, 1);
       
        public static readonly Time Seconds = new Time("Second", new[] { "s", "sec", "secs", "seconds" });
        public static readonly Time Minutes = new Time("Minute", new[] { "m", "min", "mins", "minutes" }, min => min * 60.0, sec => sec / 60.0);
        public static readonly Time Hours = new Time("Hour", new[] { "hours", "hrs", "h" }, hr => hr * 60.0 * 60.0, sec => sec / 3600.0);
        public static readonly Time Days = new Time("Day", new[] { "days", "d" }, day => day * 24.0 * 60.0 * 60.0, sec => sec / 86400.0);

        #region Functions
        public static string CurrentDateFormatted() {
            return DateTime.Now.ToString(DefaultDatetimeFormat);
        }
        #endregion

        #region Initializers

        private Time(string name, string[] variations, Func<double, double> convertToBase = null, Func<double, double> convertFromBase = null)
            : base(name, variations, convertToBase, convertFromBase) { }

        #endregion Initializers

        
        #region Functions

        public double ConvertTo(Time t, double value) {
            return BaseConvertTo(t, value);
        }

        public static List<Time> GetAvailableTypes() {
            return AvailableTypes.OfType<Time>().ToList();
        }

        public static List<string> GetAvailableTypeNames() {
            return AvailableTypes.OfType<Time>().Select(t => t.Name).ToList();
        }

        public long Ticks {
            get { return TicksPerUnitTime(this); }
        }

        public static long TicksPerUnitTime(Time time) {
            // Casting to object makes each test a reference comparison against the four static
            // instances, so only those exact objects match and any other Time throws
            // NotImplementedException.
            if ((object)time == Seconds) {
                return TimeSpan.TicksPerSecond;
            } else if ((object)time == Minutes) {
                return TimeSpan.TicksPerMinute;
            } else if ((object)time == Hours) {
                return TimeSpan.TicksPerHour;
            } else if ((object)time == Days) {
                return TimeSpan.TicksPerDay;
            } else {
                throw new NotImplementedException();
            }
        }

        public double FromTimespan(TimeSpan ts) {
            return FromTimespan(this, ts);
        }

        /// <summary>
        /// Returns the TimeSpan's fractional total in the given unit, so 90 minutes in Hours is
        /// 1.5.
        /// </summary>
        public static double FromTimespan(Time time, TimeSpan ts) {
            if ((object)time == Seconds) {
                return ts.TotalSeconds;
            } else if ((object)time == Minutes) {
                return ts.TotalMinutes;
            } else if ((object)time == Hours) {
                return ts.TotalHours;
            } else if ((object)time == Days) {
                return ts.TotalDays;
            } else {
                throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Returns a time span for the value in this unit set.
        /// </summary>
        public TimeSpan ToTimespan(double value) {
            // Converts to days first and builds the span with TimeSpan.FromDays: 90 minutes
            // becomes 5400 seconds through the Minutes lambda, then 0.0625 days through the Days
            // lambda, giving 1:30:00.
            return TimeSpan.FromDays(ConvertTo(Time.Days, value));
        }
        #endregion Functions


        public static Time TryParse(string timeUnit) {
            return BaseParse<Time>(timeUnit);
        }

        public static long ConvertToUnixTime(DateTime dt) {
            // ToUniversalTime treats an Unspecified time as local. The cast to long truncates
            // fractional seconds toward zero, so 1.9 seconds after the epoch gives 1.
            return (long)(dt.ToUniversalTime() - UnixEpoch).TotalSeconds;

        }

        public static DateTime ConvertToLocalTime(long unixTime) {
            var date =  DateTimeOffset.FromUnixTimeSeconds(unixTime);
            return date.LocalDateTime;
        }

        public static DateTime[] TryParseFormattedDateTimes(IList<string> timeStrings) {
            DateTime[] ret = new DateTime[timeStrings.Count];
            for (int i = 0; i < timeStrings.Count; i++) {
                
                // A null format provider means the current culture is used. Each string that does
                // not match DefaultDatetimeFormat exactly becomes DateTime.MinValue, so the output
                // keeps the input's length and order.
                if (DateTime.TryParseExact(timeStrings[i], DefaultDatetimeFormat, null, System.Globalization.DateTimeStyles.None, out DateTime dt)){
                    ret[i] = dt;
                } else {
                    ret[i] = DateTime.MinValue;
                }
            }
            return ret;
        }

        #region DateTimeAxisProducer

        /// <summary>
        /// This the the most popular unit used - it is the one that will fit everything into the constrain of the ticks and flow back reasonably.
        /// </summary>
        /// <param name="value"></param>
        /// <param name="targetTickCount">tick count we are trying to shoot for</param>
        /// <param name="options"></param>
        /// <returns></returns>
        private static int TargetReasonable(float value, int targetTickCount, int[] options) {
            // Picks the option whose quotient value / option lies nearest the target count, and a
            // tie keeps the earlier option. Example: value 60, target 5 and options {1, 2, 5, 10,
            // 15} give 60, 30, 12, 6 and 4; 10 and 15 both miss by 1, so 10 is kept. An empty
            // options array fails at options[0].
            int bestOption = 0;
            float bestMatch = value / options[0];
            for (var i = 1; i < options.Length; i++) {
                float calc = value / options[i];
                if (System.Math.Abs(calc - targetTickCount) < System.Math.Abs(bestMatch - targetTickCount)) {
                    bestOption = i;
                    bestMatch = calc;
                }
            }

            return options[bestOption];
        }

        private static readonly int[] BestSeconds = new[] { 1, 2, 5, 10, 15 };
        private static readonly int[] BestMinutes = new[] { 1, 2, 5, 10, 15 };
        private static readonly int[] BestHours = new[] { 1, 2, 3, 6, 12 };
        private static readonly int[] BestDays = new[] { 1, 2, 5, 10 };
        private static readonly int[] BestMonths = new[] { 1, 2, 3, 4, 6 };
        private static readonly int[] BestYears = new[] { 1, 2, 5, 10, 25, 50, 100, 200, 500, 1000 };

        private enum DateAxisInterval {
            Seconds,
            Minutes,
            Hours,
            Days,
            Months,
            Years,
        }

        /// <summary>
        /// Rebuilt on every call. Months are approximated as 30 days and years as 365 days, which
        /// keeps the list ordered from 1 second up to 1000 years, so ClosestTick's tie rule favors
        /// the smaller span.
        /// </summary>
        private static List<Tuple<int, DateAxisInterval, TimeSpan>> PossibleTicks() {
            List<Tuple<int, DateAxisInterval, TimeSpan>> possible = new List<Tuple<int, DateAxisInterval, TimeSpan>>();

            for (int i = 0; i < BestSeconds.Length; i++) {
                int specific = BestSeconds[i];
                possible.Add(new Tuple<int, DateAxisInterval, TimeSpan>(specific, DateAxisInterval.Seconds, TimeSpan.FromSeconds(specific)));
            }

            for (int i = 0; i < BestMinutes.Length; i++) {
                int specific = BestMinutes[i];
                possible.Add(new Tuple<int, DateAxisInterval, TimeSpan>(specific, DateAxisInterval.Minutes, TimeSpan.FromMinutes(specific)));
            }

            for (int i = 0; i < BestHours.Length; i++) {
                int specific = BestHours[i];
                possible.Add(new Tuple<int, DateAxisInterval, TimeSpan>(specific, DateAxisInterval.Hours, TimeSpan.FromHours(specific)));
            }

            for (int i = 0; i < BestDays.Length; i++) {
                int specific = BestDays[i];
                possible.Add(new Tuple<int, DateAxisInterval, TimeSpan>(specific, DateAxisInterval.Days, TimeSpan.FromDays(specific)));
            }

            for (int i = 0; i < BestMonths.Length; i++) {
                int specific = BestMonths[i];
                possible.Add(new Tuple<int, DateAxisInterval, TimeSpan>(specific, DateAxisInterval.Months, TimeSpan.FromDays(specific * 30)));
            }

            for (int i = 0; i < BestYears.Length; i++) {
                int specific = BestYears[i];
                possible.Add(new Tuple<int, DateAxisInterval, TimeSpan>(specific, DateAxisInterval.Years, TimeSpan.FromDays(specific * 365)));
            }


            return possible;
        }



        private static DateTime Add(DateTime dt, int value, DateAxisInterval interval) {
            if (interval == DateAxisInterval.Seconds) {
                return dt.AddSeconds(value);
            } else if (interval == DateAxisInterval.Minutes) {
                return dt.AddMinutes(value);
            } else if (interval == DateAxisInterval.Hours) {
                return dt.AddHours(value);
            } else if (interval == DateAxisInterval.Days) {
                return dt.AddDays(value);
            } else if (interval == DateAxisInterval.Months) {
                // Months are counted from zero so Floor can carry into years in both directions.
                // November plus 3 gives 10 + 3 = 13, which is one year and month index 1, so
                // February of the next year. January minus 1 gives -1, which is Floor(-1/12) = -1
                // year and index 11, so December of the previous year.
                int monthsToAdd = dt.Month - 1 + value;
                int yearsToAdd = (int)System.Math.Floor(monthsToAdd / 12.0);
                int newMonthsToAdd = monthsToAdd - yearsToAdd * 12;
                newMonthsToAdd++;
                // The day, hour, minute and second are copied unchanged. A day the target month
                // lacks, such as the 31st moved into April, makes the DateTime constructor throw.
                return new DateTime(dt.Year + yearsToAdd, newMonthsToAdd, dt.Day, dt.Hour, dt.Minute, dt.Second);
            } else if (interval == DateAxisInterval.Years) {
                return new DateTime(dt.Year + value, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second);
            }
            return dt;

        }

        /// <summary>
        /// Rounds a time to the nearest multiple of value in the given interval after dropping all
        /// smaller parts; halves round up.
        /// </summary>
        private static DateTime Nearest(DateTime dt, int value, DateAxisInterval interval) {

            int RoundUp(int amt, int mod) {
                return (amt / mod + 1) * mod;
            }

            int RoundDown(int amt, int mod) {
                return (amt / mod) * mod;
            }

            // Half or more of modBase rounds up and less rounds down: Round(37, 15) has remainder
            // 7, below 7.5, so it gives 30, while Round(38, 15) gives 45.
            int Round(int amt, int modBase) {
                int remainder = amt % modBase;
                if (remainder == 0) {
                    return amt;
                } else if (remainder >= (modBase / 2.0f)) {
                    return RoundUp(amt, modBase);
                } else {
                    return RoundDown(amt, modBase);
                }
            }

            if (interval == DateAxisInterval.Seconds) {
                // Sub-second ticks are removed first, so 10:00:37.4 with value 15 truncates to
                // 10:00:37 and then moves back 7 seconds to 10:00:30. A rounded result of 60 rolls
                // into the next minute through AddSeconds.
                dt = dt.AddTicks(-(dt.Ticks % TimeSpan.TicksPerSecond));
                int curSecond = dt.Second;
                int roundBy = (Round(curSecond, value) - curSecond);
                return dt.AddSeconds(roundBy);
            } else if (interval == DateAxisInterval.Minutes) {
                dt = dt.AddTicks(-(dt.Ticks % TimeSpan.TicksPerMinute));
                int curMinute = dt.Minute;
                int roundBy = (Round(curMinute, value) - curMinute);
                return dt.AddMinutes(roundBy);
            } else if (interval == DateAxisInterval.Hours) {
                dt = dt.AddTicks(-(dt.Ticks % TimeSpan.TicksPerHour));
                int curHour = dt.Hour;
                int roundBy = (Round(curHour, value) - curHour);
                return dt.AddHours(roundBy);
            } else if (interval == DateAxisInterval.Days) {
                // Date drops the time of day. Rounding the day of month can give 0, for example
                // day 2 with value 5, which AddDays turns into the last day of the previous month.
                dt = dt.Date;
                int curDay = dt.Day;
                int roundBy = (Round(curDay, value) - curDay);
                return dt.AddDays(roundBy);
            } else if (interval == DateAxisInterval.Months) {
                // Rounds the 1-based month number, then adds one and starts the tick on the first
                // of that month. May with value 3 rounds to 6 and starts July 1. December with
                // value 6 gives 13, which wraps to January of the next year.
                int curMonth = Round(dt.Month, value);
                curMonth++;
                if (curMonth > 12) {
                    return new DateTime(dt.Year + 1, curMonth - 12, 1);
                }
                return new DateTime(dt.Year, curMonth, 1);
            } else if (interval == DateAxisInterval.Years) {
                int curYear = Round(dt.Year, value);

                return new DateTime(curYear, 1, 1);
            }
            return dt;

        }

        /// <summary>
        /// Turns the rounded time into a bound. With findSmaller set, a rounded time after dt is
        /// stepped back one unit, so the result is at or before dt. Otherwise a rounded time before
        /// dt is stepped forward, so the result is at or after dt.
        /// </summary>
        private static DateTime NearestTarget(DateTime dt, int value, DateAxisInterval interval, bool findSmaller) {
            var nearestHour = Nearest(dt, value, interval);
            if (findSmaller) {
                if (nearestHour > dt) {
                    return Add(nearestHour, -value, interval);
                }
            } else {
                if (nearestHour < dt) {
                    return Add(nearestHour, value, interval);
                }
            }
            return nearestHour;
        }

        /// <summary>
        /// Compares each candidate by total hours and keeps the first one with the strictly
        /// smallest difference, so a tie goes to the shorter span. The out values are the step
        /// count, its interval and its approximate span.
        /// </summary>
        private static void ClosestTick(TimeSpan ts, out DateAxisInterval interval, out int value, out TimeSpan approxTS) {

            var possible = PossibleTicks();

            double closestMatchDif = double.MaxValue;
            Tuple<int, DateAxisInterval, TimeSpan> match = null;
            foreach (var option in possible) {
                var diff = System.Math.Abs(option.Item3.TotalHours - ts.TotalHours);
                if (diff < closestMatchDif) {
                    match = option;
                    closestMatchDif = diff;
                }
            }

            interval = match.Item2;
            value = match.Item1;
            approxTS = match.Item3;
        }

        /// <summary>
        /// Creates a DateTime axis where major ticks are labelled and minor ticks are
        /// just there to break up the axis with no label.  All have the same style tick.
        ///
        /// Desired major ticks is a suggestion, as the axis is tried to make nice around dates.  If desired == 6, it might
        /// end up as 7 (6 + 1 on the fencepost).
        /// </summary>
        public static void DateAxis(DateTime startTime, DateTime endTime, int desiredMajorTicks, bool spanWindow, out DateTime[] majorTicks, out DateTime[] minorTicks, out string[] majorTickLabels) {
            const int minorToMajor = 5; //amount more minor ticks than major

            // Equal or reversed bounds throw here, and TryMakeDateAxis turns that into a false
            // return.
            if (endTime <= startTime) {
                throw new Exception("endTime must be greater than startTime");
            }

            TimeSpan total = endTime - startTime;

            // A desiredMajorTicks of zero makes the span infinite, and TimeSpan.FromHours then
            // throws an OverflowException. Example: a one-day range with 6 desired ticks asks for
            // 4 hours; 3 hours is 1 hour off and 6 hours is 2 hours off, so the major step is 3
            // hours.
            ClosestTick(TimeSpan.FromHours(total.TotalHours / desiredMajorTicks), out DateAxisInterval majorHourCountMod, out var adjMajorValue, out TimeSpan majorTS);

            // The minor step targets a fifth of the snapped major span, not the raw one. A 3-hour
            // major span gives 36 minutes; 15 minutes is 0.35 hours off and 1 hour is 0.4 hours
            // off, so minor ticks fall every 15 minutes.
            ClosestTick(TimeSpan.FromHours(majorTS.TotalHours / minorToMajor), out DateAxisInterval minorHourCountMod, out var adjMinorValue, out TimeSpan minorTS);

            // With spanWindow set, the first major tick is at or before startTime; otherwise it is
            // at or after startTime. Minor ticks always start at or after that first major tick.
            DateTime sTime = NearestTarget(startTime, adjMajorValue, majorHourCountMod, spanWindow);
            DateTime minorTime = NearestTarget(sTime, adjMinorValue, minorHourCountMod, false);

            var labelledAx = new List<DateTime>();
            var noLabelAx = new List<DateTime>();
            var labels = new List<string>();

            //FOR MAJOR TICKS
            string majorFormat = DTFormat(majorHourCountMod);

            //add first tick regardless - it breaks the loop
            labelledAx.Add(sTime);
            labels.Add(sTime.ToString(majorFormat));

            // A tick equal to endTime is still added, and the first tick past endTime is kept only
            // with spanWindow. The one-day example at 3-hour steps yields nine ticks from 00:00
            // through 24:00, plus 03:00 of the next day when spanWindow is set.
            while (true) {
                sTime = Add(sTime, adjMajorValue, majorHourCountMod);
                if (sTime > endTime) {
                    if (spanWindow) {
                        labelledAx.Add(sTime);
                        labels.Add(sTime.ToString(majorFormat));
                    }
                    break;
                } else {
                    labelledAx.Add(sTime);
                    labels.Add(sTime.ToString(majorFormat));
                }
            }

            //FOR MINOR TICKS

            noLabelAx.Add(minorTime);
            // Same rule as the major loop, but stepping by the minor interval on its own, so minor
            // ticks are not forced to coincide with major ones.
            while (true) {
                minorTime = Add(minorTime, adjMinorValue, minorHourCountMod);
                if (minorTime > endTime) {
                    if (spanWindow) {
                        noLabelAx.Add(minorTime);
                    }
                    break;
                } else {
                    noLabelAx.Add(minorTime);
                }
            }

            majorTicks = labelledAx.ToArray();
            majorTickLabels = labels.ToArray();
            minorTicks = noLabelAx.ToArray();
        }

        /// <summary>
        /// Catches every exception from DateAxis, including invalid ranges and constructor failures
        /// in Add, and reports it as false with all three outputs set to null.
        /// </summary>
        public static bool TryMakeDateAxis(DateTime startTime, DateTime endTime, int desiredMajorTicks, bool spanWindow, out DateTime[] majorTicks, out DateTime[] minorTicks, out string[] majorTickLabels) {
            try {
                DateAxis(startTime, endTime, desiredMajorTicks, spanWindow, out majorTicks, out minorTicks, out majorTickLabels);
                return true;
            } catch {
                majorTicks = null;
                minorTicks = null;
                majorTickLabels = null;
                return false;
            }
        }

        /// <summary>
        /// Picks the label format for the major interval. Minutes and hours share the hour format,
        /// which shows minutes too, and an interval outside the enum gives an empty format.
        /// </summary>
        private static string DTFormat(DateAxisInterval interval) {
            if (interval == DateAxisInterval.Seconds) {
                return DatetimeFormatSeconds;
            } else if (interval == DateAxisInterval.Minutes) {
                return DatetimeFormatHours;
            } else if (interval == DateAxisInterval.Hours) {
                return DatetimeFormatHours;
            } else if (interval == DateAxisInterval.Days) {
                return DatetimeFormatDays;
            } else if (interval == DateAxisInterval.Months) {
                return DatetimeFormatMonths;
            } else if (interval == DateAxisInterval.Years) {
                return DatetimeFormatYears;
            }
            return "";
        }

        #endregion DateTimeAxisProducer
    }
}
