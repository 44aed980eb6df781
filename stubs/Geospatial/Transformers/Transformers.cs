// Stand-in for the outside Geospatial library: spatial and value transformers (Geospatial.Transformers), written from their callers.
using System;

namespace Geospatial.Transformers
{
    /// <summary>Maps coordinates between a raster's own space (source) and the space it is viewed in (destination).</summary>
    public interface ISpatialTransformer
    {
        /// <summary>Source to destination, in place. Points that cannot be transformed become NaN.</summary>
        void Forward(double[] xs, double[] ys);
        /// <summary>Destination to source, in place. Points that cannot be transformed become NaN.</summary>
        void Inverse(double[] xs, double[] ys);
    }

    /// <summary>Changes each raster value (e.g. a unit conversion).</summary>
    public interface IValueTransformer
    {
        double Transform(double value);
    }

    /// <summary>Multiplies every value by a factor.</summary>
    public class ScaleValueTransformer : IValueTransformer
    {
        public double Factor { get; }
        public ScaleValueTransformer(double factor) { Factor = factor; }
        public double Transform(double value) => value * Factor;
    }
}
