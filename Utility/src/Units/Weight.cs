/*
 * Defines the weight units as fixed static instances on BaseUnitType. It also offers a one-entry
 * dictionary that groups them under the name "Weight". Parsing and conversion are passed on to the
 * base class.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility.Units
{
    public class Weight : BaseUnitType
    {
        public const string DefaultDataTypeName = "Weight";

        /// <summary>
        /// Grams has no conversion functions, unlike the other two units.
        /// </summary>
        public static readonly Weight Grams = new Weight("g", new string[] { "gram", "gram" });

        /// <summary>
        /// Multiplies by 1000, so 2.5 kg becomes 2500.
        /// </summary>
        public static readonly Weight Kilograms = new Weight("kg", new string[] { "kilogram", "kilo", "kilos" },
            convertToBase: (kg) => kg * 1000d,
            convertFromBase: (g) => g / 1000d);

        /// <summary>
        /// Multiplies by 453.592, so 2 lb become 907.184, and dividing undoes it.
        /// </summary>
        public static readonly Weight Pounds = new Weight("lb", new string[] { "lbs", "pounds", "pound" },
            convertToBase: (lb) => lb * 453.592,
            convertFromBase: (g) => g / 453.592);

        private Weight(string name, string[] variations, Func<double, double> convertToBase = null, Func<double, double> convertFromBase = null) : base(name, variations, convertToBase, convertFromBase)
        {
        }

        public double ConvertTo(Weight t, double value)
        {
            return BaseConvertTo(t, value);
        }

        public static List<Weight> GetAvailableTypes()
        {
            return AvailableTypes.OfType<Weight>().ToList();
        }

        public static List<string> GetAvailableTypeNames()
        {
            return (from t in AvailableTypes.OfType<Weight>()
                    select t.Name).ToList<string>();
        }

        /// <summary>
        /// Builds a new dictionary on each call, with one key listing Grams, Kilograms and Pounds
        /// in that order.
        /// </summary>
        public static Dictionary<string, List<BaseUnitType>> GetUnitDictionary()
        {
            Dictionary<string, List<BaseUnitType>> d = new Dictionary<string, List<BaseUnitType>>();
            d[DefaultDataTypeName] = new List<BaseUnitType>(new Weight[] { Grams, Kilograms, Pounds });
            return d;
        }
        public static Weight TryParse(string units)
        {
            return BaseParse<Weight>(units);
        }
    }
}
