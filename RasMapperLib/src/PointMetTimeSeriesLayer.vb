' Holds gauged meteorological time series and turns them into a time-varying gridded layer.
' MetTimeSeries stores one station's values against absolute dates, against day offsets from a
' simulation start, or against both, and returns them as dated lists, either for a window or in
' full. PointMetTimeSeriesLayer.TryParse reads each station's series from HDF and dates it from
' the plan start. It then feeds the gauges to a TIN-based resampler, rasterized on the station
' layer's default grid. The layer exposes each resampler time as an animation profile, answers
' point queries and writes the profiles inside the plan window to HDF.
Imports Geospatial.GDALAssist
Imports Geospatial.PairedData
Imports Geospatial.Rasterizers
Imports Geospatial.Rasters
Imports Geospatial.Vectors
Imports H5Assist
Imports H5Assist.Identifiers
Imports RasMapperLib.Utilities
Imports Utility
Imports Utility.Progress

''' <summary>
''' Spatio-temporal container to hold variable length meteorological time series data. 
''' </summary>
Public Class MetTimeSeries
    Private _UnitString As String
    Private _DataType As String
    ''' <summary>
    ''' _allValues and whichever of _allSimTimes and _allDates the constructor filled are read with
    ''' the same index i, so entry i of each describes one sample.
    ''' </summary>
    Private ReadOnly _allValues As List(Of Single)
    Private ReadOnly _allSimTimes As List(Of Double) '' doubles should alleviate some headaches resampling procs...
    Private _allDates As List(Of Date)
    ''' <summary>
    ''' Records which constructor ran and so which time list is filled: SimulationStart fills only
    ''' day offsets, Absolute only dates, and Processed both. The readers use dates for Absolute and
    ''' Processed and day offsets otherwise.
    ''' </summary>
    Private _timeType As TimeDataType
    Public ReadOnly Property TotalCount As Integer
        Get
            ' The readers also use this value count as the length of the time list they walk.
            Return Me._allValues.Count
        End Get
    End Property
    Public ReadOnly Property AllValues As List(Of Single)
        Get
            ' Returns the internal list itself, so changes a caller makes to it alter this series.
            Return _allValues
        End Get
    End Property
    Public ReadOnly Property UnitString As String
        Get
            Return _UnitString
        End Get
    End Property
    Public ReadOnly Property DataType As String
        Get
            Return _DataType
        End Get
    End Property

    ''' <summary>
    ''' Day offsets are relative to a start date that is supplied later to GetAllTimes or
    ''' GetCompleteTimeSeries. The arguments are copied with ToList, so later edits to them do not
    ''' reach this series.
    ''' </summary>
    Public Sub New(vals As IList(Of Single), simTimeInDays As IList(Of Double), units As String, dataType As String)
        If vals Is Nothing OrElse simTimeInDays Is Nothing Then
            Throw New ArgumentNullException
        End If

        _allValues = vals.ToList
        _allSimTimes = simTimeInDays.ToList
        _allDates = Nothing
        _timeType = TimeDataType.SimulationStart
        _UnitString = units
        _DataType = dataType
    End Sub
    ''' <summary>
    ''' Dates are absolute, so the offset passed to the readers has no effect on this series.
    ''' </summary>
    Public Sub New(vals As IList(Of Single), simTimes As IList(Of Date), units As String, dataType As String)
        If vals Is Nothing OrElse simTimes Is Nothing Then
            Throw New ArgumentNullException
        End If
        If vals.Count <> simTimes.Count Then
            Throw New ArgumentException("Provided arrays incorrect length")
        End If

        _allValues = vals.ToList
        _allDates = simTimes.ToList
        _allSimTimes = Nothing
        _timeType = TimeDataType.Absolute
        _UnitString = units
        _DataType = dataType
    End Sub

    ''' <summary>
    ''' Keeps both dates and day offsets; the readers use the dates.
    ''' </summary>
    Public Sub New(vals As IList(Of Single), simTimes As IList(Of Date), simTimeInDays As IList(Of Double), units As String, dataType As String)
        If vals Is Nothing OrElse simTimes Is Nothing OrElse simTimeInDays Is Nothing Then
            Throw New ArgumentNullException
        End If
        If vals.Count <> simTimes.Count Then
            Throw New ArgumentException("Provided arrays incorrect length")
        End If
        If vals.Count <> simTimeInDays.Count Then
            Throw New ArgumentException("Provided arrays incorrect length")
        End If

        _allValues = vals.ToList
        _allDates = simTimes.ToList
        _allSimTimes = simTimeInDays.ToList
        _timeType = TimeDataType.Processed
        _UnitString = units
        _DataType = dataType
    End Sub

    ''' <summary>Creates a time series that holds one constant value over all time.</summary>
    ''' <remarks>You should probably be using Spatial storage and precip.</remarks>
    Public Shared Function ConstantValue(value As Single, units As String, dataType As String) As MetTimeSeries

        ' The Date.MinValue/Date.MaxValue pair is a sentinel. IsConstantValueTimeSeries,
        ' GetTimeSeries and PointMetTimeSeriesLayer.SanitizeDateTimes recognise it and replace it
        ' with a real window.
        Return New MetTimeSeries(New Single() {value, value}, New Date() {Date.MinValue, Date.MaxValue}, units, dataType)
    End Function

    ''' <summary>
    ''' True only for the exact two-date sentinel made by ConstantValue. A day-offset series has no
    ''' dates and is never treated as constant.
    ''' </summary>
    Public Function IsConstantValueTimeSeries() As Boolean
        Return _allDates IsNot Nothing _
            AndAlso _allDates.Count = 2 _
            AndAlso _allDates(0) = Date.MinValue _
            AndAlso _allDates(1) = Date.MaxValue
    End Function

    ''' <summary>
    ''' Builds a regular series by adding i*dt to startTime. For example, a 6-hour dt with three
    ''' values gives startTime, +6h and +12h as absolute dates.
    ''' </summary>
    Public Shared Function FromRTS(values As IList(Of Single), startTime As Date, dt As TimeSpan, units As String, dataType As String) As MetTimeSeries
        Dim dts(values.Count - 1) As Date
        For i As Integer = 0 To values.Count - 1
            dts(i) = startTime.AddDays(dt.TotalDays * i)
        Next
        Return New MetTimeSeries(values, dts, units, dataType)
    End Function


    ''' <summary>
    ''' Same regular spacing, but stored as day offsets. A 6-hour dt gives 0, 0.25 and 0.5 days,
    ''' resolved later against the offset passed to the readers.
    ''' </summary>
    Public Shared Function FromRTS(values As IList(Of Single), dt As TimeSpan, units As String, dataType As String) As MetTimeSeries
        Dim dts(values.Count - 1) As Double
        For i As Integer = 0 To values.Count - 1
            dts(i) = dt.TotalDays * i
        Next
        Return New MetTimeSeries(values, dts, units, dataType)
    End Function

    ''' <summary>
    ''' Returns the samples inside [dtStart, dtEnd] plus one neighbour on each side where one
    ''' exists, so a caller interpolating inside the window has bracketing points. dtStart also
    ''' serves as the offset for day-based series.
    ''' </summary>
    Public Sub GetTimeSeries(dtStart As Date, dtEnd As Date, ByRef values As List(Of Single), ByRef times As List(Of Date))
        If Me.IsConstantValueTimeSeries Then
            '' special handling for constant value time series
            values = New List(Of Single)
            times = New List(Of Date)
            ' A constant series is re-dated to exactly the requested window: two identical values,
            ' at dtStart and at dtEnd.
            values.Add(Me._allValues(0))
            values.Add(Me._allValues(0))
            times.Add(dtStart)
            times.Add(dtEnd)
            Exit Sub

        End If
        Dim allDateTimes As List(Of Date) = GetAllTimes(dtStart)
        ' An empty series yields empty lists rather than Nothing.
        If allDateTimes.Count = 0 Then
            values = New List(Of Single)
            times = New List(Of Date)
            Exit Sub
        End If
        Dim startIdx As Integer = 0
        Dim length As Integer = 0
        ' The code below treats a negative startIdx as meaning no sample time falls inside the
        ' window.
        Global.Utility.Extensions.IListExtensions.TrimIndexOf(allDateTimes, Function(dt As Date) (dt >= dtStart AndAlso dt <= dtEnd), startIdx, length)
        ' A window lying wholly between two samples holds none of them. BinarySearch then returns
        ' the complement of the next later sample, which becomes the start so the samples around
        ' the window can still be returned. Example: samples at 0h, 1h, 2h and 3h with window
        ' 1.2h–1.8h give the complement of 2, so startIdx is 2 and length is 1.
        If startIdx < 0 AndAlso dtStart > allDateTimes.First AndAlso dtStart < allDateTimes.Last Then
            startIdx = allDateTimes.BinarySearch(dtStart)
            If startIdx < 0 Then
                startIdx = Not startIdx
                length = 1
            Else
                startIdx = -1
                length = 0
            End If
        End If
        If startIdx < 0 OrElse length <= 0 Then
            values = New List(Of Single)
            times = New List(Of Date)
            Exit Sub
        End If
        '' extra buffer space doesn't seem to break raskox but let's keep things nice and tidy anyway
        If startIdx > 0 Then
            ' Widens the range one sample back when possible. Example: samples at 0h to 4h with
            ' window 1.5h–2.5h match only index 2. This step gives startIdx 1 and length 2, and
            ' the next check raises length to 3, returning 1h, 2h and 3h.
            length += 1
            startIdx -= 1
        End If
        ' Widens the range one sample forward only when a sample exists past it, keeping GetRange
        ' inside the list.
        If startIdx + length < TotalCount Then
            length += 1
        End If
        ' GetRange returns new lists, so the caller's results do not share storage with this
        ' series.
        values = Me._allValues.GetRange(startIdx, length).ToList
        times = allDateTimes.GetRange(startIdx, length)
        Exit Sub

    End Sub

    ''' <summary>
    ''' Returns every sample. Absolute and processed series keep their stored dates; day-offset
    ''' series are dated by adding each offset to dtOffset. An empty series gives two empty lists.
    ''' </summary>
    Public Sub GetCompleteTimeSeries(dtOffset As Date, ByRef values As List(Of Single), ByRef times As List(Of Date))
        values = New List(Of Single)
        times = New List(Of Date)
        If _timeType = TimeDataType.Absolute OrElse _timeType = TimeDataType.Processed Then
            For i = 0 To TotalCount - 1
                values.Add(Me._allValues(i))
                times.Add(Me._allDates(i))
            Next
        Else
            For i = 0 To TotalCount - 1
                values.Add(Me._allValues(i))
                times.Add(dtOffset.AddDays(Me._allSimTimes(i)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Produces the same dates as GetCompleteTimeSeries without the values; GetTimeSeries searches
    ''' these for the window.
    ''' </summary>
    Public Function GetAllTimes(dtOffset As Date) As List(Of Date)
        Dim times As New List(Of Date)
        If _timeType = TimeDataType.Absolute OrElse _timeType = TimeDataType.Processed Then
            For i = 0 To TotalCount - 1
                times.Add(Me._allDates(i))
            Next
        Else
            For i = 0 To TotalCount - 1
                times.Add(dtOffset.AddDays(Me._allSimTimes(i)))
            Next
        End If
        Return times
    End Function


End Class

Public Class MetRasterTimeSeries
    Public Rasters As Geospatial.Rasters.RasterTimeSeries
End Class


''' <summary>
''' Presents gridded meteorology, built from gauge time series, as an animated layer. Each resampler
''' time is one profile, and the current profile index picks the grid used for drawing and
''' resampling.
''' </summary>
Public Class PointMetTimeSeriesLayer
    Inherits InterpolatedLayer
    Implements IMeteorologyLayer
    Implements IAnimatingLayer
    Public Property OverrideProjection As Projection
    Public Property RasterInterpMode As InterpolationMode Implements IMeteorologyLayer.RasterInterpMode
    Public Property TreatZeroAsNoData As Boolean = True
    ''' <summary>
    ''' Multiplies the values returned by GetTimeSeries and the rows written by RasterizeSaveData.
    ''' The default of 1 leaves them untouched.
    ''' </summary>
    Public Property Ratio As Single = 1.0F Implements IMeteorologyLayer.Ratio
    Private _CanProvideMinMax As Boolean = False
    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return _CanProvideMinMax
        End Get
    End Property
    Public ReadOnly Property CanAnimate As Boolean = True

    ''' <summary>
    ''' Starts at 0, selecting the first time when any exist. The setter accepts any integer, and an
    ''' index outside 0..ProfileCount-1 turns the layer into the null profile.
    ''' </summary>
    Private _pfIdx As Integer = 0
    Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            Return _pfIdx >= 0 AndAlso _pfIdx < ProfileCount
        End Get
    End Property
    Private _IsMinProfile As Boolean = False
    Public ReadOnly Property IsMinProfile As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return _IsMinProfile
        End Get
    End Property
    Private _IsMaxProfile As Boolean = False
    Public ReadOnly Property IsMaxProfile As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return _IsMaxProfile
        End Get
    End Property
    Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            Return Not IsProfile
        End Get
    End Property

    Private _pfNames As List(Of String)
    Public Property CurrentProfileIndex As Integer
        Get
            Return _pfIdx
        End Get
        Set(value As Integer)
            _pfIdx = value
        End Set
    End Property
    Public ReadOnly Property CurrentProfileName As String
        Get
            ' With the null profile selected, the name is "None" instead of an out-of-range
            ' lookup.
            If IsNullProfile Then Return "None"
            Return AvailableProfiles(CurrentProfileIndex)
        End Get
    End Property

    Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            If _pfNames Is Nothing Then
                ' Names are built once from the resampler's times and then cached. The fixed
                ' yyyy-MM-dd HH:mm:ss text is what TrySetProfile must match exactly.
                _pfNames = _resampler.Times.Select(Function(t) t.ToString("yyyy-MM-dd HH:mm:ss")).ToList
            End If
            Return _pfNames
        End Get
    End Property

    Public ReadOnly Property ProfileCount As Integer
        Get
            Return AvailableProfiles.Count
        End Get
    End Property

    ''' <summary>
    ''' Set only by the constructor. It supplies the times, grid definition, valid extent and the
    ''' per-profile grids.
    ''' </summary>
    Private _resampler As ITimeSeriesRaster(Of Single)

    ''' <summary>
    ''' Fills values for the requested raster from the current profile. Returns False without
    ''' touching values when no valid profile is selected.
    ''' </summary>
    Public Overrides Function Resample(raster As RasterM, ByRef values() As Single) As Boolean
        If IsNullProfile Then Return False
        Dim args As New ResampleArgs(raster.Convert)
        _resampler.Resample(args, CurrentProfileIndex, values)
        Return True
    End Function

    Public Sub AlertTimeWindowChanged(startDt As Date, endDt As Date) Implements IMeteorologyLayer.AlertTimeWindowChanged
        'unused for now
        Return
    End Sub
    ''' <summary>
    ''' Maps the constant-value sentinel from MetTimeSeries.ConstantValue to the plan's start and
    ''' end times, so range filtering sees real dates. Any other list passes through unchanged.
    ''' </summary>
    Private Shared Function SanitizeDateTimes(dts As List(Of Date), res As RASResults) As List(Of Date)
        If dts.Count = 2 AndAlso
            dts(0) = Date.MinValue AndAlso
            dts(1) = Date.MaxValue Then
            'special case constant value met stuff
            Return New List(Of Date) From {res.PlanAttributes.StartTime, res.PlanAttributes.EndTime}
        End If
        Return dts
    End Function
    ''' <summary>
    ''' Writes the profiles inside the plan window to an HDF group in this order: times, one row of
    ''' cell values per kept time, the sampling of geometry elements onto the grid, and finally
    ''' metadata. Any exception is reported as a detailed message and returns False.
    ''' </summary>
    Public Function RasterizeSaveData(hdfFilename As String, folder As String, res As RASResults, Optional prog As ProgressReporter = Nothing) As Boolean Implements IMeteorologyLayer.RasterizeSaveData
        If prog Is Nothing Then prog = ProgressReporter.None
        Dim met As String = Name
        Dim geom As RASGeometry = res.Geometry
        Try
            Using h5 As New H5Writer(hdfFilename)
                If Not h5.ExistsAsGroup(folder) Then
                    h5.CreateGroup(folder)
                End If
                Dim bounds As RasterM = _resampler.RasterDefinition.Convert
                Dim dts As List(Of Date) = _resampler.Times.ToList
                Dim idxs As List(Of Tuple(Of Integer, Date)) = Nothing
                ' SaveInRangeDateTimes fills idxs with (profile index, date) pairs for the times
                ' it keeps; a False result stops the save before any values are written.
                If Not MultiBandInterpolatedLayer.SaveInRangeDateTimes(h5, folder, res, SanitizeDateTimes(dts, res), idxs, "ddMMMyyyy HH:mm:ss.fff", prog) Then
                    Return False
                End If
                '' save the inundation values once per time
                Dim valDset As String = folder & "/Values"
                ' One row is appended per kept time, each as long as the grid's cell count, so row
                ' t matches entry t of idxs.
                h5.Create2dExtendibleDataset(Of Single)(valDset, 10, _resampler.RasterDefinition.CellCount)
                Dim rasterValues As Single() = Nothing
                Using dataValueDset As H5DatasetID = h5.OpenDataset(valDset, 26214400)
                    For t As Integer = 0 To idxs.Count - 1
                        Dim profileIndex As Integer = idxs(t).Item1
                        ' rasterValues is reused across iterations; ReadNativeRaster refills it
                        ' for each profile before the Ratio scaling.
                        ReadNativeRaster(profileIndex, rasterValues)
                        If Me.Ratio <> 1.0F Then
                            Global.Utility.Math.ArrayMultiplyAll(rasterValues, Me.Ratio)
                        End If
                        h5.AddRow(Of Single)(dataValueDset, rasterValues)
                    Next
                End Using
                ' bounds comes from the same grid definition as the rows, so the element sampling
                ' lines up with the value columns.
                geom.SampleElementsAndSave(h5, bounds, Nothing, folder, prog)
                MultiBandInterpolatedLayer.SaveMetadata(h5, folder, "Unknown", met, bounds, Nothing, prog)
            End Using
        Catch ex As Exception
            prog.ReportMessage("Error processing data: " & ex.Message, MessageType.Detailed)
            Return False
        End Try
        Return True
    End Function


    Public Function GetTimeSeries(pt As PointM, ByRef values() As Single, ByRef times() As Date) As Boolean Implements IMeteorologyLayer.GetTimeSeries
        Dim mpt = pt.Convert
        ' Points outside the resampler's valid extent return False and leave values and times
        ' unchanged.
        If Not _resampler.ValidExtent.Contains(mpt) Then Return False
        Dim ts As TimeSeries = _resampler.SamplePointTimeSeries(mpt)
        ' The interpolated series at the point is narrowed from Double to Single.
        values = ts.Values.Select(Function(d) CSng(d)).ToArray()
        ' Ratio scales point queries and saved rows; the gridded profiles are not scaled.
        If Me.Ratio <> 1.0F Then
            Global.Utility.Math.ArrayMultiplyAll(values, Me.Ratio)
        End If
        times = ts.Times.ToArray()
        Return True
    End Function

    ''' <summary>
    ''' Returns the unscaled grid for a profile index; returns False only when no resampler is set.
    ''' </summary>
    Public Function ReadNativeRaster(profileIndex As Integer, ByRef values() As Single) As Boolean
        If _resampler Is Nothing Then Return False
        _resampler.GetProfile(profileIndex, values)
        Return True
    End Function

    Public Overrides ReadOnly Property Extent As Extent
        Get
            ' _extent is filled once in the constructor from the resampler's valid extent.
            Return _extent
        End Get
    End Property

    Public Sub New(lyrName As String, resampler As ITimeSeriesRaster(Of Single))
        MyBase.New(lyrName)
        _resampler = resampler
        ' resampler must not be Nothing, because its extent is read immediately.
        _extent = _resampler.ValidExtent.Convert
    End Sub

    ''' <summary>
    ''' Builds the layer from station data. The station layer's dataset names locate each gauge's
    ''' series in the HDF file, and stations whose dataset is absent are skipped. The parsed series
    ''' are dated from the plan start, or from Date.MinValue when res is Nothing. Every failure
    ''' reports an error through prog and returns False, leaving lyr unassigned.
    ''' </summary>
    Public Shared Function TryParse(h5r As H5Reader, res As RASResults, metLayer As MeteorologicalStationLayer, metTypeName As String, ratio As Single, ByRef lyr As PointMetTimeSeriesLayer, prog As ProgressReporter) As Boolean
        Dim mt As String = metTypeName
        If SharedData.DebugMode Then prog.ReportMessage("(DEBUG) Gauged " & mt & " data detected", MessageType.Detailed)
        Dim origin As Date = Date.MinValue
        If res IsNot Nothing Then
            origin = res.PlanAttributes.StartTime
        End If
        If metLayer Is Nothing Then
            prog.ReportError("Error loading Meteorological Stations")
            Return False
        ElseIf metLayer.FeatureCount = 0 Then
            prog.ReportError("Error: Gauged " & mt & " selected, but no gauges have been added.")
            Return False
        End If
        ' metGauges is read with the station index gi, so it is expected to list dataset names in
        ' feature order.
        Dim metGauges As List(Of String) = metLayer.GetMetDatasetNames(metTypeName)
        Dim gaugeH5Paths As New List(Of String) '' did we parse data from the hdf? This is deterministic
        Dim pts As New List(Of PointM)
        Dim gaugeNames As New List(Of String)
        For gi As Integer = 0 To metLayer.FeatureCount - 1
            Dim gaugeName As String = metLayer.GetFeatureName(gi)
            Dim gaugeH5DatasetName As String = metGauges(gi)
            If Not h5r.ExistsAsDataset(gaugeH5DatasetName) Then
                Continue For
            End If
            ' gaugeH5Paths, pts and gaugeNames are added together and stay parallel. The loop below
            ' indexes pts and gaugeNames by the parsed series index, so the parser must return one
            ' entry per path, in the same order.
            gaugeH5Paths.Add(gaugeH5DatasetName)
            '' Don't skip gauges here if they're missing data
            pts.Add(metLayer.Point(gi).PointM)
            gaugeNames.Add(gaugeName)
        Next
        ' When no station has a dataset, no layer can be built.
        If gaugeH5Paths.Count = 0 Then prog.ReportError("Error loading " & mt & " time-series data. No valid data found. If you don't intend to use " & mt & ", " & "please go to the Meteorologic Editor and select 'None' from the dropdown.") : Return False
        Dim metData As List(Of MetTimeSeries) = MetParser.TryParsePointTimeSeries(h5r, gaugeH5Paths, prog)
        If metData Is Nothing Then prog.ReportError("Error loading " & mt & " time-series data.") : Return False
        Dim gauges As New List(Of TimeSeriesGauge)
        Dim seriesList As New List(Of IDiscreteTimeSeries)
        For gi As Integer = 0 To metData.Count - 1
            Dim ts As MetTimeSeries = metData(gi)
            ' A gauge that parses to Nothing, or yields no times, aborts the whole layer rather
            ' than being dropped.
            If ts Is Nothing Then
                prog.ReportError("Could not load data for gauge " & gaugeNames(gi))
                Return False
            End If

            Dim vals As List(Of Single) = Nothing
            Dim times As List(Of Date) = Nothing
            ' Day-offset series become dates by adding their offsets to origin; absolute series
            ' keep their own dates.
            ts.GetCompleteTimeSeries(origin, vals, times)

            If vals Is Nothing OrElse times Is Nothing Then
                prog.ReportError("Could not load any data for gauge " & gaugeNames(gi))
                Return False
            End If
            If times.Count = 0 Then
                prog.ReportError("Gauge " & gaugeNames(gi) & " has no valid data.")
                Return False
            End If

            Dim singleSeries As New TimeSeries(times, vals.Select(Function(s) CDbl(s)))
            seriesList.Add(singleSeries)
            gauges.Add(New TimeSeriesGauge(singleSeries, pts(gi).Convert))
        Next

        '' hay-nay-rna-aye-zing managed to still bork something. A simple spaghetti rasterization, therein
        Dim resampler As New SimpleTimeSeriesResampler(gauges, New Geospatial.Vectors.TinInterpolator(TinExtrapolationMethod.NearestNeighbor))
        Dim metDefn As RasterM = metLayer.DefaultMetRasterization
        If metDefn Is Nothing Then
            prog.ReportError("Met station layer does not have a valid default rasterization.")
            Return False
        End If
        ' The gauges are rasterized on the station layer's default met grid. Its cells and extent
        ' then define the profiles, the saved rows and the valid extent.
        Dim rts As ITimeSeriesRaster(Of Single) = resampler.AsTimeSeriesRaster(metDefn.Convert)
        lyr = New PointMetTimeSeriesLayer(metTypeName, rts)
        ' Ratio is stored on the layer rather than applied to the data, so the profiles stay
        ' unscaled.
        lyr.Ratio = ratio
        Return True
    End Function

    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
        ' The name must match AvailableProfiles exactly; an unknown name leaves the current
        ' profile as it was.
        Dim idx As Integer = Me.AvailableProfiles.IndexOf(profile)
        If idx >= 0 Then
            Me.CurrentProfileIndex = idx
        End If
    End Sub

    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
    End Sub
End Class
