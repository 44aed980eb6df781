/*
 * Defines a single wind direction unit, a compass bearing, as a BaseUnitType instance. Parsing and
 * conversion are passed on to the base class, and GetUnitDictionary groups the unit under "Wind
 * Direction".
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility.Units
{
    public class WindDirection : BaseUnitType
    {
        public const string DefaultDataTypeName = "Wind Direction";

        /// <summary>
        /// This is the only instance, since the constructor is private, and it has no conversion
        /// functions.
        /// </summary>
        public static readonly WindDirection Bearing = new WindDirection("Bearing (CW from North)", new string[] { "Bearing", "Degrees", "Deg" });

        private WindDirection(string name, string[] variations, Func<double, double> convertToBase = null, Func<double, double> convertFromBase = null) : base(name, variations, convertToBase, convertFromBase)
        {
        }

        public double ConvertTo(WindDirection t, double value)
        {
            return BaseConvertTo(t, value);
        }


        public static WindDirection TryParse(string unitName)
        {
            return BaseParse<WindDirection>(unitName);
        }

        /// <summary>
        /// Filters the inherited AvailableTypes collection down to WindDirection instances.
        /// </summary>
        public static List<WindDirection> GetAvailableTypes()
        {
            return AvailableTypes.OfType<WindDirection>().ToList();
        }

        public static List<string> GetAvailableTypeNames()
        {
            return (from t in AvailableTypes.OfType<WindDirection>()
                    select t.Name).ToList<string>();
        }

        /// <summary>
        /// Builds a new dictionary on each call, with one key whose list holds only Bearing.
        /// </summary>
        public static Dictionary<string, List<BaseUnitType>> GetUnitDictionary()
        {
            Dictionary<string, List<BaseUnitType>> d = new Dictionary<string, List<BaseUnitType>>();
            d[DefaultDataTypeName] = new List<BaseUnitType>(new WindDirection[] { Bearing });
            return d;
        }
    }


}
