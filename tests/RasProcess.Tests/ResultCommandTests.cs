/*
 * Tests that run RasProcess.exe commands against the SmallResult fixture's plan, terrain and temp
 * folder and check the files and HDF5 content each command leaves. Each test starts the program
 * with key=value arguments and a 120 second limit. Its combined output goes into the assertion
 * message so that a failure shows what the program printed. The fixture is shared by every test in
 * the class, so tests that rewrite a file work on a copy or on a new file in the fixture folder.
 */
using System.IO;
using Geospatial.GDALAssist;
using Xunit;
using static RasProcess.Tests.ProgramRunner;

namespace RasProcess.Tests
{
    /// <summary>The commands that read a plan's results, run on the small storage-area result.</summary>
    public class ResultCommandTests : IClassFixture<SmallResult>
    {
        /// <summary>
        /// One fixture instance is built for the whole class and disposed after the last test, so
        /// its plan and terrain must stay unchanged between tests.
        /// </summary>
        readonly SmallResult _res;
        public ResultCommandTests(SmallResult res) { _res = res; }

        [Fact]
        public void StoreMapWritesTheMaximumDepthGrid()
        {
            // The command adds its own extensions to this base name: the checks below expect
            // Depth.dem.tif and Depth.vrt in the maps folder.
            string outBase = Path.Combine(_res.Dir, "maps", "Depth");
            Directory.CreateDirectory(Path.GetDirectoryName(outBase));

            // StoreMap has no argument parser of its own: its key=value arguments are read as its XML tags.
            var run = Run("RasProcess.exe", "StoreMap MapType=depth Result=" + Q(_res.Plan) + " Terrain=" + Q(_res.Terrain) +
                                            " ProfileName=Max OutputBaseFilename=" + Q(outBase), 120);

            string tif = outBase + ".dem.tif";
            Assert.True(File.Exists(tif) && File.Exists(outBase + ".vrt"), run.All);
            using (var g = new GDALRaster(tif))
            {
                float[] v = null;
                g.ReadBand(1, ref v);
                // Worked value: the terrain at row 100, col 60 is 100 + 0.1·60 − 0.05·100 = 101,
                // so the maximum depth under a 140 water surface is 39, compared to two decimals.
                float nodata = (float)g.GetNoData()[0];
                // Cell (row 100, col 60) lies in the storage area, cell (row 100, col 250) outside it.
                Assert.Equal(140f - (100 + 0.1f * 60 - 0.05f * 100), v[100 * g.PixelsWide + 60], 2);
                Assert.Equal(nodata, v[100 * g.PixelsWide + 250]);
            }
        }

        [Fact]
        public void GeneratePostProcessWritesThePostProcessingFileInThePlanOutputFolder()
        {
            var run = Run("RasProcess.exe", "GeneratePostProcess ResultFilename=" + Q(_res.Plan), 120);

            // The output folder name comes from the plan's ShortID attribute, "Small", in the
            // plan's own folder.
            string pp = Path.Combine(_res.Dir, "Small", "PostProcessing.hdf");
            Assert.True(File.Exists(pp), run.All);
            using (var r = new H5Assist.H5Reader(pp))
            {
                Assert.True(r.ExistsAsDataset("Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Storage Areas/Water Surface"));
            }
        }

        [Fact]
        public void CompleteEventConditionsMarksTheEventDataComplete()
        {
            // The command rewrites the plan file: it works on a copy.
            string plan = Path.Combine(_res.Dir, "Event.p01.hdf");
            // A copy is needed because later tests in the class read the fixture plan and would
            // see the rewritten event data.
            File.Copy(_res.Plan, plan);

            var run = Run("RasProcess.exe", "CompleteEventConditions ResultFilename=" + Q(plan), 120);

            Assert.Contains("Completed Writing Event Condition Data", run.StdOut);
            // This checks the file on disk through the library, independent of the console
            // message.
            Assert.True(RasMapperLib.RASEventConditions.EventFileComplete(plan), run.All);
        }

        [Fact]
        public void SetGeometryAssociationStoresTheTerrainRelativeToTheGeometry()
        {
            string geo = Path.Combine(_res.Dir, "Assoc.g01.hdf");
            // A new, empty SI geometry gives the command a file with no terrain set yet.
            RasMapperLib.RASGeometry.CreateEmpty(geo, "Assoc", RasMapperLib.SharedData.EnumUnits.SIUnits);

            var run = Run("RasProcess.exe", "SetGeometryAssociation GeometryFilename=" + Q(geo) + " TerrainFilename=" + Q(_res.Terrain), 120);

            string terrainFile = "";
            using (var r = new H5Assist.H5Reader(geo)) r.ReadAttributeScalar("Geometry", "Terrain Filename", ref terrainFile);
            // The terrain sits in the geometry's folder, so the stored name is "./" plus its file
            // name; the read value is appended to the message for diagnosis.
            Assert.True(terrainFile == "./" + Path.GetFileName(_res.Terrain), run.All + terrainFile);
            // Opening the geometry resolves the relative name back to the terrain's full path.
            Assert.Equal(Path.GetFullPath(_res.Terrain), new RasMapperLib.RASGeometry(geo).Terrain.SourceFilename);
        }

        [Fact]
        public void StoreAllMapsStoresTheStoredMapsListedInTheRasmap()
        {
            // The project file lists the result with one depth map in stored mode, saved by the map layer itself.
            string rasmap = Path.Combine(_res.Dir, "Small.rasmap");
            // This is a static library setting; it is assigned before the map layer is created and
            // saved.
            RasMapperLib.SharedData.RasMapFilename = rasmap;
            var map = new RasMapperLib.RASResultsMap(new RasMapperLib.RASResults(_res.Plan), RasMapperLib.Mapping.MapTypes.Depth);
            map.OutputMode = RasMapperLib.Mapping.OutputModes.StoredDefaultTerrain;
            map.TrySetProfile("Max");
            var doc = new System.Xml.XmlDocument();
            var results = doc.AppendChild(doc.CreateElement("RASMapper")).AppendChild(doc.CreateElement("Results"));
            var resultLayer = (System.Xml.XmlElement)results.AppendChild(doc.CreateElement("Layer"));
            resultLayer.SetAttribute("Type", "RASResults");
            // The result is referenced by a path relative to the project file, in the ".\" form.
            resultLayer.SetAttribute("Filename", ".\\" + Path.GetFileName(_res.Plan));
            // The map layer writes its own XML element, including the stored output mode and the
            // Max profile, under the result layer.
            resultLayer.AppendChild(map.XMLSave(doc, false));
            doc.Save(rasmap);

            var run = Run("RasProcess.exe", "StoreAllMaps RasMapFilename=" + Q(rasmap), 120);

            // The summary line counts the maps stored for each result file.
            Assert.Contains("1 Maps generated for 'Small.p01.hdf'", run.StdOut);
            // The stored map goes to the plan's output folder and is named by map type and
            // profile.
            Assert.True(File.Exists(Path.Combine(_res.Dir, "Small", "Depth (Max).vrt")), run.All);
        }

        [Fact]
        public void LoadSaveGeometryResavesTheLayersInTheCurrentLayout()
        {
            // The plan's storage area has only the old Names dataset; saving writes its attribute table.
            string geo = Path.Combine(_res.Dir, "Resaved.p01.hdf");
            // A copy again, because the command rewrites the file it loads.
            File.Copy(_res.Plan, geo);

            var run = Run("RasProcess.exe", "LoadSaveGeometry Filename=" + Q(geo), 120);

            using (var r = new H5Assist.H5Reader(geo))
                Assert.True(r.ExistsAsDataset(RasMapperLib.RASStorageArea.HDFGroupName + "/Attributes"), run.All);
            // The single storage-area polygon must survive the resave.
            Assert.Equal(1, new RasMapperLib.RASGeometry(geo).StorageArea.FeatureCount());
        }
    }
}
