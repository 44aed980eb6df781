/*
 * Defines density units in pounds per cubic foot and kilograms per cubic meter, each tied to a
 * Weight and a Volume unit. Pounds per cubic foot is the base, so kilograms per cubic meter are
 * divided by 16.01846 on the way in and multiplied on the way out. GetUnitDictionary groups both
 * units under the key "Weight" for callers that list units by data type.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility.Units
{
    public class Density : BaseUnitType
    {
        public Weight WeightUnits { get; set; }
        public Volume VolumeUnits { get; set; }

        public static readonly Density PoundPerCubicFoot;
        public static readonly Density KilogramPerCubicMeter;

        public const string DefaultDataTypeName = "Weight"; 



        static Density()
        {
            // The named arguments set both converters to null, which the base constructor replaces
            // with identity functions, making this the base unit.
            PoundPerCubicFoot = new Density("lb/ft^3", Weight.Pounds, Volume.CubicFeet, new[]
                {
                    "lb/ft3",
                    "poundpercubicfoot",
                    "lb/cf",
                    "lbs/ft^3", "lbs/cf",
                    "lbs/ft3",
                    "pcf", "p/cf"
                },
                convertFromBase: null,
                convertToBase: null);
            // 32.03692 kg/m^3 divided by 16.01846 gives 2 lb/ft^3, and 2 lb/ft^3 multiplied by
            // 16.01846 gives back 32.03692 kg/m^3.
            KilogramPerCubicMeter = new Density("kg/m^3", Weight.Kilograms, Volume.CubicMeters,
                new[]
                {
                    "kilogram/meter^3", "kilogrampercubicmeter",
                    "kilo/m^3", "kg/m3", "kgcm", "kg/cm"
                },
                kgmc => kgmc / 16.01846,
                pcf => pcf * 16.01846);
        }

        private Density(string name, Weight weightUnits, Volume volumeUnits, string[] variations,
                        Func<double, double> convertToBase, Func<double, double> convertFromBase) :
            base(name, variations, convertToBase, convertFromBase)
        {
            WeightUnits = weightUnits;
            VolumeUnits = volumeUnits;
        }
        public double ConvertTo(Density t, double value) => BaseConvertTo(t, value);

        public static List<Density> GetAvailableTypes() => AvailableTypes.OfType<Density>().ToList();
        public static List<string> GetAvailableTypeNames() => AvailableTypes.OfType<Density>().Select(t => t.Name).ToList();

        /// <summary>
        /// Builds a new dictionary on each call, so a caller can change it without affecting what
        /// other callers get.
        /// </summary>
        public static Dictionary<string, List<BaseUnitType>> GetUnitDictionary()
        {
            Dictionary<string, List<BaseUnitType>> ret = new Dictionary<string, List<BaseUnitType>>();
            ret[DefaultDataTypeName] = new List<BaseUnitType>(new[]
            {
                PoundPerCubicFoot, KilogramPerCubicMeter
            });
            return ret;
        }

        public static Density TryParse(string units) => BaseParse<Density>(units);
    }
}
