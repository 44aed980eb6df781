/*
 * Samples HEC-RAS results at the points of an input shapefile and writes a new point shapefile
 * holding each point's index, terrain elevation, maximum depth and water surface elevation.
 * Execute checks the input files, loads the results, picks a terrain layer, samples terrain
 * elevations at every point, maps the points onto the result geometry, and then computes depth and
 * elevation through that mapping. The arrays it builds all keep the input point order, so element
 * i of each one belongs to input point i. It then adds one row per point, optionally filtered, and
 * saves the layer to the output path.
 */
using System.IO;
using CommandLine;
using H5Assist;
using RasMapperLib;
using RasMapperLib.Mapping;
using System;
using System.Linq;


namespace FiaTools
{
    [Verb(Verb, HelpText = "Load a point shapefile and sample RAS results")]
    public class ExportDefaultShapefile
    {
        public const string Verb = "SampleShapefile";

        [Option('i', "input", Required = true, HelpText = "Input Point Shapefile to sample. Must exist.")]
        public string InputShapefile { get; set; }

        [Option('o', "output", Required = true, HelpText = "Output Shapefile to export. Must not exist.")]
        public string OutputFilename { get; set; }

        [Option('r', "result", Required = true, HelpText = "HEC-RAS Result HDF5 file to use, e.g. [Project].pXX.hdf. Must exist.")]
        public string ResultFilename { get; set; }

        [Option('t', "terrain", Required = false, HelpText = "HEC-RAS Terrain HDF5 file to use for elevations, e.g. MyTerrain.hdf. If not provided, we will search for it path-relative to the provided Result file.")]
        public string TerrainFilename { get; set; }

        [Option('w', "wet", Required = false, HelpText = "Only output wet structures", Default = false)]
        public bool UseWetPoints { get; set; }

        /// <summary>
        /// Returns 0 on success; failures are thrown as exceptions, which Program turns into exit
        /// code -1.
        /// </summary>
        public int Execute()
        {
            TextWriter writer = Console.Out;

            //  Sample inputs
            if (!File.Exists(ResultFilename)) { throw new FileNotFoundException("ERROR: Could not find the RAS Results file :", ResultFilename); }
            if (!File.Exists(InputShapefile)) { throw new FileNotFoundException("ERROR: Could not find the input shapefile: ", InputShapefile); }


            //  Load RAS Results
            RASResults r = new RASResults(ResultFilename);

            // Load or find terrain layer
            TerrainLayer t = null;
            // An empty or missing terrain option falls back to the terrain attached to the result
            // geometry, while a given path must exist.
            if (string.IsNullOrEmpty(TerrainFilename))
            {
                t = r.Geometry.Terrain;
                if (t == null) { throw new Exception("ERROR: No terrain filename was provided, and none could be found in the correct location path-relative to the result file."); ; }
            }
            else
            {
                if (!File.Exists(TerrainFilename)) throw new FileNotFoundException($"Could not find terrain file :'{TerrainFilename}'");
                t = new TerrainLayer("terr", TerrainFilename);
            }

            // Load shapefile
            PointFeatureLayer pl1 = new PointFeatureLayer("name", InputShapefile);

            // Sample terrain
            PointMs terrainPoints = new PointMs(pl1.Points().Select(p => p.PointM()));
            writer.WriteLine("Sampling Terrain Elevations...");
            float[] terrainElevations = t.ComputePointElevations(terrainPoints, true);

            // Read shapefile attributes
            int[] ids = pl1.GetValuesFromColumn("Index").ToArray().Cast<int>().ToArray();

            //  Sample RAS Results
            RASGeometry rg = r.Geometry;
            // The same point collection used for terrain sampling is mapped here, so the mapping
            // and terrainElevations line up index for index.
            var rgmap = rg.MapPixels(terrainPoints);

            // Output Layer
            PointFeatureLayer outputLayer = new PointFeatureLayer();
            outputLayer.DisableQuadTree = true;
            outputLayer.AddAttributeColumn("Index", typeof(int));
            outputLayer.AddAttributeColumn("Terrain", typeof(float));
            outputLayer.AddAttributeColumn("Max Depth", typeof(float));
            outputLayer.AddAttributeColumn("WSEL", typeof(float));

            writer.WriteLine("Sampling RAS Results...");
            RASResultsMap depthMap = new RASResultsMap(r, MapTypes.Depth);
            float[] maxDepths = null;
            // maxDepths starts null, so the loop below depends on this call filling it through the
            // ref parameter with one value per point.
            r.ComputeSwitch(depthMap, rgmap, int.MaxValue, terrainElevations, null, ref maxDepths, false);

            RASResultsMap elevationMap = new RASResultsMap(r, MapTypes.Elevation);
            float[] maxElevations = null;
            r.ComputeSwitch(elevationMap, rgmap, int.MaxValue, terrainElevations, null, ref maxElevations, false);

            //  Write Output File
            for (int i = 0; i < terrainElevations.Length; i++)
            {
                float d = maxDepths[i];
                // With UseWetPoints off, every point is written; with it on, points whose depth
                // equals -9999 are skipped.
                if (d != -9999 || !UseWetPoints)
                {
                    // Each output feature reuses the geometry of input point i, so rows keep the
                    // input order, minus any skipped points.
                    var row = outputLayer.AddFeature(pl1.Point(i));
                    row["Index"] = ids[i];
                    row["Terrain"] = terrainElevations[i];
                    row["Max Depth"] = d;
                    row["WSEL"] = maxElevations[i];
                }
            }

            //  Save output
            writer.WriteLine("Writing Output Shapefile....");
            string outFolder = Path.GetDirectoryName(OutputFilename);
            // GetDirectoryName returns an empty string for a bare filename, and in that case no
            // folder is created.
            if (!string.IsNullOrEmpty(outFolder) && !Directory.Exists(outFolder)) Directory.CreateDirectory(outFolder);
            // Any existing output file is removed first, and File.Delete does nothing when the
            // file is absent.
            File.Delete(OutputFilename);
            outputLayer.SourceFilename = OutputFilename;
            outputLayer.Save();

            return 0;
        }
    }


}
