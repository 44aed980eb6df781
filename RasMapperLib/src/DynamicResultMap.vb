' Renders a results layer onto raster tiles and draws optional overlays on top of them. Resample
' checks in turn that the profile, results file, terrain and geometry pixel mapping are available.
' It then fills the output buffer with NoData and passes terrain values, the pixel mapping and the
' shared map cache to an auxiliary renderer for arbitrary 2D maps. PlotTheOptions draws overlays
' chosen in the plot options: face-connection arrows coloured by hydraulic connection, face
' centroid dots, face velocity labels and cell-centre value labels, and it skips any mesh whose
' element count passes a limit. Both methods look up the same map cache by results object through
' SharedData, and the value labels read CurrentPlottedValues by raster cell index.
Imports RasMapperLib.Utility
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh

Public Class DynamicResultMap
    Inherits ResultMapBase

#Region "Constructor"

    ''' <summary>
    ''' Passes the results straight to the base class; no other setup happens here.
    ''' </summary>
    Public Sub New(res As RASResults)
        MyBase.New(res)
    End Sub

#End Region


#Region "LoadData - Loading map data needed for rendering to memory"

#Region "Saving and Loading to XML Legend File"

    Protected Overrides Sub XMLSaveMapParameters(paramNode As Xml.XmlElement)

    End Sub


    Protected Overrides Sub XMLLoadParameters(paramNode As Xml.XmlElement)
    End Sub

#End Region

#End Region


#Region "Context Menu for Legend"

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        ' Base items are added first so the entries below appear after them; the
        ' summary-statistics entry is offered only when SharedData.DebugMode is set.
        MyBase.LoadContextMenuItems(sender, e)

        With ContextMenuStrip
            .Items.Add("Export RAS Tiles for Web Mapping", Nothing, AddressOf LaunchRASTilesCacheExporter)

            If SharedData.DebugMode Then
                .Items.Add("Show Summary Statistics", Nothing, AddressOf mnuShowSummaryStats)
            End If
        End With
    End Sub

#End Region


#Region "Resample"

    ''' <summary>
    ''' Returns true if successful, with results in plottedValues. Returns false if not, and the cause of the issue can then be found in ErrorMessage.
    ''' </summary>
    ''' <param name="raster"></param>
    ''' <param name="plottedValues"></param>
    ''' <returns></returns>
    Public Overrides Function Resample(raster As RasterM, ByRef plottedValues() As Single) As Boolean
        ' A null profile returns false before ErrorMessage is touched, so any message from an
        ' earlier call is left in place.
        If Profile.IsNullProfile Then Return False
        If Results Is Nothing Then
            ErrorMessage = "Results are unavailable."
            Return False
        End If
        If Not IO.File.Exists(Results.SourceFilename) Then
            ' The file-specific detail goes onto the results object, while this map only receives
            ' the generic message.
            Results.ErrorMessage = $"Results file '{IO.Path.GetFileName(Results.SourceFilename)}' not found."
            ErrorMessage = "Results are unavailable."
            Return False
        End If
        Dim terr As TerrainLayer = Results.Geometry.Terrain
        If terr Is Nothing Then
            ErrorMessage = "Terrain is not available - check the layer that is assocated with this results geometery."
            Return False
        End If

        ' Terrain is brought up to date for this same raster first, because its
        ' CurrentPlottedValues are handed to the renderer alongside this raster's buffer; a null
        ' array after the call counts as a read failure.
        terr.EnsureCurrentPlot(raster)
        If terr.CurrentPlottedValues Is Nothing Then
            ErrorMessage = $"Error reading terrain, does '{terr.SourceFilename}' exist?"
            Return False
        End If

        Dim geomRenderMapData As RASGeometryMapPoints = Results.Geometry.MapPixels(raster)
        ' An InputCount of -1 is the value checked here for a geometry mapping that failed to
        ' load.
        If geomRenderMapData.InputCount = -1 Then
            ErrorMessage = $"Unknown geometry load error, is {IO.Path.GetFileName(Results.SourceFilename)} valid?"
            Return False
        End If

        ' Cleared only once every prerequisite has passed, so a successful call leaves an empty
        ' message.
        ErrorMessage = ""

        ' Get the cache we are working with
        Dim cache As H5Assist.Caching.CacheCollection = SharedData.GetMapCache(Results)


        ' The buffer is sized for the raster and reset to NoData on every call, so pixels the
        ' renderer does not write read as NoData rather than keeping values from a previous tile.
        raster.EnsureArraySize(plottedValues)
        Utility.Math.ArraySetAll(plottedValues, NoData)

        If MapType = Mapping.MapTypes.Arbitrary2D Then
            ' A negative index or Integer.MaxValue skips computation; the buffer stays all NoData
            ' and the function still returns true. For example, ProfileIndex -1 yields an
            ' all-NoData tile with result True.
            If Me.Profile.ProfileIndex < 0 OrElse Me.Profile.ProfileIndex = Integer.MaxValue Then
                'do nothing
            Else
                Render.AuxillaryRenderer.Compute(Results, LayerName,
                                             Profile.ProfileIndex, geomRenderMapData, terr.CurrentPlottedValues, plottedValues, cache)
            End If
        Else
            Throw New NotImplementedException()
        End If

        If plottedValues Is Nothing Then
            ErrorMessage = "Unknown rendering error"
            Return False
        End If

        Return True
    End Function
#End Region

#Region "PlotTheOptions - Drawing additional items on the raster tile"

    Protected Overrides Sub PlotTheOptions(plot As Plot, g As Graphics)
        ' The base output is drawn first so every overlay below paints over it.
        MyBase.PlotTheOptions(plot, g)

        'Cache data and references
        Dim raster = plot.Raster

        Dim geom As RASGeometry = Me.Results.Geometry

        Dim geomRenderMapData As RASGeometryMapPoints = geom.MapPixels(raster)

        ' Used only by the value labels, which index it by raster cell, so it must correspond to
        ' the same raster as this plot.
        Dim PlottedValues() As Single = Me.CurrentPlottedValues
        Dim cache As H5Assist.Caching.CacheCollection = SharedData.GetMapCache(Results)

        If SelectedPlotOptions.Contains(sPlotConnectedFaces) Then
            Dim SlopedMesh As List(Of SlopingMeshMap) = geomRenderMapData.SlopingMapped2DAreas
            Dim wsRender As New Render.WaterSurfaceRenderer(Me.Results, Nothing, 0)
            ' Water surfaces are indexed first by mesh index, then by cell index within that mesh.
            Dim WaterSurfaceValues()() As Single = wsRender.GetMeshCellWaterSurface(Me.Profile.ProfileIndex)

            For Each sMesh In SlopedMesh
                Dim mesh As MeshFV2D = geom.D2FlowArea.Mesh(sMesh.MeshIndex)
                Dim WS() As Single = WaterSurfaceValues(sMesh.MeshIndex)

                Dim facevals(mesh.FaceCount - 1) As FaceValues

                ' Faces are evaluated in parallel, with 100 passed to SmartFor. Each iteration
                ' writes only its own slot of facevals, so no locking is needed.
                Parallel.SmartFor(mesh.FaceCount, Sub(start, finish)
                                                      For xx = start To finish
                                                          facevals(xx) = mesh.ComputeFaceWaterSurfaces(xx, WS)
                                                      Next
                                                  End Sub, 100)

                If facevals Is Nothing OrElse facevals.Count <> mesh.FaceCount Then Continue For

                Dim uniqueFaces As List(Of Integer) = sMesh.UniqueFaces
                ' A null UniqueFaces list means every face of the mesh is considered.
                If uniqueFaces Is Nothing Then uniqueFaces = Enumerable.Range(0, mesh.FaceCount).ToList

                'Don't allow for crazy mesh plotting
                If uniqueFaces.Count > 100000 Then Continue For

                'group faces by connection type
                Dim backfill As New List(Of Integer)
                Dim deep As New List(Of Integer)
                Dim intermediate As New List(Of Integer)
                Dim shallow As New List(Of Integer)
                Dim levee As New List(Of Integer)

                ' Faces whose connection is None are not added to any list, so they get no arrow.
                For Each face In uniqueFaces
                    Select Case facevals(face).HydraulicConnection
                        Case HydraulicConnection.Backfill
                            backfill.Add(face)
                        Case HydraulicConnection.DownhillDeep
                            deep.Add(face)
                        Case HydraulicConnection.DownhillIntermediate
                            intermediate.Add(face)
                        Case HydraulicConnection.DownhillShallow
                            shallow.Add(face)
                        Case HydraulicConnection.Levee
                            levee.Add(face)
                        Case HydraulicConnection.None

                    End Select
                Next

                Dim drawFaces = Sub(faces As List(Of Integer), drawPen As Pen)

                                    Using path As New Drawing2D.GraphicsPath
                                        For Each ff In faces
                                            Dim face = mesh.Faces(ff)

                                            Dim PtA = mesh.Cell(face.cellA).Point
                                            Dim PtB = mesh.Cell(face.cellB).Point
                                            Dim PxA = raster.CreatePixelPoint(PtA)
                                            Dim PxB = raster.CreatePixelPoint(PtB)

                                            path.AddLine(PxA, PxB)
                                            path.CloseFigure()
                                        Next
                                        g.DrawPath(drawPen, path)
                                    End Using

                                End Sub

                'we are going to push the origin of the arrow back from the face a bit - so we want to know the actual arrow flow direction - hence why we pass the facevals...
                Dim drawArrowLines = Sub(faces As List(Of Integer), drawPen As Pen)
                                         ' Each arrow is built from the face's end points: the
                                         ' middle half (0.25 to 0.75) is kept and turned
                                         ' perpendicular so it crosses the face between its two
                                         ' cells. A face 40 units long gives a 20-unit arrow.
                                         For Each ff In faces
                                             Dim face = mesh.Faces(ff)
                                             Dim seg = mesh.FaceSegment(ff)

                                             seg.Assign(mesh.FacePoints(face.fpA).Point, mesh.FacePoints(face.fpB).Point)
                                             seg = seg.Portion(0.25, 0.75)
                                             seg = seg.PerpendicularSegment

                                             Dim ws1 = WS(face.cellA)
                                             Dim ws2 = WS(face.cellB)

                                             ' Equal water surfaces give no flow direction, so a
                                             ' plain line is drawn; otherwise the direction is
                                             ' chosen by which cell's surface is higher.
                                             If ws1 = ws2 Then
                                                 g.DrawLine(drawPen, raster.CreatePixelPoint(seg.A), raster.CreatePixelPoint(seg.B))
                                             Else
                                                 If ws1 < ws2 Then 'make it so that the arrow flows down hill
                                                     seg = seg.Reverse
                                                 End If
                                                 Utility.Drawing.DrawArrow(plot, g, drawPen, seg)
                                             End If
                                         Next
                                     End Sub

                ' Later lists paint over earlier ones where arrows overlap, so levee arrows end up
                ' on top.
                drawArrowLines(backfill, PenBackfill)
                drawArrowLines(deep, PenDeep)
                drawArrowLines(intermediate, PenIntermediate)
                drawArrowLines(shallow, PenShallow)
                drawArrowLines(levee, PenLevee)
            Next
        End If

        If SelectedPlotOptions.Item(sFaceCentroid) Then
            Dim sz As Integer = 4
            Dim d2 As RASD2FlowArea
            d2 = geom.D2FlowArea

            For Each index As Integer In geomRenderMapData.AllMappedMeshIndexes
                Dim mesh As MeshFV2D = d2.Mesh(index)
                Dim meshName As String = d2.GetFeatureName(index)

                'need to get all faces that could possibly be in view
                Dim cellSearchIndex As List(Of Integer) = SharedData.GetMeshCellSpatialIndex(mesh).GetDistinctElements(raster.ComputeExtent)
                Dim uniqueFaces As New HashSet(Of Integer)
                For Each cIdx In cellSearchIndex
                    Dim cellExt = mesh.CellPolygon(cIdx).ComputeExtent
                    If raster.Overlaps(cellExt) Then
                        'add in all faces of this cell
                        For Each ff In mesh.Cell(cIdx).Faces
                            uniqueFaces.Add(ff)
                        Next
                    End If
                Next

                ' Meshes with more than 10000 candidate faces are skipped entirely to bound
                ' drawing cost.
                If uniqueFaces.Count > 10000 Then
                    Continue For
                End If

                ' Centroid distances must be cached before the loop below reads
                ' FaceCentroidDistance.
                mesh.EnsureFaceCentroidCached(d2, meshName)
                For Each ff In uniqueFaces
                    Dim pt = mesh.FacePolyline(ff).PointAtDistance(mesh.FaceCentroidDistance(ff)).PointM
                    Dim pxc = raster.CreatePixelPoint(pt)

                    ' Offsetting by sz = 4 with an 8-pixel size centres the dot: a face at pixel
                    ' (100, 50) gets an ellipse spanning 96 to 104 by 46 to 54.
                    g.FillEllipse(Brushes.Red, pxc.X - sz, pxc.Y - sz, 8, 8)
                Next
            Next
        End If

        If SelectedPlotOptions.Item(sDrawPerpFaceVels) Then
            ' The same mask is passed to every label call, so overlap checks see all labels drawn
            ' in this pass.
            Dim opaque As Byte() = plot.BufferMask
            Dim fon As Font = SharedData.RegularFont
            Dim br = Brushes.Blue

            For Each index As Integer In geomRenderMapData.AllMappedMeshIndexes
                Dim mesh As MeshFV2D = geom.D2FlowArea.Mesh(index)
                Dim meshName As String = geom.D2FlowArea.GetFeatureName(index)

                ' Meshes with more than 1000 mapped cells get no velocity labels.
                Dim rPts As List(Of Mapping.FlatCellMap) = geomRenderMapData.AllMappedCells(index).ToList
                'bail if way too many points to render...
                If rPts.Count > 1000 Then Continue For

                'this needs to grab the velocity data for the current time step.
                Dim ds As String = ""
                Dim idx As Integer = -1
                ' A time-step profile reads the time-series row at ProfileIndex. Max and min
                ' profiles read row 0 of their summary dataset, and any other profile kind skips
                ' the mesh.
                If Me.Profile.IsProfile Then
                    ds = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(meshName)
                    idx = Me.Profile.ProfileIndex
                ElseIf Me.Profile.IsMaxProfile Then
                    ds = Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MaxFaceVelocity.Name(meshName)
                    idx = 0
                ElseIf Me.Profile.IsMinProfile Then
                    ds = Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MinFaceVelocity.Name(meshName)
                    idx = 0
                Else
                    Continue For
                End If

                ' One row of face velocities is read through the shared cache for the results
                ' file; it is indexed by face index.
                Dim velocities() As Single = cache.GetRowCache(Of Single)(Results.SourceFilename).EnsureGetRow(ds, idx)

                For Each rPt In rPts
                    Dim PtIndex As Integer = rPt.Index

                    Dim cll = mesh.Cell(PtIndex)
                    Dim pt = cll.Point

                    ' A face shared by two mapped cells is visited once from each cell.
                    For Each ff In cll.Faces
                        Dim fc = mesh.Faces(ff)

                        Dim ptCenter As New PointM(mesh.GetFaceMidSide(ff).Point)
                        ' Faces whose midpoint lies outside the raster get no label.
                        If Not raster.Overlaps(ptCenter) Then Continue For

                        Dim rIdx As Integer = raster.CellIndex(ptCenter)

                        Dim vel As Single = velocities(ff)
                        ' NoData velocities are not labelled; others are rounded to three
                        ' decimals, so 1.23456 prints as 1.235.
                        If vel = NoData Then Continue For

                        Dim velstr = System.Math.Round(vel, 3).ToString
                        Dim velpt = raster.CreatePixelPoint(ptCenter)

                        Utility.Drawing.DrawStringCheckOverlap(raster, opaque, g, fon, br, Utility.Drawing.StringPosition.Centered, velpt.X, velpt.Y, velstr)
                    Next
                Next

            Next

        End If

        If SelectedPlotOptions.Item(sDrawValues) Then
            Dim opaque As Byte() = plot.BufferMask
            Dim fon As Font = SharedData.RegularFont
            Dim br = Brushes.Blue

            For Each index As Integer In geomRenderMapData.AllMappedMeshIndexes
                ' Unlike the velocity block, there is no cell-count limit here, so every mapped
                ' cell of each mesh is visited.
                Dim mesh As MeshFV2D = CType(geom.D2FlowArea.Feature(index), MeshFV2D)

                For Each Idx In geomRenderMapData.AllMappedCells(index)
                    Dim cellI = mesh.Cell(Idx.Index)
                    Dim PtC = cellI.Point.ToPointM

                    If raster.Overlaps(PtC) Then

                        Dim pix = raster.CreatePixelPoint(PtC)
                        Dim rIdx As Integer = raster.CellIndex(PtC)
                        ' The label shows the rendered pixel value at the raster cell holding the
                        ' cell centre, not a separate per-cell result.
                        Dim v As Single = PlottedValues(rIdx)

                        If v <> NoData Then
                            Dim vstr As String = System.Math.Round(v, 3).ToString
                            Utility.Drawing.DrawStringCheckOverlap(raster, opaque, g, fon, br, Utility.Drawing.StringPosition.Centered, pix.X, pix.Y, vstr)
                        End If
                    End If
                Next
            Next 'map area

        End If
    End Sub

#End Region

#Region "DrawNode - Drawing the layer as a node on the TOC"

    Protected Overrides Sub DrawNodeInternal(ByVal g As Graphics)
        ' A hidden layer draws nothing, not even its name. The legend swatch also requires the
        ' node and all its parents to be checked.
        If Not Me.IsVisible Then Exit Sub

        DrawNodeText(g, LayerNameWithParameters)

        'Draw colored rectangle with legend for max map
        If Me.NodeAndAllParentsChecked Then
            Dim rect As Rectangle = Me.GetNodeSymbologyRectangle
            SurfaceFill.PlotLegend(g, rect, True, True, False)
        End If

    End Sub

#End Region

    Public Sub LaunchRASTilesCacheExporter()
        Throw New NotImplementedException
    End Sub

End Class
