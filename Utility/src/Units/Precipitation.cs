/*
 * Abstract base for the period-average and period-cumulative precipitation units, giving every
 * unit a data type and a vertical length. Its static lookups filter the inherited registry to any
 * precipitation unit. ParseDataType and DataTypeName translate between the short codes held in the
 * subclasses' DefaultDataTypeName constants and the PrecipitationDataType values.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;

namespace Utility.Units {
    public abstract class Precipitation : BaseUnitType {
        #region Initializers
        /// <summary>
        /// Reading one static field from each subclass forces that subclass's static
        /// initialization, so its unit instances exist before lookups made through Precipitation
        /// run.
        /// </summary>
        static Precipitation() {
            //just force static initializers to run
            var averageUnit = PeriodAveragePrecipitation.InchesPerHour;
            var cumulativeUnit = PeriodCumulativePrecipitation.Inches;
        }
        #endregion

        #region Properties
        public abstract PrecipitationDataType DataType { get; }
        public abstract Length VerticalUnits { get; }
        #endregion Properties

        #region Initializers
        protected Precipitation(string name, string[] variations, Func<double, double> convertToBase = null, Func<double, double> convertFromBase = null) : base(name, variations, convertToBase, convertFromBase) {

        }
        #endregion

        #region Functions
        public static List<Precipitation> GetAvailableTypes() {
            return AvailableTypes.OfType<Precipitation>().ToList();
        }

        public static List<string> GetAvailableTypeNames() {
            return AvailableTypes.OfType<Precipitation>().Select(t => t.Name).ToList();
        }

        /// <summary>
        /// Data-type aware name
        /// </summary>
        public string DataTypeName {
            get {
                // Every data type other than PeriodCumulative, including Unknown and
                // InstantaneousRate, maps to the "per-avg" code.
                if (DataType == PrecipitationDataType.PeriodCumulative) {
                    return PeriodCumulativePrecipitation.DefaultDataTypeName;
                }
                return PeriodAveragePrecipitation.DefaultDataTypeName;
            }
        }

        public static PrecipitationDataType ParseDataType(string str) {
            // Matching uses the RoughlyEquals extension. Both "per-avg" and "per-aver" yield
            // PeriodAverageRate, and any string matching none of the codes falls through to
            // Unknown.
            if (str.RoughlyEquals(PeriodAveragePrecipitation.DefaultDataTypeName) || str.RoughlyEquals("per-aver")) {
                return PrecipitationDataType.PeriodAverageRate;
            } else if (str.RoughlyEquals(PeriodCumulativePrecipitation.DefaultDataTypeName)) {
                return PrecipitationDataType.PeriodCumulative;
            } else if (str.RoughlyEquals("inst-val")) {
                return PrecipitationDataType.InstantaneousRate;
            } else if (str.RoughlyEquals("cumulative")) {
                return PrecipitationDataType.Cumulative;
            } else {
                return PrecipitationDataType.Unknown;
            }
        }


        public static Precipitation TryParse(string precipUnits) {
            return BaseParse<Precipitation>(precipUnits);
        }

        /// <summary>
        /// Builds a new dictionary on each call, keyed by "per-cum" and "per-avg", each entry
        /// holding that subclass's units upcast to BaseUnitType.
        /// </summary>
        public static Dictionary<string, List<BaseUnitType>> GetPrecipUnitDictionary() {
            return new Dictionary<string, List<BaseUnitType>> {
                {PeriodCumulativePrecipitation.DefaultDataTypeName, PeriodCumulativePrecipitation.GetAvailableTypes().Cast<BaseUnitType>().ToList()},
                {PeriodAveragePrecipitation.DefaultDataTypeName, PeriodAveragePrecipitation.GetAvailableTypes().Cast<BaseUnitType>().ToList()},
            };
        }
        #endregion Functions
    }
}
