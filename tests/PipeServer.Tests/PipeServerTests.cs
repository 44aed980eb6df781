/*
 * Integration tests that start the real PipeServer process through the PipeClient launchers, talk
 * to it over pipes, and check what comes back, mostly against files each test writes into its own
 * temporary directory. GdalFixture sets up GDAL once for the "GDAL" collection before any test
 * here runs. Each test instance creates its directory and points the client at the server's
 * folder; Dispose kills any server still running and removes the directory. Pipe exchanges go
 * through WithinTimeLimit, so a server that hangs is killed instead of blocking the run. The two
 * dialog tests give the server its own X display by setting DISPLAY only while it is started.
 */
using System;
using System.IO;
using H5Assist;
using PipeClient;
using Xunit;

namespace PipeServer.Tests
{
    /// <summary>
    /// GDAL is set up once, the way the programs do, before the tests touch RasMapperLib in-process
    /// (SharedData's own setup would otherwise show a modal message box).
    /// </summary>
    public class GdalFixture
    {
        /// <summary>
        /// Two levels above the base directory of the running test assembly, which is the bin
        /// folder where the server and the GDAL folder sit.
        /// </summary>
        public static string Bin => Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", ".."));

        public GdalFixture()
        {
            // xUnit builds this fixture once for every class in the "GDAL" collection, before the
            // first of their tests runs.
            Geospatial.GDALAssist.GDALSetup.InitializeMultiplatform(Path.Combine(Bin, "GDAL"));
        }
    }

    /// <summary>
    /// Classes marked [Collection("GDAL")] share the single GdalFixture, and xUnit runs the tests
    /// of one collection one after another, not in parallel.
    /// </summary>
    [CollectionDefinition("GDAL")]
    public class GdalCollection : ICollectionFixture<GdalFixture> { }

    [Collection("GDAL")]
    public class PipeServerTests : IDisposable
    {
        /// <summary>
        /// xUnit creates a new instance of the class for each test, so every test gets a fresh
        /// directory; "N" formats the Guid as 32 hex digits without hyphens.
        /// </summary>
        readonly string _dir = Path.Combine(Path.GetTempPath(), "pipeservertest_" + Guid.NewGuid().ToString("N"));

        public PipeServerTests()
        {
            Directory.CreateDirectory(_dir);
            // The tests build to bin/tests/PipeServer.Tests/ (and run from a shadow copy); the server is in bin/.
            Client.OverrideServerDirectory = GdalFixture.Bin;
        }

        public void Dispose()
        {
            // A server left running by a failed or timed-out test is ended first; an error while
            // deleting the directory is ignored so that cleanup never fails a test.
            KillServers();
            try { Directory.Delete(_dir, true); } catch { }
        }

        /// <summary>
        /// Runs a client exchange with a time limit; a server that does not answer in time is killed
        /// (which ends the exchange) and the test fails.
        /// </summary>
        static T WithinTimeLimit<T>(Func<T> exchange, int seconds = 60)
        {
            // The exchange runs on a thread-pool task so this thread can stop waiting when the
            // limit passes; an exception thrown inside the exchange reaches the caller wrapped in
            // an AggregateException.
            var task = System.Threading.Tasks.Task.Run(exchange);
            if (!task.Wait(TimeSpan.FromSeconds(seconds)))
            {
                // Ending the server breaks its pipe, which ends the exchange still blocked on the
                // pool thread; the TimeoutException then fails the test.
                KillServers();
                throw new TimeoutException("The server did not answer within " + seconds + " s.");
            }
            return task.Result;
        }

        static void WithinTimeLimit(Action exchange, int seconds = 60)
        {
            // The Action is wrapped as a Func returning 0 to reuse the generic overload; the inner
            // exception is rethrown with its own stack trace, so a failed assertion inside the
            // exchange is reported as itself. A TimeoutException is not an AggregateException and
            // passes through unchanged.
            try { WithinTimeLimit(() => { exchange(); return 0; }, seconds); }
            catch (AggregateException ex) { System.Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw(); }
        }

        /// <summary>Kills the PipeServer processes this test process started and that still run.</summary>
        static void KillServers()
        {
            // Child processes are found by reading /proc, so this only works on Linux. Entries
            // that are not processes, or processes that end during the scan, throw and are skipped
            // by the empty catch.
            int me = System.Diagnostics.Process.GetCurrentProcess().Id;
            foreach (string proc in Directory.GetDirectories("/proc"))
            {
                try
                {
                    // /proc/PID/stat: "pid (name) state ppid ..."
                    string stat = File.ReadAllText(Path.Combine(proc, "stat"));
                    // The process name in parentheses can hold spaces, so parsing starts after the
                    // last ')'; +2 skips ") ", leaving "state ppid ...". For "1234 (PipeServer) S
                    // 1000 ..." this gives "S 1000 ..." and field [1] is 1000.
                    int ppid = int.Parse(stat.Substring(stat.LastIndexOf(')') + 2).Split(' ')[1]);
                    // Only direct children of this test process whose command line holds the
                    // server's exe name are killed; the process id is the /proc directory's name.
                    if (ppid == me && File.ReadAllText(Path.Combine(proc, "cmdline")).Contains(Client.ServerExeName))
                        System.Diagnostics.Process.GetProcessById(int.Parse(Path.GetFileName(proc))).Kill();
                }
                catch { }
            }
        }

        /// <summary>
        /// The file name is fixed, so each test can build one such file in its directory.
        /// </summary>
        string MakeH5(float[,] values, string dataset)
        {
            string file = Path.Combine(_dir, "data.hdf");
            using (var hw = new H5Writer(file))
            {
                hw.WriteArray(dataset, values);
            }
            return file;
        }

        [Fact]
        public void ReadHDF5ReturnsTheRequestedRows()
        {
            // Three rows of two values. The results show that ReadRows takes a start row and a row
            // count and returns the rows flattened: (1, 2) gives rows 1 and 2, (0, 1) gives row 0,
            // and reading backwards works on the same reader.
            var file = MakeH5(new float[,] { { 1, 2 }, { 3, 4 }, { 5, 6 } }, "/Data/Values");

            WithinTimeLimit(() =>
            {
                using (var reader = PipeClient.ReadHDF5.Launch(file, "/Data/Values"))
                {
                    Assert.Equal(new float[] { 3, 4, 5, 6 }, reader.ReadRows(1, 2));
                    Assert.Equal(new float[] { 1, 2 }, reader.ReadRows(0, 1));
                }
            });
        }

        [Fact]
        public void StreamHDF5AsyncServesDatasetsByName()
        {
            var file = MakeH5(new float[,] { { 1, 2, 3 }, { 4, 5, 6 } }, "/Data/Values");

            WithinTimeLimit(() =>
            {
                using (var reader = H5StreamerAsync.Launch())
                {
                    // The file has to be set before datasets can be asked for by name.
                    reader.SetFile(file);
                    Assert.Equal(new float[,] { { 1, 2, 3 }, { 4, 5, 6 } }, reader.ReadDataset("/Data/Values"));
                    // A missing dataset is answered with an empty array, and the next request still pairs up.
                    Assert.Equal(new float[0, 0], reader.ReadDataset("/Data/Missing"));
                    Assert.Equal(6f, reader.ReadDataset("/Data/Values")[1, 2]);
                }
            });
        }

        [Fact]
        public void StreamGeometrySendsEachGeometryFile()
        {
            string siFile = Path.Combine(_dir, "small.g01.hdf");
            string usFile = Path.Combine(_dir, "other.g02.hdf");
            // Two files with different names and unit systems, so each request in one server
            // session has to be answered from its own file.
            RasMapperLib.RASGeometry.CreateEmpty(siFile, "Small geometry", RasMapperLib.SharedData.EnumUnits.SIUnits);
            RasMapperLib.RASGeometry.CreateEmpty(usFile, "Other geometry", RasMapperLib.SharedData.EnumUnits.USCustomary);

            var si = new RasMapperLib.RASGeometry();
            var us = new RasMapperLib.RASGeometry();
            WithinTimeLimit(() =>
            {
                using (var reader = GeometryStreamer.Launch())
                {
                    // The server's answer fills the RASGeometry passed in; the assertions below
                    // read these objects after the exchange has ended.
                    reader.ReadGeometry(siFile, si);
                    reader.ReadGeometry(usFile, us);
                }
            });

            Assert.Equal(siFile, si.SourceFilename);
            Assert.Equal("Small geometry", si.Name);
            Assert.True(si.SIUnits);
            Assert.Equal("Other geometry", us.Name);
            Assert.False(us.SIUnits);
        }

        [Theory]
        [InlineData("StreamGeometry")]
        [InlineData("StreamResult")]
        public void StreamServerExitsWhenTheClientDisconnects(string command)
        {
            int pid;
            // The client goes away without sending the stop name.
            using (Client.StartRemoteServer(Guid.NewGuid().ToString(), command, out pid)) { }

            // The pid comes from the out parameter above; the test passes only if the server ends
            // on its own within 30 s after its client closed the pipe.
            Assert.True(System.Diagnostics.Process.GetProcessById(pid).WaitForExit(30000), "The server did not exit.");
        }

        [Fact]
        public void GenerateMeshReturnsTheMeshOfAGridOfCells()
        {
            // A 100 x 100 square with a 5 x 5 grid of cell centres 20 apart.
            var cx = new double[25];
            var cy = new double[25];
            // n / 5 picks the column and n % 5 the row, so the centres fall at 10, 30, 50, 70 and
            // 90 on each axis: 25 square cells of 20 by 20.
            for (int n = 0; n < 25; n++) { cx[n] = 10 + 20 * (n / 5); cy[n] = 10 + 20 * (n % 5); }
            string geom = Path.Combine(_dir, "small.g01");
            var inputs = new MeshInputs
            {
                GeomFilename = geom, GeomTitle = "Small geometry", MeshName = "Area 1", MeshDate = "01Jan2020 00:00:00",
                ProgXLocation = -1, ProgYLocation = -1, IsSIUnits = true,
                PerimeterX = new double[] { 0, 100, 100, 0 }, PerimeterY = new double[] { 0, 0, 100, 100 },
                BreaklinesStartIndex = new int[0], BreaklineX = new double[0], BreaklineY = new double[0],
                CellCount = 25, CellX = cx, CellY = cy
            };

            var mesh = WithinTimeLimit(() => PipeClient.GenerateMesh.Launch(Guid.NewGuid().ToString(), inputs));

            // Worked numbers for the 5 x 5 grid: every cell has 4 faces, there are 6 x 6 = 36 face
            // points, 2 x 6 x 5 = 60 faces, and each cell is 20 x 20 = 400 in area.
            Assert.Equal(0, mesh.Status);
            Assert.Equal(25, mesh.CellFacesCount.Length);
            Assert.All(mesh.CellFacesCount, c => Assert.Equal(4, c));
            Assert.Equal(36, mesh.FacePointX.Length);
            Assert.Equal(60, mesh.FaceFPA.Length);
            Assert.Equal(400f, mesh.CellAvgSize);
            // The complete mesh is kept in the geometry's HDF file for the next request.
            using (var h5 = new H5Reader(geom + ".hdf"))
            {
                Assert.True(h5.ExistsAsGroup(RasMapperLib.MeshFV2D.MakeMeshGroupName("Area 1")));
            }
        }

        /// <summary>A steady-flow plan file with two profiles, in the layout RASResults reads.</summary>
        string MakeSteadyPlan()
        {
            string file = Path.Combine(_dir, "small.p01.hdf");
            using (var hw = new H5Writer(file))
            {
                hw.WriteAttribute<string>("/", "File Type", "HEC-RAS Results");
                hw.WriteAttribute<string>("/", "Units System", "SI Units");
                hw.CreateGroup("Plan Data/Plan Information");
                hw.WriteAttribute<string>("Plan Data/Plan Information", "Plan Name", "Small plan");
                // The group name is taken from RASResults itself, so the file follows the path the
                // reader looks in.
                hw.CreateGroup(RasMapperLib.RASResults.sSteadyProfileGroup);
                hw.WriteArray(RasMapperLib.RASResults.sSteadyProfileGroup + "/Profile Names", new[] { "PF 1", "PF 2" });
            }
            return file;
        }

        [Fact]
        public void StreamResultSendsThePlanStructure()
        {
            string plan = MakeSteadyPlan();

            var result = new RasMapperLib.RASResults();
            WithinTimeLimit(() =>
            {
                using (var reader = ResultStreamer.Launch())
                {
                    reader.ReadResult(plan, result);
                }
            });

            Assert.Equal(plan, result.SourceFilename);
            Assert.Equal("Small plan", result.Name);
            // No unsteady data is written, so the plan has to be read as steady with the two
            // profile names given.
            Assert.True(result.SteadyHydraulics);
            Assert.Equal(new[] { "PF 1", "PF 2" }, result.ProfileNames);
            Assert.True(result.SIUnits);
            Assert.NotNull(result.Geometry);
        }

        [Fact]
        public void StreamResultAsyncSendsThePlanStructure()
        {
            string plan = MakeSteadyPlan();

            var first = new RasMapperLib.RASResults();
            var second = new RasMapperLib.RASResults();
            WithinTimeLimit(() =>
            {
                using (var reader = ResultStreamerAsync.Launch())
                {
                    // Each request is waited for before the next is sent, so the two requests
                    // follow one another on the same pipe.
                    reader.ReadResultAsync(plan, first).Wait();
                    // The same server answers a second request on the pipe.
                    reader.ReadResultAsync(plan, second).Wait();
                }
            });

            Assert.Equal("Small plan", first.Name);
            Assert.Equal(new[] { "PF 1", "PF 2" }, first.ProfileNames);
            Assert.Equal(new[] { "PF 1", "PF 2" }, second.ProfileNames);
        }

        [Fact]
        public void MapperOpensTheMainWindowInTheServer()
        {
            string rasmap = Path.Combine(_dir, "small.rasmap");
            // The smallest project the test gives the server: a version and an empty map layer
            // list.
            File.WriteAllText(rasmap, "<RASMapper><Version>2.0.0</Version><MapLayers Checked=\"True\" Expanded=\"True\" /></RASMapper>");

            // DISPLAY is changed only around Launch, so the started server inherits the test's own
            // display while the test process gets its old value back right away.
            using (var display = new OwnDisplay())
            {
                int pid;
                string oldDisplay = Environment.GetEnvironmentVariable("DISPLAY");
                Environment.SetEnvironmentVariable("DISPLAY", display.Name);
                try
                {
                    StartRasMapper.Launch(Guid.NewGuid().ToString(), rasmap, "", out pid);
                }
                finally
                {
                    Environment.SetEnvironmentVariable("DISPLAY", oldDisplay);
                }

                var server = System.Diagnostics.Process.GetProcessById(pid);
                try
                {
                    var watch = System.Diagnostics.Stopwatch.StartNew();
                    // Polls every 200 ms until a top-level window named "RAS Mapper" shows, the
                    // server exits, or 30 s pass; the two assertions below tell these endings
                    // apart.
                    while (!display.TopLevelWindowNames().Contains("RAS Mapper") && !server.HasExited && watch.Elapsed.TotalSeconds < 30)
                    {
                        System.Threading.Thread.Sleep(200);
                    }
                    // The server keeps running its window after the client has sent the project.
                    Assert.False(server.HasExited);
                    Assert.Contains("RAS Mapper", display.TopLevelWindowNames());
                }
                finally
                {
                    // The server does not exit on its own while its window is open, so it is
                    // killed here whatever the result.
                    if (!server.HasExited) server.Kill();
                }
            }
        }

        /// <summary>An hourly precipitation grid in mm: a georeferenced GeoTIFF with its time in the band metadata.</summary>
        string MakePrecipitationTiff(int hour, float value)
        {
            string tif = Path.Combine(_dir, "precip" + hour + ".tif");
            // 4 rows by 5 columns, 20 cells, all holding the same value, so any cell read back
            // shows which hour's grid it came from.
            var data = new float[4, 5];
            for (int r = 0; r < 4; r++)
                for (int c = 0; c < 5; c++)
                    data[r, c] = value;
            TiffAssist.FloatTiffWriter.Write(tif, data, new TiffAssist.TiffMetadata<float>(-9999));
            Geospatial.GDALAssist.Metadata.SetLocationInfo(tif, 500000, 4000000, 100);
            Geospatial.GDALAssist.Metadata.SetProjectionInfo(tif, "PROJCS[\"WGS 84 / UTM zone 15N\",GEOGCS[\"WGS 84\",DATUM[\"WGS_1984\",SPHEROID[\"WGS 84\",6378137,298.257223563]],PRIMEM[\"Greenwich\",0],UNIT[\"degree\",0.0174532925199433]],PROJECTION[\"Transverse_Mercator\"],PARAMETER[\"latitude_of_origin\",0],PARAMETER[\"central_meridian\",-93],PARAMETER[\"scale_factor\",0.9996],PARAMETER[\"false_easting\",500000],PARAMETER[\"false_northing\",0],UNIT[\"metre\",1]]");
            using (var r = new Geospatial.GDALAssist.GDALRaster(tif))
            {
                // Band 1 carries the time as text, with the hour padded to two digits, so hour 1
                // gives "01:00:00", together with the units that the import is expected to keep.
                r.SetMetadataItem(1, "Timestamp", "2020-01-01 " + hour.ToString("00") + ":00:00", "");
                r.SetMetadataItem(1, "units", "mm", "");
            }
            return tif;
        }

        [Fact]
        public void ImportMetRasterDataWritesTheGridsTheUserAccepts()
        {
            // The 01:00 grid is listed before the 00:00 grid, so the row order checked below comes
            // from the timestamps and not from the order of the list.
            var files = new[] { MakePrecipitationTiff(1, 2.5f), MakePrecipitationTiff(0, 1f) };
            string output = Path.Combine(_dir, "met.hdf");
            const string dataset = "/Event Conditions/Meteorology/Precipitation/Imported Raster Data";
            var inputs = new MetImporterInputs
            {
                OutputFilename = output, OutputDataset = dataset, Variable = "Precipitation",
                CandidateFiles = files, SubDatasetName = "", Title = "Import precipitation"
            };

            MetImporterOutputs result;
            using (var display = new OwnDisplay())
            {
                System.Threading.Tasks.Task<MetImporterOutputs> import;
                string oldDisplay = Environment.GetEnvironmentVariable("DISPLAY");
                Environment.SetEnvironmentVariable("DISPLAY", display.Name);
                try
                {
                    import = System.Threading.Tasks.Task.Run(() => ImportMetData.Launch(Guid.NewGuid().ToString(), inputs));
                    // The server's Process.Start copies the environment before this goes back.
                    System.Threading.Thread.Sleep(1000);
                }
                finally
                {
                    Environment.SetEnvironmentVariable("DISPLAY", oldDisplay);
                }

                // The dialog lists both bands with their times and the units read from the files;
                // the user presses Ok. (Closing the display ends a server left waiting.)
                var watch = System.Diagnostics.Stopwatch.StartNew();
                // Clicks Ok in the dialog titled by the inputs as soon as it appears; the loop
                // also stops if the import ends first or after 30 s.
                while (!display.Click("Import precipitation", "Ok") && !import.IsCompleted && watch.Elapsed.TotalSeconds < 30)
                {
                    System.Threading.Thread.Sleep(200);
                }
                // The import ran on a task started above; a minute is allowed for it to finish
                // after the click.
                Assert.True(import.Wait(60000), "The import did not finish.");
                result = import.Result;
            }

            Assert.True(result.Success, result.Summary);
            // The summary is also the failure message of the assertion before, so a failed import
            // shows its reason.
            Assert.Equal("Files examined: 2", result.Summary);
            using (var h5 = new H5Reader(output))
            {
                Assert.True(h5.ExistsAsDataset(dataset));
                string units = null;
                h5.ReadAttributeScalar<string>(dataset, "Units", ref units);
                Assert.Equal("mm", units);
                // One row per time step, in time order: the 00:00 grid first.
                float[,] grids = null;
                h5.ReadDataset(dataset, ref grids);
                Assert.Equal(2, grids.GetLength(0));
                // Each row holds one whole grid, 4 x 5 = 20 values flattened, so [1, 19] is the
                // last cell of the 01:00 grid.
                Assert.Equal(20, grids.GetLength(1));
                Assert.Equal(1f, grids[0, 0]);
                Assert.Equal(2.5f, grids[1, 19]);
            }
        }
    }
}
