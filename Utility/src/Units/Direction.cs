/*
 * Defines one direction unit, a bearing measured clockwise from north, which is parsed from its
 * name or from "Bearing", "Degrees" or "Deg".
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility.Units
{
    public class Direction : BaseUnitType
    {

        public static readonly Direction Bearing;
        static Direction()
        {
            Bearing = new Direction("Bearing (CW from North)", new[] {"Bearing","Degrees","Deg"}, null, null);
        }

        private Direction(string name, string[] variations, Func<double, double> convertToBase, 
                         Func<double, double> convertFromBase) : 
            base(name, variations, convertToBase, convertFromBase)
        {
        }

        /// <summary>
        /// Bearing is the only instance the private constructor creates, so this conversion returns
        /// the input value as it is.
        /// </summary>
        public double ConvertTo(Direction t, double value) => BaseConvertTo(t, value);

        /// <summary>
        /// Returns null for null or empty text, or when nothing matches.
        /// </summary>
        public static Direction TryParse(string unitName) => BaseParse<Direction>(unitName);

        public static List<Direction> GetAvailableTypes() => AvailableTypes.OfType<Direction>().ToList();
        public static List<string> GetAvailableTypeNames() => AvailableTypes.OfType<Direction>().Select(t => t.Name).ToList();


    }
}
