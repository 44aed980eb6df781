/*
 * Entry point that sets up GDAL from a folder beside the executable, then parses the command line
 * into one of two verbs and runs it. Any exception or parse error becomes exit code -1.
 */
using CommandLine;
using Geospatial.GDALAssist;
using System;
using System.IO;
using System.Reflection;



namespace FiaTools
{
    class Program
    {

        /// <summary>
        /// Windows Forms needs a single-threaded apartment, and the map verb runs a form through
        /// Application.Run.
        /// </summary>
        [STAThread]
        static int Main(string[] args)
        {
            // GDAL is set up before parsing, so no verb runs if this fails.
            if (!TryInitGDAL()) return -1;


            return Parser.Default.ParseArguments<ExportDefaultShapefile, LaunchMapper>(args)
             .MapResult(
             (ExportDefaultShapefile opts) => TryCatchPrint(() => opts.Execute()),
             (LaunchMapper opts) => TryCatchPrint(() => opts.Execute()),
        errs => -1);
        }



        /// <summary>
        /// Writes only the exception message to standard error, without the stack trace, and
        /// returns -1.
        /// </summary>
        static int TryCatchPrint(Func<int> act)
        {
            try
            {
                return act();
            }
            catch (Exception e)
            {
                Console.Error.WriteLine(e.Message);
                return -1;
            }

        }

        private static bool TryInitGDAL()
        {
            // The GDAL folder is found next to the running assembly, not in the working directory.
            var path = Assembly.GetExecutingAssembly().Location;
            string rootFolder = Path.GetDirectoryName(path);
            string gdalFolder = Path.Combine(rootFolder, "GDAL");

            if (Directory.Exists(gdalFolder))
            {
                try
                {
                    GDALSetup.InitializeMultiplatform(gdalFolder);
                    return true;
                }
                catch (Exception e)
                {
                    Console.WriteLine("Could not initialize GDAL: " + e.Message);
                    return false;
                }
            }
            else
            {
                Console.WriteLine("Could not locate GDAL folder " + gdalFolder);
                return false;
            }

        }
    }
}
