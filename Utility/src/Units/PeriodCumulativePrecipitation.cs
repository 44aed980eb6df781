/*
 * Defines precipitation depth units accumulated over a period, with millimeters as the reference
 * unit because they carry no conversion lambdas. The instances are built in a static constructor
 * so the millimeter spellings can be extended before construction. Conversions, parsing and
 * listings defer to the inherited base methods, filtered to this class.
 */
using System.Collections.Generic;
using System.Linq;

namespace Utility.Units {
    public class PeriodCumulativePrecipitation : Precipitation {
        #region Static Fields and Properties
        public const string DefaultDataTypeName = "per-cum";

        public static readonly PeriodCumulativePrecipitation Millimeters;
        public static readonly PeriodCumulativePrecipitation Inches;

        /// <summary>
        /// Inches is created before Millimeters, and each takes its display name from the given
        /// Length, so the names are "in" and "mm".
        /// </summary>
        static PeriodCumulativePrecipitation() {
            Inches = new PeriodCumulativePrecipitation(Length.Inches, Length.Inches.ParseableStrings, mm => mm * 25.4 , inch => inch / 25.4);
            // ToList makes a new list, so the extra spellings leave the parse strings of
            // Length.Millimeters itself unchanged.
            var mmOptions = Length.Millimeters.ParseableStrings.ToList();
            // One kilogram of water per square meter is a depth of one millimeter, so these
            // mass-per-area spellings parse as Millimeters.
            mmOptions.Add("[kg/m^2]");
            mmOptions.Add("[kg/(m^2)]");
            mmOptions.Add("kg/m^2");
            Millimeters = new PeriodCumulativePrecipitation(Length.Millimeters, mmOptions.ToArray());
        }
        #endregion Static Fields and Properties



        public override PrecipitationDataType DataType {
            get {
                return PrecipitationDataType.PeriodCumulative;
            }
        }

        public override Length VerticalUnits { get; }

        #region Initializers
        private PeriodCumulativePrecipitation(Length len,  string[] variations, System.Func<double, double> convertToBase = null, System.Func<double, double> convertFromBase = null) : base(len.Name, variations, convertToBase, convertFromBase) {
            this.VerticalUnits = len;
        }
        #endregion Initializers

        #region Functions
        public double ConvertTo(PeriodCumulativePrecipitation t, double value) {
            return BaseConvertTo(t, value);
        }
        public List<float> ConvertTo(PeriodCumulativePrecipitation t, List<float> value) {
            return BaseConvertTo(t, value);
        }

        public List<double> ConvertTo(PeriodCumulativePrecipitation t, List<double> value) {
            return BaseConvertTo(t, value);
        }

        public static List<PeriodCumulativePrecipitation> GetAvailableTypes() {
            return AvailableTypes.OfType<PeriodCumulativePrecipitation>().ToList();
        }

        public static List<string> GetAvailableTypeNames() {
            return AvailableTypes.OfType<PeriodCumulativePrecipitation>().Select(t => t.Name).ToList();
        }

        public static PeriodCumulativePrecipitation TryParse(string precipUnits) {
            return BaseParse<PeriodCumulativePrecipitation>(precipUnits);
        }
        #endregion Functions

    }
}
