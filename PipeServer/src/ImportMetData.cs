/*
 * Runs one meteorological raster import for a client. It reads the output HDF5 file and dataset,
 * the variable name, the candidate files, an optional sub-dataset and a title, then shows the
 * ImportRasterMetData dialog writing into that output file. The variable name chooses the unit
 * dictionary the dialog receives. For precipitation, the save step is replaced by SaveGridHdf5 so
 * that unit attributes are written with the grids. After the dialog closes, the success flag and a
 * message are sent back and the pipe is disconnected.
 */
using System;
using System.Collections.Generic;
using System.IO.Pipes;
using System.Text;
using Geospatial.Rasters;
using H5Assist;
using RasMapperLib;
using Utility.Extensions;
using Utility.Progress;
using Utility.Systems;
using Utility.Units;

namespace PipeServer
{
    public static class ImportMetData
    {
        public static void Start(NamedPipeServerStream server)
        {
            using (System.IO.BinaryReader br = new System.IO.BinaryReader(server, Encoding.Default, true))
            {

                string outputFn = Pipe.ReadString(br);
                Console.WriteLine($"Output Filename: {outputFn}");
                
                string outputDs = Pipe.ReadString(br);
                Console.WriteLine($"Output Dataset: {outputDs}");

                string metVar = Pipe.ReadString(br);
                Console.WriteLine($"Met Variable: {metVar}");

                string[] files = Pipe.ReadStringArray(br);
                Console.WriteLine($"{files.Length} candidate files.");

                // An empty sub-dataset name means the candidate files are used directly rather
                // than through a named sub-dataset.
                string ds1 = Pipe.ReadString(br);
                if (string.IsNullOrEmpty(ds1))
                {
                    Console.WriteLine("Candidate files not using any sub-datasets.");
                }
                else
                {
                    Console.WriteLine($"Candidate files using sub-dataset: {ds1}");
                }

                string title = Pipe.ReadString(br);
                Console.WriteLine($"Title: {title}");

                // GDAL is loaded before the importer is created and opens any raster file.
                SharedData.EnsureLoadGDAL();

                Dictionary<string, List<BaseUnitType>> units = null;
                bool canBeNegative = false;
                //Precipitation needs to be special...

                if (metVar.RoughlyEquals("Wind Speed"))
                {
                    units = WindSpeed.GetUnitDictionary();
                }
                else if (metVar.RoughlyEquals("Wind Direction"))
                {
                    units = WindDirection.GetUnitDictionary();
                }
                else if (metVar.RoughlyEquals("Precipitation"))
                {
                    units = Precipitation.GetPrecipUnitDictionary();
                    // Precipitation is the only variable that sets canBeNegative, and that flag is
                    // used only to choose the save override below.
                    canBeNegative = true;
                }
                else if (metVar.RoughlyEquals("Wind Velocity X") || metVar.RoughlyEquals("Wind Velocity Y"))
                {
                    units = WindSpeed.GetUnitDictionary();
                }
                else
                {
                    // Unrecognized variable names fall through to an empty unit dictionary rather
                    // than an error.
                    units = new Dictionary<string, List<BaseUnitType>>();
                }

                string msg;
                bool success;
                // The writer is disposed when this block ends, after the dialog has finished, so
                // the output file is closed before the reply is sent.
                using (H5Writer hw = new H5Writer(outputFn))
                {
                    ImportRasterMetData irmf = new ImportRasterMetData(files, ds1, hw, outputDs, units);
                    irmf.Text = title;
                    if (canBeNegative)
                    {
                        // The lambda drops the dataType argument and casts the unit to
                        // Precipitation, matching the precipitation unit dictionary chosen above.
                        irmf.OverrideSaveMethod((tsR, dataType, unit, prog) => SaveGridHdf5(hw, outputDs, tsR, (Precipitation)unit, prog));
                    }
                    // ShowDialog blocks this thread until the dialog closes, so no reply is sent
                    // while the import is running.
                    irmf.ShowDialog();
                    
                    msg = $"Files examined: {files.Length}";
                    success = irmf.Success;
                }

                using (var bw = new System.IO.BinaryWriter(server, Encoding.Default, true))
                {
                    // BinaryWriter writes the bool as a single byte, and the message string
                    // follows it.
                    bw.Write(success);
                    Pipe.WriteString(bw, msg);
                    // Mono's Unix pipes (sockets) have no drain wait; what was written stays readable there.
                    try { server.WaitForPipeDrain(); } catch (PlatformNotSupportedException) { }
                }
            }

            server.Disconnect();
        }

        /// <summary>
        /// Writes the precipitation grids with the units and the data type (period-cumulative or
        /// period-average) of the chosen precipitation unit, which the precipitation layer reads back.
        /// </summary>
        private static void SaveGridHdf5(H5Writer hw, string dataset, ITimeSeriesRaster<float> tsR, Precipitation unit, ProgressReporter prog)
        {
            Geospatial.IO.H5RasterWriter.WriteTimeSeriesRaster(hw, tsR, dataset, -9999, prog);
            hw.WriteAttribute<string>(dataset, ImportRasterMetData.UnitsAttributeName, unit.Name);
            hw.WriteAttribute<string>(dataset, ImportRasterMetData.DataTypeAttributeName, unit.DataTypeName);
        }
    }
}
