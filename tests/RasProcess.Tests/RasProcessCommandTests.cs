using System.Collections.Generic;
using System.IO;
using System.Linq;
using Geospatial.GDALAssist;
using Xunit;
using static RasProcess.Tests.ProgramRunner;

namespace RasProcess.Tests
{
    public class RasProcessCommandTests : IClassFixture<Inputs>
    {
        readonly Inputs _in;
        public RasProcessCommandTests(Inputs inputs) { _in = inputs; }

        static readonly Projection Utm15N = new EPSGProjection(26915);

        [Fact]
        public void GetProjectionWritesTheRastersProjectionAsEsriPrj()
        {
            string tif = _in.GeoTiff("proj.tif", 20, 10, (r, c) => r + c, Utm15N);
            string prj = _in.PathOf("proj.prj");

            var res = Run("RasProcess.exe", "GetProjection file=" + Q(tif) + " out=" + Q(prj));

            Assert.True(File.Exists(prj), res.All);
            Assert.Contains("Projection saved to", res.StdOut);
            Assert.True(new ESRIProjection(prj).IsEqual(Utm15N), File.ReadAllText(prj));
        }

        [Fact]
        public void TiffDiagPrintsTheTiffStructure()
        {
            string tif = _in.GeoTiff("diag.tif", 300, 20, (r, c) => c, Utm15N);

            var res = Run("RasProcess.exe", "TiffDiag " + Q(tif));

            Assert.Equal(0, res.ExitCode);
            // The dump walks the directories down to the GeoTIFF keys.
            Assert.Contains("Directories", res.StdOut);
            Assert.Contains("NAD83 / UTM zone 15N", res.StdOut);
            // GeoKeyDirectory (SHORT), unknown to the TIFF library, as numbers: version 1.1.0, key count, first key 1024.
            Assert.Matches(@"\[1, 1, 0, \d+, 1024, ", res.StdOut);
        }

        [Fact]
        public void DirectorySummaryWritesOneDatasetPerFileWithLengthAndHash()
        {
            string root = _in.PathOf("summary");
            Directory.CreateDirectory(Path.Combine(root, "sub"));
            File.WriteAllText(Path.Combine(root, "a.txt"), "abc");
            File.WriteAllBytes(Path.Combine(root, "sub", "b.bin"), new byte[] { 1, 2, 3, 4, 5 });
            string outFile = _in.PathOf("summary.txt");

            var res = Run("RasProcess.exe", "DirectorySummary " + Q(root) + " " + Q(outFile));

            string hdf = _in.PathOf("summary.hdf");
            Assert.True(File.Exists(hdf), res.All);
            using (var r = new H5Assist.H5Reader(hdf))
            {
                string rootDir = "";
                r.ReadAttributeScalar("/", "Root Directory", ref rootDir);
                Assert.Equal(Path.GetFullPath(root), rootDir);
                long length = 0;
                r.ReadAttributeScalar("/sub/b.bin", "Length", ref length);
                Assert.Equal(5L, length);
                byte[] hash = null;
                r.ReadAttribute("/a.txt", "Hash", ref hash);
                Assert.Equal(System.Security.Cryptography.SHA1.Create().ComputeHash(System.Text.Encoding.ASCII.GetBytes("abc")), hash);
            }
        }

        [Fact]
        public void DirectorySummaryKeepsFoldersThatDifferOnlyAfterADotApart()
        {
            string root = _in.PathOf("versions");
            Directory.CreateDirectory(Path.Combine(root, "v1.1"));
            Directory.CreateDirectory(Path.Combine(root, "v1.2"));
            File.WriteAllText(Path.Combine(root, "v1.1", "a.txt"), "abc");
            File.WriteAllText(Path.Combine(root, "v1.2", "a.txt"), "abcdef");
            string hdf = _in.PathOf("versions.hdf");

            var res = Run("RasProcess.exe", "DirectorySummary " + Q(root) + " " + Q(hdf));

            Assert.True(File.Exists(hdf), res.All);
            using (var r = new H5Assist.H5Reader(hdf))
            {
                long length = 0;
                r.ReadAttributeScalar("/v1.1/a.txt", "Length", ref length);
                Assert.Equal(3L, length);
                r.ReadAttributeScalar("/v1.2/a.txt", "Length", ref length);
                Assert.Equal(6L, length);
            }
        }

        [Fact]
        public void DirectorySummaryOfAMissingFolderSaysSoAndWritesNothing()
        {
            var res = Run("RasProcess.exe", "DirectorySummary " + Q(_in.PathOf("nosuchdir")) + " " + Q(_in.PathOf("missing.hdf")));

            Assert.Contains("does not exist", res.All);
            Assert.DoesNotContain("Unhandled", res.All);
            Assert.False(File.Exists(_in.PathOf("missing.hdf")));
        }

        [Fact]
        public void DiffH5ReportsTheDatasetsThatDiffer()
        {
            string a = _in.PathOf("base.hdf"), b = _in.PathOf("new.hdf");
            using (var w = new H5Assist.H5Writer(a))
            {
                w.WriteArray("/Results/Depth", new float[] { 1, 2, 3 });
                w.WriteArray("/Results/Same", new int[] { 7, 8 });
            }
            using (var w = new H5Assist.H5Writer(b))
            {
                w.WriteArray("/Results/Depth", new float[] { 1, 2, 4 });
                w.WriteArray("/Results/Same", new int[] { 7, 8 });
            }

            var res = Run("RasProcess.exe", "DiffH5 " + Q(a) + " " + Q(b));

            Assert.Equal(0, res.ExitCode);
            Assert.Contains("DATASET: /Results/Same", res.StdOut);
            // One value differs: the third of Depth.
            Assert.Contains("</> Dataset[2] 3 [Base] vs 4 [New]", res.StdOut);
            Assert.Single(System.Text.RegularExpressions.Regex.Matches(res.StdOut, "</>"));
        }

        [Fact]
        public void AKeyValueArgumentWithTwoEqualsSignsIsRefusedBeforeAnyCommandRuns()
        {
            string tif = _in.GeoTiff("refused.tif", 4, 4, (r, c) => 1, Utm15N);
            string prj = _in.PathOf("refused.prj");

            // "out=a=b" splits into three parts: Main shows its usage and runs nothing.
            var res = Run("RasProcess.exe", "GetProjection file=" + Q(tif) + " out=" + Q(prj + "=b"));

            Assert.Contains("usage", res.StdOut.ToLowerInvariant());
            Assert.DoesNotContain("Projection saved", res.StdOut);
            Assert.False(File.Exists(prj) || File.Exists(prj + "=b"));
        }

        [Fact]
        public void CreateTerrainBuildsTheTerrainHdfAndItsGeoTiffFromTheInputs()
        {
            string tif = _in.GeoTiff("dem.tif", 300, 40, (r, c) => 100 + 0.5f * c - 0.25f * r, Utm15N);
            string prj = _in.PathOf("terrain.prj");
            Utm15N.ExportEsri(prj);
            string outDir = _in.PathOf("terrain");

            // ".hdf" is added to the out= name.
            var res = Run("RasProcess.exe", "CreateTerrain units=Feet stitch=true prj=" + Q(prj) + " out=" + Q(Path.Combine(outDir, "Terrain")) + " " + Q(tif), 120);

            string hdf = Path.Combine(outDir, "Terrain.hdf");
            Assert.True(File.Exists(hdf), res.All);
            Assert.True(File.Exists(Path.Combine(outDir, "Terrain.vrt")), res.All);
            using (var r = new H5Assist.H5Reader(hdf))
            {
                string file = "";
                r.ReadAttributeScalar("Terrain/Terrain.dem", "File", ref file);
                Assert.Equal("Terrain.dem.tif", file);
            }
            using (var g = new GDALRaster(Path.Combine(outDir, "Terrain.dem.tif")))
            {
                Assert.True(g.GetProjection().IsEqual(Utm15N));
                Assert.Equal(500000, g.GetFullNativeExtents().Left, 6);
                float[] v = null;
                g.ReadBand(1, ref v);
                Assert.Equal(300 * 40, v.Length);
                Assert.Equal(100 + 0.5f * 7 - 0.25f * 3, v[3 * 300 + 7], 3);
            }
        }

        [Fact]
        public void ACommandFileSavedByTheLibraryRunsInRasProcess()
        {
            string src = _in.PathOf("plan.hdf"), dst = _in.PathOf("plan_noresults.hdf");
            using (var w = new H5Assist.H5Writer(src))
            {
                w.WriteArray("/Geometry/Cells", new int[] { 1, 2, 3 });
                w.WriteArray("/Results/Depth", new float[] { 0.5f });
                w.WriteAttribute("/", "File Type", "HEC-RAS Results");
            }
            // What Command.ExecuteOutOfProcess hands to RasProcess: the saved command and its argument.
            var cmd = new RasMapperLib.Scripting.RemoveResultsCommand { SourceFilename = src, DestinationFilename = dst };
            string xml = _in.PathOf("command.xml");
            cmd.XMLSave().Save(xml);

            var res = Run("RasProcess.exe", RasMapperLib.Scripting.Command.MakeCommandFileArgs(xml));

            Assert.True(File.Exists(dst), res.All);
            using (var r = new H5Assist.H5Reader(dst))
            {
                Assert.Equal(new[] { "Geometry" }, r.GetGroupNames("/"));
                string type = "";
                r.ReadAttributeScalar("/", "File Type", ref type);
                Assert.Equal("HEC-RAS Results", type);
            }
        }

        static string Attr(string file, string obj, string name)
        {
            string v = "";
            using (var r = new H5Assist.H5Reader(file)) r.ReadAttributeScalar(obj, name, ref v);
            return v;
        }

        [Fact]
        public void RemoveResultsWithRelativePathsKeepsTheTerrainAndLandCoverRelativeToTheCopy()
        {
            Directory.CreateDirectory(_in.PathOf("rel/geo"));
            Directory.CreateDirectory(_in.PathOf("rel/rr"));
            using (var w = new H5Assist.H5Writer(_in.PathOf("rel/geo/m.g01.hdf")))
            {
                w.CreateGroup("Geometry");
                w.WriteAttribute("Geometry", "Terrain Filename", "..\\terr\\T.hdf");
                w.WriteAttribute("Geometry", "Land Cover Filename", ".\\lc\\LandCover.hdf");
            }

            // Run from the plan's own folder, with names as a user types them.
            var res = Run("RasProcess.exe", "RemoveResults Source=m.g01.hdf Destination=../rr/m.g01.hdf", workingDirectory: _in.PathOf("rel/geo"));

            string copy = _in.PathOf("rel/rr/m.g01.hdf");
            Assert.True(File.Exists(copy), res.All);
            Assert.Equal("../terr/T.hdf", Attr(copy, "Geometry", "Terrain Filename"));
            Assert.Equal("../geo/lc/LandCover.hdf", Attr(copy, "Geometry", "Land Cover Filename"));
        }

        [Fact]
        public void CreateGeometryWritesAnEmptyGeometryWithTitleAndUnits()
        {
            string geo = _in.PathOf("created.g01.hdf");

            var res = Run("RasProcess.exe", "CreateGeometry GeometryFilename=" + Q(geo) + " Title=Creek UnitSystem=si");

            Assert.True(File.Exists(geo), res.All);
            Assert.Equal("HEC-RAS Geometry", Attr(geo, "/", "File Type"));
            Assert.Equal("SI Units", Attr(geo, "/", "Units System"));
            Assert.Equal("Creek", Attr(geo, "Geometry", "Title"));
        }

        [Fact]
        public void CompleteGeometryMarksTheGeometryComplete()
        {
            string geo = _in.PathOf("complete.g01.hdf");
            RasMapperLib.RASGeometry.CreateEmpty(geo, "Creek", RasMapperLib.SharedData.EnumUnits.USCustomary);

            // CompleteGeometry has no argument parser of its own: its key=value arguments are read as its XML tags.
            var res = Run("RasProcess.exe", "CompleteGeometry GeometryFilename=" + Q(geo));

            Assert.Contains("Completed Writing Geometry", res.StdOut);
            Assert.True(RasMapperLib.RASGeometry.GeometryFileComplete(geo), res.All);
        }

        [Fact]
        public void TheDebugSwitchIsNeitherTheCommandNorOneOfItsArguments()
        {
            string root = _in.PathOf("debugdir");
            Directory.CreateDirectory(root);
            File.WriteAllText(Path.Combine(root, "x.txt"), "x");

            // DirectorySummary takes exactly two plain arguments.
            var res = Run("RasProcess.exe", "-debug DirectorySummary " + Q(root) + " " + Q(_in.PathOf("debug.hdf")));

            Assert.True(File.Exists(_in.PathOf("debug.hdf")), res.All);
        }

        static List<long[]> ReadPolygons(string file)
        {
            var polys = new List<long[]>();
            using (var br = new BinaryReader(File.OpenRead(file)))
                while (br.BaseStream.Position < br.BaseStream.Length)
                {
                    var xy = new long[2 * br.ReadInt32()];
                    for (int i = 0; i < xy.Length; i++) xy[i] = br.ReadInt64();
                    polys.Add(xy);
                }
            return polys;
        }

        static double Area(long[] xy)
        {
            double a = 0;
            int n = xy.Length / 2;
            for (int i = 0; i < n; i++)
            {
                int j = (i + 1) % n;
                a += (double)xy[2 * i] * xy[2 * j + 1] - (double)xy[2 * j] * xy[2 * i + 1];
            }
            return System.Math.Abs(a / 2);
        }

        [Fact]
        public void MergePolygonRunsOutOfProcessAndUnitesTheOverlappingPolygons()
        {
            // The binary polygon file the contour-band store writes: per polygon an Int32 point count, then Int64 x, y.
            string bin = _in.PathOf("polygons.bin");
            using (var bw = new BinaryWriter(File.Create(bin)))
                foreach (var sq in new[] { new long[] { 0, 0, 10, 0, 10, 10, 0, 10 }, new long[] { 5, 0, 15, 0, 15, 10, 5, 10 }, new long[] { 100, 100, 110, 100, 110, 110, 100, 110 } })
                {
                    bw.Write(sq.Length / 2);
                    foreach (long v in sq) bw.Write(v * 1000);
                }
            RasMapperLib.Scripting.Command.RASProcessEXE = Path.Combine(BinFolder, "RasProcess.exe");

            RunLibraryCall(() => RasMapperLib.Scripting.MergePolygonCommand.ExecuteOutOfProcess(bin));

            var merged = ReadPolygons(RasMapperLib.ContourBandRaster.CreateOutputFilename(bin));
            Assert.Equal(new[] { 100e6, 150e6 }, merged.Select(Area).OrderBy(a => a));
        }

        [Fact]
        public void ComputePropertyTablesWritesTheTablesOfTheGeometrys2DArea()
        {
            // Ground rising 0.01 per metre eastwards (cells of 1 m from x 1990), under a 500 x 500 2D area of 50 m cells.
            string dem = _in.GeoTiff("ground.tif", 520, 520, (r, c) => 100 + 0.01f * c, Utm15N, 1990, 510, 1);
            var md = new TiffAssist.TiffMetadata<float>(-9999, TiffAssist.RoundTo.Thousandths) { DataType = "Elevation", DataUnits = "Meters" };
            var terrain = new RasMapperLib.TerrainComputable(md, true, Utm15N, new List<string> { dem }, _in.Dir, "Ground", float.NaN, false, false, false);
            terrain.Run(Utility.Progress.ProgressReporter.None());
            string geo = _in.PathOf("tables.g01.hdf");
            RasMapperLib.RASGeometry.CreateEmpty(geo, "Creek", RasMapperLib.SharedData.EnumUnits.SIUnits);
            var geom = new RasMapperLib.RASGeometry(geo);
            geom.Terrain = new RasMapperLib.TerrainLayer("Ground", terrain.TerrainFilename);
            geom.MeshPerimeters.AddFeature(new RasMapperLib.Polygon(new RasMapperLib.PointMs(new double[] { 2000, 2500, 2500, 2000 }, new double[] { 0, 0, 500, 500 })));
            geom.MeshPerimeters.SetCellSize(0, 50);
            RasMapperLib.EditLayers.PointGenerator.RegenerateMeshPoints(geom);
            geom.D2FlowArea.ComputeMeshesFromInputs(null, false);
            geom.LoadSaveAllLayers();
            Assert.NotEqual(RasMapperLib.TablesStatus.Good, geom.D2FlowArea.ContainsCurrentTables(0).Status);

            // ComputePropertyTables has no argument parser of its own: its key=value arguments are read as its XML tags.
            var res = Run("RasProcess.exe", "ComputePropertyTables Geometry=" + Q(geo), 120);

            var back = new RasMapperLib.RASGeometry(geo);
            Assert.True(back.D2FlowArea.ContainsCurrentTables(0).Status == RasMapperLib.TablesStatus.Good, res.All);
            var mesh = back.D2FlowArea.Mesh(0);
            Assert.Equal(100, mesh.NonVirtualCellCount);
            string group = RasMapperLib.RASD2FlowArea.MakeMeshGroupName(back.D2FlowArea.GetFeatureName(0));
            using (var r = new H5Assist.H5Reader(geo))
            {
                float[] faceMin = null;
                r.ReadDataset(group + "/Faces Minimum Elevation", ref faceMin);
                Assert.Equal(mesh.FaceCount, faceMin.Length);
                // A face's lowest ground is at its west end: 100 + 0.01 (x - 1990.5).
                for (int f = 0; f < mesh.FaceCount; f++)
                {
                    double ground = 100 + 0.01 * (mesh.FaceSegment(f).MinX - 1990.5);
                    Assert.InRange(faceMin[f], ground - 0.01, ground + 0.01);
                }
                int[,] cellInfo = null;
                float[,] cellVolume = null;
                r.ReadDataset(group + "/Cells Volume Elevation Info", ref cellInfo);
                r.ReadDataset(group + "/Cells Volume Elevation Values", ref cellVolume);
                Assert.Equal(mesh.CellCount, cellInfo.GetLength(0));
                // At the top of its table a cell is wet all over: its volume is its area times the depth over its centroid.
                for (int c = 0; c < mesh.NonVirtualCellCount; c++)
                {
                    int top = cellInfo[c, 0] + cellInfo[c, 1] - 1;
                    var cell = mesh.CellPolygon(c);
                    double full = System.Math.Abs(cell.Area) * (cellVolume[top, 0] - (100 + 0.01 * (cell.Centroid().X - 1990.5)));
                    Assert.InRange(cellVolume[top, 1], full * 0.99, full * 1.01);
                }
            }
        }
    }
}
