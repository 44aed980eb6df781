/*
 * Defines the wind speed units as BaseUnitType instances, and pairs each with the Length unit its
 * distance is measured in. Parsing and conversion are passed on to the base class, and
 * GetUnitDictionary groups the units under "Wind Speed".
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility.Units
{
    public class WindSpeed : BaseUnitType
    {
        public const string DefaultDataTypeName = "Wind Speed";

        /// <summary>
        /// This is set once in the constructor: Meters for MetersPerSecond and Feet for
        /// FeetPerSecond.
        /// </summary>
        public Length LengthUnits { get; }

        public static readonly WindSpeed MetersPerSecond = new WindSpeed("m/s", Length.Meters, new string[] { "metersPerSecond", "meters/second" });
        /// <summary>
        /// Multiplies by 0.3048, so 10 becomes 3.048, and dividing undoes it; MetersPerSecond has
        /// no conversion functions.
        /// </summary>
        public static readonly WindSpeed FeetPerSecond = new WindSpeed("ft/s", Length.Feet, new string[] { "feetPerSecond", "feet/second", "fps" },
            convertToBase: (mps) => mps * 0.3048,
            convertFromBase: (fps) => fps / 0.3048);

        private WindSpeed(string name, Length lenUnits, string[] variations, Func<double, double> convertToBase = null, Func<double, double> convertFromBase = null) : base(name, variations, convertToBase, convertFromBase)
        {
            LengthUnits = lenUnits;
        }

        public double ConvertTo(WindSpeed t, double value)
        {
            return BaseConvertTo(t, value);
        }

        public static List<WindSpeed> GetAvailableTypes()
        {
            return AvailableTypes.OfType<WindSpeed>().ToList();
        }

        public static List<string> GetAvailableTypeNames()
        {
            return (from t in AvailableTypes.OfType<WindSpeed>()
                    select t.Name).ToList<string>();
        }

        /// <summary>
        /// Builds a new dictionary on each call, with FeetPerSecond listed before MetersPerSecond.
        /// </summary>
        public static Dictionary<string, List<BaseUnitType>> GetUnitDictionary()
        {
            Dictionary<string, List<BaseUnitType>> d = new Dictionary<string, List<BaseUnitType>>();
            d[DefaultDataTypeName] = new List<BaseUnitType>(new WindSpeed[] { FeetPerSecond, MetersPerSecond });
            return d;
        }

        /// <summary>
        /// All parsing goes to BaseParse; what comes back for an unknown name is decided there.
        /// </summary>
        public static WindSpeed TryParse(string units)
        {
            return BaseParse<WindSpeed>(units);
        }
    }


}
