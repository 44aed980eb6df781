' Builds a Courant-number time series for every map point from RAS results, writing -9999 where no
' value applies. Points on 1D cross-section interpolation surfaces take the reach Courant number:
' timestep times the mean of the upstream and downstream channel velocities, divided by the reach
' length. Points in 2D mesh cells take the largest per-face value: absolute face velocity times
' the mesh timestep, divided by the distance between the two cell centres. A depth time series
' from DepthTimeSeries is computed first and marks dry points. All HDF5 reads happen on the
' calling thread, and then the 1D and 2D parts run as two concurrent tasks writing into one shared
' output array.
Imports RasMapperLib.Mapping
Imports Geospatial.GDALAssist
Imports System.Threading.Tasks
Imports RasMapperLib.Mesh
Imports H5Assist
Imports RASMapperLib.FileReaders
Imports H5Assist.Caching
Imports Utility.Extensions


Namespace Render

    Public Class CourantTimeSeries
        Inherits Renderer
        ''' <summary>
        ''' These dataset name sets are checked against the post-processing file in the constructor,
        ''' before Compute reads any data.
        ''' </summary>
        Private ReadOnly _flowNames As Names
        Private ReadOnly _velNames As Names
        Private ReadOnly _vel1DChanNames As Names
        Private ReadOnly _wsNames As Names
        Private _courantMethod As CourantRenderer.CourantMethod = CourantRenderer.CourantMethod.Courant
        Private ReadOnly _dts As DepthTimeSeries
        ''' <summary>
        ''' Column cache over the post-processing file, used for both the 1D and 2D timeseries reads
        ''' in Compute.
        ''' </summary>
        Private ReadOnly _colCache As H5ColumnCache(Of Single)

        ''' <summary>
        ''' Convenience entry point: builds a one-off instance and fills outCourant, which is
        ''' indexed by map point and then by time index.
        ''' </summary>
        Public Shared Sub Compute(res As RASResults, mps As RASGeometryMapPoints, terrain() As Single, ByRef outCourant As Single()(), Optional cache As CacheCollection = Nothing)
            Dim cts As New CourantTimeSeries(res, cache)
            cts.Compute(mps, terrain, outCourant)
        End Sub

        Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
            MyBase.New(res, cache, True, True)
            GetVelocityDatasetNames(_velNames, _flowNames, _wsNames)
            GetVelocity1DDatasetNames(_vel1DChanNames, Nothing)
            ' Makes sure the 1D profile output exists in the post-processing file before the names
            ' are validated against that file.
            _result.GetPostProcessor.EnsureExists(_vel1DChanNames.Profile1D, True)
            _velNames.Validate(_postProcessFilename)
            _flowNames.Validate(_postProcessFilename)
            _wsNames.Validate(_postProcessFilename)
            _vel1DChanNames.Validate(_postProcessFilename)
            _colCache = _cache.GetColumnCache(Of Single)(_postProcessFilename)

            _dts = New DepthTimeSeries(_result, cache)
        End Sub

        Public Sub Compute(mps As RASGeometryMapPoints, terrain() As Single, ByRef outCourants()() As Single)

            'What is this function?  Does it really only apply to XS River values?'
            Me.TimeSeriesInitialize(mps, -9999, outCourants)

            Dim velDatasetNames As List(Of String) = Nothing
            Dim wsDatasetNames As List(Of String) = Nothing
            ' Only the first entry, index 0, of the 2D velocity and water-surface name sets is
            ' used.
            _velNames.Get2D(0, velDatasetNames, 0)
            _wsNames.Get2D(0, wsDatasetNames, 0)

            Dim xsVel1DChan As String = ""
            _vel1DChanNames.Get1D(0, xsVel1DChan, 0)

            Dim clipDepths()() As Single = Nothing
            ' Depths are computed before any task starts, so both tasks can read them without
            ' further I/O.
            _dts.Compute(mps, terrain, clipDepths)

            ' One interval per output time, used only by the 1D part. The 2D part uses each mesh's
            ' own computation timestep instead.
            Dim timesteps() As Single = _result.BaseOutputTimes.ComputeTimeSteps
            Dim tasks As New List(Of Task)
            ' VB lambdas cannot capture a ByRef parameter, so the tasks capture this local
            ' instead. It refers to the same jagged array that TimeSeriesInitialize filled with
            ' -9999.
            Dim courants()() As Single = outCourants

            If Not String.IsNullOrEmpty(xsVel1DChan) AndAlso mps.MappedXSISs.Count > 0 Then
                'Need to handle mapped XS river channel (1D) values'
                Dim xsChanVel As Dictionary(Of Integer, Single()) = ReadMappedXSTimeseries(mps, xsVel1DChan, _colCache)
                ' The cross-section velocities are read above on the calling thread, so this task
                ' only computes.
                tasks.Add(Task.Factory.StartNew(Sub() ComputeCourant1DChannelTimeSeries(mps, timesteps, xsChanVel, clipDepths, courants)))
            End If

            If Not velDatasetNames.IsNullOrEmpty AndAlso Not wsDatasetNames.IsNullOrEmpty AndAlso mps.HasMapped2DCells Then
                Dim meshTimeSteps As New Dictionary(Of Integer, Single())
                ' Per-mesh computation timesteps in seconds. ComputeCourantTimeSeries uses one
                ' time index for these, the face velocities and the depths, so all three series
                ' must line up.
                For Each meshID In mps.AllMappedMeshIndexes
                    meshTimeSteps(meshID) = _result.Geometry.D2FlowArea.GetMeshComputationTimestepSeconds(meshID)
                Next
                Dim velDatasets As Dictionary(Of Integer, Dictionary(Of Integer, Single())) = ReadMappedAndConnected2DFaceTimeseries(mps, velDatasetNames, _colCache)
                Dim wsDatasets As Dictionary(Of Integer, Dictionary(Of Integer, Single())) = ReadMappedAndConnected2DCellTimeseries(mps, wsDatasetNames, _colCache)

                tasks.Add(Task.Factory.StartNew(Sub() ComputeCourantTimeSeries(velDatasets, wsDatasets, meshTimeSteps, mps, clipDepths, courants)))
            End If

            ' Blocks until both parts finish. An exception in either task surfaces here as an
            ' AggregateException.
            Task.WaitAll(tasks.ToArray)

        End Sub

        ''' <summary>
        ''' Processes the mapped interpolation surfaces in parallel. The velocity dictionary is only
        ''' read inside the loop.
        ''' </summary>
        Private Sub ComputeCourant1DChannelTimeSeries(mps As RASGeometryMapPoints, timesteps() As Single, xsChannelVelocities As Dictionary(Of Integer, Single()), clipPixelDepths()() As Single, outCourants()() As Single)

            'Compute Courant for a single XS channel (so, 1D)
            Dim xsint As RASXSInterpolationSurface = _geometry.XSInterpolationSurface
            _geometry.XS.FeatureTable()
            ' Lengths are prepared once, before the parallel loop, which then only queries them.
            xsint.EnsureLengthsForCourant()

            Parallel.ForEach(mps.MappedXSISs, Sub(interpSurface)
                                                  Dim xsID As Integer = interpSurface.ID
                                                  Dim us_xsID As Integer = _XSIS.GetUpstreamXSID(xsID)
                                                  Dim ds_xsID As Integer = _XSIS.GetDownstreamXSID(xsID)
                                                  Dim length As Single = CSng(xsint.GetLengthsForCourant(xsID))
                                                  ' Both neighbouring cross sections need an entry in
                                                  ' xsChannelVelocities; otherwise the lookup throws
                                                  ' inside the parallel loop.
                                                  Dim us_chanVels() As Single = xsChannelVelocities(us_xsID)
                                                  Dim ds_chanVels() As Single = xsChannelVelocities(ds_xsID)
                                                  Dim chanVel, courant As Single

                                                  For timestemp As Integer = 0 To timesteps.Count - 1
                                                      Dim timestep As Single = timesteps(timestemp)
                                                      chanVel = (us_chanVels(timestemp) + ds_chanVels(timestemp)) / 2
                                                      ' Example: timestep 10 s with upstream velocity 2
                                                      ' and downstream velocity 4 gives chanVel 3; with
                                                      ' length 150 the courant is 10 * 3 / 150 = 0.2. The
                                                      ' value is computed once per time index and shared
                                                      ' by every point on the surface.
                                                      courant = timestep * chanVel / length

                                                      For Each pt In interpSurface.MapPoints
                                                          ' Points with depth at or below zero are skipped and
                                                          ' keep the -9999 written at initialization. A NaN
                                                          ' depth fails this test, so such a point does
                                                          ' receive the value.
                                                          If Not (clipPixelDepths(pt.Index)(timestemp) <= 0) Then
                                                              outCourants(pt.Index)(timestemp) = courant
                                                          End If
                                                      Next
                                                  Next

                                              End Sub)

        End Sub

        ''' <summary>
        ''' Runs sequentially over meshes, time indexes and mapped cells. A cell's Courant number
        ''' depends only on its own faces, and that one value is written to every map point in the
        ''' cell.
        ''' </summary>
        Protected Sub ComputeCourantTimeSeries(meshFaceVelocityTimeSeries As Dictionary(Of Integer, Dictionary(Of Integer, Single())), meshCellWSELTimeSeries As Dictionary(Of Integer, Dictionary(Of Integer, Single())), meshTimeSteps As Dictionary(Of Integer, Single()), mps As RASGeometryMapPoints, clipDepths()() As Single, outCourants()() As Single)
            For Each joinedMap In mps.JoinedMappedMeshes
                Dim meshID As Integer = joinedMap.Key
                Dim flatMap As FlatMeshMap = joinedMap.Value.Item1
                Dim slopMap As SlopingMeshMap = joinedMap.Value.Item2
                Dim mesh As MeshFV2D = _d2FlowArea.Meshes(meshID)
                Dim timesteps() As Single = meshTimeSteps(meshID)
                Dim meshCellWaterSurfaces As Dictionary(Of Integer, Single()) = meshCellWSELTimeSeries(meshID)
                Dim meshFaceVelocities As Dictionary(Of Integer, Single()) = meshFaceVelocityTimeSeries(meshID)
                For i As Integer = 0 To timesteps.Count - 1
                    Dim timestep As Single = timesteps(i)
                    For Each pt In mps.AllMappedCells(meshID)
                        Dim cell As Cell = mesh.Cell(pt.Index)
                        Dim faceIndexes As Integer = cell.Faces.Count
                        Dim courant As Single = 0
                        For j As Integer = 0 To faceIndexes - 1
                            Dim faceID As Integer = cell.Faces(j)
                            Dim face As Face = mesh.Faces(faceID)
                            Dim cellA As Cell = mesh.Cell(face.cellA)
                            ' Distance between the centres of the two cells that share the face;
                            ' it is recomputed for every time index.
                            Dim distance As Single = CSng(cellA.Point.DistanceTo(mesh.Cell(face.cellB).Point))
                            Dim crnt As Single = Math.Abs(meshFaceVelocities(faceID)(i)) * timestep / distance
                            ' Keeps the largest face value. With timestep 2 s, faces with
                            ' velocities 1.5 and -4 and distances 10 and 10 give 0.3 and 0.8, so
                            ' the cell takes 0.8. Math.Abs drops the sign of the velocity.
                            courant = Math.Max(crnt, courant)
                        Next
                        For Each cellPointIdx As Integer In pt.MapPoints
                            'Only consider cells which have water                                 
                            If clipDepths(cellPointIdx)(i) > 0 Then
                                outCourants(cellPointIdx)(i) = courant
                            Else
                                ' Dry points, and points whose depth is NaN (since the test above
                                ' fails), are set to -9999 explicitly here. The 1D part instead
                                ' leaves dry points untouched.
                                outCourants(cellPointIdx)(i) = -9999
                            End If
                        Next
                    Next
                Next
            Next
        End Sub


    End Class

End Namespace
