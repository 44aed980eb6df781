using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;

namespace Utility.Units
{
    public class BaseUnitType
    {
        /// <summary>
        /// Every constructed unit adds itself here, so the list fills only once each subclass's
        /// static constructor has run.
        /// </summary>
        public static List<BaseUnitType> AvailableTypes = new List<BaseUnitType>();

        /// <summary>
        /// A default function to return the source input
        /// </summary>
        private static readonly Func<double, double> _identityConverter = a => a;

        /// <summary>
        /// Converter for magnitudes to base units
        /// </summary>
        protected Func<double, double> ConvertToBaseUnits;

        /// <summary>
        /// Converter for magnitudes from base units
        /// </summary>
        protected Func<double, double> ConvertFromBaseUnits;

        /// <summary>
        /// This is a curtesy value that's commonly used to signify a data gap. For example,
        /// FEWS web services will return this value for missing data.
        /// </summary>
        private const double NoData = -9999;

        /// <summary>
        /// The unique name of this unit type
        /// </summary>
        public string Name { get; }
        
        /// <summary>
        /// A list of strings this types supports for parsing functions
        /// </summary>
        public string[] ParseableStrings { get; }

        /// <summary>
        /// Looking to get a unit parser 
        /// </summary>
        /// <param name="dataTypeName"></param>
        /// <returns></returns>
        public static Type TryParseUnitTypeOf(string dataTypeName)
        {
            if (dataTypeName.RoughlyEquals("Length") || dataTypeName.RoughlyEquals("len"))
            {
                return typeof(Length);
            }
            else if (dataTypeName.RoughlyEquals("flow"))
            {
                return typeof(Flow);
            }
            
            return null;
        }

        /// <summary>
        /// Returns null both for an unknown data type name and for a unit name the chosen type
        /// cannot parse.
        /// </summary>
        public static BaseUnitType TryParseUnitType(string dataTypeName, string unitTypeName)
        {
            if (dataTypeName.RoughlyEquals("Length") || dataTypeName.RoughlyEquals("len"))
            {
                return Length.TryParse(unitTypeName);
            }else if (dataTypeName.RoughlyEquals("Flow"))
            {
                return Flow.TryParse(unitTypeName);
            }

            return null;
        }

        /// <summary>
        /// The first type that accepts the name wins, so a string parseable by several types, such
        /// as "kg/m3" shared by AirDensity and Density, resolves by this order. Density and Area
        /// are not tried here.
        /// </summary>
        public static BaseUnitType TryParseUnit(string unitTypeName)
        {
            
            if (AirDensity.TryParse(unitTypeName) != null)
            {
                return AirDensity.TryParse(unitTypeName);
            }
            if (CumulativePrecipitation.TryParse(unitTypeName) != null)
            {
                return CumulativePrecipitation.TryParse(unitTypeName);
            }
            if (Direction.TryParse(unitTypeName) != null)
            {
                return Direction.TryParse(unitTypeName);
            }
            if (Flow.TryParse(unitTypeName) != null)
            {
                return Flow.TryParse(unitTypeName);
            }
            if (Length.TryParse(unitTypeName) != null)
            {
                return Length.TryParse(unitTypeName);
            }
            if (PeriodAveragePrecipitation.TryParse(unitTypeName) != null)
            {
                return PeriodAveragePrecipitation.TryParse(unitTypeName);
            }
            if (PeriodCumulativePrecipitation.TryParse(unitTypeName) != null)
            {
                return PeriodCumulativePrecipitation.TryParse(unitTypeName);
            }
            if (Precipitation.TryParse(unitTypeName) != null)
            {
                return Precipitation.TryParse(unitTypeName);
            }
            if (Time.TryParse(unitTypeName) != null)
            {
                return Time.TryParse(unitTypeName);
            }
            if (Volume.TryParse(unitTypeName) != null)
            {
                return Volume.TryParse(unitTypeName);
            }
            if (WindDirection.TryParse(unitTypeName) != null)
            {
                return WindDirection.TryParse(unitTypeName);
            }
            if (WindSpeed.TryParse(unitTypeName) != null)
            {
                return WindSpeed.TryParse(unitTypeName);
            }

            return null;
        }
        
        /// <summary>
        /// Constructs a unit type and registers it with the available types list
        /// </summary>
        /// <param name="name"></param>
        /// <param name="parseableStrings"></param>
        /// <param name="convertToBase"></param>
        /// <param name="convertFromBase"></param>
        protected BaseUnitType(string name, string[] parseableStrings,
                               Func<double, double> convertToBase = null,
                               Func<double, double> convertFromBase = null)
        {
            Name = name;
            ParseableStrings = parseableStrings;
            // A null converter means the unit is its own base unit.
            ConvertToBaseUnits = convertToBase ?? _identityConverter;
            ConvertFromBaseUnits = convertFromBase ?? _identityConverter;
            AvailableTypes.Add(this);
        }

        protected static List<T> GetAvailableTypesBase<T>() where T : BaseUnitType
        {
            return AvailableTypes.OfType<T>().ToList();
        }

        /// <summary>
        /// Tries an exact, whitespace-insensitive match first, then again with whitespace stripped,
        /// e.g. "kg / m3" can still match "kg/m3". Returns null on null or empty input or on no
        /// match.
        /// </summary>
        protected static T BaseParse<T>(string str) where T : BaseUnitType
        {
            if (string.IsNullOrEmpty(str))
                return null;

            IEnumerable<T> availTypes = AvailableTypes.OfType<T>();
            foreach (var type in availTypes)
            {
                if (str.RoughlyEquals(type.Name))
                    return type;

                foreach (string parseableString in type.ParseableStrings)
                {
                    if (str.RoughlyEquals(parseableString))
                        return type;
                }
            }

            string withoutWhitespace = str.StripWhitespace();
            // When stripping changed nothing, the second pass would repeat the first, so it is
            // skipped.
            if (withoutWhitespace == str)
                return null;

            foreach (var type in availTypes)
            {
                if (withoutWhitespace.RoughlyEquals(type.Name))
                    return type;
                
                foreach (string parseableString in type.ParseableStrings)
                {
                    if (withoutWhitespace.RoughlyEquals(parseableString))
                        return type;
                }
            }
            
            return null;
        }

        /// <summary>
        /// Check if a name or variation of this NoUnitType name exists on our instance
        /// We ignore all whitespace and case
        /// </summary>
        /// <param name="str"></param>
        /// <returns></returns>
        public bool Matches(string str)
        {
            if (string.IsNullOrEmpty(str))
                return false;

            if (str.RoughlyEquals(Name))
                return true;

            foreach (string variation in ParseableStrings)
            {
                if (str.RoughlyEquals(variation))
                    return true;
            }

            return false;
        }

        /// <summary>
        /// Convert from a source unit type to a target units
        /// </summary>
        /// <param name="target"></param>
        /// <param name="sourceValue"></param>
        /// <returns></returns>
        protected double BaseConvertTo(BaseUnitType target, double sourceValue)
        {
            // Same instance means no conversion, so the value is returned exactly without
            // rounding.
            if (target.Equals(this))
                return sourceValue;

            // Convert to the least common denominator
            double asBase = ConvertToBaseUnits(sourceValue);

            // Convert from the least common denominator
            // to the target unit
            // We're done!
            return target.ConvertFromBaseUnits(asBase);
        }

        /// <summary>
        /// Cowardly convert if we can only trust the input exactly.
        /// If type is not the same as this instance, we return null
        /// </summary>
        /// <param name="bt"></param>
        /// <param name="values"></param>
        /// <returns></returns>
        public List<double> TryConvertTo(BaseUnitType bt , IList<double> values)
        {
            // Converts only between units of the same concrete class; a Length passed to a Flow
            // gives null, not a wrong number.
            if (GetType() == bt.GetType())
                return this.BaseConvertTo(bt, values);

            return null;
        }

        /// <summary>
        /// Convert from this type to the target type
        /// </summary>
        /// <returns></returns>
        public List<float> TryConvertTo(BaseUnitType bt, IList<float> values)
        {
            if (GetType() == bt.GetType())
                return this.BaseConvertTo(bt, values);

            return null;
        }


        /// <summary>
        /// Easy!
        /// Convert to 'target' units, which is also an instance of BaseUnitType
        /// </summary>
        /// <param name="t"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        protected List<double> BaseConvertTo(BaseUnitType t, IList<double> value)
        {
            // Returns a copy, so the caller may change the result without affecting the input.
            if (t.Equals(this))
                return value.ToList();

            var ret = new List<double>();
            for (int i = 0; i < value.Count; i++)
            {
                double gui = value[i];
                if (gui == NoData)
                {
                    ret.Add(gui);
                }
                else
                {
                    ret.Add(t.ConvertFromBaseUnits(ConvertToBaseUnits(value[i])));
                }
            }
            return ret;
        }

        /// <summary>
        /// Easy!
        /// Convert to 'target' units, which is also an instance of BaseUnitType
        /// </summary>
        /// <param name="t"></param>
        /// <param name="value"></param>
        /// <returns></returns>
        protected List<float> BaseConvertTo(BaseUnitType t, IList<float> value)
        {
            if (t.Equals(this))
                return value.ToList();

            var ret = new List<float>();
            for (int i = 0; i < value.Count; i++)
            {
                // The float is widened to double to compare with the marker; -9999 is exact in
                // both types.
                double gui = value[i];
                if (gui == NoData)
                {
                    ret.Add((float)gui);
                }
                else
                {
                    // The result is narrowed back to float, so precision beyond single precision
                    // is lost.
                    ret.Add((float)t.ConvertFromBaseUnits(ConvertToBaseUnits(value[i])));
                }
            }
            return ret;
        }
    }
}
