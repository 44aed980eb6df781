/*
 * Ways precipitation values are expressed: rates over a period, instantaneous rates, or cumulative
 * totals.
 */
using System.Diagnostics.CodeAnalysis;

namespace Utility.Units
{
	[SuppressMessage("StyleCop.CSharp.DocumentationRules", "SA1602:EnumerationItemsMustBeDocumented", Justification = "Reviewed. Suppression is OK here.")]
	public enum PrecipitationDataType
	{
		/// <summary>
		/// This is the zero value, so an unset field reads as Unknown.
		/// </summary>
		Unknown,
		PeriodAverageRate,
		InstantaneousRate,
		PeriodCumulative,
		Cumulative
	}
}
