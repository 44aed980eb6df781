' Turns hydraulic results into a map layer for one map type and one profile. The map is drawn
' either live for the current view (dynamic) or from files written to the results' output folder
' (stored: a VRT raster, a polygon shapefile or a point shapefile). PlotLayer picks the path by
' output mode. The dynamic surface path maps view pixels to the geometry, computes values against
' the terrain plotted for the same raster, paints them through the surface fill and adds optional
' overlays. StoreMap writes stored maps, contouring terrain tiles in parallel for polygons.
' _raster and _currentValues keep the last render for mouse-over, and the XML methods persist the
' parameters.
#If Not _NO_SystemDrawing
Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports Geospatial.GDALAssist
Imports H5Assist
Imports System.IO
Imports System.Xml
Imports TiffAssist
Imports RasMapperLib.Render
Imports RasMapperLib.Mapping
Imports RasMapperLib.Terrain
Imports Utility
Imports Utility.Progress
Imports RasMapperLib.Utility
Imports RasMapperLib.Mesh
Imports RasMapperLib.Oxy
Imports System.Collections.Concurrent
Imports RasMapperLib.Extensions

''' <summary>
''' Inherits FeatureLayer so that stored vector and point maps can reuse the base layer's feature
''' drawing, feature table and table saving; raster and dynamic surface output is drawn by this
''' class itself.
''' </summary>
Public Class RASResultsMap
    Inherits FeatureLayer

#Region " Drawing Pens "

    ''' <summary>
    ''' Shared pens, one per hydraulic connection class. The water surface gradient overlay and
    ''' DrawHydraulicConnectivityLegend pair each class with its own pen, so a color changed here
    ''' changes both the map and the legend.
    ''' </summary>
    Public Shared ReadOnly PenBackfill As System.Drawing.Pen = New System.Drawing.Pen(System.Drawing.Brushes.DarkGray, 2)
    Public Shared ReadOnly PenDeep As System.Drawing.Pen = New System.Drawing.Pen(System.Drawing.Brushes.Blue, 2)
    Public Shared ReadOnly PenIntermediate As System.Drawing.Pen = New System.Drawing.Pen(System.Drawing.Brushes.Green, 2)
    Public Shared ReadOnly PenShallow As System.Drawing.Pen = New System.Drawing.Pen(System.Drawing.Brushes.Yellow, 2)
    Public Shared ReadOnly PenLevee As System.Drawing.Pen = New System.Drawing.Pen(System.Drawing.Brushes.HotPink, 2)

#End Region

#Region " Public Strings "

    'Plot Options
    Public Const sPlotConnectedFaces As String = "Plot 2D Hydraulic Connectivity"
    ''' <summary>
    ''' These strings are both the option names shown by GetStaticPlotOptions and the keys that
    ''' RenderModeDynamic and HighlightPaint look up in SelectedPlotOptions, so the two uses must
    ''' stay identical.
    ''' </summary>
    Public Const sPlotWaterSurfaceGradient As String = "Plot 2D Water Surface Gradient"

    'Render Options
    Public Const sDrawValues As String = "Draw Map Values"
    Public Const sDrawPerpFaceVels As String = "Draw Perpendicular Face Velocities"
    Public Const sFaceCentroid As String = "Face Low-Elevation Centroid"
    Public Const sDisplayArrivalTimeDates As String = "Display Arrival Times as Dates"

    'Users should use Stored Map IsOutOfDate directly. Only file timestamps are considered, and files do NOT record which results they were created with
    Public Const sUpToDate As String = "Map files up to date"
    Public Const sFilesDoNotExist As String = "Map not created yet"
    Public Const sFileOutOfDate As String = "Map files are out of date"
    Public Const sResultsDoNotExist As String = "Results do not exist"
    Public Const sTerrainNotFound As String = "Terrain not found"

    Public Const sMaxVelWarning As String = "Max Velocity is built from summary data, and does not necessarily represent true velocities. See documentation for details."

#End Region

    ''' <summary>
    ''' Holds the raster of the last plot, set at the start of PlotLayer. HighlightMouseMove,
    ''' HighlightPaint and GetCurrentVelocities read _currentValues and map pixels through it, so it
    ''' must describe the same grid those values were computed on.
    ''' </summary>
    Private _raster As New RasterM

    Private Const MinDepthThreshold As Single = 0.001F

    ''' <summary>
    ''' Almost every method reads the results, their geometry and their terrain through this
    ''' property; only a few, such as PlotLayer, CheckStoredMapStatus and
    ''' GetColorStatsOrReasonableDefaults, test it for Nothing first.
    ''' </summary>
    Public Property Results As RASResults

    Public Overrides ReadOnly Property AllowMoveToAnotherLevel As Boolean
        Get
            Return _AllowMoveToAnotherLevel
        End Get
    End Property
    Private _AllowMoveToAnotherLevel As Boolean = False

    Public Overrides ReadOnly Property AllowNameToChange As Boolean
        Get
            Return _AllowNameToChange
        End Get
    End Property
    Private _AllowNameToChange As Boolean = False

#Region " Constructors "

    ''' <summary>
    ''' Defaults to a depth map.
    ''' </summary>
    Public Sub New(ByVal res As RASResults)
        Me.New(res, MapTypes.Depth)
    End Sub

    ''' <summary>
    ''' MapType must be set before ResetDefaultSymbology runs, because the default fill is built
    ''' from the map type and, for elevation maps, from the results' water surface range.
    ''' </summary>
    Public Sub New(ByVal res As RASResults, ByVal mapType As MapTypes)
        MyBase.New(mapType.DefaultLayerName)
        Me.Results = res
        Me.MapType = mapType

        ResetDefaultSymbology()

    End Sub

    ''' <summary>
    ''' Unlike the two-argument constructor, this one skips ResetDefaultSymbology and uses the given
    ''' fill as is.
    ''' </summary>
    Public Sub New(ByVal res As RASResults, ByVal mapType As MapTypes, ByVal surfaceFill As SurfaceFill)
        MyBase.New(mapType.DefaultLayerName)
        Me.Results = res
        Me.MapType = mapType
        Me.SurfaceFill = surfaceFill
    End Sub

#End Region

#Region " Symbology Generation Methods "

    ''' <summary>
    ''' Adds this layer's overlay and display toggles, all off by default, to the base options. The
    ''' first two control the face overlays in RenderModeDynamic, and the arrival date option is
    ''' read by HighlightPaint.
    ''' </summary>
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim retn As List(Of PlotOption) = MyBase.GetStaticPlotOptions()

        retn.Add(New PlotOption(sPlotConnectedFaces, "", False))
        retn.Add(New PlotOption(sPlotWaterSurfaceGradient, "Plot 2D Water Surface Gradient (Arrow: WSEL High->Low)", False))

        retn.Add(New PlotOption(sDrawValues, "", False))
        retn.Add(New PlotOption(sDrawPerpFaceVels, sDrawPerpFaceVels, False))
        retn.Add(New PlotOption(sFaceCentroid, "", False))

        retn.Add(New PlotOption(sDisplayArrivalTimeDates, "", False))

        Return retn
    End Function

    ''' <summary>
    ''' Starts from the user-defined symbology saved for this class, then swaps in a surface fill
    ''' built from the map type's defaults.
    ''' </summary>
    Public Overrides Sub ResetDefaultSymbology()
        Symbology = Symbology.GetUserDefinedSymbology(Me.GetType).GetModified(GetDefaultMapSurfaceFill())
    End Sub

    ''' <summary>
    ''' Elevation maps stretch the color scale over the results' water surface range when
    ''' TryGetMinMaxWS can supply it, so the ramp fits the actual values. For example, a min of 100
    ''' and a max of 120 give a fill with the breakpoints {100, 120}. When the range is unknown,
    ''' elevation falls back to the map type's default values, as every other map type does.
    ''' </summary>
    Public Function GetDefaultMapSurfaceFill() As SurfaceFill
        Dim defaultColorScale As ColorScale = MapType.DefaultColorScale
        Dim defaultValues As Double() = MapType.DefaultValues
        Dim surfaceFill As SurfaceFill = Nothing

        If MapType = MapTypes.Elevation Then
            Dim min As Double = 0#
            Dim max As Double = 0#

            If Results.TryGetMinMaxWS(min, max) Then
                surfaceFill = New SurfaceFill(defaultColorScale, New Double() {min, max}, True, False)
            Else
                surfaceFill = New SurfaceFill(defaultColorScale, defaultValues, True, False)
            End If
        Else
            surfaceFill = defaultColorScale.ToSurfaceFill(defaultValues, True)
        End If

        Return surfaceFill
    End Function

    ''' <summary>
    ''' Shared version that needs no results: it always uses the type's default scale and values,
    ''' with no elevation range lookup.
    ''' </summary>
    Public Shared Function GetDefaultMapSurfaceFill(mt As MapTypes) As SurfaceFill
        Dim defaultColorScale As ColorScale = mt.DefaultColorScale
        Dim defaultValues As Double() = mt.DefaultValues

        Return defaultColorScale.ToSurfaceFill(defaultValues, True)
    End Function

    ''' <summary>
    ''' True only when the output mode is both stored and raster.
    ''' </summary>
    Public Overrides ReadOnly Property ShowRasterSourcesPropertyTab As Boolean
        Get
            Return OutputModeIsStoredType And OutputModeIsRaster
        End Get
    End Property

    ''' <summary>
    ''' Lists the files on disk that make up the stored map. For raster output these are the sources
    ''' GDALRaster.GetVRTSources reads from the VRT, not the VRT itself. For vector output they are
    ''' the shapefile plus whichever of its .dbf, .shx and .prj siblings exist. The list is empty
    ''' when the main file is missing or the mode is neither raster nor vector.
    ''' </summary>
    Public Function StoredMapFilenames() As List(Of String)
        Dim retn As New List(Of String)

        If _outputMode.IsRaster Then
            If System.IO.File.Exists(VRTFilename) Then retn.AddRange(GDALRaster.GetVRTSources(VRTFilename))
        ElseIf _outputMode.IsVector Then
            If System.IO.File.Exists(SHPFilename) Then
                retn.Add(SHPFilename)

                Dim DBF As String = System.IO.Path.ChangeExtension(SHPFilename, "dbf")
                If System.IO.File.Exists(DBF) Then retn.Add(DBF)

                Dim SHX As String = System.IO.Path.ChangeExtension(SHPFilename, "shx")
                If System.IO.File.Exists(SHX) Then retn.Add(SHX)

                Dim PRJ As String = System.IO.Path.ChangeExtension(SHPFilename, "prj")
                If System.IO.File.Exists(PRJ) Then retn.Add(PRJ)
            End If
        End If

        Return retn
    End Function

#End Region

#Region " Editing "

    Public Overrides ReadOnly Property AllowEditing As Boolean
        Get
            Return _AllowEditing
        End Get
    End Property
    Private _AllowEditing As Boolean = False

#End Region

#Region " Plotting / Rendering Methods "

    ''' <summary>
    ''' Refuses to draw when there are no results or their file is gone, setting the layer's
    ''' ErrorMessage and, for the missing file, Results.ErrorMessage too. Otherwise the error is
    ''' cleared before rendering, so a successful render leaves no stale message, and the render
    ''' hands its values back through _currentValues.
    ''' </summary>
    Public Overrides Sub PlotLayer(plot As Plot, g As Graphics)
        If Results Is Nothing Then
            ErrorMessage = "Results are unavailable."
            Return
        End If

        If Not System.IO.File.Exists(Results.SourceFilename) Then
            Results.ErrorMessage = "Results file '" & Path.GetFileName(Results.SourceFilename) & "' not found."
            ErrorMessage = "Results are unavailable."
            Return
        End If

        ' _raster is made to match the plot raster before rendering, because the highlight methods
        ' later index _currentValues through it.
        _raster.Assign(plot.Raster)

        'Clear any errors from rendering last time
        ErrorMessage = ""

        ' Render the current profile 
        If _outputMode.IsStored Then
            RenderModeStored(plot, g, _currentValues)
        Else
            RenderModeDynamic(plot, g, _currentValues)
        End If

    End Sub

    ''' <summary>
    ''' Values of the last raster render, one per cell of the plot raster, with -9999 where nothing
    ''' was computed. Dynamic point and stored vector renders do not write it.
    ''' </summary>
    Private _currentValues As Single()

    ''' <summary>
    ''' Draws a map that is already on disk. A status other than up to date is shown through
    ''' ErrorMessage but does not stop the draw, so an out-of-date file is still displayed. Raster
    ''' output is read from the VRT with the first GDAL resample name, contoured if the symbology
    ''' asks, and written to graphics. Vector output is drawn by the base feature layer from the
    ''' shapefile.
    ''' </summary>
    Private Sub RenderModeStored(plot As Plot, g As Graphics, ByRef retnValues As Single())
        Dim storedStatus As StoredMapStatus = CheckStoredMapStatus()

        If storedStatus <> StoredMapStatus.FilesUpToDate Then ErrorMessage = storedStatus.Description

        ' Read the stored data from disk, and populate the values in retnValues

        If _outputMode.IsRaster Then
            If System.IO.File.Exists(VRTFilename) Then
                Dim bufColors() As Integer = plot.BufferColors()

                'Read from disk
                Dim resampleMode As String = SharedData.GDALResampleNames.First
                ' ReadRasterValues returns the cell values and also paints their colors into
                ' bufColors through the surface fill. A Nothing result means the existing file
                ' could not be read.
                retnValues = InterpolatedLayer.ReadRasterValues(VRTFilename, plot.Raster, resampleMode, Me.SurfaceFill, bufColors, False, "")

                'Draw contours if necessary
                Dim cps As ContourProperties = Me.Symbology.ContourProperties
                ' Contours are traced from the same values and drawn into bufColors before the
                ' buffer reaches the graphics, so contours and fill go out in one write.
                If cps.PlotContours Then
                    InterpolatedLayer.ComputeRasterContours(plot.Raster, retnValues, plot.BufferValues(-9999.0F), cps, bufColors)
                End If

                If retnValues IsNot Nothing Then
                    plot.WriteColorsToGraphics(g)
                Else
                    'Don't write anything, because the raster cannot be read, even though it exists 
                End If

            Else
                ErrorMessage = "Stored map files not found"
            End If
        ElseIf _outputMode.IsVector Then
            If System.IO.File.Exists(SHPFilename) Then
                MyBase.PlotLayer(plot, g)
            Else
                ErrorMessage = "Stored map files not found"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Computes the map live for the plot's raster. In the surface mode every pixel is mapped to
    ''' the geometry and one value is computed per pixel against the terrain plotted for the same
    ''' raster. Those values are painted into the plot's color buffer and drawn, then the optional
    ''' overlays are added on top. In the point mode the point values are recomputed and the base
    ''' layer draws them. A null profile draws nothing.
    ''' </summary>
    Private Sub RenderModeDynamic(plot As Plot, g As Graphics, ByRef retnValues As Single())
        Dim raster As RasterM = plot.Raster
        Dim cache As CacheCollection = SharedData.GetMapCache(Me)

        If Not IsNullProfile Then
            ' Compute local values

            Dim geoTerrain As TerrainLayer = Results.Geometry.Terrain

            ' Nothing can be computed without ground elevations, so the render stops with a
            ' message pointing at the geometry's terrain link.
            If geoTerrain Is Nothing Then
                ErrorMessage = "Terrain is not available - check the layer that is assocated with this results geometery."
                Return
            End If

            Dim geo As RASGeometry = Results.Geometry

            If _outputMode.Equals(OutputModes.DynamicSurface) Then
                ' The terrain must be plotted on this raster first: its CurrentPlottedValues must
                ' line up pixel for pixel with pixelPoints, and the computations below read them
                ' as ground elevations.
                geoTerrain.EnsureCurrentPlot(raster)

                If geoTerrain.CurrentPlottedValues Is Nothing Then Throw New Exception("Error reading terrain, does '" & geoTerrain.SourceFilename & "' exist?")

                Dim replaceRetnData As Boolean = True

                If replaceRetnData Then
                    ' Sizing retnValues to the raster and filling it with -9999 first means that
                    ' pixels the computation does not reach show as no value. It also guarantees
                    ' room for the full-raster block copy further down.
                    raster.EnsureArraySize(retnValues)

                    Utility.Math.ArraySetAll(retnValues, -9999.0F)
                End If


                ' Create the geometry points
                Dim pixelPoints As RASGeometryMapPoints = geo.MapPixels(plot.Raster)

                ' An InputCount of -1 is treated as a failure to load the geometry, and the render
                ' stops.
                If pixelPoints.InputCount = -1 Then
                    ErrorMessage = "Unknown geometry load error, is " & Path.GetFileName(Results.SourceFilename) & " valid?"
                    Return
                End If

                Dim temporaryMethodDataArray As Single() = Nothing

                ' ParallelPaint fills this array, which was taken from BufferColors, and
                ' WriteColorsToGraphics then draws the plot's color buffer.
                Dim mapValues() As Integer = plot.BufferColors()

                ' Arbitrary2D maps are computed only for time steps. The Max sentinel
                ' (Integer.MaxValue), the Min sentinel and the null index all fail this range
                ' test, so the array stays Nothing and the error below is reported.
                If MapType = MapTypes.Arbitrary2D Then
                    If _profileIndex >= 0 AndAlso _profileIndex < MaxProfileIndex Then
                        AuxillaryRenderer.Compute(Results, LayerName, _profileIndex, pixelPoints, geoTerrain.CurrentPlottedValues, temporaryMethodDataArray, cache)
                    End If
                Else
                    ' ComputeSwitch chooses the computation for this map type and writes its
                    ' output into temporaryMethodDataArray, which the rest of this method treats
                    ' as one value per raster cell.
                    Results.ComputeSwitch(Me, pixelPoints, _profileIndex, geoTerrain.CurrentPlottedValues, cache, temporaryMethodDataArray, False)
                End If

                ' A Nothing array means no computation produced output. After painting, the values
                ' are copied into retnValues by BlockCopy with Count * 4 bytes, four bytes per
                ' Single. For example, a 512 x 512 raster has 262,144 values and copies 1,048,576
                ' bytes.
                If temporaryMethodDataArray Is Nothing Then
                    ErrorMessage = "Unknown rendering error"
                    Return
                End If

                ' Paint from the values into the color buffer.
                Me.SurfaceFill.ParallelPaint(-9999.0F, temporaryMethodDataArray, mapValues)

                ' Copy the temporary values into the output
                If replaceRetnData Then Buffer.BlockCopy(temporaryMethodDataArray, 0, retnValues, 0, temporaryMethodDataArray.Count * 4)

                'Draw contours if necessary
                Dim cps As ContourProperties = Me.Symbology.ContourProperties
                ' As in the stored path, contours are drawn into the color buffer before
                ' WriteColorsToGraphics, so they appear in the same image as the fill.
                If cps.PlotContours Then
                    InterpolatedLayer.ComputeRasterContours(raster, temporaryMethodDataArray, plot.BufferValues(-9999.0F), cps, mapValues)
                End If

                ' Transfer the ARGB int array to the output [x][y] array
                plot.WriteColorsToGraphics(g)


                ' Only draw values if the option is selected.
                If SelectedPlotOptions.Contains(sPlotConnectedFaces) OrElse SelectedPlotOptions.Contains(sPlotWaterSurfaceGradient) Then
                    ' Both face overlays need a hydraulic connection class for each face. Cell
                    ' water surfaces for the current profile come from a WaterSurfaceRenderer, and
                    ' then each mapped area's faces are classified in parallel by
                    ' ComputeFaceWaterSurfaces.
                    Dim sarea As List(Of SlopingMeshMap) = pixelPoints.SlopingMapped2DAreas()

                    Dim computer As New WaterSurfaceRenderer(Results, Nothing, 0)
                    Dim wsEls As Single()() = computer.GetMeshCellWaterSurface(ProfileIndex)

                    For Each area As SlopingMeshMap In sarea
                        ' Loop thru every face
                        Dim flowMesh As MeshFV2D = geo.D2FlowArea.Feature(area.MeshIndex)

                        ' wsel holds one water surface per cell of this mesh, indexed by cell
                        ' number; the face lambdas below read it through each face's cellA and
                        ' cellB.
                        Dim wsel() As Single = wsEls(area.MeshIndex)

                        Dim values(flowMesh.FaceCount - 1) As FaceValues
                        ' Each worker fills only its own start-through-finish slots of values
                        ' (finish inclusive), so the array is written without locking.
                        Utility.Parallel.SmartFor(flowMesh.FaceCount,
                             Sub(start, finish)
                                 Dim i As Integer
                                 Dim iCount As Integer = finish

                                 For i = start To iCount
                                     values(i) = flowMesh.ComputeFaceWaterSurfaces(i, wsel)
                                 Next
                             End Sub, 100)

                        ' The classes are drawn only for the faces the pixel mapping found in this
                        ' area; when the area reports no face list, every face of the mesh is
                        ' used.
                        If values IsNot Nothing AndAlso values.Count = flowMesh.FaceCount Then
                            Dim faces As List(Of Integer) = area.UniqueFaces

                            If faces Is Nothing Then faces = Enumerable.Range(0, flowMesh.FaceCount).ToList

                            ' An area with more than 100,000 faces to draw is skipped for both
                            ' overlays, while the other areas are still drawn.
                            If faces.Count > 100000 Then
                                'Too slow
                                Continue For
                            End If

                            Dim deepDrop As New List(Of Integer)
                            Dim intermediateDrop As New List(Of Integer)
                            Dim shallowDrop As New List(Of Integer)
                            Dim backfillHydrConnect As New List(Of Integer)
                            Dim leveeHydrConnect As New List(Of Integer)

                            '' Find down-hill "slope" reaches
                            For Each face As Integer In faces
                                ' Faces are sorted into one list per connection class so each
                                ' class can be drawn with its own pen. Faces of class None are
                                ' left out of both overlays.
                                Select Case values(face).HydraulicConnection
                                    Case HydraulicConnection.Backfill
                                        backfillHydrConnect.Add(face)
                                    Case HydraulicConnection.DownhillDeep
                                        deepDrop.Add(face)
                                    Case HydraulicConnection.DownhillIntermediate
                                        intermediateDrop.Add(face)
                                    Case HydraulicConnection.DownhillShallow
                                        shallowDrop.Add(face)
                                    Case HydraulicConnection.Levee
                                        leveeHydrConnect.Add(face)
                                    Case HydraulicConnection.None
                                        Continue For
                                End Select
                            Next

                            ' Draws each face as a line between the centers of its two cells. All
                            ' the lines share one GraphicsPath so the pen strokes once, and
                            ' CloseFigure after each line keeps the segments from joining into one
                            ' polyline.
                            Dim PlotHydraulicConnections As New Action(Of List(Of Integer), System.Drawing.Pen)(
                                Sub(faceList As List(Of Integer), linePen As System.Drawing.Pen)
                                    Using facePath As New GraphicsPath
                                        For Each face In faceList
                                            Dim meshFace As Mesh.Face = flowMesh.Faces(face)
                                            Dim cellPointA As Point2Double = flowMesh.Cell(meshFace.cellA).Point
                                            Dim cellPointB As Point2Double = flowMesh.Cell(meshFace.cellB).Point

                                            Dim screenPointA As System.Drawing.Point = raster.CreatePixelPoint(cellPointA)
                                            Dim screenPointB As System.Drawing.Point = raster.CreatePixelPoint(cellPointB)

                                            facePath.AddLine(screenPointA, screenPointB)
                                            facePath.CloseFigure()
                                        Next

                                        g.DrawPath(linePen, facePath)
                                    End Using
                                End Sub)

                            ' Draws a mark across the middle half of each face: the face segment
                            ' is cut to its 25% to 75% portion and turned perpendicular. Equal
                            ' water surfaces on both sides give a plain line; otherwise an arrow
                            ' is drawn. The arrow's segment is reversed when cell A is lower, so
                            ' the direction follows which side is higher: A at 10.2 and B at 10.5
                            ' reverses it, and A at 10.5 and B at 10.2 does not.
                            Dim PlotWsePerpColors As New Action(Of List(Of Integer), System.Drawing.Pen)(
                                Sub(faceList As List(Of Integer), linePen As System.Drawing.Pen)
                                    For Each face In faceList
                                        Dim meshFace As Mesh.Face = flowMesh.Faces(face)

                                        Dim wrkSegment As SegmentM = flowMesh.FaceSegment(face)
                                        wrkSegment.MidPoint()

                                        ' Assign sets the segment to the face's two end points
                                        ' before it is trimmed and turned.
                                        wrkSegment.Assign(flowMesh.FacePoints(meshFace.fpA).Point, flowMesh.FacePoints(meshFace.fpB).Point)

                                        wrkSegment = wrkSegment.Portion(0.25, 0.75)

                                        wrkSegment = wrkSegment.PerpendicularSegment()

                                        Dim cellAWse As Single = wsel(meshFace.cellA)
                                        Dim cellBWse As Single = wsel(meshFace.cellB)

                                        If cellAWse = cellBWse Then
                                            g.DrawLine(linePen, raster.CreatePixelPoint(wrkSegment.A), raster.CreatePixelPoint(wrkSegment.B))
                                        Else
                                            If cellAWse < cellBWse Then wrkSegment = wrkSegment.Reverse()

                                            Utility.Drawing.DrawArrow(plot, g, linePen, wrkSegment)
                                        End If
                                    Next
                                End Sub)

                            ' The connectivity overlay draws every class with PenDeep. The
                            ' gradient overlay below uses one pen per class, matching the legend
                            ' bitmap.
                            If SelectedPlotOptions.Contains(sPlotConnectedFaces) Then
                                PlotHydraulicConnections(backfillHydrConnect, PenDeep)
                                PlotHydraulicConnections(deepDrop, PenDeep)
                                PlotHydraulicConnections(intermediateDrop, PenDeep)
                                PlotHydraulicConnections(shallowDrop, PenDeep)
                                PlotHydraulicConnections(leveeHydrConnect, PenDeep)
                            End If

                            If SelectedPlotOptions.Contains(sPlotWaterSurfaceGradient) Then
                                PlotWsePerpColors(backfillHydrConnect, PenBackfill)
                                PlotWsePerpColors(deepDrop, PenDeep)
                                PlotWsePerpColors(intermediateDrop, PenIntermediate)
                                PlotWsePerpColors(shallowDrop, PenShallow)
                                PlotWsePerpColors(leveeHydrConnect, PenLevee)
                            End If

                        End If
                    Next

                End If

                ' Marks each face's low-elevation centroid with a red dot eight pixels across,
                ' offset by w so it sits centered. Faces are gathered from the cells the spatial
                ' index returns for the view whose polygon extent overlaps the raster. They are
                ' held in a HashSet, so a face shared by two cells is drawn once. More than 10,000
                ' such faces in a mesh returns from the whole method, so the velocity and value
                ' overlays below are not drawn for that view.
                If SelectedPlotOptions(sFaceCentroid) Then
                    Dim w As Integer = 4

                    Dim d2fa As RASD2FlowArea = geo.D2FlowArea
                    For Each area As Integer In pixelPoints.AllMappedMeshIndexes()
                        Dim flowMesh As MeshFV2D = d2fa.Mesh(area)
                        Dim areaName As String = d2fa.GetFeatureName(area)
                        Dim spidx As List(Of Integer) = SharedData.GetMeshCellSpatialIndex(flowMesh).GetDistinctElements(raster.ComputeExtent)

                        Dim faces As New HashSet(Of Integer)

                        For Each cellIndex As Integer In spidx
                            Dim cellExtent As Extent = flowMesh.CellPolygon(cellIndex).ComputeExtent

                            If raster.Overlaps(cellExtent) Then
                                For Each faceIndex As Integer In flowMesh.Cell(cellIndex).Faces
                                    faces.Add(faceIndex)
                                Next
                            End If
                        Next

                        'Too slow
                        If faces.Count > 10000 Then Return

                        ' Fills the centroid distances that FaceCentroidDistance reads below; it
                        ' is called before any face is drawn.
                        flowMesh.EnsureFaceCentroidCached(d2fa, areaName)

                        For Each faceIndex As Integer In faces

                            ' The dot sits on the face polyline at the cached centroid distance
                            ' measured along it.
                            Dim centroidPoint As PointM = flowMesh.FacePolyline(faceIndex).PointAtDistance(flowMesh.FaceCentroidDistance(faceIndex)).PointM
                            Dim pixelPoint As System.Drawing.Point = raster.CreatePixelPoint(centroidPoint)
                            g.FillEllipse(Brushes.Red, pixelPoint.X - w, pixelPoint.Y - w, 8, 8)
                        Next
                    Next
                End If

                ' Draws face velocities for each mapped mesh: an arrow across each face plus its
                ' value at the face midpoint. Meshes with more than 1,000 mapped cells are
                ' skipped.
                If SelectedPlotOptions(sDrawPerpFaceVels) Then
                    Dim mask() As Byte = plot.BufferMask
                    Dim labelFont As Font = SharedData.RegularFont
                    Dim labelBrush As Brush = Brushes.Blue
                    Dim drawPen As System.Drawing.Pen = Pens.DarkRed

                    For Each meshIndex As Integer In pixelPoints.AllMappedMeshIndexes()
                        Dim flowMesh As MeshFV2D = geo.D2FlowArea.Mesh(meshIndex)
                        Dim areaName As String = geo.D2FlowArea.GetFeatureName(meshIndex)
                        Dim cells As List(Of FlatCellMap) = (pixelPoints.AllMappedCells(meshIndex)).ToList()

                        If cells.Count > 1000 Then Continue For

                        Dim dataColumnName As String = ""
                        Dim dataProfile As Integer = -1

                        ' Time steps read the time series face velocity row for that step. Max and
                        ' Min read row 0 of the summary datasets. Any other profile leaves this
                        ' mesh undrawn.
                        If IsProfile Then
                            dataColumnName = Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(areaName)
                            dataProfile = ProfileIndex
                        ElseIf IsMaxProfile Then
                            dataColumnName = Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MaxFaceVelocity.Name(areaName)
                            dataProfile = 0
                        ElseIf IsMinProfile Then
                            dataColumnName = Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MinFaceVelocity.Name(areaName)
                            dataProfile = 0
                        Else
                            Continue For
                        End If

                        ' The velocity row is read through the map's cache, keyed on the results
                        ' file, the dataset name and the row.
                        Dim teVelocities() As Single = cache.GetRowCache(Of Single)(Results.SourceFilename).EnsureGetRow(dataColumnName, dataProfile)

                        ' Same perpendicular mark as the gradient overlay, but the arrow direction
                        ' comes from the sign of the face velocity instead of the water surfaces.
                        Dim PlotWsePerpVels As New Action(Of List(Of Integer), System.Drawing.Pen)(
                                Sub(faceList As List(Of Integer), arrowPen As System.Drawing.Pen)
                                    For Each face In faceList
                                        Dim meshFace As Mesh.Face = flowMesh.Faces(face)

                                        Dim wrkSegment As SegmentM = flowMesh.FaceSegment(face)
                                        wrkSegment.MidPoint()

                                        wrkSegment.Assign(flowMesh.FacePoints(meshFace.fpA).Point, flowMesh.FacePoints(meshFace.fpB).Point)

                                        wrkSegment = wrkSegment.Portion(0.25, 0.75)

                                        wrkSegment = wrkSegment.PerpendicularSegment()

                                        Dim vel As Single = teVelocities(face)

                                        ' A value of -9999 or zero draws no arrow. A negative
                                        ' velocity reverses the segment, so flow in the opposite
                                        ' direction points the other way.
                                        If vel <> -9999.0F AndAlso vel <> 0 Then
                                            If vel < 0 Then wrkSegment = wrkSegment.Reverse()

                                            Utility.Drawing.DrawArrow(plot, g, arrowPen, wrkSegment)
                                        End If
                                    Next
                                End Sub)

                        ' Only faces of mapped cells whose midpoint lies inside the raster are
                        ' kept. The HashSet makes a face shared by two neighboring cells appear
                        ' once, so it is neither drawn nor labelled twice.
                        Dim wseDrop As New HashSet(Of Integer)

                        For Each cell As FlatCellMap In cells
                            Dim meshCell As Mesh.Cell = flowMesh.Cell(cell.Index)

                            For Each faceIndex As Integer In meshCell.Faces
                                Dim face = flowMesh.Faces(faceIndex)

                                Dim faceCenter As New PointM(flowMesh.GetFaceMidSide(faceIndex).Point)

                                If raster.Overlaps(faceCenter) Then
                                    wseDrop.Add(faceIndex)
                                End If
                            Next
                        Next

                        Dim allFaces As List(Of Integer) = wseDrop.ToList()

                        PlotWsePerpVels(allFaces, drawPen)

                        ' Labels repeat the -9999 and overlap tests for each face and show the
                        ' velocity rounded to 3 places, for example 1.23456 as 1.235.
                        For ci As Integer = 0 To allFaces.Count - 1
                            Dim faceIndex As Integer = allFaces(ci)

                            Dim faceVel As Single = teVelocities(faceIndex)
                            If faceVel <> -9999.0F Then
                                Dim faceCenter As New PointM(flowMesh.GetFaceMidSide(faceIndex).Point)

                                If raster.Overlaps(faceCenter) Then
                                    Dim labelText As String = CStr(System.Math.Round(faceVel, 3))
                                    Dim facePoint As System.Drawing.Point = raster.CreatePixelPoint(faceCenter)
                                    Utility.Drawing.DrawStringCheckOverlap(raster, mask, g, labelFont, labelBrush, Utility.Drawing.StringPosition.Centered, facePoint.X, facePoint.Y, labelText)
                                End If
                            End If
                        Next

                    Next
                End If

                'DrawValues
                If SelectedPlotOptions(sDrawValues) Then
                    ' Labels each mapped cell whose center lies in the raster with the computed
                    ' value of the pixel under that center. The value is rounded to 3 places, and
                    ' pixels holding -9999 get no label.
                    Dim mask() As Byte = plot.BufferMask
                    Dim labelFont As Font = SharedData.RegularFont
                    Dim labelBrush As Brush = Brushes.Blue

                    For Each meshIndex As Integer In pixelPoints.AllMappedMeshIndexes()
                        Dim flowMesh As MeshFV2D = geo.D2FlowArea.Feature(meshIndex)

                        For Each cell As FlatCellMap In pixelPoints.AllMappedCells(meshIndex)
                            Dim meshCell As Mesh.Cell = flowMesh.Cell(cell.Index)
                            Dim cellPointM As PointM = meshCell.Point.ToPointM()
                            If raster.Overlaps(cellPointM) Then
                                Dim cellPoint As System.Drawing.Point = raster.CreatePixelPoint(cellPointM)
                                ' The label reads the value computed for the pixel containing the
                                ' cell center, not a value stored on the cell itself.
                                Dim rdx As Integer = raster.CellIndex(cellPointM)
                                Dim value As Single = temporaryMethodDataArray(rdx)
                                If value <> -9999.0F Then
                                    Dim labelText As String = CStr(System.Math.Round(value, 3))
                                    Utility.Drawing.DrawStringCheckOverlap(raster, mask, g, labelFont, labelBrush, Utility.Drawing.StringPosition.Centered, cellPoint.X, cellPoint.Y, labelText)
                                End If
                            End If
                        Next
                    Next
                End If
            ElseIf _outputMode.Equals(OutputModes.DynamicPoint) Then
                ' The point mode recomputes the values for all points on every draw without
                ' forcing the points to reload, then the base layer draws them.
                ComputePointMapValues(ProgressReporter.None(), False)
                MyBase.PlotLayer(plot, g)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the dynamic surface pixel computation for any raster without drawing anything.
    ''' retnValues is sized to that raster and filled with -9999. terrainValues, when given, must
    ''' match the raster cell for cell. A null profile or a non-surface mode does nothing. Missing
    ''' terrain sets ErrorMessage, while missing terrain values throw.
    ''' </summary>
    Public Sub ResampleDynamic(raster As RasterM, ByRef retnValues As Single(), Optional terrainValues As Single() = Nothing)
        Dim cache As CacheCollection = SharedData.GetMapCache(Me)

        If Not IsNullProfile Then
            ' Compute local values

            Dim geoTerrain As TerrainLayer = Results.Geometry.Terrain

            If geoTerrain Is Nothing Then
                ErrorMessage = "Terrain is not available - check the layer that is assocated with this results geometery."
                Return
            End If

            Dim geo As RASGeometry = Results.Geometry


            If _outputMode.Equals(OutputModes.DynamicSurface) Then
                geoTerrain.EnsureCurrentPlot(raster)

                ' Terrain values the caller already has for this raster are used instead of the
                ' geometry terrain's.
                If terrainValues Is Nothing Then terrainValues = geoTerrain.CurrentPlottedValues
                If terrainValues Is Nothing Then Throw New Exception("Error reading terrain, does '" & geoTerrain.SourceFilename & "' exist?")

                ' Sizing and clearing happen before any early return below, so on failure the
                ' caller is left holding a raster-sized array of -9999.
                raster.EnsureArraySize(retnValues)

                Utility.Math.ArraySetAll(retnValues, -9999.0F)

                ' Create the geometry points
                Dim pixelPoints As RASGeometryMapPoints = geo.MapPixels(raster)

                If pixelPoints.InputCount = -1 Then
                    ErrorMessage = "Unknown geometry load error, is " & Path.GetFileName(Results.SourceFilename) & " valid?"
                    Return
                End If

                Dim temporaryMethodDataArray As Single() = Nothing

                If MapType = MapTypes.Arbitrary2D Then
                    If _profileIndex >= 0 AndAlso _profileIndex < MaxProfileIndex Then
                        AuxillaryRenderer.Compute(Results, LayerName, _profileIndex, pixelPoints, terrainValues, temporaryMethodDataArray, cache)
                    End If
                Else
                    Results.ComputeSwitch(Me, pixelPoints, _profileIndex, terrainValues, cache, temporaryMethodDataArray, False)
                End If

                ' Unlike RenderModeDynamic, an empty array counts as a failure here as well as
                ' Nothing.
                If temporaryMethodDataArray.IsNullOrEmpty Then
                    ErrorMessage = "Unknown rendering error"
                    Return
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds a 100-by-300 legend bitmap with one horizontal arrow per connection class, each in
    ''' the pen the gradient overlay uses. The arrows are stacked from backfill at y 250 to levee at
    ''' y 50, 50 pixels apart.
    ''' </summary>
    Public Shared Function DrawHydraulicConnectivityLegend() As Bitmap
        Dim bmp As New Bitmap(100, 300)

        Dim raster As New RasterM(300, 100, 100, 0, 300, 0)
        Using g As Graphics = Graphics.FromImage(bmp)
            Utility.Drawing.DrawArrow(raster, g, PenBackfill, 20, 250, 80, 250, False)
            Utility.Drawing.DrawArrow(raster, g, PenDeep, 20, 200, 80, 200, False)
            Utility.Drawing.DrawArrow(raster, g, PenIntermediate, 20, 150, 80, 150, False)
            Utility.Drawing.DrawArrow(raster, g, PenShallow, 20, 100, 80, 100, False)
            Utility.Drawing.DrawArrow(raster, g, PenLevee, 20, 50, 80, 50, False)
        End Using

        Return bmp
    End Function

#End Region

#Region " Other calculations "

    ''' <summary>
    ''' Computes velocity components for _raster, the raster of the last plot, at the current
    ''' profile. When there is no terrain, all three outputs are set to Nothing. Elevations come
    ''' from Terrain.CurrentPlottedValues, which must line up with _raster.
    ''' </summary>
    Public Sub GetCurrentVelocities(ByRef vx() As Single, ByRef vy() As Single, Optional ByRef velMag() As Single = Nothing)
        Dim pixelPoints As RASGeometryMapPoints = Results.Geometry.MapPixels(_raster)

        Dim cache As CacheCollection = SharedData.GetMapCache(Me)

        If Terrain Is Nothing Then
            vx = Nothing
            vy = Nothing
            velMag = Nothing
            Return
        Else
            Dim methodData As Single() = Nothing
            VelocityRenderer.Compute(Results, _profileIndex, pixelPoints, Terrain.CurrentPlottedValues, vx, vy, velMag, cache, methodData)
        End If

    End Sub

#End Region

#Region " Stored Map Data Computing "

    ''' <summary>
    ''' Tests run in a fixed order: dynamic maps are not applicable, then missing results, a missing
    ''' output file, and missing terrain. Last, the map is out of date when the results' best
    ''' compute time is later than the output file's last write. For example, results computed five
    ''' minutes after the VRT was written report FilesOutOfDate.
    ''' </summary>
    Public Function CheckStoredMapStatus() As StoredMapStatus
        If _outputMode.IsDynamic Then Return StoredMapStatus.NotApplicable

        If Results Is Nothing OrElse Not File.Exists(Results.SourceFilename) Then Return StoredMapStatus.ResultsDontExist

        Dim outputFilename As String = ""

        If _outputMode.IsRaster Then
            outputFilename = VRTFilename
        Else
            outputFilename = SHPFilename
        End If

        If Not File.Exists(outputFilename) Then Return StoredMapStatus.NotCreatedYet

        If Terrain Is Nothing Then
            Return StoredMapStatus.TerrainNotFound
        End If

        If Results.GetBestAvailableComputeTimestamp() > System.IO.File.GetLastWriteTime(outputFilename) Then
            Return StoredMapStatus.FilesOutOfDate
        End If

        Return StoredMapStatus.FilesUpToDate
    End Function

    ''' <summary>
    '''     Computes the stored map with a progress popup, then redraws the node and the map
    ''' </summary>
    ''' <remarks></remarks>
    ''' <summary>
    ''' Stores the map to disk and redraws its node; replot False leaves the map window redraw to
    ''' the caller, as when many maps are made at once.
    ''' </summary>
    Public Sub ComputeUpdateStoredMap(Optional replot As Boolean = True)
        ' The wait cursor is held only while the store runs. The layer node is redrawn afterwards
        ' so its label and status reflect the new files.
        Using New WaitCursor(SharedData.RasMapper)
            StoreMapPopup()
        End Using

        DrawNode(Nothing)

        If replot Then SharedData.RASMapperReplot(Nothing)
    End Sub

    ''' <summary>
    '''     Launches a compute window to store the map to disk
    ''' </summary>
    ''' <returns>bool - Indicates if data was successfully computed and stored</returns>
    ''' <remarks>
    '''     This method uses the GUI's progress window to compute the data
    ''' </remarks>
    Public Function StoreMapPopup() As Boolean
        ' The store runs inside SimpleComputeWindow with that window's reporter, and the result is
        ' read back from the variable the lambda sets.
        Dim succeeded As Boolean = False

        SimpleComputeWindow.Compute(Sub(reporter) succeeded = StoreMap(reporter), "Computing '" & MapType.Description & "'", SharedData.RasMapper, True)

        Return succeeded
    End Function
    ''' <summary>
    '''     Writes the values to disk
    ''' </summary>
    ''' <remarks></remarks>
    Public Function StoreMap(Optional reporter As ProgressReporter = Nothing) As Boolean
        ' Does nothing and returns False for dynamic modes, or when the results file or the output
        ' folder is missing, and creates the folder when needed. The stored terrain and polygon
        ' modes need a terrain; the point mode does not. Success is judged by ErrorMessage being
        ' empty afterwards.
        If reporter Is Nothing Then
            reporter = ProgressReporter.None()
        End If

        If _outputMode.IsDynamic Then Return False

        If Not EnsureDataExists() Then
            reporter.ReportMessage("Generating stored map failed, do the results exist?")
            Return False
        End If


        Dim outputPath As String = Results.OutputFolder()

        If String.IsNullOrEmpty(outputPath) Then
            reporter.ReportMessage("Generating stored map failed, do the results exist?")
            Return False
        End If


        If Not Directory.Exists(outputPath) Then Directory.CreateDirectory(outputPath)


        ' Cleared here because success is decided at the end by ErrorMessage still being empty.
        ErrorMessage = ""

        Dim geo As RASGeometry = Results.Geometry
        ' The tables of the 2D areas, the interpolation surface and the storage areas are
        ' requested up front, before any computation reads them.
        geo.D2FlowArea.FeatureTable()
        geo.XSInterpolationSurface.FeatureTable()
        geo.StorageArea.FeatureTable()
        reporter.ReportMessage("Generating stored map: '" & Description & "'")

        ' The two stored terrain modes and the polygon mode all need a terrain. The polygon mode
        ' contours it itself, while the raster modes pass it to MapProcessingEngine.StoreMap
        ' together with the base filename.
        If _outputMode.Equals(OutputModes.StoredDefaultTerrain) OrElse _outputMode.Equals(OutputModes.StoredSpecifiedTerrain) OrElse _outputMode.Equals(OutputModes.StoredPolygonSpecifiedDepth) Then

            Dim mapTerrain As TerrainLayer = Me.Terrain

            If mapTerrain IsNot Nothing Then

                ' After the polygon run the layer's feature table is cleared.
                If _outputMode.Equals(OutputModes.StoredPolygonSpecifiedDepth) Then
                    StoreMapPolygonsParallel(geo, mapTerrain, reporter, FORCE_POLYGON_SERIAL)
                    ClearFeatureTable()
                Else
                    Dim mapBaseFilename As String = StoredMapBaseFilename
                    MapProcessingEngine.StoreMap(Me, mapTerrain, mapBaseFilename, reporter)
                End If
            Else
                ErrorMessage = "Associated terrain is undefined or unavailable."
            End If
        ElseIf _outputMode.Equals(OutputModes.StoredPoint) Then
            StoreMapWritePoints(StoredMapBaseFilename, reporter)
        End If

        If ErrorMessage = "" Then
            reporter.ReportMessage("Stored map '" & Path.GetFileName(StoredMapBaseFilename) & "' created.")
            Return True
        Else
            reporter.ReportMessage("Error Generating stored map: " & ErrorMessage)
            Return False
        End If
    End Function

    ''' <summary>
    '''     Thread safe rendering of the terrain tiles into contour polygons.
    ''' </summary>
    ''' <param name="reporter"></param>
    ''' <remarks></remarks>
    ''' <exception cref="Exception"></exception>
    Private Sub StoreMapPolygonsParallel(geometry As RASGeometry, terrain As TerrainLayer, reporter As ProgressReporter, Optional forceSerial As Boolean = False)
        ' Builds the inundation polygons by walking every terrain raster file tile by tile. Each
        ' tile is read with its perimeter, values are computed for its pixels, and a per-thread
        ' ContourBandRaster traces the band from ContourPolygonValue up to Single.MaxValue. Mesh
        ' data are prepared serially beforehand so tiles only read them. After all files, any
        ' stitch TIN is contoured into the first band collected, caches are dropped, and all bands
        ' are merged into the shapefile.
        reporter.ReportMessage("Pre-loading Data...")
        reporter.ReportProgress(0)

        'Disable parallel for meshes and run only concurrent threads within
        Dim pixelRenderingCutoff As Integer = MeshFV2D.PixelRenderingCutoff
        ' Mesh-level pixel parallelism is turned off while tiles run in parallel, so threads are
        ' not nested inside threads. The previous cutoff is put back when this method ends.
        MeshFV2D.PixelRenderingCutoff = 0
        ' Everything after the cutoff change sits in this Try so the Finally can restore it.
        Try

        Dim processedPercent As Integer = 0

        Dim lastProgress As Integer = 0

        ' Each file's share of the progress bar is its tile count over the terrain's total. Files
        ' of 30 and 70 tiles weigh 0.3 and 0.7, so finishing the first one moves overall progress
        ' to 30.
        Dim rasterFileTileCount() As Integer = terrain.RasterFilesIndividualTileCount
        Dim fileProgressWeight(rasterFileTileCount.Count - 1) As Single
        For f As Integer = 0 To fileProgressWeight.Count - 1
            fileProgressWeight(f) = CSng(rasterFileTileCount(f) / terrain.RasterFilesTileCount)
        Next

        'Synchronizers
        Dim stitchSync As Object = New Object
        ' stitchSync and bandSync are always taken together around SetTile, so tile reads happen
        ' one at a time even though every thread's RenderTileData uses the one H5Reader.
        ' tileDataSync guards the stack of recycled arrays.
        Dim bandSync As Object = New Object
        Dim tileDataSync As Object = New Object

        geometry.D2FlowArea.FeatureTable()
        geometry.XSInterpolationSurface.FeatureTable()
        geometry.StorageArea.FeatureTable()

        ' Requesting the spatial indexes and cell areas and computing inverse face lengths here,
        ' serially, means the parallel tiles find them ready and do not build them concurrently.
        For Each flowMesh As MeshFV2D In geometry.D2FlowArea.Meshes
            SharedData.GetMeshCellSpatialIndex(flowMesh)
            SharedData.GetMeshCellAreas(flowMesh)
            flowMesh.EnsureFaceInvLengths()
        Next

        Dim lgMapPointsGeoTLB As New ThreadLocal(Of RASGeometryMapPoints)(Function() New RASGeometryMapPoints(geometry))
        Dim lgMapPoints As RASGeometryMapPoints = lgMapPointsGeoTLB.Value

        'FOR CONTOUR POLYGONS

        Dim contourBand As New ThreadLocal(Of ContourBandRaster)(Function() New ContourBandRaster(SHPFilename, ContourPolygonValue, Single.MaxValue))
        ' A ThreadLocal created this way cannot list its values, so each thread's band is also
        ' added to this bag, once, on its first contoured tile; the merge at the end reads the
        ' bag.
        Dim contouredBands As New ConcurrentBag(Of ContourBandRaster)

        'Recycle large data arrays (otherwise GC is an enormous (10% of subprocess cost) overhead (100s to ms) for 16k+ X 16k+ tiles)
        Const capLoop As Integer = 64
        ' Pool of tile-sized arrays for the depth computer. lambdaNewArray pops one or allocates a
        ' new 257 * 257 array, and lambdaReuseArray pushes one back unless the stack already holds
        ' more than capLoop. With 64 arrays pooled a returned one is kept (making 65); with 65 it
        ' is dropped.
        Dim rasterBuffer As New Stack(Of Single())

        Dim lambdaNewArray As Func(Of Single()) = Function()
                                                      SyncLock tileDataSync
                                                          If rasterBuffer.Count > 0 Then
                                                              Return rasterBuffer.Pop()
                                                          End If

                                                          Return New Single(257 * 257 - 1) {}
                                                      End SyncLock
                                                  End Function

        Dim lambdaReuseArray As Action(Of Single()) = Sub(buf)
                                                          SyncLock tileDataSync

                                                              If rasterBuffer.Count > capLoop Then
                                                                  'Toss this array
                                                                  Return
                                                              End If

                                                              rasterBuffer.Push(buf)
                                                          End SyncLock
                                                      End Sub

        Dim cache As CacheCollection = SharedData.GetMapCache(Me)

        ' The returned function takes a tile's mapped points and terrain values and returns one
        ' value per pixel, drawing its arrays from the pool above.
        Dim computer As Func(Of RASGeometryMapPoints, Single(), Single()) = DepthRenderer.GetComputer(Results, ProfileIndex, cache, lambdaNewArray, lambdaReuseArray, True)

        ' The level-0 stitch TIN, when the terrain has one, is contoured separately after the
        ' tiles.
        Dim rfiTin As Tin = terrain.Level0StitchTIN()

        Using dfr As New H5Reader(terrain.SourceFilename)
            For iraster As Integer = 0 To terrain.RasterFileCount - 1

                Using floatReader As New FloatTiffReader(terrain(iraster))
                    Dim rfi As RasterFileInfo = terrain.RasterFileInfo(iraster)

                    Dim numTiles As Integer = floatReader.GetNumTiles(0)

                    Dim tileRaster As RasterM = rfi.TileRasters(0)
                    ' The TIN's points are binned by tile on this file's tile grid, so each tile
                    ' can tell whether any stitch points fall inside it.
                    Dim spidxCellLookup As SpatialIndex(Of Integer) = New SpatialIndex(Of Integer)(tileRaster)

                    If rfiTin IsNot Nothing Then
                        For ipnt As Integer = 0 To rfiTin.PointMCount - 1
                            spidxCellLookup.AddInBounds(rfiTin.PointM(ipnt), ipnt)
                        Next
                    End If

                    Dim numProcessed As Integer = 0
                    Dim lastPercent As Integer = 0
                    Dim progressSync As Object = New Object

                    ' Called once per tile from any thread. Under progressSync it counts the tile
                    ' and reports this file's percent whenever it rises. Overall progress is
                    ' processedPercent plus this file's percent times its weight: with
                    ' processedPercent 30, weight 0.7 and half of this file done, that is 30 + 35
                    ' = 65. One of three tiles done reports 33%.
                    Dim sendMessage As Action = Sub()
                                                    SyncLock progressSync
                                                        numProcessed += 1

                                                        Dim percentDone As Integer = CInt(numProcessed / numTiles * 100)
                                                        Dim processedProgress As Integer = CInt(processedPercent + 1.0 * percentDone * fileProgressWeight(iraster))

                                                        If lastPercent < percentDone Then
                                                            reporter.ReportMessage("File " & (iraster + 1).ToString() & " of " & terrain.RasterFileCount.ToString() & ": " & percentDone.ToString() & "% processed")
                                                            lastPercent = percentDone
                                                        End If

                                                        If lastProgress < processedProgress Then
                                                            reporter.ReportProgress(processedProgress)
                                                            lastProgress = processedProgress
                                                        End If
                                                    End SyncLock
                                                End Sub

                    reporter.ReportMessage("File " & (iraster + 1).ToString() & " of " & terrain.RasterFileCount.ToString() & ": 0% processed")

                    ' Each thread gets its own RenderTileData bound to this file's reader, so tile
                    ' buffers are never shared between threads. The ThreadLocal is disposed once
                    ' the file is finished.
                    Dim smartCacheThreadLocalValues As ThreadLocal(Of TerrainLayer.RenderTileData) = New ThreadLocal(Of TerrainLayer.RenderTileData)(
                        Function()
                            Dim rtd As New TerrainLayer.RenderTileData(dfr)
                            rtd.SetRaster(floatReader, rfi)

                            Return rtd
                        End Function)

                    Dim options As New ParallelOptions
                    If forceSerial Then
                        options.MaxDegreeOfParallelism = 1
                    End If

                    ' Tiles run in parallel unless forceSerial limits the loop to one thread.
                    ' Every tile counts toward progress, including those skipped for having no
                    ' data, not overlapping the geometry, or being entirely NoData.
                    System.Threading.Tasks.Parallel.For(0, floatReader.GetNumTiles(0), options,
                        Sub(t)
                            sendMessage()

                            If Not rfi.TileHasAnyData(0)(t) Then
                                'Don't need to read the file - it doesn't have anything here
                                Return
                            End If

                            Dim raster As New RasterM
                            ' Only the tile's grid is set here. Its values are read later by
                            ' SetTile, after the overlap test has ruled out tiles outside the
                            ' geometry.
                            terrain.RasterFileRenderTile(iraster, 0, t, raster)

                            If Not geometry.Overlaps(raster) Then
                                'Don't render terrain which does not overlap
                                Return
                            End If

                            Dim rtdData As TerrainLayer.RenderTileData = smartCacheThreadLocalValues.Value

                            Dim didRead As Boolean

                            ' Returning from inside the SyncLock blocks still releases both locks,
                            ' because SyncLock releases on any exit.
                            SyncLock stitchSync
                                SyncLock bandSync
                                    'Read the tile with perimeter (load files if necessary)
                                    didRead = rtdData.SetTile(0, t)

                                    If rtdData.IsTileCompletelyMasked Then
                                        'All terrain is NoData
                                        Return
                                    End If

                                End SyncLock
                            End SyncLock

                            If Not didRead Then
                                'Render tile read failed somehow
                                Return
                            End If

                            ' IsValueCreated is read before Value, so a thread's band is added to
                            ' contouredBands exactly once, on the first tile that thread contours.
                            Dim wasInitialized As Boolean = contourBand.IsValueCreated

                            Dim aBand As ContourBandRaster = contourBand.Value

                            If Not wasInitialized Then
                                contouredBands.Add(aBand)
                            End If

                            'Compute the map values for the current raster tile
                            Dim tileGeoPoints As New RASGeometryMapPoints(geometry)
                            ' A new map-points object per tile keeps threads from sharing mapping
                            ' state. It covers the tile with its perimeter, the same raster the
                            ' terrain values were read for.
                            tileGeoPoints.ComputeForRaster(rtdData.TileWithPerimeterRaster)
                            Dim tvals() As Single = computer(tileGeoPoints, rtdData.TileWithPerimeterValues)

                            ' The contouring path is chosen by whether any stitch TIN points fell
                            ' in this tile.
                            If spidxCellLookup.Bins(t).IsNullOrEmpty Then
                                aBand.ContourRaster_CompletedPolygonOptimization(rtdData.TileWithPerimeterRaster, tvals)
                            Else
                                aBand.ContourRaster(rtdData.TileWithPerimeterRaster, tvals)
                            End If

                        End Sub)

                    ' Disposed per file because each file's ThreadLocal is bound to that file's
                    ' reader.
                    smartCacheThreadLocalValues.Dispose()

                    ' Adds the finished file's full weight to the running percent: a weight of 0.3
                    ' adds 30.
                    processedPercent = CInt(processedPercent + fileProgressWeight(iraster) * 100.0F)

                    reporter.ReportMessage("File " & (iraster + 1).ToString() & " of " & terrain.RasterFileCount.ToString() & ": 100% processed")
                End Using
            Next
        End Using

        ' For the stitch TIN, the vertex Z values serve as the ground elevations, values are
        ' computed at those vertices, and the result is contoured into the first band collected so
        ' it joins the tile polygons in the merge.
        If rfiTin IsNot Nothing Then

            reporter.ReportMessage("Processing Terrain Stitch TIN")
            reporter.ReportProgress(0)

            Dim lgpT As RASGeometryMapPoints = geometry.MapPixels(rfiTin)

            Dim tinValues(rfiTin.Count - 1) As Single

            'Get Elevations From TIN
            Utility.Parallel.SmartFor(rfiTin.Count,
                 Sub(start, finish)
                     Dim iCount As Integer = finish

                     For i As Integer = start To iCount
                         tinValues(i) = CSng(rfiTin.PointM(i).Z)
                     Next
                 End Sub, 4000)

            Dim outputWaterSurface As Single() = Nothing

            ' lgpT maps each TIN vertex to the geometry, so tinValues and outputWaterSurface run
            ' in vertex order.
            DepthRenderer.Compute(Results, _profileIndex, lgpT, tinValues, outputWaterSurface, cache, True, 0)

            contouredBands.First().ContourTINValues(rfiTin, outputWaterSurface, Sub(p) reporter.ReportProgress(p))
            reporter.ReportProgress(100)
        End If

        ' The thread-locals are disposed before the merge; the bands themselves stay reachable
        ' through contouredBands.
        lgMapPointsGeoTLB.Dispose()

        contourBand.Dispose()

        reporter.ReportProgress(0)
        reporter.ReportMessage("Final Polygon Merge... (Waiting on external process)")

        'Free all data and compute file output in serial pass
        cache = Nothing
        ' Dropping the computer and the cache and clearing all shared caches before the merge lets
        ' their memory be reclaimed while the shapefile is written.
        computer = Nothing
        SharedData.ClearAllCaches()
        ContourBandRaster.MergeContoursWriteShapefile(contouredBands.ToList())
        Finally
            ' The saved cutoff is put back even when the tile work throws.
            MeshFV2D.PixelRenderingCutoff = pixelRenderingCutoff
        End Try
    End Sub

    ''' <summary>
    ''' Passed as forceSerial by StoreMap; when True, the tile loop runs on a single thread.
    ''' </summary>
    Dim FORCE_POLYGON_SERIAL As Boolean = False

    ''' <summary>
    ''' Writes the point map. The points are reloaded and their values computed in the first 80% of
    ''' progress, and a cancel during that step skips the save. SaveFeatureTable then writes the
    ''' table; in a stored point mode SourceFilename already resolves to SHPFilename.
    ''' </summary>
    Private Sub StoreMapWritePoints(mapBaseFilename As String, reporter As ProgressReporter)
        reporter.ReportProgress(0)

        ComputePointMapValues(reporter.WithProgressModifier(0, 0.8F), True)

        If reporter.CancelRequested Then
            Return
        End If

        reporter.ReportMessage("Saving to disk...")
        'shp writer
        SourceFilename = SHPFilename
        SaveFeatureTable()

        reporter.ReportMessage("Done!")
        reporter.ReportProgress(100)
    End Sub

    ''' <summary>
    '''     Map the point values to the loaded PointFeatureLayer
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ComputePointMapValues(reporter As ProgressReporter, Optional forceCompute As Boolean = False)
        reporter.ReportMessage("Querying Geometry...")

        reporter.ReportProgress(0)

        EnsurePointFeatureLayer(reporter.WithProgressModifier(0, 0.7F), forceCompute)

        ' A load that failed leaves _pointMPS Nothing on first use, and the method stops with
        ' ErrorMessage already set.
        If _pointMPS Is Nothing OrElse reporter.CancelRequested Then Return

        reporter.ReportMessage("Computing Map Values...")

        'Compute data
        Dim cache As New CacheCollection

        ' Sized from _points, so the computation returns exactly one value per loaded point.
        Dim rtnValue(_points.Count - 1) As Single

        Results.ComputeSwitch(Me, _pointMPS, ProfileIndex, _pointsZ, cache, rtnValue, False)

        If reporter.CancelRequested Then Return

        reporter.ReportProgress(95)


        Dim dt As DataTable = FeatureTable()
        Dim mapValueColumn As Integer = dt.Columns.IndexOf(sMapValue)
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim row As DataRow = FeatureRow(i)

            If rtnValue(i) = -9999.0F Then
                row.Item(mapValueColumn) = DBNull.Value
            Else
                Dim roundedValue As Double = System.Math.Round(rtnValue(i), SharedData.VerticalDecimalPlaces)

                row.Item(mapValueColumn) = roundedValue
            End If
        Next


        reporter.ReportProgress(100)
    End Sub

#End Region

#Region " Statistics "

    ''' <summary>
    ''' Computes statistics for the map tile by tile over the terrain, down nLevelsFromTop levels,
    ''' limited to the extents of the storage areas, 2D areas and interpolation surface. For each
    ''' tile the pixels are mapped, the whole time series is computed, and one Stats per profile is
    ''' combined into one for the tile. All tile results are combined at the end. Only map types
    ''' that can animate add values.
    ''' </summary>
    Public Function ComputeSummaryStats(nLevelsFromTop As Integer, Optional reporter As ProgressReporter = Nothing) As Stats
        If reporter Is Nothing Then reporter = ProgressReporter.None()

        Dim geo As RASGeometry = Results.Geometry
        Dim mapTerrain As TerrainLayer = Terrain

        'Filter to the regions which affect this map
        Dim extents As New List(Of Extent)

        If geo.StorageArea IsNot Nothing AndAlso geo.StorageArea.Extent IsNot Nothing Then extents.Add(geo.StorageArea.Extent)
        If geo.D2FlowArea IsNot Nothing AndAlso geo.D2FlowArea.Extent IsNot Nothing Then extents.Add(geo.D2FlowArea.Extent)
        If geo.XSInterpolationSurface IsNot Nothing AndAlso geo.XSInterpolationSurface.Extent IsNot Nothing Then extents.Add(geo.XSInterpolationSurface.Extent)

        Dim profileCount As Integer = Results.ProfileNames.Count

        If MapType.CanAnimate = False Then
            profileCount = 1
        End If

        Dim elevationData() As Single = Nothing

        Dim cache As CacheCollection = SharedData.GetMapCache(Me)

        Dim statList As New List(Of Stats)

        If MapType = MapTypes.ArrivalTime Then
            'making sure we have a larger cache for arrival times, which saves us from having to re-compute every time
            cache.GetColumnCache(Of Single)(Results.GetPostProcessor.Filename).CacheSizePerDataset = 50
        End If

        Dim tmpFilename As String = System.IO.Path.GetTempFileName()
        tmpFilename = Path.ChangeExtension(tmpFilename, "hdf")

        Using f As New H5Writer(tmpFilename, True, True)
            Dim cacheSize As Integer = 10
            Dim rowLength As Integer = 65536

            f.Create2dExtendibleDataset("/data", GetType(Single), cacheSize, rowLength)
            Dim ttlBuf(cacheSize - 1, rowLength - 1) As Single
            Dim currRow As Integer = 0

            Dim computeCB As Action(Of RasterM, Single()) = Sub(tileRasterM As RasterM, terrainData As Single())
                                                                ' Points of its own: the geometry's cached ones are remapped meanwhile when the map is redrawn on the window thread.
                                                                Dim geomPointsRenderTile As New RASGeometryMapPoints(geo)
                                                                geomPointsRenderTile.ComputeForRaster(tileRasterM)
                                                                If geomPointsRenderTile.MappedPixelCount <> 0 Then
                                                                    Dim localStatsList As New List(Of Stats)
                                                                    ' Every profile's values count toward a tile's
                                                                    ' stats, with -9999 excluded.
                                                                    If MapType.CanAnimate Then
                                                                        Dim forAnimationValues As Single()() = Nothing
                                                                        Results.ComputeSwitchTimeSeries(MapType, geomPointsRenderTile, terrainData, cache, forAnimationValues, False, False)
                                                                        For Each profileData As Single() In forAnimationValues
                                                                            localStatsList.Add(Stats.Compute(profileData, -9999.0F, profileData.Length, 1, profileData.Length, 1))
                                                                        Next
                                                                    End If

                                                                    ' Tiles with no mapped pixels add nothing to
                                                                    ' statList.
                                                                    statList.Add(Stats.Combine(localStatsList))
                                                                End If
                                                            End Sub
            ' ComputeGenericFromTop calls computeCB with each tile's raster and terrain values and
            ' reports progress through the reporter.
            mapTerrain.ComputeGenericFromTop(nLevelsFromTop, computeCB, extents, Sub(i) reporter.ReportProgress(i))
        End Using
        System.IO.File.Delete(tmpFilename)

        'combine all our stats into just one.  Interesting to see different profiles but
        'more useful to have a summary for the entire map???
        Return Stats.Combine(statList)
    End Function

    Private _stats As Stats

    Public Sub ComputeSummaryStatisticsWithProgressPopup(nLevelsFromTop As Integer)
        ' The post-process file the time series read is written here, on the window thread: its
        ' progress window can't be shown from the statistics' own thread.
        Results.GetPostProcessor().EnsurePostProcessPopup()
        ' The stats are kept in _stats, which GetSummaryStats and mnuShowSummaryStats reuse until
        ' this runs again.
        SimpleComputeWindow.Compute(Sub(reporter) _stats = ComputeSummaryStats(nLevelsFromTop, reporter), "Computing '" & MapType.Description & "' Statistics", SharedData.RasMapper, False)
    End Sub

#End Region

#Region "SummaryStats"

    ''' <summary>
    ''' Gets reasonable Min and Max color values for the map type.
    '''     Values that cannot be determined are returned as NaN.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub GetColorStatsOrReasonableDefaults(ByRef min As Double, ByRef max As Double)

        ' Elevation takes the global water surface range, and fraction inundated the fixed range 0
        ' to 1. Depth, velocity, flow, shear stress and every other type keep NaN.
        min = Double.NaN
        max = Double.NaN

        Dim res As RASResults = Results

        If res Is Nothing Then
            Return
        End If

        Select Case MapType
            Case MapTypes.Elevation
                res.GetGlobalMinMaxWSEL(min, max)
            Case MapTypes.Depth, MapTypes.Velocity, MapTypes.Flow
            Case MapTypes.FractionInundated
                min = 0
                max = 1
            Case MapTypes.ShearStress
            Case Else
                min = Double.NaN
                max = Double.NaN
        End Select
    End Sub

    ''' <summary>
    ''' Stats are computed once at the top level (0) and reused on later calls.
    ''' </summary>
    Public Sub mnuShowSummaryStats()
        If _stats Is Nothing Then ComputeSummaryStatisticsWithProgressPopup(0)

        MessageBox.Show("Mean: " & _stats.Mean.ToString & vbCr &
                        "StdDev: " & _stats.StdDev.ToString & vbCr &
                        "Min: " & _stats.Min.ToString & vbCr &
                        "Max: " & _stats.Max.ToString)
    End Sub

    ''' <summary>
    ''' nLevelsFromTop matters only on the first call; later calls return the stored stats whatever
    ''' level is asked for.
    ''' </summary>
    Public Function GetSummaryStats(nLevelsFromTop As Integer) As Stats
        If _stats Is Nothing Then ComputeSummaryStatisticsWithProgressPopup(nLevelsFromTop)

        Return _stats
    End Function

#End Region

#Region "Exports"

    ''' <summary>
    ''' Before showing the tile cache dialog, it needs the geometry's terrain and a valid project
    ''' projection, and tells the user which is missing. On OK, the dialog's options start a
    ''' TileCacheComputable run.
    ''' </summary>
    Public Sub LaunchRASTilesCacheExporter()

        'Compute if necessary
        EnsureDataExists()

        Dim terrainLayer As TerrainLayer = Results.Geometry.Terrain

        If terrainLayer Is Nothing Then
            MessageBox.Show("Unable to find terrain layer, cannot create RAS Tile cache.")
            Return
        End If

        If Not SharedData.SRSFilenameShowStatus(True) Then
            MessageBox.Show("Please set the local projection before creating a RAS Tile cache.")
            Return
        End If

        Dim projection As Projection = SharedData.SRSProjection

        If projection Is Nothing OrElse projection.IsValid() = SRSValidation.Bad Then
            MessageBox.Show("Unknown projection issue - is your project projection valid?")
            Return
        End If

        ' The dialog is given the terrain extent's center point along with this map.
        Dim dlg As New TileCacheOptions(terrainLayer.Extent.CenterPointM(), Me)
        dlg.ShowDialog()

        If dlg.DialogResult = DialogResult.OK Then
            'Compute now
            ComputeWindow.StartRun(New TileCacheComputable(dlg.GetOptions(), Me), Nothing)
        End If

    End Sub

#End Region

#Region " Other Menu Options "

    ''' <summary>
    ''' Returns True when the user accepts the parameters dialog. Accepting it for a point-mode map
    ''' also turns labels on, to the right of each point, showing the Map Value column when no label
    ''' columns were set. Animation and overlays are refreshed, and the map is replotted.
    ''' </summary>
    Public Function LaunchMapParametersEditor() As Boolean
        Dim vizParamDialog As New RASResultsMapParameters

        If vizParamDialog.ShowParameters(Results, Me, True) = DialogResult.OK Then
            If _outputMode.IsPoint AndAlso LabelFeatures = False Then
                LabelFeatures = True
                If LabelFeatureColumnNames Is Nothing Then
                    ReDim LabelFeatureColumnNames(0, 0)
                    LabelFeatureColumnNames(0, 0) = sMapValue
                End If
                LabelFeaturePosition = Utility.Drawing.StringPosition.Right
            End If

            If SharedData.RasMapper IsNot Nothing Then SharedData.RasMapper.RefreshAnimationAndOverlays()
            SharedData.RASMapperReplot(Nothing)
        Else
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    '''     THREAD SAFE ONLY IF YOU CREATE A NEW CACHECOLLECTION FOR MAPS
    ''' </summary>
    ''' <param name="maps"></param>
    ''' <param name="point"></param>
    ''' <remarks></remarks>
    Public Shared Sub ParseMultipleUnsteadyResults(maps As List(Of RASResultsMap), point As PointM)
        'Get global start and end times
        If maps.Count <= 0 Then Return

        'compute each start and end index then setup 
        Dim minStartDateTime As DateTime = DateTime.MaxValue
        Dim maxEndDateTime As DateTime = DateTime.MinValue
        For Each map As RASResultsMap In maps
            If map.Results.SimulationStart < minStartDateTime Then
                minStartDateTime = map.Results.SimulationStart
            End If
            If map.Results.SimulationEnd > maxEndDateTime Then
                maxEndDateTime = map.Results.SimulationEnd
            End If
        Next

        ' The data name and units come from the first map and are used for every series in the
        ' plot.
        Dim dataName As String = maps(0).MapType.Description
        Dim unitsDescription As String = maps(0).Units

        'compute each result's values
        Dim dateEnums As New List(Of IList(Of DateTime))
        Dim dataValues As New List(Of Single())
        Dim seriesNames As New List(Of String)
        ' For each map, the point is mapped to that map's geometry and its terrain elevation is
        ' sampled through a small extent around the point, sized by the first raster file's cell
        ' size.
        For Each map As RASResultsMap In maps
            Dim geoPoints As New RASGeometryMapPoints(map.Results.Geometry)
            geoPoints.ComputeForPoint(point)
            Dim mterrain As TerrainLayer = map.Terrain
            ' Maps whose terrain is missing, or whose terrain files are not all present, are left
            ' out of the plot, as are maps returning no series.
            If mterrain IsNot Nothing AndAlso mterrain.AllSourceFilesExist() Then
                Dim mextent As New Extent(New Point(point))
                mextent = mextent.Offset(mterrain.RasterFileCellSize(0), mterrain.RasterFileCellSize(0))
                Dim plist As New PointMs
                plist.Add(point)
                Dim terrainElevs() As Single = mterrain.ComputePointElevations(mextent, plist)

                ' Only the first array of each map's series is plotted, paired with that map's
                ' profile times.
                Dim seriesValues As List(Of Single()) = map.GetTimeSeriesValues(geoPoints, terrainElevs)
                If seriesValues IsNot Nothing AndAlso seriesValues.Count > 0 Then
                    seriesNames.Add(map.Results.Name)
                    dateEnums.Add(map.Results.ProfileDateTimes)
                    dataValues.Add(seriesValues(0))
                End If
            End If
        Next

        'Launch TS graphic
        Dim plotter As PlotTimeSeries = New PlotTimeSeries(dataName, SharedData.RasMapper)

        plotter.SetMultiTimeSeries(seriesNames, dataName, unitsDescription, dateEnums, dataValues)
        plotter.Show()
        SharedData.RASMapperHighlight(point)
    End Sub

    ''' <summary>
    ''' Returns Nothing unless the map animates (a dynamic mode with a type that can animate) or
    ''' when ComputeSwitchTimeSeries reports failure; otherwise it returns one array per profile.
    ''' </summary>
    Private Function GetTimeSeriesValues(selectedPixels As RASGeometryMapPoints, terrain As Single()) As List(Of Single())
        If OutputModeAnimateable = False Then Return Nothing

        Dim res As RASResults = Results
        Dim sarea = res.Geometry.XSInterpolationSurface

        Dim forAnimationValues As Single()() = Nothing
        If res.ComputeSwitchTimeSeries(MapType, selectedPixels, terrain, SharedData.GetMapCache(Me), forAnimationValues, True, SharedData.RasMapper IsNot Nothing) Then
            Return forAnimationValues.ToList()
        End If

        Return Nothing
    End Function

#End Region

#Region " Data Management / Project Saving "

    ''' <summary>
    ''' The stored output paths are the base name with .vrt or .shp added.
    ''' </summary>
    Public ReadOnly Property VRTFilename() As String
        Get
            Return StoredMapBaseFilename & ".vrt"
        End Get
    End Property

    Public ReadOnly Property SHPFilename() As String
        Get
            Return StoredMapBaseFilename & ".shp"
        End Get
    End Property


    ''' <summary>
    ''' For the stored terrain modes the source is the VRT, for the other stored modes the
    ''' shapefile, and dynamic maps have none. The setter ignores its value, so the getter is always
    ''' derived from the mode.
    ''' </summary>
    Public Overrides Property SourceFilename() As String
        Get
            If OutputModeIsStoredType Then
                If _outputMode.Equals(OutputModes.StoredDefaultTerrain) OrElse _outputMode.Equals(OutputModes.StoredSpecifiedTerrain) Then
                    Return VRTFilename
                Else
                    Return SHPFilename
                End If
            Else
                Return ""
            End If
        End Get
        Set(value As String)
        End Set
    End Property

    Public ReadOnly Property BaseDescription() As String
        Get
            Return GetBaseDescription(MapType, OutputMode)
        End Get
    End Property

    Private ReadOnly Property DescriptionParameters() As String
        Get
            Return GetDescriptionParams()
        End Get
    End Property

    ''' <summary>
    ''' BaseDescription followed by the parameter suffix. For a depth type that has profiles, stored
    ''' as polygons at 0.5 for the Max profile, this gives 'Inundation Boundary (Max Value_0.5)'.
    ''' </summary>
    Public ReadOnly Property Description() As String
        Get
            Return BaseDescription & DescriptionParameters
        End Get
    End Property

    ''' <summary>
    ''' Falls back to BaseDescription when no name has been set. XMLSaveMetadata writes only a name
    ''' that was actually set, so the fallback keeps following the map type.
    ''' </summary>
    Public Property LayerName() As String
        Get
            If String.IsNullOrEmpty(_baseLayerName) Then
                Return Me.BaseDescription
            Else
                Return _baseLayerName
            End If
        End Get
        Set(value As String)
            _baseLayerName = value
        End Set
    End Property
    Private _baseLayerName As String

    ''' <summary>
    ''' The output block the map reads: a generic 2D map type's own block, "Base Output" for the
    ''' other map types (whose block is fixed, so setting it changes nothing).
    ''' </summary>
    Public Property OutputBlockName As String
        Get
            ' Generic 2D map types carry their own output block; for any other type the getter
            ' always reports 'Base Output'.
            Dim g = TryCast(MapType, Mapping.Generic2DMapType)
            Return If(g IsNot Nothing, g.OutputBlock, "Base Output")
        End Get
        Set(value As String)
            Dim g = TryCast(MapType, Mapping.Generic2DMapType)
            If g IsNot Nothing Then g.OutputBlock = value
        End Set
    End Property

    Public ReadOnly Property LayerNameWithParameters() As String
        Get
            Return LayerName & DescriptionParameters
        End Get
    End Property

    ''' <summary>
    ''' Stores the given path without its extension, and StoredMapBaseFilename combines it with the
    ''' results' output folder. Because Path.Combine returns the second part alone when it is
    ''' rooted, a full path set here is used as is, while a relative one such as 'maps\run1.tif'
    ''' becomes 'maps\run1' under the output folder.
    ''' </summary>
    Public Property OverwriteOutputFilename As String
        Get
            Return _overwriteOutputFilename
        End Get
        Set(value As String)
            _overwriteOutputFilename = Path.Combine(Path.GetDirectoryName(value), Path.GetFileNameWithoutExtension(value))
        End Set
    End Property
    Private _overwriteOutputFilename As String = ""

    ''' <summary>
    ''' Without an override, the name is the Description with ':' replaced by a space and '*' by
    ''' '_', placed in the results' output folder. For example, 'Arrival Time (12:00)' becomes
    ''' 'Arrival Time (12 00)'. Any parameter that feeds the description therefore also changes the
    ''' stored file names and which files CheckStoredMapStatus looks for.
    ''' </summary>
    Private ReadOnly Property StoredMapBaseFilename() As String
        Get
            If String.IsNullOrEmpty(_overwriteOutputFilename) Then
                Dim filename As String = Description
                filename = filename.Replace(":", " ")
                filename = filename.Replace("*", "_")
                Return System.IO.Path.Combine(Results.OutputFolder, filename)
            Else
                Return Path.Combine(Results.OutputFolder, _overwriteOutputFilename)
            End If
        End Get
    End Property

#End Region

#Region " Profile Index / Profile Name "

    ''' <summary>
    ''' Sentinel indexes: -1 for no profile, Integer.MaxValue for Max and Integer.MinValue for Min.
    ''' Any other value is a time step index into Results.ProfileNames.
    ''' </summary>
    Public Const NullProfileIndex As Integer = -1
    Public Const NullProfileName As String = "None"
    Public Const MaxProfileIndex As Integer = Integer.MaxValue
    Public Const MaxProfileName As String = "Max"
    Public Const MinProfileIndex As Integer = Integer.MinValue
    Public Const MinProfileName As String = "Min"

    Public Property ProfileIndex() As Integer
        Get
            Return _profileIndex
        End Get
        Set(value As Integer)
            ' A value is kept when there is no profile list, when it is below the profile count,
            ' or when it is the Max sentinel. Negative values pass the count test, which is how
            ' the null and Min sentinels are accepted. With 10 profiles, 9 is kept and 12 is
            ' silently ignored.
            If Results Is Nothing OrElse Results.ProfileNames Is Nothing OrElse value < Results.ProfileNames.Count OrElse value = MaxProfileIndex Then
                _profileIndex = value
            End If
        End Set
    End Property
    Private _profileIndex As Integer

    ''' <summary>
    ''' Sentinels map to their names, and any index at or past the profile count reads as 'None'.
    ''' </summary>
    Public ReadOnly Property ProfileName() As String
        Get
            If IsMinProfile Then
                Return MinProfileName
            ElseIf IsMaxProfile Then
                Return MaxProfileName
            ElseIf IsNullProfile Then
                Return NullProfileName
            ElseIf Results Is Nothing OrElse Results.ProfileNames Is Nothing Then
                Return NullProfileName
            ElseIf Results.ProfileNames.Count <= _profileIndex Then
                Return NullProfileName
            Else
                Return Results.ProfileNames(_profileIndex)
            End If
        End Get
    End Property

    Public ReadOnly Property IsMaxProfile() As Boolean
        Get
            Return _profileIndex = MaxProfileIndex
        End Get
    End Property

    Public ReadOnly Property IsMinProfile() As Boolean
        Get
            Return _profileIndex = MinProfileIndex
        End Get
    End Property

    ''' <summary>
    ''' True for any non-sentinel index; it does not check that the index is within the profile
    ''' list.
    ''' </summary>
    Public ReadOnly Property IsProfile() As Boolean
        Get
            Return Not (IsMinProfile Or IsMaxProfile Or IsNullProfile)
        End Get
    End Property

    Public ReadOnly Property IsNullProfile() As Boolean
        Get
            Return _profileIndex = NullProfileIndex
        End Get
    End Property

#End Region

#Region " Main Properties "

    Public Overrides ReadOnly Property RefreshOnNodeSelection() As Boolean
        Get
            Dim retn As Boolean
            If OutputModeIsStoredType Then
                retn = False
            Else
                retn = False
            End If
            Return retn
        End Get
    End Property

    ''' <summary>
    ''' Vector output does not use the surface fill; raster and dynamic output do.
    ''' </summary>
    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            If OutputMode.IsVector Then
                Return False
            End If

            Return True
        End Get
    End Property

    ''' <summary>
    ''' The value the polygon mode contours at. It is saved to XML only when nonzero and appears as
    ''' 'Value_' in the description, and through it in the stored file name.
    ''' </summary>
    Public Property ContourPolygonValue As Single
        Get
            Return _ContourPolygonValue
        End Get
        Set(value As Single)
            _ContourPolygonValue = value
        End Set
    End Property
    Private _ContourPolygonValue As Single

    ''' <summary>
    ''' Built once, as the union of the interpolation surface, storage area and 2D area extents, and
    ''' then kept in _extent.
    ''' </summary>
    Public Overrides ReadOnly Property Extent() As Extent
        Get
            'Extents were unionized during load
            If _extent Is Nothing AndAlso Results IsNot Nothing Then
                Dim geo As RASGeometry = Results.Geometry

                _extent = Utilities.Vector.MaximumExtent(_extent, geo.XSInterpolationSurface.Extent)
                _extent = Utilities.Vector.MaximumExtent(_extent, geo.StorageArea.Extent)
                _extent = Utilities.Vector.MaximumExtent(_extent, geo.D2FlowArea.Extent)
            End If


            Return _extent
        End Get
    End Property

    ''' <summary>
    ''' StoredSpecifiedTerrain looks up the terrain named by OverwriteTerrainLayerName in the main
    ''' window's terrain group, which requires that window to exist; every other mode uses the
    ''' geometry's terrain.
    ''' </summary>
    Public ReadOnly Property Terrain() As TerrainLayer
        Get
            'Shortcuts to connect with the correct terrain
            If _outputMode.Equals(OutputModes.StoredSpecifiedTerrain) Then
                Return SharedData.RasMapper.TerrainsGroup.FindTerrainByName(_overwriteTerrainLayerName)
            Else
                Return Results.Geometry.Terrain
            End If
        End Get
    End Property

    ''' <summary>
    ''' Shapefile export is offered only for stored maps that are not raster.
    ''' </summary>
    Public Overrides ReadOnly Property AllowExportAsShapefile As Boolean
        Get
            Return OutputModeIsStoredType And OutputModeIsRaster = False
        End Get
    End Property

    Private _AllowExportAsPoints As Boolean = False
    Public Overrides ReadOnly Property AllowExportAsPoints As Boolean
        Get
            Return _AllowExportAsPoints
        End Get
    End Property

    Public Overrides ReadOnly Property AllowLabelFeatures As Boolean
        Get
            Return _outputMode.IsPoint
        End Get
    End Property

    Private _mapType As MapTypes
    ''' <summary>
    ''' Reads as Depth while unset. The setter also updates the display name from the type's XML
    ''' name; XMLLoadMetadata writes _mapType directly and so does not update it.
    ''' </summary>
    Public Property MapType() As MapTypes
        Get
            If _mapType Is Nothing Then Return MapTypes.Depth
            Return _mapType
        End Get
        Set(value As MapTypes)
            _mapType = value

            SetDisplayName(_mapType.XMLName)
        End Set
    End Property
    ''' <summary>
    ''' Time types report hours or days according to UseHours, and unlisted types report 'unknown'.
    ''' Units below covers more types, through the map type's unit flags.
    ''' </summary>
    Public ReadOnly Property MapUnits() As String
        Get
            Select Case MapType
                Case MapTypes.Depth, MapTypes.Elevation
                    Return SharedData.LengthUnits
                Case MapTypes.Flow
                    Return SharedData.FlowUnits
                Case MapTypes.Velocity
                    Return SharedData.VelocityUnits
                Case MapTypes.DepthTimesVelocity
                    Return SharedData.LengthUnits & " " & SharedData.VelocityUnits
                Case MapTypes.ArrivalTime, MapTypes.Duration, MapTypes.Recession
                    If _useHours Then
                        Return "hours"
                    Else
                        Return "days"
                    End If
                Case Else
                    Return "unknown"
            End Select
        End Get
    End Property
    Private _outputMode As OutputModes = OutputModes.DynamicSurface

    Public Property OutputMode() As OutputModes
        Get
            Return _outputMode
        End Get
        Set(value As OutputModes)
            _outputMode = value
        End Set
    End Property

    Public ReadOnly Property OutputModeIsStoredType() As Boolean
        Get
            Return _outputMode.IsStored
        End Get
    End Property

    ''' <summary>
    ''' Dynamic maps of the arrival, duration and recession types round to 0 and other dynamic maps
    ''' to 8; stored maps round to 0.
    ''' </summary>
    Public ReadOnly Property OutputModeRounding() As RoundTo
        Get
            If _outputMode.IsDynamic Then
                If MapType = MapTypes.ArrivalTime OrElse MapType = MapTypes.Duration OrElse MapType = MapTypes.Recession Then
                    Return 0
                Else
                    Dim unit As SharedData.EnumUnits = SharedData.Units

                    Return 8
                End If
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Number format used for highlight values: 4 decimals for time types, 7 for the Laplacian
    ''' types, otherwise 3 in SI units and 2 in other units. In SI, 1.23456 shows as 1.235.
    ''' </summary>
    Public ReadOnly Property OutputModeFormat() As String
        Get
            If MapType = MapTypes.ArrivalTime OrElse MapType = MapTypes.Duration OrElse MapType = MapTypes.Recession Then
                Return "0.0000"
            ElseIf MapType = MapTypes.LaplacianU OrElse MapType = MapTypes.LaplacianV Then
                Return "0.0000000"
            ElseIf SharedData.Units = SharedData.EnumUnits.SIUnits Then
                Return "0.000"
            Else
                Return "0.00"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only dynamic maps animate, and only when the map type can; stored maps never do.
    ''' </summary>
    Public ReadOnly Property OutputModeAnimateable() As Boolean
        Get
            If _outputMode.IsDynamic Then Return MapType.CanAnimate
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Only point modes work without a terrain.
    ''' </summary>
    Public ReadOnly Property OutputModeNeedsTerrain() As Boolean
        Get
            If _outputMode.IsPoint Then Return False
            Return True
        End Get
    End Property

    Public ReadOnly Property OutputModeIsRaster() As Boolean
        Get
            If _outputMode.IsRaster Then Return True

            Return False
        End Get
    End Property

    ' For Arrival Time and Duration Maps, what depth is the threshold
    Private _depthThreshold As Single = Single.NaN
    ''' <summary>
    ''' NaN means unset; an unset threshold is left out of the XML and of the description.
    ''' </summary>
    Public Property DepthThreshold() As Single
        Get
            Return _depthThreshold
        End Get
        Set(value As Single)
            _depthThreshold = value
        End Set
    End Property

    ''' <summary>
    ''' Converts the chosen arrival clock start into days after the first profile. Simulation time
    ''' parts left NaN count as zero, so 1 day, 6 hours and NaN minutes give 1.25. An absolute time
    ''' is measured from the first profile time, and gives 0 when it does not parse or there are no
    ''' profiles.
    ''' </summary>
    Public ReadOnly Property ArrivalStartingSimulationTime() As Double
        Get
            Select Case _arrivalStartMode
                Case ArrivalStartModes.AtBeginning
                    Return 0
                Case ArrivalStartModes.UseSimTime

                    Dim totalDays As Double = 0

                    If Not Single.IsNaN(_arrivalSimDays) Then
                        totalDays += _arrivalSimDays
                    End If

                    If Not Single.IsNaN(_arrivalSimHours) Then
                        totalDays += _arrivalSimHours / 24.0
                    End If

                    If Not Single.IsNaN(_arrivalSimMinutes) Then
                        totalDays += _arrivalSimMinutes / 24.0 / 60
                    End If

                    Return totalDays
                Case ArrivalStartModes.UseAbsDateTime
                    Dim absTime As DateTime = Utility.DSS.ConvertFromDSSDateTime(_arrivalAbsDateTime)

                    If absTime <> Nothing And Results.ProfileDateTimes.Count > 0 Then
                        Return (absTime - Results.ProfileDateTimes(0)).TotalDays
                    Else
                        Return 0
                    End If
                Case Else
                    Return 0
            End Select
        End Get
    End Property
    Public Property ArrivalStartMode As ArrivalStartModes
        Get
            Return _arrivalStartMode
        End Get
        Set(value As ArrivalStartModes)
            _arrivalStartMode = value
        End Set
    End Property
    Private _arrivalStartMode As ArrivalStartModes = ArrivalStartModes.AtBeginning 'Starts clock at the beginning of the results

    Public Property ArrivalSimDays As Single
        Get
            Return _arrivalSimDays
        End Get
        Set(value As Single)
            _arrivalSimDays = value
        End Set
    End Property
    Private _arrivalSimDays As Single = Single.NaN

    Public Property ArrivalSimHours As Single
        Get
            Return _arrivalSimHours
        End Get
        Set(value As Single)
            _arrivalSimHours = value
        End Set
    End Property
    Private _arrivalSimHours As Single = Single.NaN

    Public Property ArrivalSimMinutes As Single
        Get
            Return _arrivalSimMinutes
        End Get
        Set(value As Single)
            _arrivalSimMinutes = value
        End Set
    End Property
    Private _arrivalSimMinutes As Single = Single.NaN

    Public Property ArrivalAbsDateTime As String
        Get
            Return _arrivalAbsDateTime
        End Get
        Set(value As String)
            _arrivalAbsDateTime = value
        End Set
    End Property
    Private _arrivalAbsDateTime As String = ""

    Public Property ArrivalAsDelta As Boolean
        Get
            Return _arrivalAsDelta
        End Get
        Set(value As Boolean)
            _arrivalAsDelta = value
        End Set
    End Property
    Private _arrivalAsDelta As Boolean = False

    Public Property UseHours As Boolean
        Get
            Return _useHours
        End Get
        Set(value As Boolean)
            _useHours = value
        End Set
    End Property
    Private _useHours As Boolean = True

    Private _computeDeltaFromBaseTimestep As Boolean = False 'vs. previous step

    Public Property OverwriteTerrainLayerName() As String
        Get
            Return _overwriteTerrainLayerName
        End Get
        Set(value As String)
            _overwriteTerrainLayerName = value
        End Set
    End Property
    Private _overwriteTerrainLayerName As String

    ''' <summary>
    ''' Picks the units from the map type's unit flags in order: length, time (hours or days by
    ''' UseHours), speed, percent, otherwise an empty string.
    ''' </summary>
    Public ReadOnly Property Units() As String
        Get
            If MapType.LengthUnits Then
                Return SharedData.LengthUnits
            ElseIf MapType.TimeUnits Then
                If _useHours Then
                    Return "Hours"
                Else
                    Return "Days"
                End If
            ElseIf MapType.SpeedUnits Then
                Return SharedData.VelocityUnits
            ElseIf MapType.PercentUnits Then
                Return "Percent"
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Changing the point layer, elevation source or elevation column clears the feature table. The
    ''' empty table then makes the next EnsurePointFeatureLayer call reload the points.
    ''' </summary>
    Public Property PointLayerName() As String
        Get
            Return _pointLayername
        End Get
        Set(value As String)
            _pointLayername = value
            ClearFeatureTable()
        End Set
    End Property
    Private _pointLayername As String

    Public Enum ElevationSources
        Terrain
        Point
        AttributeColumn
    End Enum

    Public Property ElevationSource() As ElevationSources
        Get
            Return _elevationSource
        End Get
        Set(value As ElevationSources)
            _elevationSource = value
            ClearFeatureTable()
        End Set
    End Property
    Private _elevationSource As ElevationSources = ElevationSources.Terrain

    Public Property ElevationColumnName() As String
        Get
            Return _elevationColumnName
        End Get
        Set(value As String)
            _elevationColumnName = value
            ClearFeatureTable()
        End Set
    End Property
    Private _elevationColumnName As String

    Public ReadOnly Property CanProvideVelocity As Boolean
        Get
            Return OutputModeAnimateable
        End Get
    End Property

#End Region

#Region " Stored Map Retrieval "

    ''' <summary>
    ''' Only checks that the results file exists; it computes nothing.
    ''' </summary>
    Public Function EnsureDataExists() As Boolean
        If File.Exists(Results.SourceFilename) Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region " Stored / Dynamic Point Map Data Computing "

    ''' <summary>
    ''' Point positions, their ground elevations and their mapping to the geometry.
    ''' EnsurePointFeatureLayer rebuilds all three together from the feature table.
    ''' </summary>
    Private _points As PointMs = Nothing
    Private _pointsZ As Single()
    Private _pointMPS As RASGeometryMapPoints = Nothing

    ''' <summary>
    ''' Reloads the points when forced, when the table is empty, or when the cached points no longer
    ''' match the table's row count. It copies the named point layer's features, takes each
    ''' feature's label point, and sets elevations from the terrain or from an attribute column. It
    ''' then maps the points to the geometry and adds the Map Value column. Failures set
    ''' ErrorMessage and return early.
    ''' </summary>
    Private Sub EnsurePointFeatureLayer(Optional reporter As ProgressReporter = Nothing, Optional forceCompute As Boolean = False)
        If reporter Is Nothing Then reporter = ProgressReporter.None()

        reporter.ReportProgress(0)

        ' A table of 120 rows with 120 cached points is reused as is; an empty table, or 120 rows
        ' against 118 points, triggers a reload.
        If forceCompute OrElse FeatureTable().Rows.Count <= 0 OrElse _points Is Nothing OrElse _points.Count <> FeatureTable.Rows.Count Then
            If _pointLayername = "" Then
                ErrorMessage = "Point layer not specified"
                Return
            End If

            Dim pointSrc As FeatureLayer = Nothing

            If SharedData.RasMapper IsNot Nothing Then
                ' With the main window open, the point layer is found among its map layers;
                ' without it, the layer is read from the map document's XML.
                pointSrc = DirectCast(SharedData.RasMapper.MapLayersGroup.FindLayer(_pointLayername), FeatureLayer)
            Else
                pointSrc = RASMapperCom.GetMapLayerFromXML(SharedData.RasMapDoc, _pointLayername)
            End If

            If pointSrc Is Nothing Then
                ErrorMessage = "Unable to locate point layer '" & _pointLayername & "'"
                Return
            ElseIf pointSrc.FeatureCount = 0 Then
                ErrorMessage = "Zero points loaded from  layer '" & _pointLayername & "'"
                Return
            End If

            'Copy data

            ClearFeatureTable()

            ' The layer's own table is cleared and refilled from the source layer, so its rows
            ' follow the source's features.
            CopyFeaturesAndAttributes(pointSrc)

            If _points Is Nothing Then
                _points = New PointMs
            Else
                _points.Clear()
            End If

            _points.Capacity = pointSrc.FeatureCount

            For Each feat As Feature In Features()
                If feat IsNot Nothing Then
                    _points.Add(feat.LabelPoint(Me))
                End If
            Next

            ' A nonzero count counts as True here. With no points, _pointsZ is not resized; with
            ' the Point elevation source it is resized but left at zeros here.
            If _points.Count Then
                ReDim _pointsZ(_points.Count - 1)
            End If

            Dim dt As DataTable = FeatureTable()

            If _elevationSource = ElevationSources.Terrain OrElse _elevationSource = ElevationSources.AttributeColumn Then
                If _elevationSource = ElevationSources.Terrain Then
                    Dim geoTerrain As TerrainLayer = Results.Geometry.Terrain
                    If geoTerrain Is Nothing Then
                        ErrorMessage = "'Terrain' is specified as the source for these point's z values, but a terrain is not associated with this geometry"
                        Return
                    End If
                    ' Elevations are sampled over the whole point layer's extent and written into
                    ' _pointsZ in point order.
                    geoTerrain.ComputePointElevations(pointSrc.Extent, _points, _pointsZ)
                ElseIf _elevationSource = ElevationSources.AttributeColumn Then
                    Dim elevCol As Integer = dt.Columns.IndexOf(_elevationColumnName)
                    If elevCol = -1 Then
                        ErrorMessage = "Column named '" & _elevationColumnName & "' for the elevations was not found in the specified point layer"
                        Return
                    End If
                    For i As Integer = 0 To dt.Rows.Count - 1
                        _pointsZ(i) = dt.Rows(i).Item(elevCol)
                    Next
                End If
            End If

            reporter.ReportProgress(10)

            ' A new mapping is built on every reload, so the points and their geometry lookup
            ' always come from the same load.
            _pointMPS = New RASGeometryMapPoints(Results.Geometry)

            _pointMPS.ComputeForPoints(_points, False, reporter.WithProgressModifier(10, 0.9F))

            ' The column is added only once; ComputePointMapValues writes it by row.
            If Not dt.Columns.Contains(sMapValue) Then
                dt.Columns.Add(sMapValue, GetType(Single))
            End If

            reporter.ReportProgress(100)
        End If
    End Sub

    Public Const sMapValue As String = "Map Value"

    Public Overrides Sub RightClickContextMenuStripItems(row As Integer, col As Integer, point As PointM, nearDistance As Double, cms As ContextMenuStrip)
    End Sub

    ''' <summary>
    ''' Inserts 'Edit Map Parameters' right after the properties item, or at index 2 when the layer
    ''' has features. Stored maps whose status allows recompute get a 'Compute/Update Stored Map'
    ''' item after it, labelled with that status. Dynamic maps get tile export and, in debug mode,
    ''' summary statistics. Polygon maps with polygons add a filtered export.
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        With ContextMenuStrip

            'Look for the properties tool strip, so we can find a good place to insert our options
            Dim insLoc As Integer = .Items.IndexOf(_mnuPropertiesTSI)

            ' With features present, the insert position is fixed at 1 before the increment, so
            ' the item lands at index 2.
            If Me.FeatureCount > 0 Then
                insLoc = 1
            End If

            insLoc += 1

            .Items.Insert(insLoc, New ToolStripMenuItem("Edit Map Parameters", Nothing, New EventHandler(AddressOf mnuEditParameters)))

            If OutputModeIsStoredType Then
                Dim status As StoredMapStatus = Me.CheckStoredMapStatus

                ' The menu item's label shows the current status in parentheses, and the item is
                ' added only when that status allows a recompute.
                If status.AllowRecompute Then
                    insLoc += 1
                    .Items.Insert(insLoc, New ToolStripMenuItem("Compute/Update Stored Map " & status.Description.InParentheses,
                                                                My.Resources.ResultsCompute,
                                                                Sub(ob, ev) ComputeUpdateStoredMap()))
                End If
            End If

            If Not OutputModeIsStoredType Then

                .Items.Add("Export RAS Tiles for Web Mapping", Nothing, AddressOf LaunchRASTilesCacheExporter)

                If SharedData.DebugMode Then
                    .Items.Add("Show Summary Statistics", Nothing, AddressOf mnuShowSummaryStats)
                End If

            End If

            If OutputModeIsStoredType AndAlso _outputMode.Equals(OutputModes.StoredPolygonSpecifiedDepth) Then
                If FeatureCount() <= 0 Then
                    'Skip this, because we have no features
                ElseIf AvailableFeatureTypes.Contains(GetType(Polygon)) Then
                    ' The export keeps only features that are polygons and pass IsValidPolygon,
                    ' and writes them next to the source, so 'Inundation.shp' gives
                    ' 'Inundation.filtered.shp'. When nothing qualifies, the user is told and no
                    ' file is written.
                    _mnuExport.DropDownItems.Add("Filtered Polygons",
                                                 My.Resources.Filter_16,
                                                 Sub(ob, ev)
                                                     Dim filteredPolygons As New PolygonFeatureLayer
                                                     For i As Integer = 0 To FeatureCount() - 1
                                                         Dim feat As Feature = Me.Feature(i)
                                                         If feat Is Nothing Then Continue For
                                                         Dim pf As Polygon = TryCast(feat, Polygon)
                                                         If Polygon.IsValidPolygon(pf) Then
                                                             filteredPolygons.AddFeature(pf)
                                                         End If
                                                     Next
                                                     If filteredPolygons.FeatureCount = 0 Then
                                                         MessageBox.Show("No available polygons to export.")
                                                         Return
                                                     End If
                                                     ExportFilteredPolygons.Export(filteredPolygons, Path.ChangeExtension(SourceFilename, ".filtered.shp"))
                                                 End Sub)
                End If
            End If

        End With
    End Sub

    Public Sub mnuEditParameters(sender As Object, e As EventArgs)
        LaunchMapParametersEditor()
    End Sub

    Private Sub mnuStoreMap(sender As Object, e As EventArgs)
        ComputeUpdateStoredMap()
    End Sub
    ''' <summary>
    ''' Draws the node's name, with parameters when UseParameters is set, and a save icon after the
    ''' text for stored maps. When the node and all its parents are checked, it also draws a color
    ''' legend for raster output, or the feature symbology otherwise.
    ''' </summary>
    Protected Overrides Sub DrawNodeInternal(g As Graphics)
        If IsVisible Then
            DrawNodeText(g, If(UseParameters, LayerNameWithParameters, LayerName))


            If OutputModeIsStoredType Then
                Using icon As Bitmap = My.Resources.save10x10
                    g.DrawImageUnscaled(icon, Bounds.Left + DrawNodeTextSize.Width, Bounds.Top + 1)
                End Using
            End If

            If NodeAndAllParentsChecked() Then
                Dim rect As Rectangle = GetNodeSymbologyRectangle()

                If OutputModeIsRaster Then
                    Me.SurfaceFill.PlotLegend(g, rect, True, True, False)
                Else
                    DrawNodeSymbology(g)
                End If

            End If
        End If
    End Sub

    ''' <summary>
    '''     Called every MouseMove over the Graphic
    ''' </summary>
    ''' <returns>
    '''     TRUE if a repaint is requested
    '''     FALSE if no UI redraw is desired
    ''' </returns>
    ''' <remarks>
    '''     row and col should be x/y values in the current raster
    '''     point should be the GIS projection point
    ''' </remarks>
    Public Overrides Function HighlightMouseMove(row As Integer, col As Integer, point As PointM, nearDistance As Double) As Boolean
        ' Works only for raster output, and reads the last render's values through _raster.
        If OutputModeIsRaster Then
            Return InterpolatedLayer.RasterHighlightMouseMove(_raster, _currentValues, row, col)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' For arrival time maps with the date option on, the balloon shows the profile name or date at
    ''' the hovered value instead of the number. Otherwise the generic raster highlight is used with
    ''' OutputModeFormat. Non-raster output never highlights.
    ''' </summary>
    Public Overrides Function HighlightPaint(plot As Plot, g As Graphics, row As Integer, col As Integer, point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        If OutputModeIsRaster Then

            If SelectedPlotOptions(sDisplayArrivalTimeDates) Then
                If MapType = MapTypes.ArrivalTime OrElse MapType = MapTypes.ArrivalTimeMax Then
                    ' These checks stop the lookup when the last render's values do not match
                    ' _raster, or when the cell is inactive, so the index below stays in range.
                    If _raster Is Nothing OrElse _currentValues Is Nothing OrElse _currentValues.Length <> _raster.CellCount OrElse Not _raster.IsCellActive(row, col) Then Return False

                    'Get current Value
                    Dim valueDays As Single = _currentValues(_raster.CellIndex(row, col))

                    If valueDays = -9999.0F Then Return False

                    ' Values are in hours when UseHours is set, so they are turned into days
                    ' first: 36 hours becomes 1.5 days.
                    If UseHours Then
                        balloonText = GetArrivalTimeProfile(valueDays / 24.0)
                    Else
                        balloonText = GetArrivalTimeProfile(valueDays)
                    End If

                    Return True
                End If
            End If

            Return InterpolatedLayer.RasterHighlightPaint(plot, g, _raster, _currentValues, row, col, balloonText, OutputModeFormat)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Turns an arrival value in days into a label. The absolute time is the simulation start plus
    ''' the arrival start offset plus the value: an offset of 0.5 and a value of 1.0 land 1.5 days
    ''' after the start. The closest profile's name is returned, or the formatted date when the
    ''' lookup gives a negative index or the Max sentinel.
    ''' </summary>
    Public Function GetArrivalTimeProfile(valueInDays As Single) As String
        Dim startingTimeSim As Double = ArrivalStartingSimulationTime
        Dim runStartTime As DateTime = Results.SimulationStart
        Dim absoluteDate As DateTime = runStartTime.AddDays(startingTimeSim + valueInDays)
        Dim closestIndex As Integer = Results.ClosestProfileIndex(Utility.DSS.ConvertToDSSDateTime(absoluteDate))

        If closestIndex < 0 OrElse closestIndex = MaxProfileIndex Then
            Return SharedData.AppropriateDatetimeString(absoluteDate, False)
        Else
            Return Results.ProfileNames(closestIndex)
        End If
    End Function

    ''' <summary>The legend text of an arrival time value given in hours (see GetArrivalTimeProfile).</summary>
    Public Function GetArrivalTimeFromValueHours(valueInHours As Double) As String
        Return GetArrivalTimeProfile(CSng(valueInHours / 24))
    End Function

    ''' <summary>The legend text of an arrival time value given in days (see GetArrivalTimeProfile).</summary>
    Public Function GetArrivalTimeFromValueDays(valueInDays As Double) As String
        Return GetArrivalTimeProfile(CSng(valueInDays))
    End Function

#End Region

#Region " XML Load / Save Scalar Variables "

    ''' <summary>
    ''' Writes the map parameters as attributes of a MapParameters child. Most attributes are
    ''' written only when they differ from the default that XMLLoadMetadata assumes, so the
    ''' attribute names and defaults in both methods must match. The stored filename is saved
    ''' relative to the map document.
    ''' </summary>
    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, layernode As XmlElement)
        MyBase.XMLSaveMetadata(doc, layernode)

        ' Create the node
        Dim node As XmlElement = doc.CreateElement("MapParameters")
        layernode.AppendChild(node)

        ' Write the variables
        node.SetAttribute("MapType", MapType.XMLName)

        If String.IsNullOrEmpty(_baseLayerName) = False Then
            node.SetAttribute("LayerName", _baseLayerName)
        End If

        ' The output mode is written only when it is not the dynamic surface; on load, an absent
        ' mode becomes Unknown and is turned back into the dynamic surface.
        If Not _outputMode.Equals(OutputModes.DynamicSurface) Then
            node.SetAttribute("OutputMode", _outputMode.Description)
        End If

        If OutputModeIsStoredType Then
            node.SetAttribute("StoredFilename", Utilities.Path.MakeRelative(SourceFilename, SharedData.RasMapFilename))
        End If

        If _overwriteTerrainLayerName <> "" Then
            node.SetAttribute("Terrain", _overwriteTerrainLayerName)
        End If

        If _pointLayername <> "" Then
            node.SetAttribute("PointLayername", _pointLayername)
        End If

        If _elevationSource <> ElevationSources.Terrain And _elevationSource <> CType(MinProfileIndex, ElevationSources) Then
            node.SetAttribute("ElevationSource", CInt(_elevationSource).ToString)
        End If

        If _elevationColumnName <> "" Then
            node.SetAttribute("ElevationColumn", _elevationColumnName)
        End If

        ' The polygon value is written only when nonzero, matching the load default of 0.
        If ContourPolygonValue <> 0F Then
            node.SetAttribute("ContourPolygonValue", ContourPolygonValue.ToString())
        End If

        ' Both the index and the name are saved, so loading can choose between them through
        ' SelectBestProfileIndex.
        node.SetAttribute("ProfileIndex", _profileIndex.ToString)
        node.SetAttribute("ProfileName", ProfileName)

        ' Only save DryDepth if it's set!!!
        If Not Single.IsNaN(_depthThreshold) Then
            node.SetAttribute("ArrivalDepth", _depthThreshold.ToString)
        End If

        If _arrivalStartMode <> ArrivalStartModes.AtBeginning Then
            node.SetAttribute("ArrivalStartMode", CInt(_arrivalStartMode).ToString)
        End If

        If Not Single.IsNaN(_arrivalSimDays) Then
            node.SetAttribute("ArrivalSimDays", _arrivalSimDays.ToString)
        End If

        If Not Single.IsNaN(_arrivalSimHours) Then
            node.SetAttribute("ArrivalSimHours", _arrivalSimHours.ToString)
        End If

        If Not Single.IsNaN(_arrivalSimMinutes) Then
            node.SetAttribute("ArrivalSimMinutes", _arrivalSimMinutes.ToString)
        End If

        If _arrivalAbsDateTime <> "" Then
            node.SetAttribute("ArrivalAbsDateTime", _arrivalAbsDateTime)
        End If

        ' Written only when days are used, because the load default for Hours is True.
        If _useHours = False Then
            node.SetAttribute("Hours", _useHours.ToString)
        End If

        If _arrivalAsDelta Then
            node.SetAttribute("ArrivalAsDelta", _arrivalAsDelta.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Reads back what XMLSaveMetadata wrote, filling private fields directly so that setters such
    ''' as the display name update and the feature table clearing do not run. The MaxDepth and
    ''' MinDepth flags take priority over the saved profile index. Symbology is loaded last, after
    ''' the map type is known.
    ''' </summary>
    Protected Overrides Sub XMLLoadMetadata(xmllayer As XmlElement)
        MyBase.XMLLoadMetadata(xmllayer)

        Dim node As XmlNode = xmllayer.SelectSingleNode("MapParameters")

        If node IsNot Nothing Then
            _mapType = MapTypes.LoadFromXMLName(Global.RasMapperLib.Utilities.XML.StringAttribute(node, "MapType", ""))
            _baseLayerName = Global.RasMapperLib.Utilities.XML.StringAttribute(node, "LayerName", "")
            _outputMode = OutputModes.LoadFromDescription(Global.RasMapperLib.Utilities.XML.StringAttribute(node, "OutputMode", ""))

            If _outputMode.Equals(OutputModes.Unknown) Then
                _outputMode = OutputModes.DynamicSurface
            End If

            _overwriteTerrainLayerName = Global.RasMapperLib.Utilities.XML.StringAttribute(node, "Terrain", "")
            _pointLayername = Global.RasMapperLib.Utilities.XML.StringAttribute(node, "PointLayername", "")
            _elevationSource = Global.RasMapperLib.Utilities.XML.IntegerAttribute(node, "ElevationSource", ElevationSources.Terrain)
            _elevationColumnName = Global.RasMapperLib.Utilities.XML.StringAttribute(node, "ElevationColumn", "")
            ContourPolygonValue = Global.RasMapperLib.Utilities.XML.SingleAttribute(node, "ContourPolygonValue", 0.0)

            ' Convert to the new Profile Index and Profile Name parameters.
            Dim boolMaxDepth As Boolean = Global.RasMapperLib.Utilities.XML.BooleanAttribute(node, "MaxDepth", False)

            Dim boolMinDepth As Boolean = Global.RasMapperLib.Utilities.XML.BooleanAttribute(node, "MinDepth", False)

            If boolMaxDepth Then
                SetToMaxProfile()
            ElseIf boolMinDepth Then
                SetToMinProfile()
            Else
                Dim newIndex As Integer = Global.RasMapperLib.Utilities.XML.IntegerAttribute(node, "ProfileIndex", 0)
                Dim newName As String = Global.RasMapperLib.Utilities.XML.StringAttribute(node, "ProfileName", "")
                ' Results must already be set, because the saved index and name are resolved
                ' against its profile list.
                _profileIndex = Results.SelectBestProfileIndex(newIndex, newName)
            End If

            _depthThreshold = Global.RasMapperLib.Utilities.XML.SingleAttribute(node, "ArrivalDepth", Single.NaN)
            _arrivalStartMode = Global.RasMapperLib.Utilities.XML.IntegerAttribute(node, "ArrivalStartMode", ArrivalStartModes.AtBeginning)
            _arrivalSimDays = Global.RasMapperLib.Utilities.XML.SingleAttribute(node, "ArrivalSimDays", Single.NaN)
            _arrivalSimHours = Global.RasMapperLib.Utilities.XML.SingleAttribute(node, "ArrivalSimHours", Single.NaN)
            _arrivalSimMinutes = Global.RasMapperLib.Utilities.XML.SingleAttribute(node, "ArrivalSimMinutes", Single.NaN)
            _arrivalAbsDateTime = Global.RasMapperLib.Utilities.XML.StringAttribute(node, "ArrivalAbsDateTime", "")
            _arrivalAsDelta = Global.RasMapperLib.Utilities.XML.BooleanAttribute(node, "ArrivalAsDelta", False)
            _useHours = Global.RasMapperLib.Utilities.XML.BooleanAttribute(node, "Hours", True)
        End If

        Symbology = Symbology.XMLLoad(xmllayer, Me)
    End Sub

    ''' <summary>
    ''' True when the map type has Max and Min profiles for this output mode (dynamic ones for an
    ''' animating map, stored ones otherwise).
    ''' </summary>
    Public ReadOnly Property CanProvideMinMax As Boolean
        Get
            If OutputModeAnimateable Then Return MapType.SupportsDynamicMinMaxProfile
            Return MapType.SupportsStaticMinMaxProfile
        End Get
    End Property

    ''' <summary>
    ''' Animating maps whose type has no dynamic Max profile fall back to no profile. Everything
    ''' else gets the Max sentinel, which the ProfileIndex setter always accepts.
    ''' </summary>
    Public Sub SetToMaxProfile()
        If OutputModeAnimateable AndAlso Not MapType.SupportsDynamicMinMaxProfile Then
            ProfileIndex = NullProfileIndex
        Else
            ProfileIndex = MaxProfileIndex
        End If
    End Sub

    ''' <summary>
    ''' Same rule as SetToMaxProfile. The Min sentinel is negative, so it passes the setter's
    ''' profile count test.
    ''' </summary>
    Public Sub SetToMinProfile()
        If OutputModeAnimateable AndAlso Not MapType.SupportsDynamicMinMaxProfile Then
            ProfileIndex = NullProfileIndex
        Else
            ProfileIndex = MinProfileIndex
        End If
    End Sub

    ''' <summary>
    ''' Max and Min indexes from ClosestProfileIndex are taken as is. A time step is kept only when
    ''' its name equals the requested one ignoring case; anything else becomes no profile.
    ''' </summary>
    Public Sub TrySetProfile(profileName As String)
        Dim index As Integer = Results.ClosestProfileIndex(profileName)
        If index = MaxProfileIndex OrElse index = MinProfileIndex Then
            ProfileIndex = index
        ElseIf index >= 0 AndAlso index < Results.ProfileNames.Count AndAlso Results.ProfileNames(index).ToLowerInvariant = profileName.ToLowerInvariant Then
            Me.ProfileIndex = index
        Else
            ProfileIndex = NullProfileIndex
        End If
    End Sub

#End Region

#Region " Generate Map Descriptions and Titles "

    ''' <summary>
    ''' Uses the map type's default layer name, except that a depth map stored as polygons is called
    ''' 'Inundation Boundary'. A missing type uses Unknown's name.
    ''' </summary>
    Public Shared Function GetBaseDescription(map As MapTypes, mode As OutputModes) As String
        If map Is Nothing Then
            map = MapTypes.Unknown
        End If

        Dim desc As String = map.DefaultLayerName

        If map = MapTypes.Depth AndAlso mode = OutputModes.StoredPolygonSpecifiedDepth Then
            desc = "Inundation Boundary"
        End If

        Return desc
    End Function

    ''' <summary>
    ''' Builds the ' (...)' suffix from explicit values: the profile name for types with profiles,
    ''' 'Value_' plus the polygon value for depth polygons, and for time types the threshold with
    ''' short length units when set and nonzero, then 'hrs' or 'days'. Unlike the instance method,
    ''' it adds no arrival start, no 'Delta' and nothing for fraction inundated.
    ''' </summary>
    Public Shared Function GetDescriptionParams(map As MapTypes, mode As OutputModes, pfName As String, depth As Single, useHours As Boolean, polyContourBoundaryVal As Single) As String
        Dim retnParameters As String = ""

        Dim AddDescriptor As New Action(Of String)(Sub(newParam As String)
                                                       ' A nonzero length counts as True, so a space
                                                       ' separates each part after the first.
                                                       If retnParameters.Length Then
                                                           retnParameters &= " "
                                                       End If

                                                       retnParameters &= newParam
                                                   End Sub)

        If map.HasProfile Then
            AddDescriptor.Invoke(pfName)
        End If

        Select Case map
            Case MapTypes.Depth
                If mode = OutputModes.StoredPolygonSpecifiedDepth Then
                    AddDescriptor.Invoke("Value_" & polyContourBoundaryVal.ToString)
                End If
            Case MapTypes.Elevation, MapTypes.Flow, MapTypes.Velocity, MapTypes.DepthTimesVelocity
                'No adders for these nodes
            Case MapTypes.ArrivalTime, MapTypes.Duration, MapTypes.Recession
                'Need a threshold and a profile or the map will not have any data therefore we want to make it as easy to see
                'in a legend as possible. These options will be shorthanded to try and squeeze as much information 
                'in with as little space as possible
                If Not Single.IsNaN(depth) AndAlso Not depth = 0 Then
                    AddDescriptor.Invoke(Format(depth, "") & SharedData.ShortLengthUnits)
                End If

                If useHours Then
                    AddDescriptor.Invoke("hrs")
                Else
                    AddDescriptor.Invoke("days")
                End If
        End Select

        If retnParameters <> "" Then
            retnParameters = " (" & retnParameters & ")"
        End If

        Return retnParameters
    End Function

    ''' <summary>
    ''' Builds the same suffix from this map's settings, adding the arrival start and 'Delta' for
    ''' time types and the threshold and arrival start for fraction inundated. Because
    ''' StoredMapBaseFilename is built from Description, this text also names the stored files.
    ''' </summary>
    Public Function GetDescriptionParams() As String
        Dim retnParameters As String = ""


        ' Append an ever-growing list of parameters between the parenthesis 
        ' (possibly negative) (In order of importance)
        Dim AddDescriptor As New Action(Of String)(Sub(newParam As String)
                                                       If retnParameters.Length Then
                                                           retnParameters &= " "
                                                       End If

                                                       retnParameters &= newParam
                                                   End Sub)


        If MapType.HasProfile Then
            AddDescriptor.Invoke(ProfileName)
        End If

        If MapType = MapTypes.Depth Then
            'Inundation Boundary
            If _outputMode = OutputModes.StoredPolygonSpecifiedDepth Then AddDescriptor.Invoke("Value_" & ContourPolygonValue.ToString)
        ElseIf MapType = MapTypes.Elevation OrElse MapType = MapTypes.Flow OrElse MapType = MapTypes.Velocity OrElse MapType = MapTypes.DepthTimesVelocity Then
            'No adders for these nodes
        ElseIf MapType = MapTypes.ArrivalTime OrElse MapType = MapTypes.Duration OrElse MapType = MapTypes.Recession Then
            'Need a threshold and a profile or the map will not have any data therefore we want to make it as easy to see
            'in a legend as possible. These options will be shorthanded to try and squeeze as much information 
            'in with as little space as possible
            If Not Single.IsNaN(_depthThreshold) AndAlso _depthThreshold <> 0 Then
                AddDescriptor.Invoke(Format(_depthThreshold, "") & SharedData.ShortLengthUnits)
            End If

            Dim arrivalStart As String = ArrivalStartDescription()

            If Not String.IsNullOrWhiteSpace(arrivalStart) Then
                AddDescriptor.Invoke(arrivalStart)
            End If

            If UseHours Then
                AddDescriptor.Invoke("hrs")
            Else
                AddDescriptor.Invoke("days")
            End If

            If ArrivalAsDelta Then
                AddDescriptor.Invoke("Delta")
            End If
        ElseIf MapType = MapTypes.FractionInundated Then
            If Not Single.IsNaN(_depthThreshold) AndAlso _depthThreshold <> 0 Then
                AddDescriptor.Invoke(Format(_depthThreshold, "") & SharedData.ShortLengthUnits)
            End If

            Dim arrivalStart As String = ArrivalStartDescription()

            If Not String.IsNullOrWhiteSpace(arrivalStart) Then
                AddDescriptor.Invoke(arrivalStart)
            End If
        End If

        If retnParameters <> "" Then
            retnParameters = " (" & retnParameters & ")"
        End If

        Return retnParameters
    End Function

    ''' <summary>
    ''' Short text for the arrival clock start. It is empty at the beginning. For simulation time
    ''' the set parts run together, so 1 day and 6 hours give '1d6h'. For an absolute time it is the
    ''' saved string itself when it parses. All-NaN or unparsable settings give an empty string.
    ''' </summary>
    Private Function ArrivalStartDescription() As String
        If _arrivalStartMode = ArrivalStartModes.AtBeginning Then
            Return ""
        End If

        If _arrivalStartMode = ArrivalStartModes.UseSimTime Then
            Dim simTime As String = ""
            If Not Single.IsNaN(_arrivalSimDays) Then
                simTime &= Format(_arrivalSimDays, "") & "d"
            End If
            If Not Single.IsNaN(_arrivalSimHours) Then
                simTime &= Format(_arrivalSimHours, "") & "h"
            End If
            If Not Single.IsNaN(_arrivalSimMinutes) Then
                simTime &= Format(_arrivalSimMinutes, "") & "m"
            End If

            If simTime.Length > 0 Then
                Return simTime
            End If
        ElseIf _arrivalStartMode = ArrivalStartModes.UseAbsDateTime Then
            If Not String.IsNullOrWhiteSpace(_arrivalAbsDateTime) AndAlso
    Utility.DSS.ConvertFromDSSDateTime(_arrivalAbsDateTime) <> Nothing Then
                Return _arrivalAbsDateTime
            End If
        End If

        Return ""
    End Function

#End Region

End Class

#Else

''' <summary>
''' When _NO_SystemDrawing is defined, only this empty class is compiled, so code naming the type
''' still builds without any drawing members.
''' </summary>
public class RASResultsMap

End Class

#End If
