/*
 * Defines Celsius and Fahrenheit as shared unit instances, with Celsius as the reference because
 * it carries no conversion lambdas. Conversion, parsing and listing go through the inherited base
 * methods, filtered to this class.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;

namespace Utility.Units {
    public class Temperature : BaseUnitType {
        public static readonly Temperature Celsius = new Temperature("°C", new[] { "C", "DegC", "Celsius", "Centigrade" });
        /// <summary>
        /// The conversion is affine, not a plain factor: 212 °F maps to (212 − 32) × 5 / 9 = 100
        /// °C, and 0 °C maps back to 32 °F.
        /// </summary>
        public static readonly Temperature Fahrenheit = new Temperature("°F", new[] { "F", "DegF", "Fahrenheit" }, f => (f - 32) * 5 / 9, celsius => celsius * 9 / 5 + 32);

        #region Initializers

        private Temperature(string name, string[] variations, Func<double, double> convertToBase = null, Func<double, double> convertFromBase = null)
            : base(name, variations, convertToBase, convertFromBase) { }

        #endregion Initializers

        #region Functions

        public double ConvertTo(Temperature t, double value) {
            return BaseConvertTo(t, value);
        }

        #endregion Functions

        public static Temperature TryParse(string unitName) {
            return BaseParse<Temperature>(unitName);
        }

        public static List<Temperature> GetAvailableTypes() {
            return AvailableTypes.OfType<Temperature>().ToList();
        }

        public static List<string> GetAvailableTypeNames() {
            return AvailableTypes.OfType<Temperature>().Select(t => t.Name).ToList();
        }
    }
}
