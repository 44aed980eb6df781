using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;

namespace Utility.Units {
    /// <summary>
    /// FlowRate units
    /// </summary>
    public class Flow : BaseUnitType {
        /// <summary>
        /// INTERNALLY REFERENCES US UNITS expressed as cfs
        /// </summary>
        public static readonly Flow CubicFeetPerSecond = new Flow("cfs", new[] { "ft3/s", "ft^3/s" });

        /// <summary>
        /// One cubic metre is 35.3147 cubic feet, so 2 cms becomes 70.63 cfs in the base unit and
        /// back again.
        /// </summary>
        public static readonly Flow CubicMetersPerSecond = new Flow(
            "cms",
            new[] { "m3/s", "m^3/s" },
            cms => cms * 35.3147,
            cfs => cfs / 35.3147);

        #region Parsing

        /// <summary>
        /// Resolves a name or one of its variations through the shared parser and returns a Flow.
        /// </summary>
        public static Flow TryParse(string unitName) {
            return BaseParse<Flow>(unitName);
        }

        #endregion Parsing

        #region Properties

        #endregion Properties

        #region Initializers

        private Flow(string name, string[] variations, Func<double, double> convertToBase = null, Func<double, double> convertFromBase = null)
            : base(name, variations, convertToBase, convertFromBase) { }

        #endregion Initializers

        #region Functions

        /// <summary>
        /// Both units convert through cfs: the source value goes to cfs, then cfs goes to the
        /// target unit.
        /// </summary>
        public double ConvertTo(Flow targetUnits, double sourceValue) {
            return BaseConvertTo(targetUnits, sourceValue);
        }

        /// <summary>
        /// Gets a complete list of available unit types.  This will be UsCustomary and SiMetric until the
        /// ability to register custom units is added in the future.
        /// </summary>
        /// <returns></returns>
        public static List<Flow> GetAvailableTypes() {
            // Lists only the Flow instances held in the shared registry of unit types.
            return AvailableTypes.OfType<Flow>().ToList();
        }

        public static List<string> GetAvailableTypeNames() {
            return GetAvailableTypes().Select(t => t.Name).ToList();
        }

        #endregion Functions
    }
}
