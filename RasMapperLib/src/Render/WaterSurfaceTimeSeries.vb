' Builds a water-surface time series for every map point from a RAS results file. It merges values
' from three sources: 1D cross-section interpolation, storage areas and 2D mesh cells. Compute
' reads each needed dataset through a shared column cache on the calling thread and starts one
' task per source. It waits for all the tasks, then optionally blanks time steps where the terrain
' is above the water. TimeSeriesInitialize is given -9999 as the fill value, and each source
' writes only the map-point rows it maps, so a point is changed only by a source that covers it.
Imports H5Assist
Imports RasMapperLib.ArrivalTime
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh
Imports RasMapperLib.Utility

Namespace Render
Public Class WaterSurfaceTimeSeries
    Inherits Renderer

    ''' <summary>
    ''' Dataset names for the water-surface results; the constructor validates them against the
    ''' post-process file.
    ''' </summary>
    Private _wsNames As Names
    ''' <summary>
    ''' Column cache over the post-process file, shared by every read in this class.
    ''' </summary>
    Private _colCache As H5ColumnCache(Of Single)

    ''' <summary>
    ''' Builds a renderer for a single computation. waterSurfaces is ByRef so the array prepared
    ''' inside Compute reaches the caller.
    ''' </summary>
    Public Shared Sub Compute(ByVal res As RASResults, ByVal mps As RASGeometryMapPoints, ByRef waterSurfaces As Single()(), Optional cache As CacheCollection = Nothing, Optional ByVal clipTerrain As Single() = Nothing)
        Dim wsTimeSeries As New WaterSurfaceTimeSeries(res, cache)
        Call wsTimeSeries.Compute(mps, waterSurfaces, clipTerrain)
    End Sub

    Public Sub New(ByVal res As RASResults, Optional cache As CacheCollection = Nothing)
        MyBase.New(res, cache, False, True)

        ' Validate is given the same post-process file that the column cache below reads from.
        _wsNames = GetWaterSurfaceDatasetNames()
        _wsNames.Validate(_postProcessFilename)

        _colCache = _cache.GetColumnCache(Of Single)(_postProcessFilename)
    End Sub

    Public Sub Compute(ByVal mps As RASGeometryMapPoints, ByRef waterSurfaces As Single()(), Optional ByVal clipTerrain As Single() = Nothing)
        ' waterSurfaces holds one row per map point and one column per time step. nt is read from
        ' row 0, so the code relies on at least one map point.
        TimeSeriesInitialize(mps, -9999, waterSurfaces)
        Dim nt As Integer = waterSurfaces(0).Length

        'Read the needed water surfaces for 1D, SA and 2D
        Dim name1D As String = Nothing  'The dataset name for 1D
        Dim nameSA As String = Nothing
        Dim name2D As List(Of String) = Nothing

        ' Only index 0 of each name set is requested. A missing 1D or SA name stays Nothing, and a
        ' missing 2D list stays Nothing or empty, which skips that source below.
        _wsNames.Get1D(0, name1D, 0)
        _wsNames.GetSA(0, nameSA, 0)
        _wsNames.Get2D(0, name2D, 0)

        Dim tasks As New List(Of Task)()

        ' The lambdas cannot capture a ByRef parameter in Visual Basic, so the tasks and the clip
        ' loop use this local reference to the same array.
        Dim wsAll As Single()() = waterSurfaces
        If Not String.IsNullOrEmpty(name1D) AndAlso mps.MappedXSISs.Count > 0 Then
            ' The dataset is read before the task starts, so only the interpolation runs in the
            ' background. The result is keyed by cross-section ID.
            Dim xst As Dictionary(Of Integer, Single()) = ReadMappedXSTimeseries(mps, name1D, _colCache)
            tasks.Add(Task.Factory.StartNew(Sub() ComputeWaterSurfaceInternal1DTimeSeries(xst, mps, wsAll)))
        End If

        If Not String.IsNullOrEmpty(nameSA) AndAlso mps.MappedSAs.Count > 0 Then
            ' Keyed by storage-area ID; the SA task then copies each area's series to its points.
            Dim sa As Dictionary(Of Integer, Single()) = ReadMappedSATimeseries(mps, nameSA, _colCache)
            tasks.Add(Task.Factory.StartNew(Sub() ComputeWaterSurfaceInternalSATimeSeries(sa, mps, wsAll)))
        End If

        If Not name2D.IsNullOrEmpty AndAlso mps.HasMapped2DCells Then
            ' Returns cell series keyed first by mesh index and then by cell index, including
            ' connected cells as well as mapped ones.
            Dim meshCellValues As Dictionary(Of Integer, Dictionary(Of Integer, Single())) = ReadMappedAndConnected2DCellTimeseries(mps, name2D, _colCache)
            tasks.Add(Task.Factory.StartNew(Sub() ComputeWaterSurfaceInternal2DTimeSeries(meshCellValues, mps, wsAll)))

        End If

        'Wait for 1D/2D dataset loading and computation threads to end
        Task.WaitAll(tasks.ToArray())

        ' clipTerrain is indexed by map point. A -9999 terrain value, or water less than
        ' MinWSPlotTolerance above the terrain, turns that time step to -9999. For example, if the
        ' tolerance were 0.01, terrain 100 would blank a surface of 100.005.
        If Not clipTerrain Is Nothing Then
            'Fail cells where terrain is above water surface...
            Utility.Parallel.SmartFor(wsAll.Count, Sub(start, finish)
                                                       For iMP = start To finish
                                                           Dim wsMP = wsAll(iMP)
                                                           For iT = 0 To nt - 1
                                                               If clipTerrain(iMP) = -9999 OrElse wsMP(iT) < clipTerrain(iMP) + MinWSPlotTolerance Then
                                                                   wsMP(iT) = -9999
                                                               End If
                                                           Next
                                                       Next
                                                   End Sub, 4000)

        End If
    End Sub

    ''' <summary>
    ''' Interpolates each mapped cross-section interpolation surface between its upstream and
    ''' downstream cross sections, running the surfaces in parallel. Each map point gets one value
    ''' per time step.
    ''' </summary>
    Private Sub ComputeWaterSurfaceInternal1DTimeSeries(ByVal xsWaterSurfaces As Dictionary(Of Integer, Single()), ByVal mps As RASGeometryMapPoints, ByVal waterSurfaces As Single()())
        Dim nt As Integer = waterSurfaces(0).Length
        System.Threading.Tasks.Parallel.ForEach(mps.MappedXSISs, Sub(interpSurface)
                                              Dim xsisID As Integer = interpSurface.ID
                                              ' Both bounding cross-section IDs must be keys of
                                              ' xsWaterSurfaces, or the dictionary lookup throws.
                                              Dim upstreamXS As Integer = _XSIS.GetUpstreamXSID(xsisID)
                                              Dim downstreamXS As Integer = _XSIS.GetDownstreamXSID(xsisID)
                                              Dim wsTimeseriesUs As Single() = xsWaterSurfaces(upstreamXS)
                                              Dim wsTimeseriesDs As Single() = xsWaterSurfaces(downstreamXS)
                                              For t = 0 To nt - 1
                                                  Dim wsU As Single = wsTimeseriesUs(t)
                                                  Dim wsD As Single = wsTimeseriesDs(t)

                                                  ' The levee properties do not depend on t, but they
                                                  ' are fetched again at every time step.
                                                  Dim usLeveeProperties As LeveeProperties = _XS.GetLeveeProperties(upstreamXS)
                                                  Dim dsLeveeProperties As LeveeProperties = _XS.GetLeveeProperties(downstreamXS)

                                                  ' The left flag is set only when both bounding
                                                  ' sections have a left levee and that levee is
                                                  ' higher than the water at both ends. Map points on
                                                  ' the land side of the levee are then skipped for
                                                  ' this step and keep their earlier value.
                                                  Dim lLeveeFailed As Boolean = False
                                                  If usLeveeProperties.LeftExists AndAlso
                                                    dsLeveeProperties.LeftExists AndAlso
                                                    usLeveeProperties.LeftElevation > wsU AndAlso
                                                    dsLeveeProperties.LeftElevation > wsD Then

                                                      lLeveeFailed = True
                                                  End If

                                                  Dim rLeveeFailed As Boolean = False
                                                  If usLeveeProperties.RightExists AndAlso
                                                    dsLeveeProperties.RightExists AndAlso
                                                    usLeveeProperties.RightElevation > wsU AndAlso
                                                    dsLeveeProperties.RightElevation > wsD Then

                                                      rLeveeFailed = True
                                                  End If
                                                  For Each pt In interpSurface.MapPoints
                                                      ' pt.Z is the upstream weight. For example, Z 0.25
                                                      ' with wsU 10 and wsD 6 gives 10*0.25 + 6*0.75 = 7.
                                                      Dim zds As Single = 1 - pt.Z
                                                      Dim interpZ As Single = wsU * pt.Z + wsD * zds

                                                      If lLeveeFailed Then
                                                          ' The levee station is interpolated with the same
                                                          ' weight. Points whose station M is smaller than it,
                                                          ' left of the levee, are skipped.
                                                          Dim lLeveeM As Double = usLeveeProperties.LeftM * pt.Z + dsLeveeProperties.LeftM * zds

                                                          If pt.M < lLeveeM Then
                                                              Continue For
                                                          End If
                                                      End If

                                                      If rLeveeFailed Then
                                                          ' Mirrors the left side: points with M greater than
                                                          ' the interpolated right levee station are skipped.
                                                          Dim rLeveeM As Double = usLeveeProperties.RightM * pt.Z + dsLeveeProperties.RightM * zds
                                                          If pt.M > rLeveeM Then
                                                              Continue For
                                                          End If
                                                      End If

                                                      waterSurfaces(pt.Index)(t) = interpZ
                                                  Next
                                              Next
                                          End Sub)
    End Sub

    ''' <summary>
    ''' Copies each mapped storage area's whole series into every map point of that area. The same
    ''' series goes to every time step of each point.
    ''' </summary>
    Private Sub ComputeWaterSurfaceInternalSATimeSeries(ByVal saWaterSurfaces As Dictionary(Of Integer, Single()), ByVal mps As RASGeometryMapPoints, ByVal waterSurfaces As Single()())
        Dim wsFirst As KeyValuePair(Of Integer, Single()) = saWaterSurfaces.ElementAt(0)
        Dim nt As Integer = wsFirst.Value.Length
        For Each saMap In mps.MappedSAs
            ' saMap.ID must be a key of saWaterSurfaces, or the lookup throws.
            Dim wsts As Single() = saWaterSurfaces(saMap.ID)
            For Each mpID In saMap.MapPoints
                ' BlockCopy counts bytes, so the length is 4 bytes per Single. For example, a
                ' 100-step series copies 400 bytes, and the map-point row must be at least that
                ' long.
                Buffer.BlockCopy(wsts, 0, waterSurfaces(mpID), 0, 4 * wsts.Count)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs once per mesh. Flat-mapped cells give their cell water surface to their points, in
    ''' parallel over cells. Sloping-mapped cells do the same in AsComputed render mode. Otherwise
    ''' sloping-mapped cells derive point values from face-point surfaces, one time step at a time.
    ''' </summary>
    Private Sub ComputeWaterSurfaceInternal2DTimeSeries(ByVal meshCellWaterSurfaces As Dictionary(Of Integer, Dictionary(Of Integer, Single())), ByVal mps As RASGeometryMapPoints, ByVal waterSurfaces As Single()())
        Dim nt As Integer = waterSurfaces(0).Length

        For Each meshPair In mps.JoinedMappedMeshes()
            Dim mshIdx As Integer = meshPair.Key
            Dim flatMap As FlatMeshMap = meshPair.Value.Item1
            Dim slopeMap As SlopingMeshMap = meshPair.Value.Item2
            Dim mesh As MeshFV2D = _d2FlowArea.Meshes(mshIdx)
            ' Series for this mesh, keyed by cell index. Every mapped cell index must be present.
            Dim polyCellWS As Dictionary(Of Integer, Single()) = meshCellWaterSurfaces(mshIdx)

            If Not flatMap Is Nothing AndAlso flatMap.Cells.Count > 0 Then
                System.Threading.Tasks.Parallel.ForEach(flatMap.Cells, Sub(mapCell)
                                                    Dim wsCell As Single() = polyCellWS(mapCell.Index)
                                                    For iT = 0 To nt - 1
                                                        Dim ws As Single = wsCell(iT)

                                                        'First and foremost, we must ensure that the water surface is above the minimum elevation of the cell, 
                                                        'regardless of the cell being partially or fully wet.  This is simply to catch instances were a cell is indicated as 
                                                        'wet from RAS 4.1 flow data, but the water surface is actually below the minimum elevation of the cell.  
                                                        'In this case, the precipitation volume would end up being zero.
                                                        If ws > mesh.Cell(mapCell.Index).MinimumElevation Then
                                                            ' Time steps that fail the minimum-elevation test
                                                            ' are not written, so those points keep their
                                                            ' previous value.
                                                            For Each mpID In mapCell.MapPoints
                                                                waterSurfaces(mpID)(iT) = ws
                                                            Next
                                                        End If
                                                    Next
                                                End Sub)
            End If

            If Not slopeMap Is Nothing AndAlso slopeMap.Cells.Count > 0 Then
                ' In AsComputed mode the sloping cells are painted flat, like flat cells. Their
                ' MapPoints are objects, so Index selects the row.
                If SharedData.CellRenderMode = SharedData.CellRenderMethod.AsComputed Then
                    System.Threading.Tasks.Parallel.ForEach(slopeMap.Cells, Sub(mapCell)
                                                         Dim wsCell As Single() = polyCellWS(mapCell.Index)
                                                         For iT = 0 To nt - 1
                                                             Dim ws As Single = wsCell(iT)

                                                             'First and foremost, we must ensure that the water surface is above the minimum elevation of the cell, 
                                                             'regardless of the cell being partially or fully wet.  This is simply to catch instances were a cell is indicated as 
                                                             'wet from RAS 4.1 flow data, but the water surface is actually below the minimum elevation of the cell.  
                                                             'In this case, the precipitation volume would end up being zero.
                                                             If ws > mesh.Cell(mapCell.Index).MinimumElevation Then
                                                                 For Each mpID In mapCell.MapPoints.Select(Function(pa) pa.Index)
                                                                     waterSurfaces(mpID)(iT) = ws
                                                                 Next
                                                             End If
                                                         Next
                                                     End Sub)
                Else

                    'Else, compute it using the sloping mesh faces...
                    Dim polyCellWSTransposed(mesh.CellCount - 1) As Single
                    ' These buffers are reused across time steps. The transposed array holds one
                    ' value per cell for the current step, and cells absent from polyCellWS stay
                    ' 0.
                    Dim polyFaceValues(mesh.FaceCount - 1) As FaceValues
                    Dim faceBlockWSFP(mesh.FacePointCount - 1)() As Single                           'Facepoint wse arrays
                    ' Sized by the number of map points, so it is indexed by map-point index, like
                    ' waterSurfaces.
                    Dim polyFromFPWS(waterSurfaces.Length - 1) As Single                            'The result of the cell calc from facepoints.

                    ' This branch runs the time steps sequentially because the buffers above are
                    ' shared between steps.
                    For t = 0 To nt - 1
                        For Each ts In polyCellWS
                            ' Gathers column t of every cell series into one per-cell array, which
                            ' is the layout the sloping computation takes.
                            polyCellWSTransposed(ts.Key) = ts.Value(t)
                        Next

                        ' Resetting to -9999 each step keeps the previous step's values out of
                        ' points that the face-point computation does not set.
                        Utility.Math.ArraySetAll(polyFromFPWS, -9999)
                        ' First the face-point surfaces for this step are computed from the cell
                        ' surfaces. ComputeFromFacepointValues then fills polyFromFPWS with
                        ' per-map-point values, using the cell surfaces as well.
                        SlopingFactors.ComputeSlopingWSFPValues(_d2FlowArea, slopeMap, polyCellWSTransposed, polyFaceValues, faceBlockWSFP)
                        ComputeFromFacepointValues(slopeMap, faceBlockWSFP, polyFromFPWS, Nothing, polyCellWSTransposed)

                        For Each slopeMapCell In slopeMap.Cells
                            For Each mapPt In slopeMapCell.MapPoints
                                ' Every sloping-mapped point is overwritten, so a -9999 left by
                                ' the face-point step replaces whatever the point held.
                                waterSurfaces(mapPt.Index)(t) = polyFromFPWS(mapPt.Index)
                            Next
                        Next
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when no 2D dataset names exist. meshIdx indexes the name list directly, so
    ''' it must lie within it.
    ''' </summary>
    Public Function Read2DCellTimeseries(ByVal meshIdx As Integer, ByVal cells As List(Of Integer)) As Dictionary(Of Integer, Single())
        Dim name2D As List(Of String) = Nothing
        _wsNames.Get2D(0, name2D, 0)

        If name2D.IsNullOrEmpty Then
            Return Nothing
        End If

        Return Read2DColumns(cells, name2D(meshIdx), _colCache)
    End Function

    Public Function Read2DCellTimeseries(ByVal meshIdx As Integer, ByVal cell As Integer) As Single()
        ' Wraps the single cell in a list and reuses the list overload. results(cell) throws if
        ' the returned dictionary lacks that key.
        Dim results = Read2DCellTimeseries(meshIdx, New Integer() {cell}.ToList())
        If results Is Nothing Then
            Return Nothing
        End If
        Return results(cell)
    End Function

End Class
End Namespace
