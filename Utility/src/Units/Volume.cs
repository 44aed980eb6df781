/*
 * Defines the volume units as fixed static instances that register with BaseUnitType. Parsing,
 * conversion and the list of available units are all delegated to the base class's shared members.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility.Units
{
    public class Volume : BaseUnitType
    {
        /// <summary>
        /// No conversion functions are given here, unlike the other two units.
        /// </summary>
        public static readonly Volume CubicFeet = new Volume("ft^3", new string[] { "ft3", "cu-ft", "cu ft", "cubic feet" });

        /// <summary>
        /// Multiplies by 43560, so 2 acre-feet become 87120, and dividing undoes it.
        /// </summary>
        public static readonly Volume AcreFeet = new Volume("acrefeet", new string[] { "acre-ft", "acre-feet", "acre feet" },
            convertToBase: (acreFeet) => acreFeet * 43560.0,
            convertFromBase: (cuFeet) => cuFeet / 43560.0);

        /// <summary>
        /// Multiplies by 35.3147, so 2 cubic meters become 70.6294.
        /// </summary>
        public static readonly Volume CubicMeters = new Volume("m^3", new string[] { "m3", "cu-m", "cubic meter", "cubic meters" },
            convertToBase: (cuMeters) => cuMeters * 35.3147,
            convertFromBase: (cuFeet) => cuFeet / 35.3147);

 
        public static Volume TryParse(string unitName)
        {
            return BaseParse<Volume>(unitName);
        }
        /// <summary>
        /// The constructor is private, so the three static fields are the only Volume instances.
        /// </summary>
        private Volume(string name, string[] variations, Func<double, double> convertToBase = null, Func<double, double> convertFromBase = null) : base(name, variations, convertToBase, convertFromBase)
        {
        }

        public double ConvertTo(Volume targetUnits, double sourceValue)
        {
            return BaseConvertTo(targetUnits, sourceValue);
        }

        /// <summary>
        /// Filters the inherited AvailableTypes collection down to Volume instances.
        /// </summary>
        public static List<Volume> GetAvailableTypes()
        {
            return AvailableTypes.OfType<Volume>().ToList();
        }

        public static List<string> GetAvailableTypeNames()
        {
            return GetAvailableTypes().Select(t => t.Name).ToList();
        }
    }
}
