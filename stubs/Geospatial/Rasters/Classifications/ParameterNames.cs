// Stand-in for the outside Geospatial library: names of land-cover parameter variables, written from their callers.
using System.Collections.Generic;

namespace Geospatial.Rasters.Classifications.ParameterNames
{
    public static class InfiltrationVariables
    {
        /// <summary>Deficit and constant loss infiltration.</summary>
        public static class DeficitConstantLoss
        {
            public const string MaximumDeficit = "Maximum Deficit";
            public const string InitialDeficit = "Initial Deficit";
            public const string PotentialPercolationRate = "Potential Percolation Rate";
            public static string MaximumDeficitUnits => "in or mm";
            public static string InitialDeficitUnits => "in or mm";
            public static string PotentialPercolationRateUnits => "in/hr or mm/hr";
            public static IEnumerable<string> AllVariables => new[] { MaximumDeficit, InitialDeficit, PotentialPercolationRate };
        }

        /// <summary>SCS curve number infiltration.</summary>
        public static class SCSCurveNumber
        {
            public const string CurveNumber = "Curve Number";
            public const string AbstractionRatio = "Abstraction Ratio";
            public const string MinInfilRate = "Minimum Infiltration Rate";
            public static string MinInfilRateUnits => "in/hr or mm/hr";
            public static IEnumerable<string> AllVariables => new[] { CurveNumber, AbstractionRatio, MinInfilRate };
        }

        /// <summary>Green and Ampt infiltration.</summary>
        public static class GreenAmpt
        {
            public const string InitialWaterContent = "Initial Soil Water Content";
            public const string SaturatedWaterContent = "Saturated Water Content";
            public const string ResidualWaterContent = "Residual Water Content";
            public const string WettingFrontSuction = "Wetting Front Suction";
            public const string SaturatedHydraulicConductivity = "Saturated Hydraulic Conductivity";
            public static string WettingFrontSuctionUnits => "in or mm";
            public static string SaturatedHydraulicConductivityUnits => "in/hr or mm/hr";
            public static IEnumerable<string> AllVariables => new[]
                { InitialWaterContent, SaturatedWaterContent, ResidualWaterContent, WettingFrontSuction, SaturatedHydraulicConductivity };
        }
    }
}
