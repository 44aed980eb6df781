// Stand-in for the outside Geospatial library: Geospatial.Rasters.Classifications.LandCoverReader, the reader of
// version 1 land-cover files, written from its caller (LandCoverLayer.ReadLandCoverData_V1) and the version 1 layout
// that RasMapperLib's LandCover layer reads: root datasets "IDs" (byte), "Names" (string) and "ManningsN" (float),
// one entry per class, paired by position.
using H5Assist;

namespace Geospatial.Rasters.Classifications
{
    public static class LandCoverReader
    {
        /// <summary>
        /// Reads a version 1 land-cover file: returns the class IDs with their names, and gives parameters one
        /// "ManningsN" parameter holding each class's value (when the file has them). hasRaster tells whether the
        /// file holds the class table.
        /// </summary>
        public static Classification ParseLandCoverFile(H5Reader hr, ref ParameterSet parameters, ref bool hasRaster)
        {
            parameters = new ParameterSet();
            var classification = new Classification();
            hasRaster = hr.ExistsAsDataset("IDs") && hr.ExistsAsDataset("Names");
            if (!hasRaster) return classification;

            byte[] ids = null;
            string[] names = null;
            hr.ReadDataset("IDs", ref ids);
            hr.ReadDataset("Names", ref names);
            for (int i = 0; i < ids.Length; i++)
                classification.Add(ids[i], names[i]);

            if (hr.ExistsAsDataset("ManningsN"))
            {
                float[] n = null;
                hr.ReadDataset("ManningsN", ref n);
                var p = new Parameter("ManningsN");
                for (int i = 0; i < n.Length && i < names.Length; i++)
                    p.AddOverride(names[i], n[i]);
                parameters.Add(p);
            }
            return classification;
        }
    }
}
