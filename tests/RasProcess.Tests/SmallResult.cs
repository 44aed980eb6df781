using System;
using System.Collections.Generic;
using System.IO;
using Geospatial.GDALAssist;
using H5Assist;
using RasMapperLib;
using TiffAssist;
using static RasProcess.Tests.ProgramRunner;

namespace RasProcess.Tests
{
    /// <summary>
    /// A small unsteady result: one storage area (x 500500..501500, y 3998500..3999500) whose maximum water
    /// surface is 140, over a terrain 100 + 0.1 x - 0.05 y (in cells of 10 m from (500000, 4000000)), and three
    /// points: two in the storage area and one outside it. The plan's geometry is associated with the terrain.
    /// </summary>
    public class SmallResult : IDisposable
    {
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "smallresult_" + Guid.NewGuid().ToString("N"));
        public readonly string Plan, Terrain, Points;

        public SmallResult()
        {
            Directory.CreateDirectory(Dir);
            GDALSetup.InitializeMultiplatform(Path.Combine(BinFolder, "GDAL"));
            var utm = new EPSGProjection(26915);

            // Terrain: a GeoTIFF (TiffAssist, georeferenced through GDALAssist) made into a terrain the way
            // the CreateTerrain command does.
            string dem = Path.Combine(Dir, "dem.tif");
            FloatTiffWriter.Write(dem, 300, 200, (r, c) => 100 + 0.1f * c - 0.05f * r, new TiffMetadata<float>(-9999, RoundTo.None));
            Metadata.SetLocationInfo(dem, 500000, 4000000, 10);
            Metadata.SetProjectionInfo(dem, utm);
            var md = new TiffMetadata<float>(-9999.0f, RoundTo.Thousandths) { DataType = "Elevation", DataUnits = "Meters" };
            var terrain = new TerrainComputable(md, true, utm, new List<string> { dem }, Dir, "Terrain", float.NaN, false, false, false);
            terrain.Run(Utility.Progress.ProgressReporter.None());
            Terrain = terrain.TerrainFilename;

            // Plan: the geometry's storage area polygon is written by the library's own HDF5 storage.
            Plan = Path.Combine(Dir, "Small.p01.hdf");
            var sa = new PolygonFeatureLayer("Storage Areas");
            var ring = new PointMs();
            ring.Add(new PointM(500500, 3998500));
            ring.Add(new PointM(501500, 3998500));
            ring.Add(new PointM(501500, 3999500));
            ring.Add(new PointM(500500, 3999500));
            sa.AddFeature(new Polygon(ring));
            const string output = "Results/Unsteady/Output/Output Blocks/Base Output";
            using (var hw = new H5Writer(Plan))
            {
                hw.WriteAttribute<string>("/", "File Type", "HEC-RAS Results");
                hw.WriteAttribute<string>("/", "Units System", "SI Units");
                hw.CreateGroup("Plan Data/Plan Information");
                hw.WriteAttribute<string>("Plan Data/Plan Information", "Plan Name", "Small plan");
                // Names the plan's output folder (stored maps, post-processing).
                hw.WriteAttribute<string>("Plan Data/Plan Information", "Plan ShortID", "Small");
                hw.CreateGroup("Event Conditions");
                hw.CreateGroup(RASStorageArea.HDFGroupName);
                // The geometry's terrain, relative to the plan.
                hw.WriteAttribute<string>("Geometry", "Terrain Filename", "./" + Path.GetFileName(Terrain));
                hw.WriteAttribute<string>("Geometry", "Terrain Layername", "Terrain");
                HDF5Storage.WritePolygonFeatures(sa, hw, RASStorageArea.HDFGroupName + "/Polygon");
                hw.WriteArray(RASStorageArea.HDFGroupName + "/Names", new[] { "Pond" });
                hw.WriteArray(output + "/Unsteady Time Series/Time", new double[] { 0, 1 });
                hw.WriteArray(output + "/Unsteady Time Series/Time Date Stamp", new[] { "01JAN2000 00:00:00", "02JAN2000 00:00:00" });
                hw.WriteArray(output + "/Unsteady Time Series/Storage Areas/Water Surface", new float[,] { { 100 }, { 140 } });
                hw.WriteArray(output + "/Summary Output/Storage Areas/Maximum Water Surface", new float[,] { { 140 }, { 1 } });
            }

            // Points with their Index column, saved as a shapefile by the library.
            Points = Path.Combine(Dir, "points.shp");
            var pl = new PointFeatureLayer();
            pl.AddAttributeColumn("Index", typeof(int));
            var xy = new[] { (501000.0, 3999000.0), (502500.0, 3999000.0), (500600.0, 3998600.0) };
            for (int i = 0; i < xy.Length; i++)
                pl.AddFeature(new RasMapperLib.Point(xy[i].Item1, xy[i].Item2))["Index"] = 10 + i;
            pl.SourceFilename = Points;
            pl.Save();
        }

        public void Dispose()
        {
            try { Directory.Delete(Dir, true); } catch { }
        }
    }

}
