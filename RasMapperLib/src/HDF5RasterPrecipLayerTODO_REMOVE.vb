' Shows a gridded precipitation dataset from an HDF5 file as an animated map layer and writes its
' per-period totals into a plan's HDF5 output. The constructor reads the dataset's projection,
' units and data-type attributes, loads an accumulated rasterizer, and derives the time bands and
' their display names. RebuildAccumulators then stacks a unit-and-ratio scaling transformer and,
' when both projections are known, a reprojection transformer on top of the native data. It must
' run again whenever Ratio changes. PlotLayer and Resample draw rates at the current band, and
' RasterizeSaveData exports accumulations between consecutive bands in the native grid.
Imports System.Text
Imports Geospatial
Imports Geospatial.GDALAssist
Imports Geospatial.GDALAssist.Projection
Imports Geospatial.IO
Imports Geospatial.Rasters
Imports Geospatial.Rendering
Imports Geospatial.Transformers
Imports System.IO
Imports ZeroFormatter
Imports System.Linq
Imports System.Runtime.InteropServices
Imports Utility.Progress
Imports Utility.Extensions
Imports Utility
Imports Utility.Units
Imports H5Assist
Imports H5Assist.Identifiers
Imports RasMapperLib.Utilities

Public Class HDF5RasterPrecipLayerTODO_REMOVE
    Inherits Layer
    Implements IAnimatingLayer
    Implements IPrecipitationLayer


    ''' <summary>
    ''' A float multiplier by which values are multiplied before being displayed.
    ''' </summary>
    Public Property Ratio As Single Implements IMeteorologyLayer.Ratio
        Get
            Return _ratio
        End Get
        Set(value As Single)
            ' Scaling is baked into the wrapped accumulators, so they are rebuilt for the new
            ' ratio to take effect in later plots and exports.
            _ratio = value
            RebuildAccumulators()
        End Set
    End Property
    Private _eventLayer As RASEventConditions
    Private _ratio As Single = 1.0F

    Public ReadOnly Property Resampler As IAccumulatedResampler(Of Single) Implements IPrecipitationLayer.Resampler
        Get
            ' Prefers the reprojected accumulator, which exists only when both the dataset and the
            ' project projections were known at load time.
            If _projectedAccumulator Is Nothing = False Then
                Return _projectedAccumulator
            Else
                Return _scaledNativeAccumulator
            End If
        End Get
    End Property
    Private _RasterInterpMode As Geospatial.Rasters.InterpolationMode
    Public Property RasterInterpMode As Geospatial.Rasters.InterpolationMode Implements IMeteorologyLayer.RasterInterpMode
        Get
            Return _RasterInterpMode
        End Get
        Set(value As Geospatial.Rasters.InterpolationMode)
            _RasterInterpMode = value
        End Set
    End Property
    Private _times As IList(Of DateTime)
    Public ReadOnly Property BandTimes As IList(Of DateTime) Implements IPrecipitationLayer.BandTimes
        Get
            Return _times
        End Get
    End Property

    Private _CanProvideMinMax As Boolean = False
    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return _CanProvideMinMax
        End Get
    End Property
    Public ReadOnly Property CanAnimate As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            ' A profile is selected only while the index lies in [0, ProfileCount); the default of
            ' -1 means no band is shown.
            Return _curIdx >= 0 AndAlso _curIdx < Me.ProfileCount
        End Get
    End Property
    Private _IsMinProfile As Boolean = False
    Public ReadOnly Property IsMinProfile As Boolean Implements IAnimatingLayer.IsMinProfile 'indicates if layer is currently set at minimum time
        Get
            Return _IsMinProfile
        End Get
    End Property

    Private _IsMaxProfile As Boolean = False
    Public ReadOnly Property IsMaxProfile As Boolean Implements IAnimatingLayer.IsMaxProfile 'indicates if layer is currently set at maximum time
        Get
            Return _IsMaxProfile
        End Get
    End Property
    Public ReadOnly Property ProfileCount As Integer
        Get
            Return AvailableProfiles.Count
        End Get
    End Property
    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return Not IsProfile
        End Get
    End Property

    Private _curIdx As Integer = -1
    Public Property CurrentProfileIndex As Integer
        Get
            Return _curIdx
        End Get
        Set(value As Integer)
            ' Any out-of-range index collapses to -1 instead of throwing. With 5 profiles, setting
            ' 7 or -3 both leave the layer on the null profile.
            If value < 0 OrElse value >= Me.ProfileCount Then
                _curIdx = -1
            Else
                _curIdx = value
            End If
        End Set
    End Property
    Public ReadOnly Property CurrentProfileName As String
        Get
            ' The text returned for the null profile.
            If IsNullProfile Then Return "None"
            Return AvailableProfiles(_curIdx)
        End Get
    End Property

    ''' <summary>
    ''' One display string per band time, in the same order as _times, so a profile index also
    ''' indexes BandTimes.
    ''' </summary>
    Private _profiles As List(Of String)
    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            Return _profiles
        End Get
    End Property
    Private _UsesSurfaceFill As Boolean = True
    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property

    Private _projStr As String
    Private _unitStr As String
    Private _typeStr As String
    Private _localProj As Geospatial.GDALAssist.Projection
    Private _units As Global.Utility.Units.Precipitation
    Private _precipType As Global.Utility.Units.PrecipitationDataType
    ''' <summary>
    ''' Set by the constructor when a required attribute or the data fails to load;
    ''' GetConversionFactor then yields 0.
    ''' </summary>
    Private _loadingError As Boolean = False

    ''' <summary>
    ''' Unscaled accumulated data in the dataset's own grid and projection; the other accumulators
    ''' are built by wrapping this one.
    ''' </summary>
    Private _nativeAccumulator As IAccumulatedRasterizer(Of Single)
    Private _scaledNativeAccumulator As IAccumulatedRasterizer(Of Single)
    Private _gdTransformer As ISpatialTransformer
    Private _projectedAccumulator As IAccumulatedResampler(Of Single)
    ''' <summary>
    ''' Band index of the last successful draw.
    ''' </summary>
    Private _renderedLastWithIndex As Integer = -1
    ''' <summary>
    ''' Raster and values from the last plot, kept for the highlight methods, which read them
    ''' without resampling.
    ''' </summary>
    Private _raster As RasterM
    Private _values As Single()

    Private Sub RebuildAccumulators()
        ' Nothing to wrap when loading failed before the data was read.
        If _nativeAccumulator Is Nothing Then Return
        ' Every resampled value is multiplied by GetConversionFactor, with rates expressed per
        ' hour.
        _scaledNativeAccumulator = _nativeAccumulator.WithValueTransformer_Raster(New ScaleValueTransformer(GetConversionFactor()), Global.Utility.Units.Time.Hours)
        If _gdTransformer IsNot Nothing Then
            ' Reprojection sits outside the scaling, so projected resamples come out already
            ' scaled.
            _projectedAccumulator = _scaledNativeAccumulator.WithTransformer(_gdTransformer)
        Else
            _projectedAccumulator = Nothing
        End If
    End Sub


    Public Sub New(lyrName As String, srcFilename As String, datasetName As String)
        MyBase.New(lyrName, srcFilename)
        ' Each failed check below sets ErrorMessage and returns early, leaving times, profiles and
        ' accumulators Nothing.
        Using H5Rdr As New H5Assist.H5Reader(srcFilename)

            '' Get metadata attributes
            _projStr = H5Rdr.TryReadStringAttributeScalar(datasetName, "Projection", "")
            ' A missing projection is allowed; the layer then draws in its native coordinates
            ' without reprojection.
            If Not String.IsNullOrEmpty(_projStr) Then
                _localProj = New WKTProjection(_projStr)
            End If
            _unitStr = H5Rdr.TryReadStringAttributeScalar(datasetName, "Units", "")
            If String.IsNullOrEmpty(_unitStr) Then
                _loadingError = True
                ErrorMessage = "No units found in dataset " & datasetName
                Return
            End If
            _typeStr = H5Rdr.TryReadStringAttributeScalar(datasetName, "Data Type", "")
            If String.IsNullOrEmpty(_typeStr) Then
                _loadingError = True
                ErrorMessage = "No data-type found in dataset " & datasetName
                Return
            End If
            _precipType = Precipitation.ParseDataType(_typeStr)
            If _precipType = PrecipitationDataType.Unknown Then
                _loadingError = True
                ErrorMessage = "Could not parse '" & _typeStr & "' in dataset " & datasetName
                Return
            End If
            ' The data type chooses the unit parser: period-cumulative and cumulative have their
            ' own, and every other type is parsed as a period-average rate.
            If _precipType = PrecipitationDataType.PeriodCumulative Then
                _units = PeriodCumulativePrecipitation.TryParse(_unitStr)
            ElseIf _precipType = PrecipitationDataType.Cumulative Then
                _units = CumulativePrecipitation.TryParse(_unitStr)
            Else
                _units = PeriodAveragePrecipitation.TryParse(_unitStr)
            End If
            If _units Is Nothing Then
                _loadingError = True
                ErrorMessage = "Could not parse '" & _unitStr & "' in dataset " & datasetName
                Return
            End If

            Dim sb = New StringBuilder()
            ' The StringBuilder gathers the reader's error text for the message below.
            _nativeAccumulator = H5RasterWriter.TryReadAccumulatedRaster(srcFilename, datasetName, sb)

            If _nativeAccumulator Is Nothing Then
                _loadingError = True
                ErrorMessage = "Error reading Precipitation data: " & sb.ToString()
                Return
            End If
            ' With either projection unknown, the extent stays in native coordinates and no
            ' reprojection transformer is created.
            If _localProj Is Nothing OrElse SharedData.SRSProjection Is Nothing Then
                '' We don't have enough info to reproject
                _extent = Converter.Convert(_nativeAccumulator.ValidExtent)
            Else
                _extent = Converter.Convert(Geospatial.GDALAssist.Projector.GetBoundingBox(_nativeAccumulator.ValidExtent, _localProj, SharedData.SRSProjection, 6))
                _gdTransformer = New ReprojectionTransformer(_localProj, SharedData.SRSProjection)
            End If

            _times = _nativeAccumulator.Times.ToList()
            ' Band names use the DSS date-time format, one per band time.
            _profiles = _nativeAccumulator.Times.Select(Function(dt) Utility.DSS.ConvertToDSSDateTime(dt)).ToList()
            RebuildAccumulators()

        End Using
    End Sub

    Private Function GetConversionFactor() As Single
        ' Returns 0 on a loading error.
        If _loadingError Then Return 0
        ' Length conversion from the dataset's vertical units to the project's precipitation
        ' units, times the ratio. With a ratio of 2 and an inch-to-millimetre factor of 25.4,
        ' every value is multiplied by 50.8.
        Return CSng(_ratio * _units.VerticalUnits.ConvertTo(SharedData.PrecipLengthUnits, 1.0))
    End Function

    Private Sub EnsureMetadataLoaded()

    End Sub

    Public Function RasterizeSaveData(hdfFilename As String, precipFolder As String, res As RASResults, Optional prog As ProgressReporter = Nothing) As Boolean Implements IMeteorologyLayer.RasterizeSaveData
        If prog Is Nothing Then prog = ProgressReporter.None()

        Dim rasG = res.Geometry

        ' Checked before any file is opened, so nothing is written without a project projection.
        If SharedData.SRSProjection Is Nothing Then
            prog.ReportError("Error: No projection set, so HEC-RAS cannot reproject these DSS rasters. Under RAS Mapper, go to ""Tools""->""Set Projection for Project""")
            Return False
        End If

        Try
            EnsureMetadataLoaded()

            If SourceFileExists = False Then
                prog.ReportMessage("Error: Source file missing: " & SourceFilename.InDoubleQuotes(), MessageType.Error)
                Return False
            End If

            ' Export uses the native grid and projection, not the projected accumulator; element
            ' sampling below relates that grid to the model geometry.
            Dim nativeRaster As RasterM = Converter.Convert(_nativeAccumulator.RasterDefinition)
            Dim nativeProjection = _localProj

            Using h5w = New H5Writer(hdfFilename)
                Dim dtAndBands As List(Of Tuple(Of Integer, DateTime)) = Nothing
                ' Fills dtAndBands with (band index, time) pairs for the plan's time window and
                ' writes those times; a failure ends the export.
                If Not MultiBandInterpolatedLayer.SaveInRangeDateTimes(h5w, precipFolder, res, BandTimes.ToList(), dtAndBands, "ddMMMyyyy HH:mm:ss.fff", prog) Then
                    Return False
                End If

                ' Each row written below is an accumulation over one period, hence the
                ' period-cumulative label.
                Dim dataTypeName = "per-cum"
                Dim valuesDS = precipFolder & "/Values"
                ' One row per selected band, each holding one value per native cell.
                h5w.Create2DExtendibleDataset(Of Single)(valuesDS, 10, nativeRaster.CellCount)
                Using valuesDSID = h5w.OpenDataset(valuesDS, 26214400)
                    For b = 0 To dtAndBands.Count - 1
                        Dim vals As Single() = Nothing
                        Dim prevBandIdx = dtAndBands(b).Item1
                        ' The pair's band index is compared, so the first selected entry and band
                        ' 0 both get an all-zero row. For band indices 4, 5, 6 the rows are zeros,
                        ' then the total from band 4 to 5, then from 5 to 6.
                        If prevBandIdx = 0 OrElse b = 0 Then
                            ''If previous band or current band is the first, then there is no precip, so use 0
                            Global.Utility.Math.ArraySetAll(vals, 0.0F, _nativeAccumulator.RasterDefinition.CellCount)
                        Else
                            ' The scaled accumulator gives the precipitation between the preceding
                            ' band and this one in project units.
                            _scaledNativeAccumulator.ResampleAccumulated(prevBandIdx - 1, prevBandIdx, vals)
                        End If

                        ' No-data cells are written as zero precipitation.
                        Global.Utility.Math.ReplaceValue(vals, -9999.0F, 0.0F)
                        h5w.AddRow(valuesDSID, vals)
                    Next
                End Using

                'Write elevation and projection metadata
                MultiBandInterpolatedLayer.SaveMetadata(h5w, precipFolder, SharedData.PrecipLengthUnits.Name, dataTypeName, nativeRaster, nativeProjection, prog)

                'model elements and associations
                rasG.SampleElementsAndSave(h5w, nativeRaster, nativeProjection, precipFolder, prog)
            End Using
        Catch ex As Exception
            ' Any failure while writing is reported and returns False; a partly written file may
            ' remain.
            prog.ReportMessage("Error processing data: " & ex.Message, MessageType.Error)
            Return False
        End Try

        Return True
    End Function

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        ' Nothing is drawn while no band is selected.
        If IsNullProfile = True Then Return

        If IListExtensions.IsNullOrEmpty(AvailableProfiles) Then
            ErrorMessage = "No bands could be loaded from " & SourceFilename
            Return
        End If

        'Need this instance variable filled to handle interpolation, popups, etc. Even though it's a waste of memory for reprojection.
        Dim raster As RasterM = plot.Raster
        ' Cached for HighlightMouseMove and HighlightPaint, which need the grid that matches
        ' _values.
        _raster = raster 'ensure raster caching
        ' A failed resample clears _values so highlights do not show values from an earlier band.
        If Not Resample(raster, _curIdx, _values) Then
            _values = Nothing
            Return
        End If
        If _values Is Nothing Then
            ErrorMessage = "Error resampling layer"
            Return
        End If
        _renderedLastWithIndex = _curIdx

        Dim specialFill = SurfaceFill
        If specialFill IsNot Nothing Then
            ' -9999 marks cells the fill leaves unpainted, which Resample sets for zero-rate
            ' cells.
            specialFill.ParallelPaint(-9999.0F, _values, plot.BufferColors())
        End If

        plot.WriteColorsToGraphics(g)
    End Sub

    ''' <summary>
    ''' Fills values with precipitation rates at band pfIdx, sampled onto the given raster. It
    ''' returns False without touching values when the index is out of range or the raster misses
    ''' the layer extent.
    ''' </summary>
    Public Function Resample(raster As RasterM, pfIdx As Integer, ByRef values() As Single) As Boolean
        EnsureMetadataLoaded()
        If pfIdx < 0 OrElse pfIdx >= AvailableProfiles.Count Then
            Return False
        End If

        If Not raster.Overlaps(Extent) Then
            Return False
        End If

        Dim rasterDef = Converter.Convert(raster)
        Dim resampleArgs = New ResampleArgs(rasterDef)

        If _projectedAccumulator IsNot Nothing Then
            ' Rates are sampled at the band's time, through the projected accumulator when one
            ' exists so the output lines up with the plot's grid.
            _projectedAccumulator.ResampleRates(resampleArgs, BandTimes(pfIdx), values)
        Else
            _scaledNativeAccumulator.ResampleRates(resampleArgs, BandTimes(pfIdx), values)
        End If

        ' Zero rates become -9999 so dry cells are treated as no-data and left transparent when
        ' painted.
        Global.Utility.Math.ReplaceValue(values, 0.0F, -9999.0F)

        Return True
    End Function


    Public Overrides Function HighlightMouseMove(row As Integer, col As Integer, point As PointM, nearDistance As Double) As Boolean
        ' Uses the raster and values cached by the last PlotLayer.
        Return InterpolatedLayer.RasterHighlightMouseMove(_raster, _values, row, col)
    End Function

    Public Overrides Function HighlightPaint(plot As Plot, g As IGraphics, row As Integer, col As Integer, point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        Return InterpolatedLayer.RasterHighlightPaint(plot, g, _raster, _values, row, col, balloonText, Nothing)
    End Function


    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
    End Sub
    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
    End Sub
    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
    End Sub
    Public Function GetTimeSeries(pt As PointM, ByRef values() As Single, ByRef times() As DateTime) As Boolean Implements IMeteorologyLayer.GetTimeSeries
    End Function
    Public Sub AlertTimeWindowChanged(startDt As DateTime, endDt As DateTime) Implements IMeteorologyLayer.AlertTimeWindowChanged

    End Sub
End Class
