/*
 * Defines precipitation rate units averaged over a period, each pairing a vertical Length with a
 * Time per unit. Millimeters per hour is the reference unit, since it passes no conversion
 * lambdas. Every ConvertTo overload, scalar or list, goes through the inherited BaseConvertTo.
 * TryParse and the listing methods filter the inherited registry down to this class.
 */
using System.Collections.Generic;
using System.Linq;

namespace Utility.Units {
    public class PeriodAveragePrecipitation : Precipitation {
        public const string DefaultDataTypeName = "per-avg";

        public static readonly PeriodAveragePrecipitation MillimeterPerHour = new PeriodAveragePrecipitation(Length.Millimeters, Time.Hours,"mm/hr",new[] {"millimeterPerHour", "mmph", });
        /// <summary>
        /// The first lambda turns inches per hour into millimeters per hour and the second reverses
        /// it, so 2 in/hr becomes 50.8 mm/hr.
        /// </summary>
        public static readonly PeriodAveragePrecipitation InchesPerHour = new PeriodAveragePrecipitation(Length.Inches, Time.Hours, "in/hr", new[] { "inchesPerHour", "iph", "inches/hour" }, mmph => mmph * 25.4, inph => inph/25.4);

        #region Properties
        /// <summary>
        /// Fixed for the whole class, so DataTypeName on any instance yields "per-avg".
        /// </summary>
        public override PrecipitationDataType DataType { get { return PrecipitationDataType.PeriodAverageRate; } }
        public override Length VerticalUnits { get; }
        public Time TimeUnits { get; }
        #endregion Properties

        #region Initializers
        private PeriodAveragePrecipitation(Length len, Time t ,string name, string[] variations, System.Func<double, double> convertToBase = null, System.Func<double, double> convertFromBase = null) : base(name, variations, convertToBase, convertFromBase) {
            this.VerticalUnits = len;
            this.TimeUnits = t;
        }
        #endregion Initializers

        #region Functions
        public double ConvertTo(PeriodAveragePrecipitation t, double value) {
            return BaseConvertTo(t, value);
        }
        public List<float> ConvertTo(PeriodAveragePrecipitation t, List<float> value) {
            return BaseConvertTo(t, value);
        }

        public List<double> ConvertTo(PeriodAveragePrecipitation t, List<double> value) {
            return BaseConvertTo(t, value);
        }

        public static List<PeriodAveragePrecipitation> GetAvailableTypes() {
            return AvailableTypes.OfType<PeriodAveragePrecipitation>().ToList();
        }

        public static List<string> GetAvailableTypeNames() {
            return AvailableTypes.OfType<PeriodAveragePrecipitation>().Select(t => t.Name).ToList();
        }

        public static PeriodAveragePrecipitation TryParse(string precipUnits) {
            return BaseParse<PeriodAveragePrecipitation>(precipUnits);
        }
        #endregion Functions



    }
}
