' An empty geometry made by the CreateGeometry command (RASGeometry.CreateEmpty,
' as "Add New Geometry" and RasProcess make it), a river, cross sections and a 2D flow area added
' through the geometry's own layers, XS river stations computed from the XS editor, computation points generated as the 2D Flow Area editor's
' "Generate" does (PointGenerator.RegenerateMeshPoints), the mesh computed as "Force Recompute of
' All Meshes" does (RASD2FlowArea.ComputeMeshesFromInputs), the geometry saved, associated with a
' terrain, completed for computations (bank and edge lines, XS interpolation surface, 2D property
' tables) as the CompleteGeometry command does, and reopened.
<Collection("GDAL")>
Public Class GeometryJobTests

    Private Shared Function Line(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As RasMapperLib.Polyline
        Return New RasMapperLib.Polyline(New RasMapperLib.PointMs({x1, x2}, {y1, y2}))
    End Function

    Private Shared Function CreateGeometry(dir As String) As String
        Dim geomFile As String = Path.Combine(dir, "Project.g01.hdf")
        Dim cmd As New RasMapperLib.Scripting.CreateGeometryCommand()
        cmd.ExecuteWith(New Dictionary(Of String, String) From {{"GeometryFilename", geomFile}, {"Title", "Creek"}, {"UnitSystem", "si"}}, New List(Of String))
        Assert.True(File.Exists(geomFile))
        Return geomFile
    End Function

    <Fact>
    Public Sub NewGeometryGetsRiverSectionsAndA2DAreaWithAMeshThatSurvivesSaving()
        Dim dir As String = NewFolder()
        RasMapperLib.SharedData.RasMapFilename = Path.Combine(dir, "Project.rasmap")
        Dim mapper As New RasMapperLib.RASMapper()
        RasMapperLib.SharedData.RasMapper = mapper
        Try
            Dim geomFile As String = CreateGeometry(dir)
            Dim geom As New RasMapperLib.RASGeometry(geomFile)

            geom.River.AddFeature(Line(0, 500, 1000, 500))
            geom.River.SetRiverName(0, "Creek")
            geom.River.SetReachName(0, "Upper")
            For Each x In {200.0, 500.0, 800.0}
                geom.XS.AddFeature(Line(x, 300, x, 700))
            Next
            geom.LoadSaveAllLayers()
            ' XS editor "Compute" > "River Stations": river, reach and station from the crossing.
            ' (Editing the whole geometry needs the host program; the XS layer is edited alone.)
            geom.XS.StartEditing()
            Assert.IsType(Of RasMapperLib.EditLayers.CrossSectionEditor)(geom.XS.FeatureEditor)
            geom.XS.ComputeSetRRRSAll()
            geom.XS.StopEditing(True)
            geom.XS.AfterStoppedEditing()
            Assert.Equal("Upper", geom.XS.GetReachName(1))
            Assert.Equal({"800", "500", "200"}, Enumerable.Range(0, 3).Select(Function(i) geom.XS.GetRiverStationName(i)))

            Dim perim As New RasMapperLib.Polygon(New RasMapperLib.PointMs({2000, 2500, 2500, 2000}, {0, 0, 500, 500}))
            geom.MeshPerimeters.AddFeature(perim)
            geom.MeshPerimeters.SetCellSize(0, 50)
            RasMapperLib.EditLayers.PointGenerator.RegenerateMeshPoints(geom)
            Dim nPoints As Integer = geom.MeshPoints.Points(0).Count
            Assert.InRange(nPoints, 80, 120)

            geom.D2FlowArea.ComputeMeshesFromInputs(Nothing, False)
            Dim mesh = Assert.IsType(Of RasMapperLib.MeshFV2D)(geom.D2FlowArea.Feature(0))
            Assert.Equal(nPoints, mesh.NonVirtualCellCount)
            Assert.True(geom.D2FlowArea.GetMeshUpToDate(0))

            geom.LoadSaveAllLayers()
            ' A sloping terrain under the 2D area, cells of 1, for the hydraulic property tables.
            Dim tif = WriteTiff(Path.Combine(dir, "dem.tif"), 1990, 510, 520, 520, Function(r, c) 100 + c * 0.01F)
            Dim terrainFile As String = CreateTerrain(dir, tif)
            geom.Terrain = New RasMapperLib.TerrainLayer("Terrain", terrainFile)
            Assert.True(geom.CompleteForComputations())
            Assert.Equal(RasMapperLib.TablesStatus.Good, geom.D2FlowArea.ContainsCurrentTables(0).Status)
            Assert.True(RasMapperLib.RASGeometry.GeometryFileComplete(geomFile))

            Dim back As New RasMapperLib.RASGeometry(geomFile)
            Assert.Equal(1, back.River.FeatureCount())
            Assert.Equal("Creek", back.River.GetRiverName(0))
            Assert.Equal(3, back.XS.FeatureCount())
            Assert.Equal(1, back.MeshPerimeters.FeatureCount())
            Assert.Equal(nPoints, back.MeshPoints.Points(0).Count)
            Dim meshBack = Assert.IsType(Of RasMapperLib.MeshFV2D)(back.D2FlowArea.Feature(0))
            Assert.Equal(mesh.CellCount, meshBack.CellCount)
            Assert.Equal(mesh.FaceCount, meshBack.FaceCount)
            Assert.Equal(Path.GetFullPath(terrainFile), Path.GetFullPath(back.TerrainFilename))
            Assert.Equal(mesh.CellCount, back.D2FlowArea.ReadCellVolumeTables(0).Count)
        Finally
            RasMapperLib.SharedData.RasMapper = Nothing
            RasMapperLib.SharedData.RasMapFilename = ""
        End Try
    End Sub
End Class
