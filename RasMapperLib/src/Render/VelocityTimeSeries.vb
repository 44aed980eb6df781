' Builds velocity magnitude and X/Y component time series for every map point from hydraulic
' results, one column per output time. The constructor resolves and validates the velocity, flow
' and water surface dataset names. It also builds a column cache and a depth time series helper.
' Compute fills all outputs with -9999 and computes depths first. It then runs a 1D cross-section
' task and a 2D mesh task side by side, both writing into the same output arrays. Depths are
' computed first because both tasks only assign velocities where the interpolated depth is wet.
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh


Namespace Render
Public Class VelocityTimeSeries
    Inherits Renderer

    ''' <summary>
    ''' Dataset name sets resolved once in the constructor; index 0 of each is read by Compute and
    ''' Read2DFaceTimeseries.
    ''' </summary>
    Private ReadOnly _velNames As Names
    Private ReadOnly _wsNames As Names
    Private ReadOnly _flowNames As Names
    ''' <summary>
    ''' Depth helper built from the same results. Compute runs it before any velocity work so
    ''' clipDepths is filled.
    ''' </summary>
    Private ReadOnly _dts As DepthTimeSeries
    ''' <summary>
    ''' Column cache for the post-process file, shared by every time series read in this class.
    ''' </summary>
    Private ReadOnly _colCache As H5Assist.Caching.H5ColumnCache(Of Single)

    ''' <summary>
    ''' Convenience entry point that builds a fresh instance, and so re-resolves and re-validates
    ''' the dataset names, on every call.
    ''' </summary>
    Public Shared Sub Compute(ByVal res As RASResults _
                              , ByVal mps As RASGeometryMapPoints _
                              , ByVal terrain As Single() _
                              , ByRef outVelocityMag As Single()() _
                              , ByRef outVelocityX As Single()() _
                              , ByRef outVelocityY As Single()() _
                              , Optional cache As H5Assist.Caching.CacheCollection = Nothing _
                              , Optional ByRef outDepths As Single()() = Nothing)
        ' The caller's cache collection is passed through so repeated calls can reuse cached
        ' columns.
        Dim vts As VelocityTimeSeries = New VelocityTimeSeries(res, cache)
        vts.Compute(mps, terrain, outVelocityMag, outVelocityX, outVelocityY, outDepths)
    End Sub

    Public Sub New(ByVal res As RASResults, Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
        MyBase.New(res, cache, True, True)
        ' Fills the three Names fields by reference; they must be set before the Validate calls
        ' below.
        GetVelocityDatasetNames(_velNames, _flowNames, _wsNames)
        _velNames.Validate(_postProcessFilename)
        _flowNames.Validate(_postProcessFilename)
        _wsNames.Validate(_postProcessFilename)
        ' Taken from the base class cache for the post-process file that the names were validated
        ' against.
        _colCache = _cache.GetColumnCache(Of Single)(_postProcessFilename)

        ' Receives the original cache argument rather than _cache.
        _dts = New DepthTimeSeries(_result, cache)
    End Sub

    ''' <summary>
    ''' Outputs are jagged arrays indexed [point][time]; every slot starts at -9999 and keeps it
    ''' where a point is dry, unmapped or below tolerance.
    ''' </summary>
    Public Sub Compute(ByVal mps As RASGeometryMapPoints _
                       , ByVal terrain As Single() _
                       , ByRef outVelocityMag As Single()() _
                       , ByRef outVelocityX As Single()() _
                       , ByRef outVelocityY As Single()() _
                       , Optional ByRef outDepths As Single()() = Nothing)
        'All 1D computation based on cross sections and interpolated since scalar (horizontally near constant water surface assumption)
        'Additional post-processing of 1D results needed for flat region computations.

        'All 2D computation is based on tin based horizontal water surface assumption.
        'Computing the velocity at a cell center adds up the fluxes from each face of the cell, not from a tin based face velocity. This way we preserve the velocity field from the 2D hydraulic solver.
        'This will result in what looks like an inconsistency at the boundary between 2D cells in that we will have far-face jumps between velocities in neighboring cells based on their low flow depth (which cleverly, conveniently, and truly amazingly cancels out).
        'However, this is EXACTLY computationally what the 2D solver did in the first place. No interpolation involved ever. GENIUS.

        TimeSeriesInitialize(mps, -9999.0F, outVelocityMag)
        ' Magnitude is initialized on the line above; the three arrays share the same shape so a
        ' point index and time index address all of them.
        TimeSeriesInitialize(mps, -9999.0F, outVelocityX)
        TimeSeriesInitialize(mps, -9999.0F, outVelocityY)

        Dim wsname As String = Nothing
        Dim flowname As String = Nothing
        Dim velocityNames As List(Of String) = Nothing
        Dim cellWaterSurfacesNames As List(Of String) = Nothing


        ' Only the first entry of each name set is used; the 2D names form a list with one dataset
        ' per mesh.
        _velNames.Get2D(0, velocityNames)
        _flowNames.Get1D(0, flowname)
        _wsNames.Get1D(0, wsname)
        _wsNames.Get2D(0, cellWaterSurfacesNames)

        ' Must run before the tasks start, since both tasks read outDepths to decide which points
        ' get a velocity.
        _dts.Compute(mps, terrain, outDepths)

        Dim cells As New List(Of Task)

        ' ByRef parameters cannot be captured by the lambdas below, so plain local copies of the
        ' array references are made; writes through them still reach the caller's arrays.
        Dim localDEPTH As Single()() = outDepths 'Interpolated

        Dim localVELMag As Single()() = outVelocityMag
        Dim localVELX As Single()() = outVelocityX
        Dim localVELY As Single()() = outVelocityY

        ' The 1D branch runs only when both flow and water surface datasets exist and the map has
        ' interpolated cross-section surfaces.
        If flowname IsNot Nothing AndAlso wsname IsNot Nothing AndAlso mps.MappedXSISs.Count > 0 Then

            ' Both dictionaries are keyed by cross-section ID and hold one value per time step.
            Dim flows As Dictionary(Of Integer, Single()) = ReadMappedXSTimeseries(mps, flowname, _colCache)
            Dim waterSurfaces As Dictionary(Of Integer, Single()) = ReadMappedXSTimeseries(mps, wsname, _colCache)

            cells.Add(Task.Factory.StartNew(Sub() ComputeVelocityInternal1DTimeSeries(flows, waterSurfaces, mps, localDEPTH, localVELMag, localVELX, localVELY)))

        End If

        ' The 2D branch needs face velocity names, cell water surface names and at least one
        ' mapped 2D cell.
        If Not IsNullOrEmpty(velocityNames) _
            AndAlso Not IsNullOrEmpty(cellWaterSurfacesNames) _
            AndAlso mps.HasMapped2DCells Then

            ' Read on the calling thread before the task starts, keyed first by mesh index and
            ' then by face or cell index.
            Dim areaFaceVelocityTimeSeries As Dictionary(Of Integer, Dictionary(Of Integer, Single())) = ReadMappedAndConnected2DFaceTimeseries(mps, velocityNames, _colCache)
            Dim areaCellWSELTimeSeries As Dictionary(Of Integer, Dictionary(Of Integer, Single())) = ReadMappedAndConnected2DCellTimeseries(mps, cellWaterSurfacesNames, _colCache)

            cells.Add(Task.Factory.StartNew(Sub() ComputeVelocityInternal2DTimeSeries(areaFaceVelocityTimeSeries, areaCellWSELTimeSeries, mps, localDEPTH, localVELMag, localVELX, localVELY)))

        End If

        ' Blocks until both branches finish; a failure in either surfaces here as an
        ' AggregateException.
        Task.WaitAll(cells.ToArray)
    End Sub

    Private Sub ComputeVelocityInternal1DTimeSeries(ByVal crossSectionFlows As Dictionary(Of Integer, Single()) _
                                                    , ByVal crossSectionWaterSurfaces As Dictionary(Of Integer, Single()) _
                                                    , ByVal mps As RASGeometryMapPoints _
                                                    , ByVal clipDepths As Single()() _
                                                    , ByVal velMag As Single()() _
                                                    , ByVal velX As Single()() _
                                                    , ByVal velY As Single()())

        ' The time count comes from the first point's series, so at least one map point is
        ' required.
        Dim numTimes As Integer = velMag(0).Length

        ' Surfaces are processed in parallel; each iteration writes only the map points of its own
        ' surface.
        System.Threading.Tasks.Parallel.ForEach(mps.MappedXSISs, _
                                                Sub(interpSurf As MappedXSIS)
                                                    ' Typically face properties for each cross section that are located on the boundary of two or more maps
                                                    ' are stored in the cross section IDs for the given interpolated surface.  These array indices are not
                                                    ' shared with other interp surfaces.  Property arrays for interpolated surfaces are indexed in the same
                                                    ' way that points are indexed.  0-based.
                                                    Dim computer1d As New VelocityComputer1D(_flowDistribution, _XS, _XSIS)
                                                    ' The bounding cross sections must both be present
                                                    ' in the dictionaries read in Compute, or the
                                                    ' lookups below throw.
                                                    Dim upID As Integer = _XSIS.GetUpstreamXSID(interpSurf.ID)
                                                    Dim downID As Integer = _XSIS.GetDownstreamXSID(interpSurf.ID)

                                                    Dim flowUp As Single() = crossSectionFlows(upID)
                                                    Dim flowDown As Single() = crossSectionFlows(downID)
                                                    Dim wsUp As Single() = crossSectionWaterSurfaces(upID)
                                                    Dim wsDown As Single() = crossSectionWaterSurfaces(downID)

                                                    ' For each time step the computer is reloaded with
                                                    ' that step's bounding water surfaces and flows,
                                                    ' then writes column i for this surface's points.
                                                    For i As Integer = 0 To numTimes - 1
                                                        computer1d.UpdateXSIS(interpSurf.ID, _
                                                                              wsUp(i), wsDown(i), _
                                                                              flowUp(i), flowDown(i))
                                                        computer1d.ComputeVelocity(interpSurf.MapPoints, _
                                                                                   clipDepths, _
                                                                                   velMag, _
                                                                                   velX, _
                                                                                   velY, _
                                                                                   i)
                                                    Next
                                                End Sub)
    End Sub

    Private Sub ComputeVelocityInternal2DTimeSeries(ByVal areaFaceVelocityTimeSeries As Dictionary(Of Integer, Dictionary(Of Integer, Single())), _
                                                    ByVal areaCellWSELTimeSeries As Dictionary(Of Integer, Dictionary(Of Integer, Single())), _
                                                    ByVal mps As RASGeometryMapPoints, _
                                                    ByVal clipDepths As Single()(), _
                                                    ByVal velocities As Single()(), _
                                                    ByVal velX As Single()(), _
                                                    ByVal velY As Single()())

        ' The time count comes from point 0, matching the initialization in Compute.
        Dim numTimes As Integer = velocities(0).Length

        ' Each mapped mesh yields a flat map and a sloping map, either of which may be Nothing;
        ' the key indexes both the mesh list and the read dictionaries.
        For Each kvp As KeyValuePair(Of Integer, System.Tuple(Of FlatMeshMap, SlopingMeshMap)) In mps.JoinedMappedMeshes()
            Dim meshIdx As Integer = kvp.Key
            Dim areaFlatMap As FlatMeshMap = kvp.Value.Item1
            Dim areaSlopedMap As SlopingMeshMap = kvp.Value.Item2

            Dim m As MeshFV2D = _d2FlowArea.Meshes(meshIdx) 'This is the mesh corresponding to the sloped area so index will work

            'Here's the part where we compute the actual velocity vectors
            Dim wselTS As Dictionary(Of Integer, Single()) = areaCellWSELTimeSeries(meshIdx)
            Dim velocityTS As Dictionary(Of Integer, Single()) = areaFaceVelocityTimeSeries(meshIdx)

            '-- flat ------
            If areaFlatMap IsNot Nothing AndAlso areaFlatMap.Cells.Count > 0 Then
                ' Cells are independent: each writes only its own map points, so they run in
                ' parallel.
                Parallel.ForEach(areaFlatMap.Cells, _
                                 Sub(mapCell As FlatCellMap)
                                     Dim meshCellIndex As Integer = mapCell.Index
                                     Dim cell As Cell = m.Cell(meshCellIndex)
                                     'velocities for the mapped faces (not zero'ed)
                                     Dim cellVelocities As Vector2D() = m.ComputeCellVelocityTimeSeries(meshCellIndex, velocityTS)
                                     Dim cellWSEL As Single() = wselTS(meshCellIndex)

                                     Dim vel As Vector2D
                                     Dim mag As Single
                                     For t As Integer = 0 To numTimes - 1
                                         ' A dry cell is skipped for that step, leaving -9999.
                                         ' Example: with a minimum elevation of 100.0, a WSEL of
                                         ' 99.5 never assigns any point.
                                         If cellWSEL(t) >= cell.MinimumElevation + Me.MinWSPlotTolerance Then
                                             vel = cellVelocities(t)
                                             mag = vel.Magnitude
                                             For Each mapIdx As Integer In mapCell.MapPoints
                                                 ' Even in a wet cell, only points whose interpolated
                                                 ' depth is positive get the cell's vector.
                                                 If clipDepths(mapIdx)(t) > 0 Then
                                                     velX(mapIdx)(t) = vel.X
                                                     velY(mapIdx)(t) = vel.Y
                                                     velocities(mapIdx)(t) = mag
                                                 End If
                                             Next
                                         End If
                                     Next
                                 End Sub)
            End If

            '-- sloped ------
            If areaSlopedMap IsNot Nothing AndAlso areaSlopedMap.Cells.Count > 0 Then
                ' Dense per-mesh scratch arrays indexed by cell and face. Entries missing from the
                ' dictionaries stay 0 because they are never written.
                Dim cellWSS1D As Single() = New Single(m.CellCount - 1) {}
                Dim faceVels1D As Single() = New Single(m.FaceCount - 1) {}

                ' Point scratch arrays span all map points, not just this mesh, so the render
                ' routines can index them by global point index.
                Dim pointCount As Integer = velocities.Length
                Dim depth As Single() = New Single(pointCount - 1) {}
                Dim vel As Single() = New Single(pointCount - 1) {}
                Dim pointVelX As Single() = New Single(pointCount - 1) {}
                Dim pointVelY As Single() = New Single(pointCount - 1) {}

                ' Time steps run in order because the scratch arrays are reused for every step.
                For t As Integer = 0 To numTimes - 1
                    For Each kvp2 As KeyValuePair(Of Integer, Single()) In velocityTS
                        faceVels1D(kvp2.Key) = kvp2.Value(t)
                    Next

                    For Each kvp2 As KeyValuePair(Of Integer, Single()) In wselTS
                        cellWSS1D(kvp2.Key) = kvp2.Value(t)
                    Next

                    For i As Integer = 0 To pointCount - 1
                        depth(i) = clipDepths(i)(t)
                        ' Reset every step so values from the previous step never leak into points
                        ' the render routine skips.
                        pointVelX(i) = -9999.0F
                        pointVelY(i) = -9999.0F
                        vel(i) = -9999.0F
                    Next

                    ' A global setting picks the older face-perpendicular method or the
                    ' node-donated weighting; both fill the same scratch arrays.
                    If SharedData.VelocityRenderMode = SharedData.VelocityRenderMethod.OldFacepoint Then
                        ComputeFromFacePerpValues(areaSlopedMap, faceVels1D, pointVelX, pointVelY, vel, cellWSS1D, depth)
                    Else
                        Render2D_NodeDonatedWeights(areaSlopedMap, faceVels1D, pointVelX, pointVelY, vel, cellWSS1D, depth, Nothing, Nothing, Nothing)
                    End If

                    ' Only points in this mesh's sloped cells are copied back, so points owned by
                    ' other meshes or the flat map keep their values.
                    For Each mapCell As SlopingCellMap In areaSlopedMap.Cells
                        For Each point As SlopingCellPoint In mapCell.MapPoints
                            Dim pIdx As Integer = point.Index
                            velocities(pIdx)(t) = vel(pIdx)
                            velX(pIdx)(t) = pointVelX(pIdx)
                            velY(pIdx)(t) = pointVelY(pIdx)
                        Next
                    Next
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns Nothing when no 2D velocity datasets exist. Otherwise reads the listed face columns
    ''' from the dataset for this mesh index.
    ''' </summary>
    Public Function Read2DFaceTimeseries(ByVal meshIdx As Integer, ByVal faces As List(Of Integer)) As Dictionary(Of Integer, Single())
        Dim names As List(Of String) = Nothing
        _velNames.Get2D(0, names)
        If IsNullOrEmpty(names) Then Return Nothing
        Return Read2DColumns(faces, names(meshIdx), _colCache)
    End Function

    ''' <summary>
    ''' Wraps the single face in a one-element list and returns that face's series from the result.
    ''' </summary>
    Public Function Read2DFaceTimeseries(ByVal meshIdx As Integer, ByVal face As Integer) As Single()
        Dim cols As Dictionary(Of Integer, Single()) = Read2DFaceTimeseries(meshIdx, New List(Of Integer) From {face})
        Return cols(face)
    End Function

End Class
End Namespace
