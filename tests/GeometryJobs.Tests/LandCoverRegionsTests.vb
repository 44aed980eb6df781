''' <summary>
''' Manning's n override regions of a geometry, saved to the geometry file and read back.
''' </summary>
<Collection("GDAL")>
Public Class LandCoverRegionsTests

    ''' <summary>
    ''' Two regions named "Grass" and "grass" keep their own n values through a save and reload:
    ''' the reload matches calibration-table columns to regions ignoring case, so the save renames
    ''' the second one.
    ''' </summary>
    <Fact>
    Public Sub RegionsWhoseNamesDifferOnlyByCaseKeepTheirOwnNValues()
        GeometryFeatureSetTests.WithMapper(
            Sub(dir)
                Dim geom = GeometryFeatureSetTests.NewGeometry(dir)
                Dim regions = geom.LandCoverRegions
                regions.AddFeature(New RasMapperLib.Polygon(New RasMapperLib.PointMs({0, 10, 10, 0}, {0, 0, 10, 10})))
                regions.AddFeature(New RasMapperLib.Polygon(New RasMapperLib.PointMs({20, 30, 30, 20}, {0, 0, 10, 10})))
                regions.SetFeatureName(0, "Grass")
                regions.SetFeatureName(1, "grass")
                Dim baseN As New Geospatial.Rasters.Classifications.Parameter("Manning's n")
                baseN.AddOverride("Forest", 0.1F)
                baseN.AddOverride("Field", 0.05F)
                regions.SetBaseNValueFromClassificationVariable(baseN)
                regions.AddLandCoverMapping(0, "Forest", 0.2F)
                regions.AddLandCoverMapping(0, "Field", 0.3F)
                regions.AddLandCoverMapping(1, "Forest", 0.4F)
                regions.AddLandCoverMapping(1, "Field", 0.5F)
                geom.LoadSaveAllLayers()

                Dim back = New RasMapperLib.RASGeometry(geom.SourceFilename).LandCoverRegions
                Assert.Equal(2, back.FeatureCount())
                Assert.Equal("Grass", back.GetFeatureName(0))
                Assert.Equal(0.2F, back.GetLandCoverMapping(0)("Forest"))
                Assert.Equal(0.3F, back.GetLandCoverMapping(0)("Field"))
                Assert.Equal(0.4F, back.GetLandCoverMapping(1)("Forest"))
                Assert.Equal(0.5F, back.GetLandCoverMapping(1)("Field"))
            End Sub)
    End Sub
End Class
