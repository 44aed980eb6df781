/*
 * Defines velocity units as shared instances that also record their Length and Time parts, with
 * meters per second as the reference unit because it carries no conversion lambdas. Conversion and
 * parsing defer to the inherited base methods. GetUnitDictionary groups both units under the
 * "Velocity" data-type name.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;

namespace Utility.Units {
    public class Velocity : BaseUnitType {
        public const string DefaultDataTypeName = "Velocity";

        /// <summary>
        /// INTERNALLY REFERENCES SI UNITS expressed as m/s
        /// </summary>
        public static readonly Velocity MetersPerSecond = new Velocity("m/s", Length.Meters, Time.Seconds, new[] { "metersPerSecond", "meters/second", });

        /// <summary>
        /// The first lambda turns feet per second into meters per second, so 10 ft/s becomes 3.048
        /// m/s; the second divides by 0.3048 to go back.
        /// </summary>
        public static readonly Velocity FeetPerSecond = new Velocity(
            "ft/s",
            Length.Feet,
            Time.Seconds,
            new[] { "feetPerSecond", "feet/second" }, mps => mps * .3048, fps => fps / .3048);

        #region Properties

        public Length LengthUnits { get; }
        public Time TimeUnits { get; }

        #endregion Properties

        #region Initializers

        private Velocity(string name, Length lenUnits, Time timeUnits, string[] variations, Func<double, double> convertToBase = null, Func<double, double> convertFromBase = null)
            : base(name, variations, convertToBase, convertFromBase) {
            this.LengthUnits = lenUnits;
            this.TimeUnits = timeUnits;
        }

        #endregion Initializers

        #region Functions

        public double ConvertTo(Velocity t, double value) {
            return BaseConvertTo(t, value);
        }

        public static List<Velocity> GetAvailableTypes() {
            return AvailableTypes.OfType<Velocity>().ToList();
        }

        public static List<string> GetAvailableTypeNames() {
            return AvailableTypes.OfType<Velocity>().Select(t => t.Name).ToList();
        }

        public static Dictionary<string, List<BaseUnitType>> GetUnitDictionary() {
            var ret = new Dictionary<string, List<BaseUnitType>>();
            // A new dictionary with a single key is built on each call, and its list order is ft/s
            // then m/s regardless of declaration order.
            ret[DefaultDataTypeName] = new List<BaseUnitType>(new Velocity[] { FeetPerSecond, MetersPerSecond});
            
            return ret;
        }

        public static Velocity TryParse(string units) {
            return BaseParse<Velocity>(units);
        }
        #endregion Functions
    }
}
