/*
 * Defines a single air density unit, kilograms per cubic meter, which is also its own base unit,
 * so every conversion between AirDensity values returns the input unchanged.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility.Units
{
    /// <summary>
    /// Plus or minus a little
    /// </summary>
    public class AirDensity : BaseUnitType
    {
        public static readonly AirDensity kilogramPerCubicMeter;
        
        static AirDensity()
        {
            // No converters are passed, so the base constructor falls back to identity functions
            // and adds this instance to the shared AvailableTypes list.
            kilogramPerCubicMeter =
                new AirDensity("kg/m3", new[] { "kg/m3" }, null, null);
        }

        private AirDensity(string name, string[] variations, Func<double, double> convertToBase, Func<double, double> convertFromBase) :
            base(name, variations, convertToBase, convertFromBase)
        {
        }

        public static AirDensity TryParse(string unitName) => BaseParse<AirDensity>(unitName);

        public double ConvertTo(AirDensity t, double value) => BaseConvertTo(t, value);


        public static List<AirDensity> GetAvailableTypes() => AvailableTypes.OfType<AirDensity>().ToList();

        public static List<string> GetAvailableTypeNames() => AvailableTypes.OfType<AirDensity>().Select(t => t.Name).ToList();


    }
}
