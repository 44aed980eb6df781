/*
 * Defines the length units as shared static instances. Each has a name, alternate spellings and a
 * pair of lambdas that map a value to inches and back. Inches passes no lambdas because inches are
 * the reference unit. TryParse and ConvertTo hand the work to the inherited base methods, and the
 * list methods filter the inherited AvailableTypes down to this class.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;

namespace Utility.Units {
    /// <summary>
    /// Length units
    /// </summary>
    public class Length : BaseUnitType {
        /// <summary>
        /// INTERNALLY REFERENCES US UNITS expressed as inches
        /// </summary>
        public static readonly Length Inches = new Length("in", new [] { "inch", "inches" });

        /// <summary>
        /// Example: 2 ft becomes 24 inches through the first lambda, and 24 inches returns to 2 ft
        /// through the second.
        /// </summary>
        public static readonly Length Feet = new Length("ft", new[] { "foot", "feet", "us-foot" }, ft => ft * 12.0, inches => inches / 12.0);

        /// <summary>
        /// One mile is 12 × 5280 = 63360 inches, which is why the inverse divides by 63360.
        /// </summary>
        public static readonly Length Miles = new Length("miles", new[] { "mile", "mi" }, mi => mi * 12.0 * 5280.0, inches => inches / 63360.0);

        public static readonly Length Meters = new Length(
            "meters",
            new[] { "m", "meter", "metre" },
            mt => mt * 39.3701,
            inches => inches / 39.3701);

        /// <summary>
        /// 0.0393701 is inches per millimeter, one thousandth of the Meters factor, so 10 mm maps
        /// to 0.393701 inches.
        /// </summary>
        public static readonly Length Millimeters = new Length(
            "mm",
            new[] { "millimeter", "millimeters" },
            mt => mt * 0.0393701,
            inches => inches / 0.0393701);

        #region Parsing

        public static Length TryParse(string unitName) {
            return BaseParse<Length>(unitName);
        }

        #endregion Parsing

        #region Properties

        #endregion Properties

        #region Initializers

        private Length(string name, string[] variations, Func<double, double> convertToBase = null, Func<double, double> convertFromBase = null)
            : base(name, variations, convertToBase, convertFromBase) { }

        #endregion Initializers

        #region Functions

        public double ConvertTo(Length targetUnits, double sourceValue) {
            return BaseConvertTo(targetUnits, sourceValue);
        }

        /// <summary>
        /// Gets a complete list of available unit types.  This will be UsCustomary and SiMetric until the
        /// ability to register custom units is added in the future.
        /// </summary>
        /// <returns></returns>
        public static List<Length> GetAvailableTypes() {
            return AvailableTypes.OfType<Length>().ToList();
        }

        public static List<string> GetAvailableTypeNames() {
            return GetAvailableTypes().Select(t => t.Name).ToList();
        }
        #endregion Functions
    }
}
