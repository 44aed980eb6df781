// Stand-in for the outside Geospatial library: ReprojectionTransformer (Geospatial.GDALAssist), written from its callers.
using Geospatial.Transformers;

namespace Geospatial.GDALAssist
{
    /// <summary>Takes coordinates from one projection (source) to another (destination) through the Projector.</summary>
    public class ReprojectionTransformer : ISpatialTransformer
    {
        public Projection Source { get; }
        public Projection Destination { get; }

        public ReprojectionTransformer(Projection source, Projection destination)
        {
            Source = source;
            Destination = destination;
        }

        public void Forward(double[] xs, double[] ys) => Projector.TransformPoints(Source, Destination, xs, ys);
        public void Inverse(double[] xs, double[] ys) => Projector.TransformPoints(Destination, Source, xs, ys);
    }
}
