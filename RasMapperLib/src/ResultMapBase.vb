' Defines the shared base for result map layers, which turn a results object into an interpolated
' raster layer of one map type. The map type drives most behaviour: the default colour fill, the
' unit label, the number format, the rounding and the bracketed parameter text added to names.
' Layer settings go through XML in a fixed order: map type, optional layer name, profile,
' arrival-time parameters, then the subclass's own parameters, and loading reads them back the
' same way. Summary statistics are computed tile by tile over the terrain on a progress window,
' then cached in _stats for the statistics popup.
Imports System.IO
Imports TiffAssist
Imports RasMapperLib.Mapping
Imports System.Xml
Imports RasMapperLib.Utilities.Vector
Imports System.Windows.Forms
Imports Utility.Progress
Imports Utility.Parallel

Public MustInherit Class ResultMapBase
    Inherits InterpolatedLayer

    Implements IResultProfile

    ''' <summary>
    ''' Names of the four extra drawing toggles that GetStaticPlotOptions adds, each switched off by
    ''' default.
    ''' </summary>
    Public Const sPlotConnectedFaces As String = "Plot 2D Hydraulic Connectivity"
    Public Const sDrawValues As String = "Draw Map Values"
    Public Const sDrawPerpFaceVels As String = "Draw Perpendicular Face Velocities"
    Public Const sFaceCentroid As String = "Face Low-Elevation Centroid"

    ''' <summary>
    ''' Status strings describing the state of a map's files and of the data it depends on.
    ''' </summary>
    Public Const sUpToDate As String = "Map files up to date"
    Public Const sFilesDoNotExist As String = "Map not created yet"
    Public Const sFileOutOfDate As String = "Map files are out of date"
    Public Const sResultsDoNotExist As String = "Results do not exist"
    Public Const sTerrainNotFound As String = "Terrain not found"
    Public Const sMapValue As String = "Map Value"

    Public Const sMaxVelWarning As String = "Max Velocity is built from summary data, and does not necessarily represent true velocities. See documentation for details."

    ''' <summary>
    ''' Shared pens, all two pixels wide, one per connectivity class;
    ''' DrawHydraulicConnectivityLegend draws one arrow with each.
    ''' </summary>
    Public Shared ReadOnly PenBackfill As New Pen(Brushes.DarkGray, 2)
    Public Shared ReadOnly PenDeep As New Pen(Brushes.Blue, 2)
    Public Shared ReadOnly PenIntermediate As New Pen(Brushes.Green, 2)
    Public Shared ReadOnly PenShallow As New Pen(Brushes.Yellow, 2)
    Public Shared ReadOnly PenLevee As New Pen(Brushes.HotPink, 2)

    Private _mapType As Mapping.MapTypes
    Private _currentValues() As Single
    Private _raster As New RasterM

    Private _baseLayerName As String
    ''' <summary>
    ''' Cached statistics: mnuShowSummaryStats computes them only while this is Nothing, and then
    ''' reuses them on every later call.
    ''' </summary>
    Protected _stats As Global.Utility.Stats
    Private _ArrivalTimeParameters As New ArrivalTimeParameters
    Public ReadOnly Property ArrivalTimeParameters As ArrivalTimeParameters
        Get
            Return _ArrivalTimeParameters
        End Get
    End Property

    Public Property Results As RASResults

    Overrides ReadOnly Property UsesSurfaceFill As Boolean = True
    Overrides ReadOnly Property AllowMoveToAnotherLevel As Boolean = False
    Overrides ReadOnly Property AllowNameToChange As Boolean = False


    Public Property Profile As ResultProfile Implements IResultProfile.Profile

    Public Overridable ReadOnly Property Terrain As TerrainLayer
        Get
            Return Results.Geometry.Terrain
        End Get
    End Property

    ''' <summary>
    ''' The extent is built once from the cross-section surface, storage area and 2D flow area
    ''' extents, then cached in _extent; while Results is Nothing it stays unset and Nothing is
    ''' returned.
    ''' </summary>
    Public Overrides ReadOnly Property Extent() As Extent
        Get
            If _extent Is Nothing AndAlso Results IsNot Nothing Then
                Dim geom As RASGeometry = Results.Geometry
                _extent = MaximumExtent(_extent, geom.XSInterpolationSurface.Extent)
                _extent = MaximumExtent(_extent, geom.StorageArea.Extent)
                _extent = MaximumExtent(_extent, geom.D2FlowArea.Extent)
            End If
            Return _extent
        End Get
    End Property

    ''' <summary>
    ''' An unset map type reads as Depth, and setting one also renames the layer to that type's XML
    ''' name.
    ''' </summary>
    Public Property MapType As Mapping.MapTypes
        Get
            If _mapType Is Nothing Then Return Mapping.MapTypes.Depth
            Return _mapType
        End Get
        Set(value As Mapping.MapTypes)
            _mapType = value
            SetDisplayName(_mapType.XMLName)
        End Set
    End Property

    Public Sub New(res As RASResults)
        Me.New(res, MapTypes.Depth)
    End Sub

    ''' <summary>
    ''' Results and MapType must be set before ResetSurfaceFillToDefault, because the default fill
    ''' is picked from the map type and, for elevation maps, from the results' water surface range.
    ''' </summary>
    Public Sub New(res As RASResults, mapType As MapTypes)
        MyBase.New(mapType.DefaultLayerName)

        Results = res
        Me.MapType = mapType

        ResetSurfaceFillToDefault()
        AddPlotOptions()
    End Sub

    ''' <summary>
    ''' Takes the fill as given, so the results are not read for a default range.
    ''' </summary>
    Public Sub New(res As RASResults, mapType As MapTypes, surfaceFill As SurfaceFill)
        MyBase.New(mapType.DefaultLayerName)

        Results = res
        Me.MapType = mapType
        Me.SurfaceFill = surfaceFill

        AddPlotOptions()
    End Sub

    Private Sub AddPlotOptions()
    End Sub

    ''' <summary>
    ''' Adds this class's four toggles after the base options, keyed by the name constants above.
    ''' </summary>
    Public Overrides Function GetStaticPlotOptions() As System.Collections.Generic.List(Of PlotOption)
        Dim opts = MyBase.GetStaticPlotOptions()

        opts.Add(New PlotOption(sPlotConnectedFaces, "", False))
        opts.Add(New PlotOption(sDrawValues, "", False))
        opts.Add(New PlotOption(sDrawPerpFaceVels, "", False))
        opts.Add(New PlotOption(sFaceCentroid, "", False))

        Return opts
    End Function

    ''' <summary>
    ''' Writes a MapParameters child holding the map type, the custom layer name only when one is
    ''' set, the profile, the arrival-time settings and then the subclass parameters;
    ''' XMLLoadMetadata reads them back in the same order.
    ''' </summary>
    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, layernode As XmlElement)
        MyBase.XMLSaveMetadata(doc, layernode)

        Dim node As XmlElement = doc.CreateElement("MapParameters")
        layernode.AppendChild(node)

        node.SetAttribute("MapType", MapType.XMLName)
        If Not String.IsNullOrEmpty(_baseLayerName) Then
            node.SetAttribute("LayerName", _baseLayerName)
        End If

        ' Profile must already be set here; the save does not create one.
        Profile.XMLSave(node)
        ArrivalTimeParameters.XMLSave(node)

        'Call map-specific save method
        XMLSaveMapParameters(node)

    End Sub

    ''' <summary>
    ''' Results must be set before loading, because a new profile is built from it ahead of reading
    ''' the saved profile values.
    ''' </summary>
    Protected Overrides Sub XMLLoadMetadata(xmllayer As XmlElement)
        MyBase.XMLLoadMetadata(xmllayer)
        Dim node As XmlElement = xmllayer.SelectSingleNode("MapParameters")

        If node IsNot Nothing Then
            ' Sets the field directly, so the display name is not changed the way the MapType
            ' setter would change it.
            _mapType = Mapping.MapTypes.LoadFromXMLName(Utilities.XML.StringAttribute(node, "MapType", ""))

            ' An absent name comes back empty, which makes LayerName fall back to the map type's
            ' default name.
            _baseLayerName = Utilities.XML.StringAttribute(node, "LayerName", "")

            Profile = New ResultProfile(Results)
            Profile.XMLLoad(node)

            ArrivalTimeParameters.XMLLoad(node)

            'Call map-specific load method
            XMLLoadParameters(node)
        End If

        ' Symbology is loaded whether or not a MapParameters node was found.
        Me.Symbology = RasMapperLib.Symbology.XMLLoad(xmllayer, Me)
    End Sub

    Protected MustOverride Sub XMLSaveMapParameters(paramNode As XmlElement)
    Protected MustOverride Sub XMLLoadParameters(paramNode As XmlElement)

    Public Sub ResetSurfaceFillToDefault()
        SurfaceFill = GetDefaultMapSurfaceFill()
    End Sub

    ''' <summary>
    ''' Elevation maps span the results' own water surface range when the results can give one, so
    ''' if they report 100 and 120 the colours stretch over 100 to 120; otherwise, and for every
    ''' other map type, the type's fixed default values are used.
    ''' </summary>
    Public Function GetDefaultMapSurfaceFill() As SurfaceFill
        Dim cs As ColorScale = Me.MapType.DefaultColorScale
        Dim fixedValues As Double() = Me.MapType.DefaultValues


        Dim newsf As SurfaceFill = Nothing
        If Me.MapType = Mapping.MapTypes.Elevation Then
            Dim minWSE As Single = 0
            Dim maxWSE As Single = 0
            If Results.TryGetMinMaxWS(minWSE, maxWSE) Then
                newsf = New SurfaceFill(cs, {minWSE, maxWSE}, True, False)
            Else
                newsf = New SurfaceFill(cs, fixedValues, True, False)
            End If

        Else
            newsf = cs.ToSurfaceFill(fixedValues, True)
        End If

        Return newsf

    End Function

    ''' <summary>
    ''' Needs no results, so even an elevation map gets the fixed default values here instead of the
    ''' results' range.
    ''' </summary>
    Public Shared Function GetDefaultMapSurfaceFill(mt As Mapping.MapTypes) As SurfaceFill
        Dim cs As ColorScale = mt.DefaultColorScale
        Dim fixedValues As Double() = mt.DefaultValues
        Return cs.ToSurfaceFill(fixedValues, True)
    End Function


    ''' <summary>
    ''' Draws five horizontal arrows on a 100 by 300 bitmap, from 20 to 80 across and 50 units apart
    ''' from 250 down to 50, one per pen, with positions given in the transform's coordinates.
    ''' </summary>
    Public Shared Function DrawHydraulicConnectivityLegend() As Bitmap

        Dim bLegend As New Bitmap(100, 300)
        Dim xform As New RasterM(300, 100, 100, 0, 300, 0)
        Using g As Graphics = Graphics.FromImage(bLegend)

            Utility.Drawing.DrawArrow(xform, g, PenBackfill, 20, 250, 80, 250, False)
            Utility.Drawing.DrawArrow(xform, g, PenDeep, 20, 200, 80, 200, False)
            Utility.Drawing.DrawArrow(xform, g, PenIntermediate, 20, 150, 80, 150, False)
            Utility.Drawing.DrawArrow(xform, g, PenShallow, 20, 100, 80, 100, False)
            Utility.Drawing.DrawArrow(xform, g, PenLevee, 20, 50, 80, 50, False)

        End Using

        Return bLegend

    End Function

    ''' <summary>
    ''' Chosen from the specific map type: depth times velocity joins the length and velocity unit
    ''' names with a space, and the three timing maps give lowercase hours or days according to the
    ''' arrival-time settings.
    ''' </summary>
    Public ReadOnly Property MapUnits As String
        Get
            Select Case MapType
                Case Mapping.MapTypes.Depth
                    Return SharedData.LengthUnits
                Case Mapping.MapTypes.Elevation
                    Return SharedData.LengthUnits
                Case Mapping.MapTypes.Flow
                    Return SharedData.FlowUnits
                Case Mapping.MapTypes.Velocity
                    Return SharedData.VelocityUnits
                Case Mapping.MapTypes.DepthTimesVelocity
                    Return SharedData.LengthUnits & " " & SharedData.VelocityUnits
                Case Mapping.MapTypes.ArrivalTime, Mapping.MapTypes.Duration, Mapping.MapTypes.Recession
                    If Me.ArrivalTimeParameters.OutputUseHours Then
                        Return "hours"
                    Else
                        Return "days"
                    End If
                Case Else
                    Return "unknown"
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Timing maps are not rounded; every other type rounds to 1/1024 whatever the unit system.
    ''' </summary>
    Public Overridable ReadOnly Property OutputModeRounding() As RoundTo
        Get
            If Me.MapType = Mapping.MapTypes.ArrivalTime OrElse Me.MapType = Mapping.MapTypes.Duration OrElse Me.MapType = Mapping.MapTypes.Recession Then
                Return RoundTo.None
            End If
            Dim uts As SharedData.EnumUnits = SharedData.Units
            Return RoundTo.ThousandTwentyFourths
        End Get
    End Property

    ''' <summary>
    ''' Decimals shown: four for timing maps, seven for the Laplacian maps, and otherwise three in
    ''' SI units and two in other units, so 1.23456 shows as 1.235 in SI units.
    ''' </summary>
    Public ReadOnly Property OutputModeFormat() As String
        Get
            If Me.MapType = Mapping.MapTypes.ArrivalTime OrElse Me.MapType = Mapping.MapTypes.Duration OrElse Me.MapType = Mapping.MapTypes.Recession Then
                Return "0.0000"
            End If
            If Me.MapType = Mapping.MapTypes.LaplacianU OrElse Me.MapType = Mapping.MapTypes.LaplacianV Then
                Return "0.0000000"
            End If
            If SharedData.Units = SharedData.EnumUnits.SIUnits Then Return "0.000"
            Return "0.00"
        End Get
    End Property

    Public Overridable ReadOnly Property OutputModeAnimateable() As Boolean
        Get
            Return Me.MapType.CanAnimate
        End Get
    End Property

    Public ReadOnly Property BaseDescription As String
        Get
            Return GetBaseDescription(MapType)
        End Get
    End Property

    ''' <summary>
    ''' Instance parameter text built from this layer's own profile and arrival-time settings.
    ''' </summary>
    Private ReadOnly Property DescriptionParameters As String
        Get
            Return GetDescriptionParams()
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return BaseDescription & DescriptionParameters
        End Get
    End Property

    ''' <summary>
    ''' Reads as the map type's default name until a custom name is set; setting Nothing or an empty
    ''' string brings the fallback back.
    ''' </summary>
    Public Property LayerName As String
        Get
            If String.IsNullOrEmpty(_baseLayerName) Then
                Return BaseDescription
            End If
            Return _baseLayerName
        End Get
        Set(value As String)
            _baseLayerName = value
        End Set
    End Property

    Public ReadOnly Property LayerNameWithParameters As String
        Get
            Return LayerName & DescriptionParameters
        End Get
    End Property

    ''' <summary>
    ''' Unlike MapUnits this uses the map type's unit flags in priority order (length, time, speed,
    ''' percent), capitalises Hours and Days, and returns an empty string when no flag is set.
    ''' </summary>
    Public ReadOnly Property Units As String
        Get
            If MapType.LengthUnits Then
                Return SharedData.LengthUnits
            ElseIf MapType.TimeUnits Then
                If ArrivalTimeParameters.OutputUseHours Then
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
    ''' Follows OutputModeAnimateable, so a subclass overriding that property changes this one as
    ''' well.
    ''' </summary>
    Public ReadOnly Property CanProvideVelocity As Boolean
        Get
            Return OutputModeAnimateable
        End Get
    End Property

    ''' <summary>
    ''' Only checks that the results source file exists on disk.
    ''' </summary>
    Public Function EnsureDataExists() As Boolean
        If File.Exists(Results.SourceFilename) Then Return True
        Return False
    End Function

    Public Overrides Sub RightClickContextMenuStripItems(row As Integer, col As Integer, point As PointM, nearDistance As Double, cms As ContextMenuStrip)
    End Sub

#Region "Shared Methods (Easier to place calling code in Layers class without threading issues)"

    ''' <summary>
    ''' A missing map type is treated as Unknown, so a name is always returned.
    ''' </summary>
    Public Shared Function GetBaseDescription(map As MapTypes) As String
        If map Is Nothing Then map = MapTypes.Unknown
        Return map.DefaultLayerName
    End Function

    ''' <summary>
    ''' Builds a space-separated list and wraps it as " (list)", or returns an empty string if
    ''' nothing was added. For a map type with a profile named Max and a stored polygon of specified
    ''' depth 2, the result is " (Max Value_2)". A NaN or zero depth is left out of the timing maps'
    ''' text, which then ends with hrs or days.
    ''' </summary>
    Public Shared Function GetDescriptionParams(ByVal map As MapTypes, ByVal mode As OutputModes, ByVal pfName As String, ByVal depth As Single, ByVal useHours As Boolean, polyContourBoundaryVal As Single) As String
        Dim Ret As String = ""

        Dim addParam As Action(Of String) = Sub(newParam As String)
                                                If Ret.Length > 0 Then Ret &= " "
                                                Ret &= newParam
                                            End Sub

        If map.HasProfile Then addParam(pfName)

        Select Case map
            Case MapTypes.Depth
                If mode = OutputModes.StoredPolygonSpecifiedDepth Then addParam("Value_" & polyContourBoundaryVal.ToString)
            Case MapTypes.Elevation
            Case MapTypes.Flow
            Case MapTypes.Velocity
            Case MapTypes.DepthTimesVelocity
            Case MapTypes.ArrivalTime, MapTypes.Duration, MapTypes.Recession
                If Not Single.IsNaN(depth) AndAlso depth <> 0 Then addParam(Format(depth, "") & SharedData.ShortLengthUnits)
                If useHours Then
                    addParam("hrs")
                Else
                    addParam("days")
                End If
        End Select


        If Ret <> "" Then Ret = " (" & Ret & ")"
        Return Ret
    End Function
#End Region

#Region "IResultProfile Implementation"

    ''' <summary>
    ''' Differs from the shared version: it reads this layer's profile and arrival-time settings,
    ''' also covers FractionInundated, adds the arrival start description when it is not blank, and
    ''' leaves out the hrs or days unit for FractionInundated.
    ''' </summary>
    Public Function GetDescriptionParams() As String
        Dim Ret As String = ""
        Dim addParam As Action(Of String) = Sub(newParam As String)
                                                If Ret.Length > 0 Then Ret &= " "
                                                Ret &= newParam
                                            End Sub

        If MapType.HasProfile Then addParam(Profile.ProfileName)

        Select Case MapType
            Case MapTypes.Depth
            Case MapTypes.Elevation
            Case MapTypes.Flow
            Case MapTypes.Velocity
            Case MapTypes.DepthTimesVelocity
            Case MapTypes.ArrivalTime, MapTypes.Duration, MapTypes.Recession, MapTypes.FractionInundated
                With ArrivalTimeParameters
                    If Not Single.IsNaN(.DepthThreshold) AndAlso .DepthThreshold <> 0 Then addParam(Format(.DepthThreshold, "") & SharedData.ShortLengthUnits)

                    Dim ast As String = .ArrivalStartDescription
                    If Not String.IsNullOrWhiteSpace(ast) Then
                        addParam(ast)
                    End If

                    If Not MapType = MapTypes.FractionInundated Then
                        If .OutputUseHours Then
                            addParam("hrs")
                        Else
                            addParam("days")
                        End If
                    End If
                End With
        End Select

        If Ret <> "" Then Ret = " (" & Ret & ")"
        Return Ret

    End Function
#End Region

#Region "Summary Statistics Info Popup (Remove boiler plate from individual layers)"


    ''' <summary>
    ''' Computes statistics only on first use, at the top terrain level, then shows mean, standard
    ''' deviation, minimum and maximum separated by carriage returns.
    ''' </summary>
    Public Sub mnuShowSummaryStats()

        If _stats Is Nothing Then
            ComputeSummaryStatisticsPopup(0)
        End If
        MessageBox.Show("Mean: " & _stats.Mean.ToString & vbCr &
                        "StdDev: " & _stats.StdDev.ToString & vbCr &
                        "Min: " & _stats.Min.ToString & vbCr &
                        "Max: " & _stats.Max.ToString)
    End Sub


    ''' <summary>
    ''' Walks the terrain in tiles at the given level, limited to the storage area, 2D flow area and
    ''' cross-section surface extents that exist. For each tile it maps the geometry onto the tile's
    ''' pixels, builds one value series per time step, and computes statistics for each step. Tile
    ''' results are combined first within each tile and then across all tiles, and progress goes to
    ''' the reporter, which defaults to one that reports nothing.
    ''' </summary>
    Public Function ComputeSummaryStats(nLevelsFromTop As Integer, Optional reporter As ProgressReporter = Nothing) As Global.Utility.Stats
        If reporter Is Nothing Then
            reporter = ProgressReporter.None()
        End If

        Dim geom As RASGeometry = Results.Geometry
        Dim terrain As TerrainLayer = Me.Terrain

        Dim exts As New List(Of Extent)
        If geom.StorageArea IsNot Nothing AndAlso geom.StorageArea.Extent IsNot Nothing Then exts.Add(geom.StorageArea.Extent)
        If geom.D2FlowArea IsNot Nothing AndAlso geom.D2FlowArea.Extent IsNot Nothing Then exts.Add(geom.D2FlowArea.Extent)
        If geom.XSInterpolationSurface IsNot Nothing AndAlso geom.XSInterpolationSurface.Extent IsNot Nothing Then exts.Add(geom.XSInterpolationSurface.Extent)

        Dim mnTimes As Integer = Results.ProfileNames.Count()
        If MapType.CanAnimate = False Then mnTimes = 1

        Dim allTerrainData As Single() = Nothing
        ' The cache comes from SharedData for these results, so cached result columns are shared
        ' with other users of the same results.
        Dim mapCache As H5Assist.Caching.CacheCollection = SharedData.GetMapCache(Results)

        Dim allResults = New List(Of Global.Utility.Stats)

        Dim arrivalStartingSimTime As Single = Me.ArrivalTimeParameters.GetArrivalStartingSimulationTime(Results)

        If (Me.MapType = MapTypes.ArrivalTime) Then
            ' The larger per-dataset cache is set on the post-processor file's column cache, which
            ' holds the data read for arrival time.
            Dim col = mapCache.GetColumnCache(Of Single)(Results.GetPostProcessor.Filename())
            col.CacheSizePerDataset = 50  'Change cache size for Arrival Time mapping.
        End If

        ' Use an arbitrary temp variable to make terrain handling happy.
        '  We don't want to duplicate code in terrain.ComputeGenericFromTop.
        ' Note: it is not imperative to name with an hdf extension.  It's just quasi-nice, in case some people casually open
        '   files in this directory.  In terms of selecting, H5Writer doesn't care.
        Dim tempFn As String = System.IO.Path.GetTempFileName()
        tempFn = System.IO.Path.ChangeExtension(tempFn, "hdf")
        ' The temporary HDF file exists only while the tiles are processed and is deleted once the
        ' writer is closed.
        Using h5 As New H5Assist.H5Writer(tempFn, True, True)
            Dim maxTimeSteps As Integer = 10
            ' This is based on terrain.  Need something to dominate the chunking.
            Dim chunkSize As Integer = 65536
            Dim dsName As String = "/data"
            h5.Create2dExtendibleDataset(dsName, GetType(Single), maxTimeSteps, chunkSize)
            Dim dataToProcess(maxTimeSteps - 1, chunkSize - 1) As Single

            'Now start iterating over spatial extents.
            terrain.ComputeGenericFromTop(
                nLevelsFromTop,
                Sub(tileRasterM As RasterM, terrainData As Single())
                    'raster extents from summary results are LargestMinCell?  Transform is smallest min cell.
                    ' Points of its own: the geometry's cached ones are remapped meanwhile when the map is redrawn on the window thread.
                    Dim summaryData As New RASGeometryMapPoints(geom)
                    summaryData.ComputeForRaster(tileRasterM)
                    ' Tiles where no pixel maps to the geometry add nothing to the combined
                    ' statistics.
                    If (summaryData.MappedPixelCount <> 0) Then
                        Dim tileResults As List(Of Global.Utility.Stats) = New List(Of Global.Utility.Stats)
                        If MapType.CanAnimate Then
                            Dim res As Single()() = Nothing
                            Results.ComputeSwitchTimeSeries(MapType, summaryData, terrainData, mapCache, res,
                                                            False, False)

                            ' Now compute a stats for each time step.
                            For Each singleTimeStep As Single() In res
                                ' Statistics for a single time step, with cells equal to the
                                ' layer's NoData value passed in so they can be set apart from
                                ' real values.
                                Dim stats As Global.Utility.Stats = Global.Utility.Stats.Compute(singleTimeStep, NoData, singleTimeStep.Length, 1, singleTimeStep.Length, 1)
                                tileResults.Add(stats)
                            Next
                        Else
                            Throw New NotImplementedException
                        End If

                        allResults.Add(Global.Utility.Stats.Combine(tileResults))
                    End If
                End Sub,
                exts,
                Sub(a) reporter.ReportProgress(a))
        End Using

        ' Deleted only after the Using block has closed the writer on the file.
        System.IO.File.Delete(tempFn)

        Return Global.Utility.Stats.Combine(allResults)
    End Function


    ''' <summary>
    ''' Runs ComputeSummaryStats inside a progress window and stores the result in _stats, which
    ''' mnuShowSummaryStats reads straight after this call.
    ''' </summary>
    Public Sub ComputeSummaryStatisticsPopup(nLevelsFromTop As Integer)

        ' The post-process file the time series read is written here, on the window thread: its
        ' progress window can't be shown from the statistics' own thread.
        Results.GetPostProcessor().EnsurePostProcessPopup()
        SimpleComputeWindow.Compute(
                        Sub(reporter As Global.Utility.Progress.ProgressReporter)
                            _stats = ComputeSummaryStats(nLevelsFromTop, reporter)
                        End Sub,
                        "Computing '" & MapType.Description & "' Statistics",
                        SharedData.RasMapper,
                        False
                    )
    End Sub
#End Region

End Class
