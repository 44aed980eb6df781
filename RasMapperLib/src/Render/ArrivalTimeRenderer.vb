Imports RasMapperLib.ArrivalTime
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh
Imports RasMapperLib.Utility
Imports H5Assist

Namespace Render
''' <summary>
''' Turns stored water surface time series into per-point arrival, recession and duration grids.
''' Each result is measured in simulation time from a start time, scaled to days or hours. Cross
''' sections, storage areas and 2D meshes each run as separate tasks that write into the same output
''' arrays.
''' </summary>
Public Class ArrivalTimeRenderer
    Inherits Renderer

    Private _wsNames As Names

    ' The "Indexed Cache" tools underlying H5IndexedCache are write-once structures.
    ' If the file-on-disk is modified, we need to drop the existing H5IndexedCache object
    ' and create a new one inside the "GetIndexedCache()" function.
    Private _indexedCache As H5IndexedCache1D(Of Integer)
    Private _colCache As H5ColumnCache(Of Single)

    Public Shared Sub ComputeArrivalTime(res As RASResults, mps As RASGeometryMapPoints,
                                         terrain As Single(), depthThreshold As Single,
                                         useHours As Boolean, useDeltaFromStart As Boolean,
                                         startSimTime As Double,
                                         ByRef arrivalTimes As Single(),
                                         Optional ByVal cache As CacheCollection = Nothing)
        Dim worker As New ArrivalTimeRenderer(res, cache)
        worker._computeAsDeltaFromStart = useDeltaFromStart

        worker.ComputeArrivalTime(mps, terrain, depthThreshold, useHours,
                                  startSimTime, arrivalTimes)
    End Sub

    ''' <summary>
    ''' Here arrival means the time of the maximum water surface, offset by the start time, rather
    ''' than a threshold crossing.
    ''' </summary>
    Public Shared Sub ComputeArrivalTimeMax(res As RASResults, mps As RASGeometryMapPoints,
                                            terrain As Single(), depthThreshold As Single,
                                            useHours As Boolean,
                                            startSimTime As Double,
                                            ByRef arrivalTimes As Single(),
                                            Optional ByVal cache As CacheCollection = Nothing)
        Dim worker As New ArrivalTimeRenderer(res, cache)

        worker.ComputeArrivalTimeMax(mps, terrain, useHours, startSimTime, arrivalTimes)

    End Sub

    Public Shared Sub ComputeRecessionGrid(res As RASResults, mps As RASGeometryMapPoints,
                                           terrain As Single(), depthThreshold As Single,
                                           useHours As Boolean, useDeltaFromStart As Boolean,
                                           ByRef recessionTimes As Single(),
                                           Optional ByVal cache As CacheCollection = Nothing)
        Dim worker As New ArrivalTimeRenderer(res, cache)
        worker._computeAsDeltaFromStart = useDeltaFromStart

        worker.ComputeRecessionGrid(mps, terrain, depthThreshold, useHours, recessionTimes)
    End Sub

    Public Shared Sub ComputeDurationGrid(res As RASResults, mps As RASGeometryMapPoints,
                                          terrain As Single(), depthThreshold As Single,
                                          useHours As Boolean,
                                          ByVal startProfile As String,
                                          ByRef durationTimes As Single(),
                                          Optional ByVal cache As CacheCollection = Nothing)
        Dim worker As New ArrivalTimeRenderer(res, cache)

        worker.ComputeDurationGrid(mps, terrain, depthThreshold, useHours,
                                   startProfile, durationTimes)
    End Sub

    ''' <summary>
    ''' Stays False unless a shared entry point sets it before computing. The shared duration and
    ''' max entry points never set it, so they always test depth against terrain.
    ''' </summary>
    Private _computeAsDeltaFromStart As Boolean = False
    Public Sub New(ByVal res As RASResults, Optional ByVal cache As CacheCollection = Nothing)

        MyBase.New(res, cache, False, True)

        _wsNames = GetWaterSurfaceDatasetNames()
        _wsNames.Validate(_postProcessFilename)

        _postProcessor.EnsureXSRegionsLoaded()

        ' Both caches are taken from the cache collection, keyed by the
        ' post-process file.
        _indexedCache = _cache.GetIndexedCache(Of Integer)(_postProcessFilename)
        _colCache = _cache.GetColumnCache(Of Single)(_postProcessFilename)

        ' HDF cache will contain entire datasets for 25 datasets.
        ' We will need potentially up to 25 2d ws datasets plus 25 1d xs datsets each with MAX/MIN.
        _colCache.CacheSizePerDataset = 25.0F
    End Sub

    Public Sub ComputeDurationGrid(ByVal mps As RASGeometryMapPoints,
                                   ByVal terrain As Single(),
                                   ByVal depthThreshold As Single,
                                   ByVal useHours As Boolean,
                                   ByVal startProfile As String,
                                   ByRef durationTimes As Single(),
                                   Optional ByRef arrivalTimes As Single() = Nothing,
                                   Optional ByRef recessionTimes As Single() = Nothing)
        Math.ArraySetAll(durationTimes, -9999.0F, mps.InputCount)

        ' Arrival and recession come from one call, so they share the same threshold, start index
        ' and start offset. startProfile must hold a number CDbl can parse in the current culture,
        ' in the same units as ProfileSimulationTimes.
        ComputeArrivalTime(mps, terrain, depthThreshold, useHours,
                           CDbl(startProfile), arrivalTimes, recessionTimes, True, True)

        ' VB lambdas can't capture ByRef parameters, so the arrays are copied to locals once the
        ' inner call has filled them.
        Dim durations As Single() = durationTimes
        Dim arrivals As Single() = arrivalTimes
        Dim recessions As Single() = recessionTimes

        ' Parallel loop to compute the difference between two grids.
        Parallel.SmartFor(durationTimes.Count, Sub(sp, fn)
                                                   For i = sp To fn
                                                       ' A duration is written only where both an arrival
                                                       ' and a recession exist. Otherwise the point keeps
                                                       ' -9999. Both values share the same ratio and
                                                       ' offset, so the offset cancels. For example,
                                                       ' arrival 2.5 h and recession 10 h give 7.5 h.
                                                       If Not arrivals(i) = -9999.0F AndAlso
                                                          Not recessions(i) = -9999.0F Then
                                                           durations(i) = (recessions(i) - arrivals(i))
                                                       End If
                                                   Next
                                               End Sub, 4000)

    End Sub

    Public Sub ComputeRecessionGrid(ByVal mps As RASGeometryMapPoints,
                                    ByVal terrain As Single(),
                                    ByVal depthThreshold As Single,
                                    ByVal useHours As Boolean,
                                    ByRef recessionTimes As Single())
        ' The start time is 0, so the search begins at the first profile at or after 0, and
        ' recession values are absolute simulation time times the ratio.
        ComputeArrivalTime(mps, terrain, depthThreshold, useHours, 0, Nothing, recessionTimes, False, True)
    End Sub

    Public Sub ComputeArrivalTime(ByVal mps As RASGeometryMapPoints,
                                  ByVal terrain As Single(),
                                  ByVal depthThreshold As Single,
                                  ByVal useHours As Boolean,
                                  ByVal startSimTime As Double,
                                  ByRef arrivalTimes As Single())
        ComputeArrivalTime(mps, terrain, depthThreshold, useHours, startSimTime, arrivalTimes, Nothing, True, False)
    End Sub

    Private Sub ComputeArrivalTime(mps As RASGeometryMapPoints, terrain As Single(),
                                   depthThreshold As Single, useHours As Boolean,
                                   startSimTime As Double,
                                   ByRef arrivalTimes As Single(), ByRef recessionTimes As Single(),
                                   ByVal computeArrival As Boolean,
                                   ByVal computeRecession As Boolean)
        ' At least one of arrival or recession must be requested.
        If Not computeArrival AndAlso Not computeRecession Then
            Throw New ArgumentException("Argument error to ComputeArrivalTime")
        End If

        ' Init array values.
        If computeArrival Then
            ' Points never found wet keep -9999, which every later step treats as no value.
            Math.ArraySetAll(arrivalTimes, -9999.0F, mps.InputCount)
        End If
        If computeRecession Then
            Math.ArraySetAll(recessionTimes, -9999.0F, mps.InputCount)
        End If

        ' The threshold never falls below MinWSPlotTolerance. A NaN or smaller depthThreshold
        ' falls back to it. For example, 0.5 with a tolerance of 0.01 gives 0.5, and 0.001 gives
        ' 0.01.
        Dim thresh As Single = Me.MinWSPlotTolerance
        If Not Single.IsNaN(depthThreshold) AndAlso depthThreshold > thresh Then
            thresh = depthThreshold
        End If

        Dim ws1DDset As String = Nothing
        Dim wsSADset As String = Nothing
        Dim ws2DDsets As List(Of String) = Nothing

        _wsNames.Get1D(0, ws1DDset, 0)
        _wsNames.GetSA(0, wsSADset, 0)
        _wsNames.Get2D(0, ws2DDsets, 0)

        ' Compute ratio to convert sim time in days to hours.
        Dim ratio As Single
        If useHours Then
            ' Simulation times are in days. For example, start 1.0 and a wet time of 1.25 give
            ' (1.25 - 1.0) × 24 = 6 hours.
            ratio = 1.0F * 24.0F 'hrs/day
        Else
            ratio = 1.0F 'days/day
        End If

        ' Find the index into ProfileSimulationTimes that is the first time after the start event.
        Dim startTimeIdx As Integer = Array.BinarySearch(
            (From sim In _result.ProfileSimulationTimes Select System.Math.Round(sim, 10)).ToArray,
            startSimTime)
        If startTimeIdx < 0 Then
            startTimeIdx = Not startTimeIdx
        End If

        ' One lock is shared by all three tasks. It guards every dataset add, index lookup and
        ' item read on the column and indexed caches.
        Dim cacheLock As New Object

        ' Copied to locals because VB lambdas can't capture ByRef parameters.
        Dim arrivals As Single() = arrivalTimes
        Dim recessions As Single() = recessionTimes

        Dim tasks As New List(Of Task)

        ' Each geometry type runs only when it has mapped points and a water surface dataset name.
        If mps.MappedXSISs.Count > 0 AndAlso Not String.IsNullOrEmpty(ws1DDset) Then
            tasks.Add(Task.Factory.StartNew(
                Sub()
                    ComputeArrivalTime1D(ws1DDset, mps, terrain, thresh, ratio, startTimeIdx,
                                         CSng(startSimTime), _colCache, arrivals,
                                         recessions, computeArrival, computeRecession, cacheLock)
                End Sub))
        End If

        If mps.MappedSAs.Count > 0 AndAlso Not String.IsNullOrEmpty(wsSADset) Then
            tasks.Add(Task.Factory.StartNew(
                Sub()
                    ComputeArrivalTimeSAWINDOWED(wsSADset, mps, terrain, thresh, ratio, startTimeIdx,
                                                 CSng(startSimTime), _colCache, _indexedCache, arrivals,
                                                 recessions, computeArrival, computeRecession, cacheLock)
                End Sub))
        End If

        If mps.AllMappedMeshIndexes().Count > 0 _
           AndAlso ws2DDsets IsNot Nothing _
           AndAlso ws2DDsets.Count > 0 Then
            tasks.Add(Task.Factory.StartNew(
                Sub()
                    ComputeArrivalTime2D(ws2DDsets, mps, terrain, thresh, ratio, startTimeIdx,
                                         CSng(startSimTime), _colCache, _indexedCache,
                                         arrivals, recessions, computeArrival, computeRecession, cacheLock)
                End Sub))
        End If

        ' Wait rethrows a task's failure as an AggregateException. Results in the arrays are
        ' complete only once every task has been waited on.
        If tasks.Count <> 0 Then
            For i As Integer = 0 To tasks.Count - 1
                tasks(i).Wait()
            Next
        End If
    End Sub

    Private Sub ComputeArrivalTimeMax(mps As RASGeometryMapPoints, terrain As Single(),
                                      useHours As Boolean,
                                      startSimTime As Double,
                                      ByRef arrivalTimes As Single())
        Math.ArraySetAll(arrivalTimes, -9999.0F, mps.InputCount)

        Dim thresh As Single = Me.MinWSPlotTolerance

        ' Compute ratio to convert sim time in days to hours.
        Dim ratio As Single
        If useHours Then
            ratio = 1.0F * 24.0F 'hrs/day
        Else
            ratio = 1.0F 'days/day
        End If

        Dim tempArray As Single() = Nothing

        WaterSurfaceRenderer.ComputeTimeAtWaterSurface(_result, Integer.MaxValue,
                                                       mps, tempArray, arrivalTimes, terrain, _cache)

        ' Copied to a local because VB lambdas can't capture ByRef parameters.
        Dim times As Single() = arrivalTimes

        ' Subtract start time for profile.
        Parallel.SmartFor(arrivalTimes.Length, Sub(s, f)
                                                   For i = s To f
                                                       ' Values of -9999 mark points without a result and
                                                       ' are left as they are.
                                                       If times(i) = -9999.0F Then
                                                           Continue For
                                                       End If
                                                       ' A maximum reached before the start reports 0. For
                                                       ' example, max at day 1.2 with start 1.5 gives 0,
                                                       ' and max at day 2.0 gives 0.5 × ratio.
                                                       times(i) = (System.Math.Max(times(i) - startSimTime, 0.0R) * ratio)
                                                   Next
                                               End Sub, 4000)

    End Sub

    Private Sub ComputeArrivalTime1D(ByVal crossSectionDataset As String,
                                    ByVal mps As RASGeometryMapPoints,
                                    ByVal terrain As Single(),
                                    ByVal depthThreshold As Single,
                                    ByVal timeRatio As Single,
                                    ByVal startTimeIndex As Integer,
                                    ByVal arrivalStart As Single,
                                    ByVal cache As H5ColumnCache(Of Single),
                                    ByVal arrivalTimes As Single(),
                                    ByVal recessionTimes As Single(),
                                    ByVal computeArrival As Boolean,
                                    ByVal computeRecession As Boolean,
                                    Optional ByVal cacheLock As Object = Nothing)
        ' 1D - CONFIGURE ------------------------------------------------------------

        Dim _xsMinElevation As Single() = terrain
        Dim _depthThreshold As Single = depthThreshold
        Dim _timeRatio As Single = timeRatio
        Dim _startTimeIndex As Integer = startTimeIndex
        Dim _arrivalStart As Single = arrivalStart
        Dim _arrivalTimes As Single() = arrivalTimes
        Dim _recessionTimes As Single() = recessionTimes

        ' Get the times here so we don't require the unnecessary _result reference if parallizing
        ' the FC calcuation.
        Dim _time As Double() = _result.ProfileSimulationTimes

        ' 1D - PARSE ------------------------------------------------------------

        If cacheLock Is Nothing Then cacheLock = New Object

        Dim indexD As Integer

        ' The H5ColumnCache is a write-once structure and as such can be written to
        ' by different threads as long as each thread locks each time it adds a dataset.
        SyncLock cacheLock ' <-- this will probably precondition us to non-large datasets.
            ' A dataset is added only once across all tasks. The add and the index lookup happen
            ' inside the same lock so every task sees the same column index.
            If Not cache.Datasets.Contains(crossSectionDataset) Then
                cache.AddDataset(crossSectionDataset, False)
            End If
            indexD = cache.GetIndex(crossSectionDataset)
        End SyncLock

        ' ComputeArrival time for all mapped points grouped by river station.
        For Each xsis In mps.MappedXSISs
            Dim r1 As Integer = xsis.ID
            ' Each mapped interval is bounded by an upstream and a downstream section. Both full
            ' time series are needed to interpolate water at points between them.
            Dim usXsID As Integer = _XSIS.GetUpstreamXSID(r1)
            Dim dsXsID As Integer = _XSIS.GetDownstreamXSID(r1)

            Dim usLP = _XS.GetLeveeProperties(usXsID)
            Dim dsLP = _XS.GetLeveeProperties(dsXsID)
            Dim usTs As Single()
            Dim dsTs As Single()

            ' read both time series datasets.
            SyncLock cacheLock
                ' Cache reads go through the shared lock because other tasks may be adding
                ' datasets at the same time.
                usTs = cache.Item(indexD, usXsID)
                dsTs = cache.Item(indexD, dsXsID)
            End SyncLock

            ' Convert Lists to each of windows across crosssection, across time series
            Dim tSeries As WindowSeries = Get1DWindows(usXsID, dsXsID, usTs, dsTs)
            ' px.Z weights the upstream section and 1 - Z the downstream one. For example, Z =
            ' 0.25 with 100 upstream and 96 downstream gives 97.
            Dim wetFunc As Func(Of XSISMapPoint, Integer, Boolean) = Function(px, time)
                                                                         Dim uds = usTs(time)
                                                                         Dim dss = dsTs(time)

                                                                         ' LP flags.
                                                                         Dim leftWet As Boolean = False,
                                                                             rightWet As Boolean = False
                                                                         ' The flag is set only when both bounding sections
                                                                         ' have a left levee whose crest stands above the
                                                                         ' water at both ends. Points past the interpolated
                                                                         ' levee station then count as dry, because the water
                                                                         ' hasn't topped the levee.
                                                                         If usLP.LeftExists AndAlso dsLP.LeftExists AndAlso
                                                                            usLP.LeftElevation > uds AndAlso dsLP.LeftElevation > dss Then
                                                                             leftWet = True
                                                                         End If
                                                                         If usLP.RightExists AndAlso dsLP.RightExists AndAlso
                                                                            usLP.RightElevation > uds AndAlso dsLP.RightElevation > dss Then
                                                                             rightWet = True
                                                                         End If

                                                                         ' Interpolate WS elevation at point.
                                                                         Dim factor As Single = 1 - px.Z
                                                                         Dim wsElev = uds * px.Z +
                                                                                      dss * factor

                                                                         ' If point m isn't inside leveed region then point is wet.
                                                                         If leftWet Then
                                                                             Dim mWs As Double = (usLP.LeftM * px.Z +
                                                                                                  dsLP.LeftM * factor)
                                                                             ' All computed for leftbanks going left.
                                                                             If px.M < mWs Then Return False
                                                                         End If

                                                                         If rightWet Then
                                                                             Dim mWs As Double = (usLP.RightM * px.Z +
                                                                                                  dsLP.RightM * factor)
                                                                             ' All computed for rightbanks going right.
                                                                             If px.M > mWs Then Return False
                                                                         End If

                                                                         ' Delta mode measures against the water at the start
                                                                         ' index, or the terrain if higher. Water already
                                                                         ' standing at the start only counts once it rises
                                                                         ' past that level. For example, terrain 90, start
                                                                         ' water 95 and threshold 0.1 need water above 95.1.
                                                                         If _computeAsDeltaFromStart Then
                                                                             Dim refUs As Single = usTs(_startTimeIndex)
                                                                             Dim refDs As Single = dsTs(_startTimeIndex)
                                                                             Dim refMax = System.Math.Max(refUs * px.Z + refDs * factor,
                                                                                                          _xsMinElevation(px.Index))
                                                                             ' Keeps lingering ws from influencing seeping.
                                                                             If wsElev > refMax + _depthThreshold Then
                                                                                 Return True
                                                                             Else
                                                                                 Return False
                                                                             End If
                                                                         End If

                                                                         If wsElev > _xsMinElevation(px.Index) + _depthThreshold Then
                                                                             Return True
                                                                         Else
                                                                             Return False
                                                                         End If

                                                                     End Function
            ' Terrain at the point decides which windows can reach it before any time is tested.
            Dim elevFunc As Func(Of XSISMapPoint, Single) = Function(xsp) _xsMinElevation(xsp.Index)

            ' ARRIVAL
            If computeArrival Then
                Dim arrivFunc As Action(Of XSISMapPoint, Integer) = Sub(px, time)
                                                                        ' Time is scaled relative to arrivalStart. Because
                                                                        ' the search starts at startTimeIndex, found times
                                                                        ' are normally at or after it.
                                                                        Dim waterElev As Single = _timeRatio * (_time(time) - _arrivalStart)
                                                                        _arrivalTimes(px.Index) = waterElev
                                                                    End Sub
                ParseWindowForward(tSeries, _startTimeIndex, _depthThreshold, elevFunc, wetFunc, arrivFunc, xsis.MapPoints)
            End If

            ' RECESSION
            If computeRecession Then
                Dim recessFunc As Action(Of XSISMapPoint, Integer) = Sub(px, time)
                                                                         Dim waterElev As Single = _timeRatio * (_time(time) - _arrivalStart)
                                                                         _recessionTimes(px.Index) = waterElev
                                                                     End Sub
                ParseWindowBackward(tSeries, _startTimeIndex, _depthThreshold, elevFunc, wetFunc, recessFunc, xsis.MapPoints)
            End If

        Next
    End Sub

    Private Sub ComputeArrivalTimeSAWINDOWED(ByVal sADataset As String,
                                    ByVal mps As RASGeometryMapPoints,
                                    ByVal terrain As Single(),
                                    ByVal depthThreshold As Single,
                                    ByVal timeRatio As Single,
                                    ByVal startTimeIndex As Integer,
                                    ByVal arrivalStart As Single,
                                    ByVal cache As H5ColumnCache(Of Single),
                                    ByVal indexedCache As H5IndexedCache1D(Of Integer),
                                    ByVal arrivalTimes As Single(),
                                    ByVal recessionTimes As Single(),
                                    ByVal computeArrival As Boolean,
                                    ByVal computeRecession As Boolean,
                                    Optional ByVal cacheLock As Object = Nothing)
        ' SA - CONFIGURE ------------------------------------------------------------

        Dim _xsMinElevation As Single() = terrain
        Dim _depthThreshold As Single = depthThreshold
        Dim _timeRatio As Single = timeRatio
        Dim _startTimeIndex As Integer = startTimeIndex
        Dim _arrivalStart As Single = arrivalStart
        Dim _arrivalTimes As Single() = arrivalTimes
        Dim _recessionTimes As Single() = recessionTimes

        ' Get the times here so we don't require the unnecessary _result reference if parallizing
        ' the FC calcuation.
        Dim _time As Double() = _result.ProfileSimulationTimes

        ' SA - PARSE ------------------------------------------------------------

        ' Faster Parse Option.
        Dim getMinElev As Func(Of Integer, Single) = Function(mpidx) _xsMinElevation(mpidx)

        If cacheLock Is Nothing Then cacheLock = New Object

        Dim colindex As Integer, rgnInfoIndex As Integer, rgnValueIndex As Integer
        Dim _saSetupDescription As String = sADataset & " Increasing Regions Info"
        Dim _saValueDescription As String = sADataset & " Increasing Regions Values"

        Dim sa As RASStorageArea
        ' Ensure the SA ws dataset is created in the cache.
        SyncLock cacheLock ' <-- this will probably precondition us to non-large datasets.
            If Not cache.Datasets.Contains(sADataset) Then
                cache.AddDataset(sADataset, False)
            End If
            colindex = cache.GetIndex(sADataset)
            If Not indexedCache.ValuesDatasets.Contains(_saValueDescription) Then
                indexedCache.AddDataset(_saSetupDescription, _saValueDescription)
            End If
            rgnValueIndex = indexedCache.GetValuesIndex(_saValueDescription)
            rgnInfoIndex = indexedCache.GetInfoIndex(_saSetupDescription)
        End SyncLock

        sa = _geometry.StorageArea

        ' ComputeArrival time for all mapped points grouped by storage area.
        For Each meshArea In mps.MappedSAs
            Dim saId As Integer = meshArea.ID

            ' The storage area's lowest elevation plus threshold must be exceeded before any point
            ' in it can count as wet.
            Dim minElev = sa.MinElevation(saId) + _depthThreshold

            Dim regionInfo As Integer() = Nothing
            Dim regionValues As Integer()

            Dim waterSeries As Single()

            SyncLock cacheLock
                ' The call returns this area's extrema values and fills regionInfo with its
                ' offset, count and first extremum type.
                regionValues = indexedCache.Item(rgnInfoIndex, rgnValueIndex, saId, regionInfo)
                waterSeries = cache.Item(colindex, saId)
            End SyncLock

            Dim vals As WindowSeries = Get2DWindows(regionInfo, regionValues, waterSeries)

            Dim wetFunc As Func(Of Integer, Integer, Boolean) = Nothing
            If _computeAsDeltaFromStart Then
                wetFunc = Function(pixelIdx As Integer, time As Integer)
                              Dim refMax As Single = waterSeries(_startTimeIndex)

                              Dim wsElev As Single = waterSeries(time)

                              ' Water must first clear the storage area's lowest elevation plus
                              ' threshold. After that, the depth is taken above the point's
                              ' terrain or the start water level, whichever is higher. So ponding
                              ' already present at the start index doesn't count.
                              If wsElev > minElev AndAlso wsElev - System.Math.Max(_xsMinElevation(pixelIdx), refMax) > _depthThreshold Then
                                  Return True
                              Else
                                  Return False
                              End If
                          End Function
            Else
                wetFunc = Function(pixelIdx As Integer, time As Integer)
                              Dim wsElev As Single = waterSeries(time)

                              If wsElev > minElev AndAlso wsElev - _xsMinElevation(pixelIdx) > _depthThreshold Then
                                  Return True
                              Else
                                  Return False
                              End If
                          End Function
            End If

            Dim MaxVal = waterSeries.Max

            ' Points whose terrain is above the area's highest water surface can never be wet, so
            ' they are left out. The query is lazy and is evaluated again by each parse that uses
            ' it.
            Dim mapPointsWithElevBelowMaxWSP = From pixel In meshArea.MapPoints Where _xsMinElevation(pixel) <= MaxVal

            ' ARRIVAL
            If computeArrival Then
                Dim arrivFunc As Action(Of Integer, Integer) =
                    Sub(pixelIdx, time)
                        _arrivalTimes(pixelIdx) = _timeRatio * (_time(time) - _arrivalStart)
                    End Sub
                ParseWindowForward(Of Integer)(vals, _startTimeIndex, _depthThreshold, getMinElev, wetFunc,
                                               arrivFunc, mapPointsWithElevBelowMaxWSP)
            End If

            ' RECESSION
            If computeRecession Then
                Dim recessFunc As Action(Of Integer, Integer) =
                    Sub(pixelIdx, time)
                        _recessionTimes(pixelIdx) = _timeRatio * (_time(time) - _arrivalStart)
                    End Sub
                ParseWindowBackward(Of Integer)(vals, _startTimeIndex, _depthThreshold, getMinElev, wetFunc,
                                                recessFunc, mapPointsWithElevBelowMaxWSP)
            End If

        Next
    End Sub

    Private Sub ComputeArrivalTime2D(ByVal twoD_Datasets As List(Of String),
                                    ByVal mps As RASGeometryMapPoints,
                                    ByVal terrain As Single(),
                                    ByVal depthThreshold As Single,
                                    ByVal timeRatio As Single,
                                    ByVal startTimeIndex As Integer,
                                    ByVal arrivalStart As Single,
                                    ByVal cache As H5ColumnCache(Of Single),
                                    ByVal indexedCache As H5IndexedCache1D(Of Integer),
                                    ByVal arrivalTimes As Single(),
                                    ByVal recessionTimes As Single(),
                                    ByVal computeArrival As Boolean,
                                    ByVal computeRecession As Boolean,
                                    Optional ByVal cacheLock As Object = Nothing)

        ' 2D - CONFIGURE ------------------------------------------------------------
        Dim _xsMinElevation As Single() = terrain
        Dim _depthThreshold As Single = depthThreshold
        Dim _timeRatio As Single = timeRatio
        Dim _arrivalStart As Single = arrivalStart
        Dim _arrivalTimes As Single() = arrivalTimes
        Dim _recessionTimes As Single() = recessionTimes

        If cacheLock Is Nothing Then cacheLock = New Object

        ' Get the times here so we don't require the unnecessary _result reference if parallizing
        ' the FC calcuation.
        Dim _time As Double() = _result.ProfileSimulationTimes

        ' Get terrain elevations for each terrain array index.
        Dim mpIdxToElev As Func(Of Integer, Single) = Function(i) _xsMinElevation(i)

        ' 2D - PARSE ------------------------------------------------------------

        Dim colIndex As Integer, rgnInfoIndex As Integer, rgnValueIndex As Integer
        For Each meshIndx In mps.AllMappedMeshIndexes
            ' Grab terrain based on meshIndex instead of 1 profile and 1 cell offset.
            Dim mesh = _d2FlowArea.Meshes(meshIndx)

            ' The 2D dataset list is indexed by mesh index, so it needs an entry for every mapped
            ' mesh.
            Dim ds = twoD_Datasets(meshIndx)

            ' Build descriptions for obtaining window data.
            Dim _saSetupDescription As String = ds & " Increasing Regions Info"
            Dim _saValueDescription As String = ds & " Increasing Regions Values"

            Dim refProfile As Single() = Nothing

            ' Ensure the 2d ws dataset is created in the cache (may have been made by the SA approach).
            SyncLock cacheLock
                If Not cache.Datasets.Contains(ds) Then
                    cache.AddDataset(ds, False)
                End If
                colIndex = cache.GetIndex(ds)
                If Not indexedCache.ValuesDatasets.Contains(_saValueDescription) Then
                    ' Create an indexed cache consisting of Windows Arrival time data.
                    indexedCache.AddDataset(_saSetupDescription, _saValueDescription)
                End If
                rgnValueIndex = indexedCache.GetValuesIndex(_saValueDescription)
                rgnInfoIndex = indexedCache.GetInfoIndex(_saSetupDescription)

                If _computeAsDeltaFromStart Then
                    ' The start index row covers the whole mesh. It is read once per mesh and
                    ' indexed by cell.
                    refProfile = _cache.GetRowCache(Of Single)(_hdfFilename).EnsureGetRow(ds, startTimeIndex)
                End If
            End SyncLock

            ' Each mapped cell carries the terrain indices inside it. They share one cell time
            ' series and window set.
            For Each mp In mps.AllMappedCells(meshIndx)

                Dim mpidx As Integer = mp.Index
                Dim regionInfo As Integer() = Nothing
                Dim regionValues As Integer()

                Dim _wtrSurfSeries As Single()

                ' Doesn't guard against inactive cells. 
                SyncLock cacheLock
                    ' The values come from the cell's column in the shared caches, so reads go
                    ' through the lock.
                    regionValues = indexedCache.Item(rgnInfoIndex, rgnValueIndex, mpidx, regionInfo)
                    _wtrSurfSeries = cache.Item(colIndex, mpidx)
                End SyncLock

                ' Get minimum terrain elevation for this cell.
                Dim minElev = mesh.Cell(mpidx).MinimumElevation

                ' Get regions
                Dim wetWindows As WindowSeries = Get2DWindows(regionInfo, regionValues, _wtrSurfSeries)

                ' We do not have to check elev bounds of any sort because we are checking the entire terrain
                ' layer for each mp.
                '---------
                ' Determine Wet Function Type.
                Dim wetFunc As Func(Of Integer, Integer, Boolean) = Nothing
                If refProfile IsNot Nothing Then
                    wetFunc = Function(pixelIdx As Integer, time As Integer)

                                  Dim refMax As Single = refProfile(mpidx)

                                  ' Use the Starting Ws elev to account for SeepingWs.
                                  Dim wsElev As Single = _wtrSurfSeries(time)

                                  ' In delta mode the cell's minimum elevation isn't used; the
                                  ' start row value for this cell takes its place. The point must
                                  ' still have threshold depth over its own terrain.
                                  If wsElev > refMax + _depthThreshold AndAlso
                                     wsElev - _xsMinElevation(pixelIdx) > _depthThreshold Then
                                      Return True
                                  Else
                                      Return False
                                  End If

                              End Function
                Else
                    wetFunc = Function(pixelIdx As Integer, time As Integer)
                                  Dim wsElev As Single = _wtrSurfSeries(time)
                                  ' Without a start reference, water must clear both the cell's
                                  ' lowest terrain and this point's terrain by the threshold.
                                  Return wsElev > minElev + _depthThreshold AndAlso
                                         wsElev - _xsMinElevation(pixelIdx) > _depthThreshold
                              End Function
                End If

                ' ARRIVAL
                If computeArrival Then
                    Dim arrivFunc As Action(Of Integer, Integer) =
                        Sub(pixelIdx, time)
                            _arrivalTimes(pixelIdx) = _timeRatio * (_time(time) - _arrivalStart)
                        End Sub
                    ParseWindowForward(Of Integer)(wetWindows, startTimeIndex, _depthThreshold, mpIdxToElev, wetFunc,
                                                   arrivFunc, mp.MapPoints)
                End If

                ' RECESSION
                If computeRecession Then
                    Dim recessFunc As Action(Of Integer, Integer) =
                        Sub(pt, time)
                            _recessionTimes(pt) = _timeRatio * (_time(time) - _arrivalStart)
                        End Sub
                    ParseWindowBackward(Of Integer)(wetWindows, startTimeIndex, _depthThreshold, mpIdxToElev, wetFunc,
                                                    recessFunc, mp.MapPoints)
                End If
            Next
        Next ' loop over mesh

    End Sub


    ''' <summary>
    ''' Builds one extrema list per row of rgnInfo. An info array with no rows gives an empty
    ''' result.
    ''' </summary>
    Private Function ParseLocalExtrema(ByVal rgnInfo As Integer(,), ByVal rgnValues As Integer()) As List(Of LocalExtrema)()
        ' Create default size.
        Dim regionArr(rgnInfo.GetLength(0) - 1) As List(Of LocalExtrema)

        For i As Integer = 0 To regionArr.Count - 1
            regionArr(i) = ParseLocalExtremaRow(rgnInfo, rgnValues, i)
        Next
        'a(row, 0) = index in values array
        'a(row, 1) = number of values in "row"
        'a(row, 2) = value of type ExtremaType
        Return regionArr
    End Function

    Private Function ParseLocalExtremaRow(ByVal rgnInfo As Integer(,), ByVal rgnValues As Integer(), ByVal row As Integer) As List(Of LocalExtrema)
        Dim extremaList As New List(Of LocalExtrema)
        ' rgnInfo(row, 0) is the offset into rgnValues, (row, 1) is the count, and (row, 2) is the
        ' type of the first extremum. Each later extremum takes the SwapType of the one before.
        Dim eType As ExtremaType = rgnInfo(row, 2)

        ' For each extrema in this row,
        For i As Integer = rgnInfo(row, 0) To rgnInfo(row, 0) + rgnInfo(row, 1) - 1
            extremaList.Add(New LocalExtrema(eType, rgnValues(i)))
            eType = eType.SwapType()
        Next 'extrema

        Return extremaList
    End Function

    Private Function ParseLocalExtremaRow(ByVal rgnInfo As Integer(), ByVal rgnValues As Integer()) As List(Of LocalExtrema)
        Dim extremaList As New List(Of LocalExtrema)
        ' Same layout as the two-dimensional version: offset, count, and the type of the first
        ' extremum.
        Dim eType As ExtremaType = rgnInfo(2)

        ' For each extrema in this row,
        For i As Integer = rgnInfo(0) To rgnInfo(0) + rgnInfo(1) - 1
            extremaList.Add(New LocalExtrema(eType, rgnValues(i)))
            eType = eType.SwapType()
        Next 'extrema

        Return extremaList
    End Function

    Private Function Get1DWindows(ByVal USXS_ID As Integer, ByVal DSXS_ID As Integer, ByVal USXS_TimeSeries As Single(), ByVal DSXS_TimeSeries As Single()) As WindowSeries

        ' Create lists of extrema objects from indexed extrema data for each crosssection at all observed timesteps in the simulation.
        ' These extremas don't have the value of the water surface elevation yet, only the time it occured at.
        Dim listUpstreamXS = _postProcessor.GetXSExtrema(USXS_ID)
        Dim listDownstreamXS = _postProcessor.GetXSExtrema(DSXS_ID)

        ' Construct a TimeSeriesExtrema object from the List of Extrema.
        ' The TimeSeriesExtrema object populates itself with LocalExtremaValue objects
        ' that contain both an Extrema and a Current Value which is obtained by finding the
        ' time-series value at the Extremas Time field.
        Dim interiorExUS As New TimeSeriesExtrema(listUpstreamXS.Count)
        Dim interiorExDS As New TimeSeriesExtrema(listDownstreamXS.Count)

        ' Each extremum's Time is an index into the time series, so the value embedded is the
        ' water surface at that step.
        For Each leftEx In listUpstreamXS
            ' Embed the value of the WaterSurfaceElevation at the given time.
            interiorExUS.Add(New LocalExtremaValue(leftEx, USXS_TimeSeries(leftEx.Time)))
        Next

        For Each rightEx In listDownstreamXS
            ' Embed the value of the WaterSurfaceElevation at the given time.
            interiorExDS.Add(New LocalExtremaValue(rightEx, DSXS_TimeSeries(rightEx.Time)))
        Next

        ' Combine the upstream and downstream extrema values per crosssection together into one object representing
        ' all wet and dry regions the crosssection experiences for the duration of the input TimeSeries.
        Return interiorExUS.Combine(interiorExDS)
    End Function

    Private Function Get2DWindows(ByVal info As Integer(), ByVal extrema As Integer(), ByVal cellTimeSeries As Single()) As WindowSeries

        ' To keep from having to check all startTime args here.
        info(0) = 0

        Dim listExtrema1D As List(Of LocalExtrema) = ParseLocalExtremaRow(info, extrema)
        Dim timeSeries As New TimeSeriesExtrema(listExtrema1D.Count)
        For Each localEx As LocalExtrema In listExtrema1D
            ' localEx.Time indexes the cell's own time series. The value stored is the water
            ' surface at that step.
            timeSeries.Add(New LocalExtremaValue(localEx, cellTimeSeries(localEx.Time)))
        Next

        Return timeSeries.ToWindowSeries
    End Function

    ''' <summary>
    ''' A single name that isn't a dataset in the file becomes Nothing. If any name in the list is
    ''' missing, the whole list is cleared.
    ''' </summary>
    Private Sub ValidateNames(ByVal filename As String,
                              ByRef name1 As String,
                              ByRef name2 As String,
                              ByRef nameList As List(Of String))

        Using hf5 As New H5Reader(filename)
            If name1 IsNot Nothing AndAlso Not hf5.ExistsAsDataset(name1) Then name1 = Nothing
            If name2 IsNot Nothing AndAlso Not hf5.ExistsAsDataset(name2) Then name2 = Nothing

            If nameList IsNot Nothing Then
                Dim problems As Boolean = False
                For Each nm In nameList
                    If Not hf5.ExistsAsDataset(nm) Then problems = True
                Next

                If problems Then nameList.Clear()
            End If
        End Using

    End Sub

    Private Sub ParseWindowForward(Of T)(ByVal series As WindowSeries,
                                         ByVal startTimeIndex As Integer,
                                         ByVal depthThreshold As Single,
                                         ByVal getElev As Func(Of T, Single),
                                         ByVal isPixelWet As Func(Of T, Integer, Boolean),
                                         ByVal writeValue As Action(Of T, Integer),
                                         ByVal items As IEnumerable(Of T))

        ' Find the first window whose upper limit is greater than or equal to minimum elevation.
        ' If the start of the window is less than the min elevation, handle the case alone.
        ' Otherwise, use binary search within the window to find the first time that breaches terrain.
        System.Threading.Tasks.Parallel.ForEach(items,
                         Sub(pixel)

                             ' Get the value that is used to determine the flooding extents of that pixel,
                             ' usually the terrain height.
                             Dim pixelHeight As Single = getElev(pixel)
                             ' Items whose elevation is -9999 have no terrain and keep their
                             ' initial -9999 result.
                             If pixelHeight = -9999.0F Then Exit Sub

                             ' "time" is equal to offset readindex + timeFraction
                             For Each win In series.Windows

                                 ' Entire following batch of windows at higher elevations will be part of this
                                 ' flood and wet the mp at the same instant.
                                 If win.StopTime >= startTimeIndex Then
                                     ' Maximum value of StartTime and startTimeIndex.
                                     Dim startTime As Integer = System.Math.Max(win.StartTime, startTimeIndex)

                                     ' Within a decreasing window the water is highest at its
                                     ' first slot. If the point is dry there, it is dry for the
                                     ' whole window.
                                     If win.Slope = Slope.Decreasing Then

                                         ' The value of the window is always at StartTime.
                                         ' Return out of all frames if the pixel is wet at the start of the window.
                                         If isPixelWet(pixel, startTime) Then
                                             ' First time increment that flooded pt.
                                             writeValue(pixel, startTime)
                                             Return
                                         Else
                                             Continue For
                                         End If

                                     ElseIf win.Slope = ArrivalTime.Slope.Increasing Then

                                         ' Obvious - completely below obs.
                                         If win.MaxValue < pixelHeight + depthThreshold Then

                                             Continue For

                                         Else
                                             'The beginning of a significant inc is known.
                                             If isPixelWet(pixel, startTime) Then
                                                 writeValue(pixel, startTime)
                                                 Return

                                             ElseIf isPixelWet(pixel, startTime + 1) Then
                                                 writeValue(pixel, startTime + 1)
                                                 Return
                                                 '===============================================================
                                                 '===== Find first flooded time slot via binary search. =====
                                                 '===============================================================
                                             Else
                                                 ' Needs to start on a dry time slot and end on a wet time slot.
                                                 ' Note proper behavior can be expected to both startup transients and
                                                 ' noise (increase/decrease/increase) even though it assumes monotonic
                                                 ' rise or fall for each window.
                                                 ' The assumption that 'increases' are in fact increases fail during noise
                                                 ' while the noise would reset the extrema during display, it doesn't
                                                 ' here so fine discretization of the arrival time is troublesome unless
                                                 ' the data is behaved. (Simple increase/decrease is the known case as shown above)
                                                 Dim floodCheckLow As Integer = startTime
                                                 Dim floodCheckHigh As Integer = win.StopTime

                                                 ' The depth test here is the full wet test, which
                                                 ' can still fail at the window's peak, for example
                                                 ' behind a levee or below the start level in delta
                                                 ' mode. Then this window can't supply the arrival.
                                                 If isPixelWet(pixel, win.StopTime) Then

                                                     ' Bisection keeps floodCheckLow and floodCheckLow +
                                                     ' 1 dry and floodCheckHigh wet. Both bounds start
                                                     ' that way, and the low bound only moves to a
                                                     ' midpoint whose next slot tested dry. So the gap
                                                     ' stays at least 2, and a gap of 2 ends with the
                                                     ' midpoint dry and the next slot wet, which writes
                                                     ' the answer.
                                                     Do

                                                         ' CInt rounds halves to even, so (3 + 6) / 2 = 4.5
                                                         ' gives 4 and (4 + 7) / 2 = 5.5 gives 6. While the
                                                         ' bounds are at least 2 apart, the midpoint always
                                                         ' falls strictly between them.
                                                         Dim midPt = CInt((floodCheckLow + floodCheckHigh) / 2.0)

                                                         If midPt = floodCheckLow OrElse midPt = floodCheckHigh Then
                                                             Exit Do
                                                         End If

                                                         Dim midWet = isPixelWet(pixel, midPt)
                                                         Dim highWet = isPixelWet(pixel, midPt + 1)
                                                         'If the midpoint is dry and the next time is flooded...
                                                         If Not midWet Then
                                                             If highWet Then
                                                                 writeValue(pixel, midPt + 1)

                                                                 ' We are done with the entire decision, return the result.
                                                                 Return
                                                             End If
                                                         End If

                                                         If Not midWet Then
                                                             ' If midpoint is dry, then start at midpoint.
                                                             floodCheckLow = midPt

                                                         ElseIf midWet Then
                                                             ' If midpoint is wet, move the upper bound back to it.
                                                             ' All checks in this loop are contigious points.
                                                             floodCheckHigh = midPt

                                                         Else
                                                             Throw New NotImplementedException
                                                         End If
                                                     Loop

                                                 Else
                                                     ' We're already beyond this window
                                                     Continue For
                                                 End If

                                             End If

                                         End If

                                     ElseIf win.Slope = ArrivalTime.Slope.Indeterminate Then
                                         ' Incdec or decinc (left-side noise)
                                         ' fill will occrur in next frame.
                                         If win.MaxValue < pixelHeight + depthThreshold Then Continue For

                                         Dim chgFound As Boolean = False
                                         ' Indeterminate windows aren't monotonic, so each slot is
                                         ' scanned in order instead of bisected.
                                         For timeIdx = startTime To win.StopTime

                                             ' Test "noisy" window times and exit if a wet time is found
                                             ' -- this noise must be within 1 time unit of the beginning
                                             ' of the window (that changes from a dec to an inc).
                                             If isPixelWet(pixel, timeIdx) Then
                                                 writeValue(pixel, timeIdx)
                                                 chgFound = True
                                                 Exit For
                                             End If
                                         Next

                                         If Not chgFound Then
                                             Continue For
                                         Else
                                             Return
                                         End If

                                     Else
                                         Throw New Exception("Slope type unrecognized.")
                                     End If

                                 End If
                             Next

                         End Sub)
    End Sub

    ''' <summary>
    ''' Finds each item's last wet time, working through windows from latest to earliest. It uses
    ''' the same wet test, elevation and threshold as the forward parse.
    ''' </summary>
    Private Sub ParseWindowBackward(Of T)(ByVal series As WindowSeries,
                                          ByVal startTimeIndex As Integer,
                                          ByVal depthThreshold As Single,
                                          ByVal getElev As Func(Of T, Single),
                                          ByVal isPixelWet As Func(Of T, Integer, Boolean),
                                          ByVal writeValue As Action(Of T, Integer),
                                          ByVal items As IEnumerable(Of T))

        System.Threading.Tasks.Parallel.ForEach(items,
                     Sub(pixel)

                         Dim pixelHeight As Single = getElev(pixel)
                         ' Items without terrain keep their initial -9999.
                         If pixelHeight = -9999.0F Then Exit Sub

                         ' "time" is equal to offset readindex + timeFraction
                         For Each win In series.Windows.AsEnumerable.Reverse

                             ' This test comes before the start index test, so windows are taken
                             ' from the latest backwards and the first one still wet at its
                             ' StopTime supplies the value, even if it ends before the start
                             ' index.
                             If isPixelWet(pixel, win.StopTime) Then
                                 ' Flooded at the top.
                                 writeValue(pixel, win.StopTime)
                                 Return
                             End If

                             ' Don't update until we hit a time > start time.
                             If win.StopTime >= startTimeIndex Then
                                 ' The search inside a window never goes earlier than the start
                                 ' index.
                                 Dim startTime As Integer = System.Math.Max(win.StartTime, startTimeIndex)

                                 If win.Slope = Slope.Decreasing Then

                                     ' Obvious - completely below obs.
                                     If win.MaxValue < pixelHeight + depthThreshold Then

                                         Continue For

                                     ElseIf Not isPixelWet(pixel, startTime) Then

                                         Continue For

                                     Else
                                         If isPixelWet(pixel, win.StopTime) Then
                                             writeValue(pixel, win.StopTime)
                                             Return

                                         ElseIf isPixelWet(pixel, win.StopTime - 1) Then
                                             writeValue(pixel, win.StopTime - 1)
                                             Return

                                         Else
                                             ' Needs to start on a wet time slot and end on a dry time slot.
                                             ' Note proper behavior can be expected to both startup transients and
                                             ' noise (increase/decrease/increase) even though it assumes monotonic
                                             ' rise or fall for each windo
                                             Dim floodCheckLow As Integer = startTime
                                             Dim floodCheckHigh As Integer = win.StopTime

                                             ' Bisection keeps floodCheckLow wet and
                                             ' floodCheckHigh dry. The start slot is known wet
                                             ' from the test above and the stop slot is known dry,
                                             ' so the first dry slot lies between them.
                                             Do

                                                 Dim midPt = CInt((floodCheckLow + floodCheckHigh) / 2.0)

                                                 If midPt = floodCheckLow OrElse midPt = floodCheckHigh Then
                                                     Exit Do
                                                 End If

                                                 Dim midWet = isPixelWet(pixel, midPt)
                                                 Dim highWet = isPixelWet(pixel, midPt + 1)
                                                 'If the midpoint is flooded and the next time is dry...
                                                 If midWet Then
                                                     If Not highWet Then
                                                         writeValue(pixel, midPt)

                                                         ' We are done with the entire decision, return the result.
                                                         Return
                                                     End If
                                                 End If

                                                 If Not midWet Then
                                                     ' If midpoint is dry, then end at midpoint.
                                                     floodCheckHigh = midPt

                                                 ElseIf midWet Then
                                                     ' If midpoint is wet, move LB forward.
                                                     ' All checks in this loop are contigious points.
                                                     floodCheckLow = midPt

                                                 Else
                                                     Throw New NotImplementedException
                                                 End If
                                             Loop
                                             writeValue(pixel, floodCheckLow)
                                             Return

                                         End If

                                     End If

                                 ElseIf win.Slope = ArrivalTime.Slope.Increasing Then

                                     ' A rising window is highest at its StopTime, so the point is
                                     ' either wet there or dry across the whole window.
                                     If Not isPixelWet(pixel, win.StopTime) Then
                                         Continue For
                                     End If
                                     writeValue(pixel, win.StopTime)
                                     Return

                                 ElseIf win.Slope = ArrivalTime.Slope.Indeterminate Then
                                     ' Incdec or decinc (left-side noise)
                                     ' fill will occrur in next frame.
                                     If win.MaxValue < pixelHeight + depthThreshold Then Continue For

                                     Dim chgFound As Boolean = False
                                     ' The scan runs from the window's end back to the start slot,
                                     ' so the latest wet slot is found first.
                                     For t2 = win.StopTime To startTime Step -1

                                         If isPixelWet(pixel, t2) Then
                                             writeValue(pixel, t2)
                                             chgFound = True
                                             Exit For
                                         End If
                                     Next 't2
                                     If Not chgFound Then
                                         Continue For
                                     Else
                                         Return
                                     End If

                                 Else
                                     Throw New Exception("Slope type unrecognized.")
                                 End If
                                 ' End win.start<end
                             End If
                             ' End if inside range
                         Next

                     End Sub)
    End Sub

End Class
End Namespace
