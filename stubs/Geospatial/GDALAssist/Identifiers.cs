// Stand-in for the outside Geospatial library: dataset and band identifiers (Geospatial.GDALAssist), written from their callers.
using System;

namespace Geospatial.GDALAssist
{
    /// <summary>A raster dataset: a file, or one subdataset of a file read through a named driver.</summary>
    public class DatasetIdentifier : IEquatable<DatasetIdentifier>
    {
        public string Filename { get; }
        public string Driver { get; }
        public string SubDataset { get; }

        public DatasetIdentifier(string filename)
        {
            Filename = filename;
        }

        public DatasetIdentifier(string filename, string driver, string subDataset)
        {
            Filename = filename;
            Driver = driver;
            SubDataset = subDataset;
        }

        /// <summary>The name GDAL opens: the file itself, or DRIVER:"file":subdataset.</summary>
        public string ConnectionString =>
            string.IsNullOrEmpty(Driver) || string.IsNullOrEmpty(SubDataset)
                ? Filename
                : Driver + ":\"" + Filename + "\":" + SubDataset;

        public bool Equals(DatasetIdentifier other) => other != null && ConnectionString == other.ConnectionString;
        public override bool Equals(object obj) => Equals(obj as DatasetIdentifier);
        public override int GetHashCode() => ConnectionString?.GetHashCode() ?? 0;
        public override string ToString() => ConnectionString;
    }

    /// <summary>One band (1-based, as GDAL counts) of a dataset.</summary>
    public class BandIdentifier : IEquatable<BandIdentifier>
    {
        public DatasetIdentifier Dataset { get; }
        public int BandIndex { get; }

        public BandIdentifier(DatasetIdentifier dataset, int bandIndex)
        {
            Dataset = dataset;
            BandIndex = bandIndex;
        }

        public bool Equals(BandIdentifier other) => other != null && BandIndex == other.BandIndex && Equals(Dataset, other.Dataset);
        public override bool Equals(object obj) => Equals(obj as BandIdentifier);
        public override int GetHashCode() => (Dataset?.GetHashCode() ?? 0) * 31 + BandIndex;
        public override string ToString() => Dataset + " band " + BandIndex;
    }
}
