/*
 * Pairs a start and end time, using DateTime.MinValue to mark an unset bound.
 */
using System;

namespace Utility
{
	public class DateTimeRange
	{
		public static readonly DateTime NullDateTime = DateTime.MinValue;

		public DateTime Start { get; set; } = NullDateTime;

		public DateTime End { get; set; } = NullDateTime;

		/// <summary>
		/// Computed even when a bound is unset or End precedes Start, so the span can be negative.
		/// </summary>
		public TimeSpan Range => End - Start;

		public bool IsSet => Start != NullDateTime && End != NullDateTime;

		public bool IsInstant => Start == End && Start != NullDateTime;

		public bool IsValid => IsSet && Start <= End;

		public DateTimeRange() { }

		public DateTimeRange(DateTime startDt, DateTime endDt)
		{
			Start = startDt;
			End = endDt;
		}
	}
}
