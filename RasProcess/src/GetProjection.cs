/*
 * Reads the projection of a raster file through GDAL and saves it as an ESRI PRJ file. ExecuteWith
 * takes the input and output paths from the file and out keyed arguments and calls Execute.
 * Execute initializes GDAL from the folder beside the assembly, validates, then opens the raster
 * and exports its projection.
 */
using Geospatial.GDALAssist;
using RasMapperLib.Scripting;
using System;
using System.IO;
using System.Reflection;
using System.Xml.Linq;
using Utility.Extensions;
using Utility.Files;
using Utility.Progress;

namespace RasProcess
{
    public class GetProjection : Command
    {
        public override string CommandName => "GetProjection";

        public string Filename { get; set; }
        public string OutputFilename { get; set; }

        public override void Execute(ProgressReporter prog = null)
        {
            if (prog == null)
                prog = ProgressReporter.None();

            string gdalData = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), "GDAL");
            // This is the same GDAL setup as terrain creation: the GDAL folder must sit beside the
            // running assembly, or the command stops before validation.
            if (Directory.Exists(gdalData))
            {
                GDALSetup.InitializeMultiplatform(gdalData);
            }
            else
            {
                prog.ReportError("Could not locate GDAL folder " + gdalData);
                return;
            }

            if (!ValidateArguments(prog))
            {
                Console.WriteLine();
                Usage();
                return;
            }

            // Any failure while opening the raster or exporting is caught, and only its message is
            // printed to the console, not passed to prog.
            try
            {
                // The raster is disposed once its projection has been exported.
                using (var raster = new GDALRaster(Filename))
                {
                    raster.GetProjection().ExportEsri(OutputFilename);
                    Console.WriteLine("Projection saved to " + OutputFilename);
                }
            }
            catch (Exception exc)
            {
                Console.WriteLine("Error: " + exc.Message);
            }
        }

        private static void Usage()
        {
            Console.WriteLine("Usage: RasProcess GetProjection file=\"C:\\Path\\inputFile.tif\" out=\"C:\\Path\\outputFile.prj\"");
        }

        public override void ExecuteWith(System.Collections.Generic.Dictionary<string, string> kvpArgs, System.Collections.Generic.List<string> otherArgs, ProgressReporter prog = null)
        {
            if (prog == null)
                prog = ProgressReporter.None();

            // Positional arguments are ignored, and keys other than file and out are skipped.
            foreach (var kvp in kvpArgs)
            {
                if (kvp.Key.RoughlyEquals("file"))
                {
                    Filename = kvp.Value;
                }
                else if (kvp.Key.RoughlyEquals("out"))
                {
                    OutputFilename = kvp.Value;
                }
            }

            // Execute
            Execute(prog);
        }

        public override bool ValidateArguments(ProgressReporter prog = null)
        {
            if (prog == null)
                prog = ProgressReporter.None();

            if (!Paths.FileExistsLong(Filename))
            {
                prog.ReportError(Filename + " does not exist");
                return false;
            }

            // An existing output is refused rather than overwritten. This message goes to the
            // console, not to prog, so a reporter that does not write to the console won't carry
            // it.
            if (Paths.FileExistsLong(OutputFilename))
            {
                Console.WriteLine("Output filename " + OutputFilename + " already exists, please delete it or choose another.");
                return false;
            }

            return true;
        }

        protected override void XMLLoadTags(XElement ele)
        {
            throw new NotImplementedException();
        }

        protected override void XMLSaveTags(XElement ele)
        {
            throw new NotImplementedException();
        }
    }
}
