/*
 * Defines square feet and square meters as area units, with square feet as the base. Each value is
 * converted to square feet first, then from square feet to the target unit.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility.Units
{
    /// <summary>
    /// Plus or minus a little
    /// </summary>
    public class Area : BaseUnitType
    {
        public static readonly Area SquaredFeet;
        public static readonly Area SquaredMeters;

        static Area()
        {
            SquaredFeet =
                new Area("ft^2", new[] { "cf" }, null, null);
            // Both converters scale by 10.764 square feet per square meter: 2 m^2 becomes 21.528
            // ft^2, and 21.528 ft^2 converts back to 2 m^2.
            SquaredMeters =
                new Area("m^2", new[] { "cm" },
                         sm => sm * 10.764,
                         sf => sf / 10.764);
        }

        public static Area TryParse(string unitName) => BaseParse<Area>(unitName);

        private Area(string name, string[] variations, Func<double, double> convertToBase,
                         Func<double, double> convertFromBase) :
            base(name, variations, convertToBase, convertFromBase)
        { 
            
        }

        /// <summary>
        /// Returns sourceValue as it is when targetUnits is this same instance.
        /// </summary>
        public double ConvertTo(Area targetUnits, double sourceValue)
        {
            
            return BaseConvertTo(targetUnits, sourceValue);
        }

        public static List<Area> GetAvailableTypes() => AvailableTypes.OfType<Area>().ToList();
        
        public static List<string> GetAvailableTypeNames()
        {
            return GetAvailableTypes().Select(t => t.Name).ToList();
        }

        
        
    }
}
