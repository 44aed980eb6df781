' Draws a map layer of precipitation accumulated from the earliest data up to the time of the
' selected band of a referenced precipitation layer, and reuses that layer's profiles as its own
' animation steps. PlotLayer asks the reference layer's resampler to fill a cell buffer for the
' plot's raster and paints it through the surface fill. It keeps the raster and a copy of the
' values, so highlight, balloon and mouse-move queries read the last drawn frame. The current band
' index is shared state: CurrentProfileIndex sets it and it selects the end time, and any index
' outside the profile list is a null profile that draws nothing. Right-click items plot
' accumulated time series at the clicked point, with negative values clamped to zero.
Imports System.Windows.Forms
Imports RasMapperLib.Oxy
Imports RasMapperLib.Utilities
Imports Geospatial.PairedData
Imports Geospatial.Rasters

Public Class AccumulatedPrecipitationLayer
    Inherits Layer
    Implements IAnimatingLayer
    '
    ' Data
    '
    Public ReferencePrecipLayer As IPrecipitationLayer
    ''' <summary>
    ''' Index into the reference layer's profile list and BandTimes. It starts at 0, and -1 (set by
    ''' SetToMinProfile) or any value at or past ProfileCount counts as a null profile.
    ''' </summary>
    Protected _currentBandIndex As Integer = 0

    ''' <summary>
    ''' The raster and values from the most recent PlotLayer, read by the highlight and balloon
    ''' methods; both stay Nothing until the layer has been plotted once.
    ''' </summary>
    Private _raster As RasterM
    Private _buffer As Single()

    Private _UsesSurfaceFill As Boolean = True
    Private _CanProvideMinMax As Boolean = True
    Private _IsMinProfile As Boolean = False
    Private _IsMaxProfile As Boolean = False
    Private _CanAnimate As Boolean = True

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property

    Public Overrides ReadOnly Property Extent As Extent
        Get
            ' The extent is Nothing when the reference layer is not also a Layer.
            Return TryCast(Me.ReferencePrecipLayer, Layer)?.Extent
        End Get
    End Property

    Public Sub New(ByVal precipLayer As IPrecipitationLayer)
        MyBase.New("Precipitation (Accumulated)")
        Me.ReferencePrecipLayer = precipLayer
        ' Symbology is set in the constructor, so the layer has a fill before its first plot.
        Me.ResetDefaultSymbology()
    End Sub

    Public Overrides Sub ResetDefaultSymbology()
        Symbology = RasMapperLib.Symbology.GetUserDefinedSymbology(Me).GetModified(GetDefaultSurfaceFill)
    End Sub

    Private Function GetDefaultSurfaceFill() As SurfaceFill
        ' The fill starts from the cumulative precipitation color scale and default break values,
        ' and a registered map default for this layer type replaces them.
        Dim template As ISurfaceFill = Nothing
        Dim colorScale As ColorScale = ColorScales.PrecipitationCumulative
        Dim values As Double() = ColorScales.PrecipitationCumDefaultValues
        Dim UseDatasetMinMax = False
        ' On success this fills template by reference, and the template's color scale and values
        ' are used in place of the defaults.
        If SharedData.MapTypeSurfaceFill.TryGetDefaultSurfaceFillForLayer(GetType(AccumulatedPrecipitationLayer), template) Then
            colorScale = template.ColorScale
            values = DirectCast(template, InterpolatedSurfaceFill).Values
            UseDatasetMinMax = template.UseDatasetMinMax
        End If
        ' The alpha also comes from the template when one was found; otherwise the fixed byte
        ' value 77 is used.
        If template IsNot Nothing Then
            Return New SurfaceFill(colorScale, values, True, False).GetModified(template.Alpha)
        End If
        Return New SurfaceFill(colorScale, values, True, False).GetModified(CType(77, Byte))
    End Function

    ''' <summary>
    ''' Has an empty body; CurrentProfileName calls it before it reads the profiles.
    ''' </summary>
    Public Sub EnsureDataLoaded()
    End Sub

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        ' A null profile exits before any raster or buffer is touched, so _raster and _buffer keep
        ' the previous frame.
        If Me.IsNullProfile Then
            Exit Sub
        ElseIf AvailableProfiles Is Nothing Then
            ErrorMessage = "No bands could be loaded from " & SourceFilename
            Exit Sub
        End If

        Dim raster = plot.Raster
        Me._raster = raster

        ' The same -9999 is passed to ParallelPaint below, so the buffer and the painter agree on
        ' the no-data value.
        Dim bandBuffer = plot.BufferValues(-9999)
        Dim colorBuffer = plot.BufferColors
        ' The end time is the band time at the current index. For example, index 2 accumulates
        ' from Date.MinValue up to the third band time.
        RasterizeAccumulatedRatesInternal(raster, Me.ReferencePrecipLayer.BandTimes(Me._currentBandIndex), bandBuffer)
        Dim ifill = SurfaceFill
        If (ifill IsNot Nothing) Then
            ifill.ParallelPaint(-9999, bandBuffer, colorBuffer)
        End If
        ' ToArray copies the values, so later writes to the plot's buffer do not change what
        ' highlights and balloons report.
        Me._buffer = bandBuffer.ToArray

        plot.WriteColorsToGraphics(g)
    End Sub

    ''' <summary>
    ''' The buffer is passed ByRef so that a reallocation here reaches the caller. The method
    ''' returns without writing when there is no resampler or no valid profile.
    ''' </summary>
    Private Sub RasterizeAccumulatedRatesInternal(raster As RasterM, endTime As Date, ByRef rasterBuffer As Single())
        Dim resampler As IAccumulatedResampler(Of Single) = Me.ReferencePrecipLayer.Resampler
        If (resampler Is Nothing OrElse Me.IsProfile = False) Then
            Exit Sub
        End If

        ' The buffer is reallocated when it is missing or its length differs from the raster's
        ' cell count, so the resampler always gets one value per cell.
        If rasterBuffer Is Nothing OrElse rasterBuffer.Length <> raster.CellCount Then
            ReDim rasterBuffer(raster.CellCount - 1)
        End If

        Dim args As New ResampleArgs(Converter.Convert(raster), Me.ReferencePrecipLayer.RasterInterpMode)

        ' Starting at Date.MinValue makes the total run from the start of the reference data to
        ' endTime.
        resampler.ResampleAccumulated(args, Date.MinValue, endTime, rasterBuffer)
    End Sub

    Public Overrides Function HighlightMouseMove(row As Integer, col As Integer, point As PointM, nearDistance As Double) As Boolean
        ' The three query methods pass the raster and buffer saved by the last PlotLayer to the
        ' shared InterpolatedLayer helpers.
        Return InterpolatedLayer.RasterHighlightMouseMove(Me._raster, Me._buffer, row, col)
    End Function

    Public Overrides Function HighlightPaint(plot As Plot, g As IGraphics, row As Integer, col As Integer, point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        Return InterpolatedLayer.RasterHighlightPaint(plot, g, Me._raster, Me._buffer, row, col, balloonText, Nothing)
    End Function

    Public Overrides Function GetBalloonText(row As Integer, col As Integer, point As PointM, nearDistance As Double) As String
        Return InterpolatedLayer.GetBalloonText(Me._raster, Me._buffer, row, col, point, nearDistance, Nothing)
    End Function

    Public Overrides Sub RightClickContextMenuStripItems(row As Integer, col As Integer, point As PointM, nearDistance As Double, cms As ContextMenuStrip)
        MyBase.RightClickContextMenuStripItems(row, col, point, nearDistance, cms)

        ' Units are read once, when the menu is built, and the click handlers below capture them.
        Dim units As String = SharedData.SmallLengthUnits
        cms.Items.Add(New ToolStripMenuItem("  Plot Accumulated Precipitation", Nothing, Sub(ob, ev)
                                                                                           ' The series is sampled at the right-clicked point
                                                                                           ' with the reference layer's own resampler.
                                                                                           Dim series = Me.ReferencePrecipLayer.Resampler.SampleRateTimeSeries(Converter.Convert(point))
                                                                                           Dim plot As New PlotTimeSeries("Accumulated Precipitation", SharedData.RasMapper)
                                                                                           Dim times = series.Times.ToList
                                                                                           Dim values = series.AccumulatedValues.ToList
                                                                                           '' NON-NEGATIVE SERIES
                                                                                           For i As Integer = values.Count - 1 To 0 Step -1
                                                                                               If values(i) < 0 Then values(i) = 0
                                                                                           Next
                                                                                           plot.SetTimeSeries("Accumulated Precipitation", "Accumulated Precipitation", units, times.ToArray, values.ToArray)
                                                                                           plot.Show()
                                                                                       End Sub))

        ' The comparison item is added only when the reference layer exposes alternative
        ' precipitation options.
        Dim opts As IPrecipitationLayerWithOptions = TryCast(Me.ReferencePrecipLayer, IPrecipitationLayerWithOptions)
        If Not opts Is Nothing Then
            cms.Items.Add(New ToolStripMenuItem("  Compare Precipitation Methods (accum.)", Nothing, Sub(ob, ev)
                                                                                                          Dim mapOptions = opts.GetAllOptions
                                                                                                          Dim plotNames As New List(Of String)
                                                                                                          Dim plotTimes As New List(Of IList(Of Date))
                                                                                                          Dim plotValues As New List(Of Single())
                                                                                                          ' The wait cursor stays up while each option's
                                                                                                          ' series is sampled.
                                                                                                          Using New WaitCursor(SharedData.RasMapper)
                                                                                                              For Each key In mapOptions
                                                                                                                  ' Each option gives one plotted series, named by its
                                                                                                                  ' key.
                                                                                                                  plotNames.Add(key.Key.ToString)
                                                                                                                  Dim series = key.Value.SampleRateTimeSeries(Converter.Convert(point))
                                                                                                                  Dim times = series.Times.ToList
                                                                                                                  Dim values = series.AccumulatedValues.ToList
                                                                                                                  '' NON-NEGATIVE SERIES
                                                                                                                  For i As Integer = values.Count - 1 To 0 Step -1
                                                                                                                      If values(i) < 0 Then values(i) = 0
                                                                                                                  Next
                                                                                                                  plotTimes.Add(times.ToArray())
                                                                                                                  ' Values are converted to Single, the element type
                                                                                                                  ' that SetMultiTimeSeries takes in plotValues.
                                                                                                                  plotValues.Add(values.Select(Function(d) CSng(d)).ToArray)
                                                                                                              Next
                                                                                                          End Using
                                                                                                          Dim plot As New PlotTimeSeries("Accumulated Precipitation", SharedData.RasMapper)
                                                                                                          plot.SetMultiTimeSeries(plotNames, "Accumulated Precipitation", units, plotTimes, plotValues)
                                                                                                          plot.Show()
                                                                                                      End Sub))
        End If
    End Sub

#Region " IAnimating Layer "

    ''' <summary>
    ''' These flags come only from field initializers: min/max can be provided, and the layer is
    ''' never a min or max profile.
    ''' </summary>
    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return _CanProvideMinMax
        End Get
    End Property

    Public ReadOnly Property IsMinProfile As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return _IsMinProfile
        End Get
    End Property

    Public ReadOnly Property IsMaxProfile As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return _IsMaxProfile
        End Get
    End Property

    Public ReadOnly Property CanAnimate As Boolean
        Get
            Return _CanAnimate
        End Get
    End Property

    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            ' Profiles are the reference layer's, or Nothing when it does not implement
            ' IAnimatingLayer.
            Return TryCast(Me.ReferencePrecipLayer, IAnimatingLayer)?.AvailableProfiles
        End Get
    End Property

    Public ReadOnly Property ProfileCount As Integer
        Get
            ' A missing profile list counts as zero profiles, which makes every index a null
            ' profile.
            If AvailableProfiles Is Nothing Then Return 0
            Return AvailableProfiles.Count
        End Get
    End Property

    Public ReadOnly Property CurrentProfileName As String
        Get
            EnsureDataLoaded()
            ' A null profile reports "None" rather than indexing the list.
            If (Me.IsNullProfile) Then Return "None"
            Return Me.AvailableProfiles(Me._currentBandIndex)
        End Get
    End Property

    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            ' With 5 profiles, only indexes 0 to 4 count as a profile.
            Return Me._currentBandIndex >= 0 AndAlso Me._currentBandIndex < ProfileCount
        End Get
    End Property

    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return Not IsProfile
        End Get
    End Property

    Public Property CurrentProfileIndex As Integer
        Get
            Return Me._currentBandIndex
        End Get
        Set(value As Integer)
            ' The setter does no range check, so out-of-range values simply give a null profile.
            ' OnCurrentBandChanged is the hook subclasses override.
            Me._currentBandIndex = value
            OnCurrentBandChanged()
        End Set
    End Property
    Protected Overridable Sub OnCurrentBandChanged()
    End Sub

    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
        ' The If operator turns a missing profile list into -1, so unknown names and missing lists
        ' both leave the index unchanged.
        Dim index = If(Me.AvailableProfiles?.IndexOf(profile), -1)
        If index <> -1 Then
            Me.CurrentProfileIndex = index
        End If
    End Sub

    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
        ' The last profile is selected; with no profiles this sets -1, a null profile.
        Me.CurrentProfileIndex = Me.ProfileCount - 1
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
        ' -1 is a null profile, so PlotLayer draws nothing after this call.
        Me.CurrentProfileIndex = -1
    End Sub
#End Region

End Class
