/*
 * Defines millimeters and inches of cumulative precipitation, each built from the matching Length
 * unit, whose name and parse strings it reuses. Millimeters is the base unit, so inches pass
 * through millimeters on the way to any target. Single values and float or double lists are
 * converted through BaseUnitType, which leaves list values of -9999 unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility.Units
{
    /// <summary>
    /// This may be a cumulative precipitation type, or for a given period. For example, a
    /// precipitation of 15 inches may mean 15 inches accumulated within a calendar year,
    /// or accumulated during a 24 hour period. It's your responsibility to know.
    /// </summary>
    public class CumulativePrecipitation : Precipitation
    {
        public override PrecipitationDataType DataType => PrecipitationDataType.Cumulative;
        public override Length VerticalUnits { get; }

        public const string DefaultDataTypeName = "cumulative";

        public static readonly CumulativePrecipitation Millimeters;
        public static readonly CumulativePrecipitation Inches;

        static CumulativePrecipitation()
        {
            // Reading Length.Millimeters and Length.Inches here runs Length's static
            // initialization first, so both units can take their names and variation arrays from
            // Length.
            Millimeters = new CumulativePrecipitation(Length.Millimeters, Length.Millimeters.ParseableStrings, null, null);
            // Inches go to millimeters by multiplying by 25.4 and come back by dividing: 2 in
            // becomes 50.8 mm, and 50.8 mm becomes 2 in.
            Inches = new CumulativePrecipitation(Length.Inches, Length.Inches.ParseableStrings,
                                                 mm => mm * 25.4,
                                                 inch => inch / 25.4);
        }

        private CumulativePrecipitation(Length len, string[] variations, Func<double, double> convertToBase,
                                        Func<double, double> convertFromBase) :
            base(len.Name, variations, convertToBase, convertFromBase)
        {
            VerticalUnits = len;
        }

        public double ConvertTo(CumulativePrecipitation t, double value) => BaseConvertTo(t, value);

        public List<float> ConvertTo(CumulativePrecipitation t, List<float> value) => BaseConvertTo(t, value);

        public List<double> ConvertTo(CumulativePrecipitation t, List<double> value) => BaseConvertTo(t, value);

        public static List<CumulativePrecipitation> GetAvailableTypes() => AvailableTypes.OfType<CumulativePrecipitation>().ToList();

        public static List<string> GetAvailableTypeNames() => AvailableTypes.OfType<CumulativePrecipitation>().Select(t => t.Name).ToList();

        /// <summary>
        /// Returns null for a null or empty string, or when no cumulative precipitation unit
        /// matches.
        /// </summary>
        public static CumulativePrecipitation TryParse(string precipUnits) => BaseParse<CumulativePrecipitation>(precipUnits);
    }
}
