/*
 * Each test runs FiaTools.exe SampleShapefile on the point shapefile, plan and terrain of the
 * shared SmallResult fixture, then reads the written shapefile back through PointFeatureLayer and
 * checks its columns point by point. Because xUnit hands one SmallResult to every test of the
 * class, each test writes under its own output name in _res.Dir so that runs don't overwrite each
 * other's files.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using RasMapperLib;
using Xunit;
using RasProcess.Tests;
using static RasProcess.Tests.ProgramRunner;

namespace FiaTools.Tests
{
    public class SampleShapefileTests : IClassFixture<SmallResult>
    {
        readonly SmallResult _res;
        public SampleShapefileTests(SmallResult res) { _res = res; }

        /// <summary>
        /// GetValuesFromColumn gives boxed values, so callers convert them with Convert to compare
        /// them regardless of the numeric type the column is read back as.
        /// </summary>
        static List<object> Column(PointFeatureLayer layer, string name) => layer.GetValuesFromColumn(name);

        [Fact]
        public void SampleShapefileWritesTerrainMaxDepthAndWaterSurfaceAtEachPoint()
        {
            string outShp = Path.Combine(_res.Dir, "sampled.shp");

            var run = Run("FiaTools.exe", "SampleShapefile -i " + Q(_res.Points) + " -o " + Q(outShp) + " -r " + Q(_res.Plan) + " -t " + Q(_res.Terrain), 120);

            // run.All is the assertion message, so a failed run shows the program's output.
            Assert.True(run.ExitCode == 0 && File.Exists(outShp), run.All);
            var result = new PointFeatureLayer("sampled", outShp);
            // The Index column keeps the input points' values in their input order: 10, 11, 12.
            Assert.Equal(new object[] { 10, 11, 12 }, Column(result, "Index").Select(v => (object)Convert.ToInt32(v)));
            var terrain = Column(result, "Terrain").Select(Convert.ToSingle).ToArray();
            var depth = Column(result, "Max Depth").Select(Convert.ToSingle).ToArray();
            var wse = Column(result, "WSEL").Select(Convert.ToSingle).ToArray();
            // (501000, 3999000) lies on the corner of four cells: the terrain there is their mean.
            Assert.Equal(100 + 0.1f * 99.5f - 0.05f * 99.5f, terrain[0], 2);
            Assert.Equal(140f, wse[0], 3);
            // Depth is the water surface minus the terrain. With the expected terrain 100 + 9.95 −
            // 4.975 = 104.975, that is about 35.025, checked to two decimals.
            Assert.Equal(140f - terrain[0], depth[0], 2);
            // Outside the storage area the point is dry.
            Assert.Equal(-9999f, depth[1]);
            Assert.Equal(-9999f, wse[1]);
            // The third point is wet, but only its depth is tied to its own sampled terrain; the
            // terrain value itself is not fixed.
            Assert.Equal(140f - terrain[2], depth[2], 2);
        }

        [Fact]
        public void WetOnlyLeavesOutTheDryPoints()
        {
            string outShp = Path.Combine(_res.Dir, "wet.shp");

            var run = Run("FiaTools.exe", "SampleShapefile -i " + Q(_res.Points) + " -o " + Q(outShp) + " -r " + Q(_res.Plan) + " -t " + Q(_res.Terrain) + " -w", 120);

            Assert.True(run.ExitCode == 0 && File.Exists(outShp), run.All);
            var result = new PointFeatureLayer("wet", outShp);
            // -w keeps points 10 and 12, the two with a depth in the first test, and drops 11,
            // whose depth and WSEL were -9999.
            Assert.Equal(new[] { 10, 12 }, Column(result, "Index").Select(Convert.ToInt32));
        }

        [Fact]
        public void WithoutATerrainArgumentTheGeometrysTerrainIsUsed()
        {
            string outShp = Path.Combine(_res.Dir, "geometryterrain.shp");

            var run = Run("FiaTools.exe", "SampleShapefile -i " + Q(_res.Points) + " -o " + Q(outShp) + " -r " + Q(_res.Plan), 120);

            Assert.True(run.ExitCode == 0 && File.Exists(outShp), run.All);
            var terrain = Column(new PointFeatureLayer("g", outShp), "Terrain").Select(Convert.ToSingle).ToArray();
            // Without -t, the first point must still get the same terrain value as in the run that
            // names the terrain file.
            Assert.Equal(100 + 0.1f * 99.5f - 0.05f * 99.5f, terrain[0], 2);
        }

        [Fact]
        public void ABareOutputNameIsWrittenInTheWorkingFolder()
        {
            // The output name has no folder, and the file is then looked for in _res.Dir, the
            // folder passed as Run's last argument.
            var run = Run("FiaTools.exe", "SampleShapefile -i " + Q(_res.Points) + " -o bare.shp -r " + Q(_res.Plan), 120, _res.Dir);

            Assert.True(run.ExitCode == 0 && File.Exists(Path.Combine(_res.Dir, "bare.shp")), run.All);
        }
    }
}
