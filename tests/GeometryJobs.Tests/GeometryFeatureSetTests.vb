' The geometry's other feature sets, each added through the
' geometry's own layer and run through the method its menu calls, then saved and read back:
' a storage area's elevation-volume data ("Compute Elevation-Volume Data"), a breakline and a
' refinement region enforced in the 2D mesh ("Enforce All Breaklines" / "Enforce All Regions"),
' a boundary-condition line on the 2D perimeter ("(Re)compute Connectivity"), a structure on the
' StructureLayer, the XS terrain GeoTIFF export (Export > "Create Terrain GeoTiff from XS's"), and
' a geometry added to the Geometries group as the host answers "Add New Geometry", then deleted
' from its own menu ("Delete Geometry").
<Collection("GDAL")>
Public Class GeometryFeatureSetTests

    Private Shared Function Line(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As RasMapperLib.Polyline
        Return New RasMapperLib.Polyline(New RasMapperLib.PointMs({x1, x2}, {y1, y2}))
    End Function

    Private Shared Function Box(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As RasMapperLib.Polygon
        Return New RasMapperLib.Polygon(New RasMapperLib.PointMs({x1, x2, x2, x1}, {y1, y1, y2, y2}))
    End Function

    ''' <summary>An empty geometry from the CreateGeometry command, as "Add New Geometry" makes it.</summary>
    Friend Shared Function NewGeometry(dir As String) As RasMapperLib.RASGeometry
        Dim geomFile As String = Path.Combine(dir, "Project.g01.hdf")
        Dim cmd As New RasMapperLib.Scripting.CreateGeometryCommand()
        cmd.ExecuteWith(New Dictionary(Of String, String) From {{"GeometryFilename", geomFile}, {"Title", "Creek"}, {"UnitSystem", "si"}}, New List(Of String))
        Return New RasMapperLib.RASGeometry(geomFile)
    End Function

    ''' <summary>A terrain sloping 0.01 per cell eastwards, 100 at x = 1990, cells of 1, over x 1990..2510, y -10..510.</summary>
    Friend Shared Function SlopingTerrain(dir As String) As RasMapperLib.TerrainLayer
        Dim tif = WriteTiff(Path.Combine(dir, "dem.tif"), 1990, 510, 520, 520, Function(r, c) 100 + c * 0.01F)
        Return New RasMapperLib.TerrainLayer("Terrain", CreateTerrain(dir, tif))
    End Function

    ''' <summary>Opens the layer's right-click menu (as the layer tree does) and clicks the named item.</summary>
    Friend Shared Sub ClickLayerMenu(layer As RasMapperLib.Layer, text As String)
        Dim cms = layer.ContextMenuStrip
        cms.Show(New System.Drawing.Point(0, 0))
        Dim item = cms.Items.OfType(Of System.Windows.Forms.ToolStripMenuItem)().FirstOrDefault(Function(i) i.Text.Trim() = text)
        cms.Close()
        If item Is Nothing Then Assert.Fail("No item " & text & " among: " & String.Join(", ", cms.Items.Cast(Of System.Windows.Forms.ToolStripItem)().Select(Function(i) i.Text)))
        Assert.True(item.Enabled, text & " is disabled")
        item.PerformClick()
    End Sub

    Friend Shared Sub WithMapper(body As Action(Of String))
        Dim dir As String = NewFolder()
        RasMapperLib.SharedData.RasMapFilename = Path.Combine(dir, "Project.rasmap")
        RasMapperLib.SharedData.RasMapper = New RasMapperLib.RASMapper()
        ' The project's units, as the host passes them (SI: volumes in 1000 m3).
        Dim units = RasMapperLib.SharedData.UnitsSystem()
        RasMapperLib.SharedData.SetUnitsSystem(RasMapperLib.SharedData.sSIUnits)
        Try
            body(dir)
        Finally
            RasMapperLib.SharedData.SetUnitsSystem(units)
            RasMapperLib.SharedData.RasMapper = Nothing
            RasMapperLib.SharedData.RasMapFilename = ""
        End Try
    End Sub

    <Fact>
    Public Sub StorageAreaElevationVolumeIsComputedFromTheTerrainAndSaved()
        WithMapper(
            Sub(dir)
                Dim geom = NewGeometry(dir)
                geom.Terrain = SlopingTerrain(dir)
                ' 100 x 100 on ground rising from 101.1 to 102.1: full at 102.1 it holds 100 * 100 * 0.5 m3 = 5 (1000 m3).
                geom.StorageArea.AddFeature(Box(2100, 100, 2200, 200))
                geom.StorageArea.SetFeatureName(0, "Pond")
                geom.StorageArea.StartEditing()
                ClickLayerMenu(geom.StorageArea, "Compute Elevation-Volume Data")
                geom.StorageArea.StopEditing(True)
                geom.StorageArea.AfterStoppedEditing()
                geom.LoadSaveAllLayers()

                Dim back As New RasMapperLib.RASGeometry(geom.SourceFilename)
                Assert.Equal(1, back.StorageArea.FeatureCount())
                Assert.Equal("Pond", back.StorageArea.GetFeatureName(0))
                Dim curve = back.StorageArea.GetVolumeElevationCurve(0)
                Assert.NotNull(curve)
                Assert.InRange(back.StorageArea.MinElevation(0), 101.0F, 101.2F)
                Dim top = curve.Last()
                Assert.InRange(top.Y, 102.0, 102.2)
                Assert.InRange(top.X, 4.5, 5.5)
            End Sub)
    End Sub

    ''' <summary>A new geometry on the sloping terrain with the 2D area below and its mesh computed.</summary>
    Friend Shared Function MeshedGeometry(dir As String) As RasMapperLib.RASGeometry
        Dim geom = NewGeometry(dir)
        geom.Terrain = SlopingTerrain(dir)
        Add2DArea(geom)
        geom.D2FlowArea.ComputeMeshesFromInputs(Nothing, False)
        Return geom
    End Function

    ''' <summary>A 500 x 500 2D flow area of 50 m cells over x 2000..2500, y 0..500, with its computation points.</summary>
    Friend Shared Sub Add2DArea(geom As RasMapperLib.RASGeometry)
        geom.MeshPerimeters.AddFeature(Box(2000, 0, 2500, 500))
        geom.MeshPerimeters.SetCellSize(0, 50)
        RasMapperLib.EditLayers.PointGenerator.RegenerateMeshPoints(geom)
    End Sub

    Private Shared Function PointsIn(geom As RasMapperLib.RASGeometry, x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Integer
        Dim pts = geom.MeshPoints.Points(0)
        Return Enumerable.Range(0, pts.Count).Select(Function(i) pts(i)).Count(Function(p) p.X > x1 AndAlso p.X < x2 AndAlso p.Y > y1 AndAlso p.Y < y2)
    End Function

    <Fact>
    Public Sub BreaklineIsEnforcedInTheMeshAndSaved()
        WithMapper(
            Sub(dir)
                Dim geom = NewGeometry(dir)
                Add2DArea(geom)
                ' A breakline across the area with 10 m cells near it, as "Edit Breakline Properties" sets them.
                geom.BreakLines.AddFeature(Line(2100, 250, 2400, 250))
                geom.BreakLines.SetFeatureName(0, "Levee")
                geom.BreakLines.FeatureRow(0)(geom.BreakLines.NearSpacingColumnName) = 10.0F
                geom.BreakLines.FeatureRow(0)(geom.BreakLines.FarSpacingColumnName) = 50.0F
                ' Editing starts from the saved geometry.
                geom.LoadSaveAllLayers()
                Settle()
                Assert.Equal(0, PointsIn(geom, 2120, 240, 2380, 260))

                geom.BreakLines.StartEditing()
                ClickLayerMenu(geom.BreakLines, "Enforce All Breaklines")
                geom.BreakLines.StopEditing(True)
                geom.BreakLines.AfterStoppedEditing()
                Settle()

                ' Rows 5 m either side of the line, one point per 10 m: about 2 * 26 between x 2120 and 2380.
                Dim nearLine = PointsIn(geom, 2120, 240, 2380, 260)
                Assert.InRange(nearLine, 40, 70)

                geom.D2FlowArea.ComputeMeshesFromInputs(Nothing, False)
                Dim mesh = DirectCast(geom.D2FlowArea.Feature(0), RasMapperLib.MeshFV2D)
                Assert.True(mesh.IsComplete, mesh.StatusMessage)
                Dim nPoints = geom.MeshPoints.Points(0).Count
                Assert.Equal(nPoints, mesh.NonVirtualCellCount)
                geom.LoadSaveAllLayers()

                Dim back As New RasMapperLib.RASGeometry(geom.SourceFilename)
                Assert.Equal("Levee", back.BreakLines.GetFeatureName(0))
                Assert.Equal(10.0F, CSng(back.BreakLines.FeatureRow(0)(back.BreakLines.NearSpacingColumnName)))
                Assert.Equal(nearLine, PointsIn(back, 2120, 240, 2380, 260))
                Assert.Equal(nPoints, DirectCast(back.D2FlowArea.Feature(0), RasMapperLib.MeshFV2D).NonVirtualCellCount)
            End Sub)
    End Sub

    <Fact>
    Public Sub RefinementRegionIsEnforcedInTheMeshAndSaved()
        WithMapper(
            Sub(dir)
                Dim geom = NewGeometry(dir)
                Add2DArea(geom)
                ' A 200 x 200 region of 10 m cells, as "Edit Refinement Region Properties" sets it.
                geom.MeshRegions.AddFeature(Box(2030, 70, 2230, 270))
                geom.MeshRegions.SetFeatureName(0, "Town")
                geom.MeshRegions.SetCellSize(0, 10)
                geom.LoadSaveAllLayers()
                Settle()
                Assert.Equal(1, PointsIn(geom, 2100, 140, 2160, 200))

                geom.MeshRegions.StartEditing()
                ClickLayerMenu(geom.MeshRegions, "Enforce All Regions")
                geom.MeshRegions.StopEditing(True)
                geom.MeshRegions.AfterStoppedEditing()
                Settle()

                ' The middle of the region, one 50 m point before, gets 10 m points, saved with the regions.
                Dim inRegion = PointsIn(geom, 2100, 140, 2160, 200)
                Assert.InRange(inRegion, 10, 40)
                Assert.Equal(inRegion, PointsIn(New RasMapperLib.RASGeometry(geom.SourceFilename), 2100, 140, 2160, 200))

                geom.D2FlowArea.ComputeMeshesFromInputs(Nothing, False)
                Dim mesh = DirectCast(geom.D2FlowArea.Feature(0), RasMapperLib.MeshFV2D)
                Assert.True(mesh.IsComplete, mesh.StatusMessage)
                Dim nPoints = geom.MeshPoints.Points(0).Count
                Assert.Equal(nPoints, mesh.NonVirtualCellCount)
                geom.LoadSaveAllLayers()

                Dim back As New RasMapperLib.RASGeometry(geom.SourceFilename)
                Assert.Equal("Town", back.MeshRegions.GetFeatureName(0))
                Assert.Equal(10.0F, back.MeshRegions.GetCellSize(0))
                Assert.Equal(nPoints, DirectCast(back.D2FlowArea.Feature(0), RasMapperLib.MeshFV2D).NonVirtualCellCount)
            End Sub)
    End Sub

    <Fact>
    Public Sub BoundaryConditionLineOnThe2DPerimeterGetsItsFacesAndIsSaved()
        WithMapper(
            Sub(dir)
                Dim geom = NewGeometry(dir)
                Add2DArea(geom)
                geom.D2FlowArea.ComputeMeshesFromInputs(Nothing, False)
                ' An inflow line drawn just outside the east edge from y 110 to 390, tied to the area as its
                ' attribute table sets it.
                geom.BoundaryConditionLines.AddFeature(Line(2502, 110, 2502, 390))
                geom.BoundaryConditionLines.SetFeatureName(0, "Inflow")
                geom.BoundaryConditionLines.SetSA2DName(0, geom.D2FlowArea.GetFeatureName(0))
                geom.BoundaryConditionLines.SetConnectionType(0, "External")
                geom.LoadSaveAllLayers()

                ClickLayerMenu(geom.BoundaryConditionLines, "(Re)compute Connectivity")

                Dim back As New RasMapperLib.RASGeometry(geom.SourceFilename)
                Assert.Equal("Inflow", back.BoundaryConditionLines.GetFeatureName(0))
                Assert.Equal("External", back.BoundaryConditionLines.GetConnectionType(0))
                Dim faces = back.BoundaryConditionLines.GetFaceList(0)
                Assert.NotNull(faces)
                ' The six 50 m perimeter faces from y 100 to 400, end to end, stationed from the line's start.
                Assert.Equal(6, faces.Count)
                Assert.Equal(-10.0, faces(0).StationStart, 1)
                For i = 1 To faces.Count - 1
                    Assert.Equal(faces(i - 1).StationEnd, faces(i).StationStart, 1)
                Next
                Assert.Equal(290.0, faces(faces.Count - 1).StationEnd, 1)
                Dim mesh = DirectCast(back.D2FlowArea.Feature(0), RasMapperLib.MeshFV2D)
                Assert.All(faces, Sub(f) Assert.InRange(f.Face, 0, mesh.FaceCount - 1))
            End Sub)
    End Sub

    <Fact>
    Public Sub XSTerrainGeoTiffIsInterpolatedBetweenTheCrossSections()
        WithMapper(
            Sub(dir)
                Dim geom = NewGeometry(dir)
                geom.Terrain = SlopingTerrain(dir)
                ' A river running east over the terrain, which rises 0.01 per metre eastwards, and
                ' three cross sections 300 m long across it.
                geom.River.AddFeature(Line(2000, 250, 2500, 250))
                geom.River.SetRiverName(0, "Creek")
                geom.River.SetReachName(0, "Upper")
                For Each x In {2100.0, 2250.0, 2400.0}
                    geom.XS.AddFeature(Line(x, 100, x, 400))
                Next
                geom.LoadSaveAllLayers()
                Settle()
                geom.XS.StartEditing()
                geom.XS.ComputeSetRRRSAll()
                geom.XS.StopEditing(True)
                geom.XS.AfterStoppedEditing()
                Settle()

                ' Export > "Create Terrain GeoTiff from XS's (Overbanks and Channel)" with a 10 m cell.
                Dim tif = Path.Combine(dir, "xs.tif")
                geom.CreateXSGeoTiff(True, 10, tif)

                Using gr As New Geospatial.GDALAssist.GDALRaster(tif)
                    ' The cross sections' extent, x 2100..2400 and y 100..400, in 30 x 30 cells.
                    Assert.Equal(New Double() {2100, 10, 0, 400, 0, -10}, gr.GetGeoTransform())
                    Assert.Equal(30, gr.PixelsWide)
                    Assert.Equal(30, gr.PixelsTall)
                    Dim values As Single() = Nothing
                    gr.ReadBand(1, values)
                    ' Between the sections the surface follows the ground: 100 + 0.01 * (x - 1990).
                    For Each c In {2, 15, 27}
                        Dim x = 2100 + 10 * c + 5
                        Assert.Equal(100 + 0.01 * (x - 1990), values(15 * 30 + c), 1)
                    Next
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub StructureConnectingAStorageAreaToThe2DAreaIsSavedAndFindsItsMesh()
        WithMapper(
            Sub(dir)
                Dim geom = MeshedGeometry(dir)
                geom.StorageArea.AddFeature(Box(2100, 520, 2300, 600))
                geom.StorageArea.SetFeatureName(0, "Pond")
                ' A weir along the north edge between the pond and the 2D area, with the
                ' connection attributes its editor fills in.
                Dim area As String = geom.D2FlowArea.GetFeatureName(0)
                geom.Structures.AddFeature(Line(2120, 510, 2280, 510))
                geom.Structures.FeatureRow(0)("Type") = RasMapperLib.StructureLayer.sSA2DConnection
                geom.Structures.FeatureRow(0)("Connection") = "Spill"
                geom.Structures.SetUSType(0, "SA")
                geom.Structures.SetUSSA2DName(0, "Pond")
                geom.Structures.SetDSType(0, "2D")
                geom.Structures.SetDSSA2DName(0, area)
                geom.Structures.SetWeirWidth(0, 8)
                geom.LoadSaveAllLayers()

                Dim back As New RasMapperLib.RASGeometry(geom.SourceFilename)
                Assert.Equal(1, back.Structures.FeatureCount())
                Assert.Equal(0, back.Structures.GetStructureID("", "", "", "Spill"))
                Assert.True(back.Structures.IsConnection(0))
                Assert.False(back.Structures.IsConnectionInternal(0))
                Assert.Equal(8.0F, back.Structures.GetWidth(0))
                Assert.Equal(160.0, back.Structures.GetPolyline(0).Length, 3)
                Assert.Null(back.Structures.GetStructureUSMesh(0))
                Dim dsMesh = back.Structures.GetStructureDSMesh(0)
                Assert.NotNull(dsMesh)
                Assert.Equal(DirectCast(geom.D2FlowArea.Feature(0), RasMapperLib.MeshFV2D).CellCount, dsMesh.CellCount)
            End Sub)
    End Sub

    ''' <summary>
    ''' Waits out the file watchers' late reports (a few hundred ms under Mono) of the geometry file just
    ''' saved, and lets each layer reload from it then, not in the middle of the next step.
    ''' </summary>
    Private Shared Sub Settle()
        Threading.Thread.Sleep(800)
    End Sub

    ''' <summary>Presses the given buttons, in turn, on the message boxes shown next on this thread, as a user does.</summary>
    Private Shared Sub AnswerMessageBoxes(answered As List(Of String), ParamArray buttons As String())
        Dim queue As New Queue(Of String)(buttons)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick,
            Sub()
                Dim box = System.Windows.Forms.Application.OpenForms.Cast(Of System.Windows.Forms.Form)().LastOrDefault(Function(f) f.Visible AndAlso f.Modal)
                If box Is Nothing Then Return
                Dim wanted = queue.Dequeue()
                If queue.Count = 0 Then timer.Stop()
                answered.Add(box.Text)
                GetControls(box).OfType(Of System.Windows.Forms.Button)().First(Function(b) b.Text.Replace("&", "") = wanted).PerformClick()
            End Sub
        timer.Start()
    End Sub

    Private Shared Function GetControls(c As System.Windows.Forms.Control) As IEnumerable(Of System.Windows.Forms.Control)
        Return c.Controls.Cast(Of System.Windows.Forms.Control)().SelectMany(Function(x) {x}.Concat(GetControls(x)))
    End Function

    <Fact>
    Public Sub GeometryAddedForTheHostIsDeletedFromItsMenu()
        RunSta(
            Sub()
                WithMapper(
                    Sub(dir)
                        Dim geomFile = NewGeometry(dir).SourceFilename
                        Dim group = RasMapperLib.SharedData.RasMapper.GeometriesGroup
                        ' The host's "addnewgeometry" answer to "Add New Geometry": the file without .hdf, and its title.
                        group.AddNewGeometry(Path.ChangeExtension(geomFile, Nothing), "Creek")
                        Dim added = group.FindGeometry(geomFile)
                        Assert.NotNull(added)
                        Assert.Equal("Creek", added.Name)
                        Assert.True(added.Checked)

                        ' "Delete Geometry", confirmed; with no host (ras.exe) to pass the request to, its notice is acknowledged.
                        Dim answered As New List(Of String)
                        AnswerMessageBoxes(answered, "Yes", "OK")
                        ClickLayerMenu(added, "Delete Geometry")
                        Assert.Equal(2, answered.Count)
                        Assert.Equal("Delete Geometry", answered(0))
                        Assert.Null(group.FindGeometry(geomFile))
                        ' The file itself is the host's to delete.
                        Assert.True(File.Exists(geomFile))
                    End Sub)
            End Sub)
    End Sub

    <Fact>
    Public Sub ComputationPointsInsertedAtTheStartComeFirst()
        ' The 2D area's computation points as its editor holds them; an edit that inserts points
        ' at an index puts them there.
        Dim pts As New RasMapperLib.MultiPointEditable(New RasMapperLib.PointMs({10.0, 20.0, 30.0}, {0.0, 0.0, 0.0}))
        pts.InsertPoints(0, New List(Of RasMapperLib.PointM) From {New RasMapperLib.PointM(5.0, 0.0)})
        Assert.Equal({5.0, 10.0, 20.0, 30.0}, Enumerable.Range(0, pts.Count).Select(Function(i) pts.Point(i).X))
    End Sub
End Class
