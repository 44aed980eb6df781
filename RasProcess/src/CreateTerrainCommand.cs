/*
 * Builds a terrain from a set of input rasters under one ESRI projection and writes it to an HDF
 * output. ExecuteWith reads units, stitch, prj and out from the keyed arguments, takes every
 * positional argument as an input file, then calls Execute. Execute first initializes GDAL from a
 * GDAL folder beside the running assembly and validates the properties, printing usage if they
 * fail. It then sets the shared projection filename, builds the terrain parameters and projection,
 * and runs a TerrainComputable with the output path split into folder and name.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using RasMapperLib.Scripting;
using Utility.Progress;
using Utility.Extensions;
using Utility.Files;
using System.IO;
using RasMapperLib;
using Geospatial.GDALAssist;
using System.Reflection;

namespace RasProcess
{
    public class CreateTerrainCommand : Command
    {
        /// <summary>
        /// Key names that ExecuteWith matches against the keyed arguments; the same names appear in
        /// the Usage text.
        /// </summary>
        public const string ArgUnits = "units";
        public const string ArgStitch = "stitch";
        public const string ArgPRJ = "prj";
        public const string ArgOut = "out";

        public override string CommandName => "CreateTerrain";

        public string PrjFile { get; set; }
        public string OutputFile { get; set; }
        /// <summary>
        /// Stitching stays on unless a stitch argument parses to false.
        /// </summary>
        public bool UseStitches { get; set; } = true;
        /// <summary>
        /// Listed from highest to lowest priority, as the Usage text states; ExecuteWith fills it
        /// with every positional argument in command-line order.
        /// </summary>
        public List<string> InputFiles { get; set; }
        public string Units { get; set; }

        public override void Execute(ProgressReporter prog = null)
        {
            if (prog == null)
                prog = ProgressReporter.None();

            string gdalData = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "GDAL");
            // GDAL must be initialized before validation and any raster work; without the folder
            // the command stops with an error and prints no usage text.
            if (Directory.Exists(gdalData))
            {
                GDALSetup.InitializeMultiplatform(gdalData);
            }
            else
            {
                prog.ReportError("Could not locate GDAL folder " + gdalData);
                return;
            }

            // Validate arguments
            if (!ValidateArguments(prog))
            {
                Console.WriteLine();
                Usage();
                return;
            }

            // Construct terrain parameters
            var terrainParams = new TiffAssist.TiffMetadata<float>(-9999.0f, TiffAssist.RoundTo.Thousandths);
            terrainParams.DataType = "Elevation";
            terrainParams.DataUnits = Units;

            // The PRJ path goes into shared static state before the projection and terrain are
            // built, so anything that reads SharedData.SRSFilename during the run sees this file.
            SharedData.SRSFilename = PrjFile;

            // Construct projection
            var prj = new ESRIProjection(PrjFile);

            // The output path is split into folder and name: "C:\T\Terrain.hdf" gives folder
            // "C:\T" and name "Terrain".
            string outDir = Path.GetDirectoryName(OutputFile);
            string name = Path.GetFileNameWithoutExtension(OutputFile);

            // Construct terrain
            var terrainComp = new TerrainComputable(terrainParams, UseStitches, prj, InputFiles, outDir, name, float.NaN, false, false, false);
            // Initialize reports through a console progress display and must come before Run,
            // which reports through prog.
            terrainComp.Initialize(new RasMapperLib.Progress.ConsoleDisplayProgress());
            terrainComp.Run(prog);
        }

        public override void ExecuteWith(Dictionary<string, string> kvpArgs, List<string> otherArgs, ProgressReporter prog = null)
        {
            if (prog == null)
                prog = ProgressReporter.None();

            foreach (var kvp in kvpArgs)
            {
                // Keys that match none of the four names are skipped without any message.
                if (kvp.Key.RoughlyEquals(ArgPRJ))
                {
                    PrjFile = kvp.Value;
                }
                else if (kvp.Key.RoughlyEquals(ArgOut))
                {
                    OutputFile = kvp.Value;
                    // The check is case-sensitive, so "T.hdf" stays as it is while "T.HDF" becomes
                    // "T.HDF.hdf".
                    if (!OutputFile.EndsWith(".hdf"))
                        OutputFile += ".hdf";
                }
                else if (kvp.Key.RoughlyEquals(ArgStitch))
                {
                    bool result;
                    // bool.TryParse accepts true or false in any letter case; any other value,
                    // such as "yes", only warns and leaves UseStitches unchanged.
                    if (bool.TryParse(kvp.Value, out result))
                    {
                        UseStitches = result;
                    }
                    else
                    {
                        prog.ReportWarning("Bad value for stitch: " + kvp.Value.InDoubleQuotes());
                    }
                }
                else if (kvp.Key.RoughlyEquals(ArgUnits))
                {
                    Units = kvp.Value;
                }
            }

            // The caller's list object is assigned itself, not a copy.
            InputFiles = otherArgs;

            // Execute
            Execute(prog);
        }

        public override bool ValidateArguments(ProgressReporter prog = null)
        {
            if (prog == null)
                prog = ProgressReporter.None();

            // Check filenames
            if (string.IsNullOrEmpty(OutputFile))
            {
                prog.ReportError("Output Filename not set.");
                return false;
            }

            // Unlike the directory summary command, an existing output counts as an error here
            // rather than being deleted.
            if (Paths.FileExistsLong(OutputFile))
            {
                prog.ReportError("Output Filename " + OutputFile.InDoubleQuotes() + " already exists. Please delete it or choose another file.");
                return false;
            }

            if (string.IsNullOrEmpty(PrjFile))
            {
                prog.ReportError("PRJ Filename not set.");
                return false;
            }

            if (!Paths.FileExistsLong(PrjFile))
            {
                prog.ReportError("PRJ File " + PrjFile.InDoubleQuotes() + " does not exist.");
                return false;
            }

            // Check units
            if (string.IsNullOrEmpty(Units))
            {
                prog.ReportError("Vertical units not set.");
                return false;
            }

            // Check input files
            if (InputFiles == null || InputFiles.Count == 0)
            {
                prog.ReportError("No input files listed.");
                return false;
            }

            // Every input must exist; the first missing one stops validation.
            foreach (string f in InputFiles)
            {
                if (!Paths.FileExistsLong(f))
                {
                    prog.ReportError("Input file " + f.InDoubleQuotes() + " does not exist.");
                    return false;
                }
            }

            return true;
        }

        private static void Usage()
        {
            Console.WriteLine("Usage: RasProcess.exe CreateTerrain units=Feet stitch=true prj=\"C:\\Path\\esriProjection.prj\" out=\"C:\\Path\\OutTerrainFolder\\TerrainName.hdf\" \"C:\\Path\\InputFile1.tif\" \"C:\\Path\\InputFile2.flt\"");
            Console.WriteLine("Arguments: " + Environment.NewLine +
                "units=Feet       (string, vertical data units, e.g. Feet)" + Environment.NewLine +
                "stitch=true      (bool, create terrain with stitching, true/false)" + Environment.NewLine +
                "prj=filename     (string, input projection as ESRI PRJ)" + Environment.NewLine +
                "out=filename     (string, output terrain filename)" + Environment.NewLine +
                "Remaining arguments: All input files, highest to lowest priority." + Environment.NewLine +
                "(Guard all filenames with double quotes)");
        }

        protected override void XMLSaveTags(XElement ele)
        {
            throw new NotImplementedException();
        }

        protected override void XMLLoadTags(XElement ele)
        {
            throw new NotImplementedException();
        }
    }
}
