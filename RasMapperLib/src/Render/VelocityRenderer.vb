' Turns RAS results into per-point velocity values for 1D cross-section areas, storage areas and
' 2D meshes, plus depth-velocity products built from them. The constructor finds and validates the
' dataset names and gets one row cache. Compute and Compute2DInternal do all their reading and
' work on each call. GetComputer and GetDVProfileComputer instead do the reading and the per-mesh
' face, stencil and face-point steps once per profile, then return a closure that can be applied
' to many map-point sets. Every path fills outputs with -9999, gets depths first, runs one
' parallel task per area type into shared output arrays, and waits for all tasks before it
' returns.
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh
Imports RasMapperLib.Utility
Imports H5Assist

Namespace Render

''' <summary>
''' Results go into three parallel arrays (X, Y and magnitude) indexed by map point. -9999 marks no
''' data, and dry storage-area points and dry 1D points on the velocity-based path keep that value.
''' </summary>
Public Class VelocityRenderer
    Inherits Renderer

    ''' <summary>
    ''' The Velocity dataset name set.
    ''' </summary>
    ReadOnly _velNames As Names

    ''' <summary>
    ''' The Water Surface dataset name set. Note these may differ from the velocity names.
    ''' </summary>
    ReadOnly _wsNames As Names

    ''' <summary>
    ''' The Flow dataset name set. Note these may differ from the velocity names.
    ''' </summary>
    ReadOnly _flowNames As Names

    ''' <summary>
    ''' The row cache serving up the data
    ''' </summary>
    ReadOnly _rowCache As H5RowCache(Of Single)

    ''' <summary>
    ''' A depth-renderer that handles computing cell values
    ''' </summary>
    ReadOnly _depthRenderer As DepthRenderer

    ''' <summary>
    ''' Create a velocity renderer.
    ''' </summary>
    Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
        ' The lines below use _hdfFilename and _cache from Renderer, so they must run after this
        ' base call.
        MyBase.New(res, cache, True, False)
        ' Fills all three name sets through ByRef arguments, which has to happen before the
        ' Validate calls check them against the same HDF file.
        GetVelocityDatasetNames(_velNames, _flowNames, _wsNames)
        ' Each set is validated against the results file before any profile lookup through Get1D
        ' or Get2D uses it.
        _velNames.Validate(_hdfFilename)
        _flowNames.Validate(_hdfFilename)
        _wsNames.Validate(_hdfFilename)
        ' All row and profile reads in this class go through this one cache instance.
        _rowCache = _cache.GetRowCache(Of Single)(_hdfFilename)
        ' Only Compute and Compute2DInternal use this depth renderer; the closure-building methods
        ' call DepthRenderer.GetComputer instead.
        _depthRenderer = New DepthRenderer(res, cache, 0.0)
    End Sub
    ''' <summary>
    ''' Pins these datasets in the row cache: the velocity and water-surface profiles for 1D,
    ''' storage areas and the 2D list, and the 1D flow profile. Names that are Nothing or empty are
    ''' skipped, so a geometry type with no dataset causes no lookup.
    ''' </summary>
    Public Sub ForceLoadProfileDatasets()
        If Not String.IsNullOrEmpty(_velNames.Profile1D) Then _rowCache.PinDataset(_velNames.Profile1D)
        If Not String.IsNullOrEmpty(_velNames.ProfileSA) Then _rowCache.PinDataset(_velNames.ProfileSA)
        ' Profile2D is a list of names, and each non-empty entry is pinned on its own.
        For Each n In _velNames.Profile2D
            If Not String.IsNullOrEmpty(n) Then _rowCache.PinDataset(n)
        Next

        If Not String.IsNullOrEmpty(_wsNames.Profile1D) Then _rowCache.PinDataset(_wsNames.Profile1D)
        If Not String.IsNullOrEmpty(_wsNames.ProfileSA) Then _rowCache.PinDataset(_wsNames.ProfileSA)
        For Each n In _wsNames.Profile2D
            If Not String.IsNullOrEmpty(n) Then _rowCache.PinDataset(n)
        Next

        If Not String.IsNullOrEmpty(_flowNames.Profile1D) Then _rowCache.PinDataset(_flowNames.Profile1D)
    End Sub

    ''' <summary>
    ''' Builds a throwaway renderer for one call, so construction, including name validation, is
    ''' repeated on every call.
    ''' </summary>
    Public Shared Sub Compute(res As RASResults, profile As Integer, mps As RASGeometryMapPoints, terrain() As Single, ByRef outVelocityX() As Single, ByRef outVelocityY() As Single, ByRef outVelocityMag() As Single, Optional cache As CacheCollection = Nothing, Optional ByRef outDepths() As Single = Nothing)
        Dim renderer As VelocityRenderer = New VelocityRenderer(res, cache)
        renderer.Compute(profile, mps, terrain, outVelocityX, outVelocityY, outVelocityMag, outDepths)
    End Sub

    ''' <summary>
    ''' Builds a renderer and returns its per-profile closure. The closure calls instance methods,
    ''' so it keeps that renderer alive for as long as it is held.
    ''' </summary>
    Public Shared Function GetComputer(res As RASResults, profile As Integer, cache As CacheCollection, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())
        Dim renderer As VelocityRenderer = New VelocityRenderer(res, cache)
        Return renderer.GetComputer(profile, GetReusableBuffer, ReturnReusableBuffer)
    End Function

    ''' <summary>
    ''' Does all profile-level work once. It resolves the dataset names, reads the 1D rows or the
    ''' cross-section velocity profile, reads each mesh's face and cell data, and computes sloping
    ''' face water surfaces, true face velocities and face-point velocities for every mesh. The
    ''' returned function then only maps these precomputed arrays onto a given set of map points and
    ''' terrain. It returns a magnitude array taken from GetReusableBuffer, which the caller then
    ''' owns.
    ''' </summary>
    Public Function GetComputer(profile As Integer, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())

        ' The DepthRenderer is used to compute the actual depth a given point, since actual terrain may vary.
        Dim depthComputer As Func(Of RASGeometryMapPoints, Single(), Single()) = DepthRenderer.GetComputer(_result, profile, _cache, GetReusableBuffer, ReturnReusableBuffer, False)

        ' Get1D and Get2D below fill each name and index pair. A name left Nothing is what later
        ' switches a whole branch off.
        Dim n1p As String = "" ' water surface elev 1D
        Dim n1i As Integer
        Dim no1 As String = Nothing ' face velocity normal to face 1D
        Dim noS As List(Of String) = Nothing ' face velocity n2 profile
        Dim noI As Integer
        Dim noFlow As String = "" ' flow 1D
        Dim noFlowI As Integer
        Dim n2p As List(Of String) = Nothing ' water surface elev 2D
        Dim n2pi As Integer

        ' The 1D velocity name is used only for the Integer.MaxValue and Integer.MinValue
        ' profiles; every other profile uses the 1D flow and water-surface rows.
        _velNames.Get1D(profile, no1, 0)
        _velNames.Get2D(profile, noS, noI)
        _flowNames.Get1D(profile, noFlow, noFlowI)
        _wsNames.Get1D(profile, n1p, n1i)
        _wsNames.Get2D(profile, n2p, n2pi)

        ' These two branches come from the Compute method
        Dim xs As Dictionary(Of Integer, Single()) = Nothing
        ' For the two values Integer.MaxValue and Integer.MinValue, the mapped cross-section
        ' velocity profile is read into a dictionary keyed by cross-section ID. The 1D
        ' interpolation later looks it up by upstream and downstream ID.
        If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then
            If no1 IsNot Nothing Then
                xs = ReadMappedXSProfile(no1, _rowCache)
            End If
        End If
        Dim xsFlow As Single() = Nothing
        Dim xsWS As Single() = Nothing
        ' For a profile from 0 to Integer.MaxValue - 1, one flow row and one water-surface row are
        ' read at the resolved indices. A negative profile other than Integer.MinValue reads no 1D
        ' data here.
        If profile >= 0 AndAlso profile < Integer.MaxValue AndAlso noFlow IsNot Nothing AndAlso n1p IsNot Nothing Then
            xsFlow = _rowCache.EnsureGetRow(noFlow, noFlowI)
            xsWS = _rowCache.EnsureGetRow(n1p, n1i)
        End If

        ' Now start in on the 2D Work
        Dim meshFaceVectors As Single()() = Nothing
        Dim meshCellWS As Single()() = Nothing
        Dim meshFaceWSValues As FaceValues()() = Nothing
        Dim meshFaceTrueVels As Tuple(Of Vector2D, Vector2D)()() = Nothing
        Dim meshFPVels As FacePointVels()() = Nothing

        ' Mesh work runs only when both the 2D velocity and 2D water-surface names resolved.
        ' Otherwise every mesh array stays Nothing and the closure skips the 2D task under the
        ' same test.
        If Not noS.IsNullOrEmpty AndAlso Not n2p.IsNullOrEmpty Then

            ' Each read returns a jagged array with one inner array per mesh, indexed by the
            ' mesh's position in _d2FlowArea.Meshes.
            meshFaceVectors = ReadMappedMeshProfile(noS, noI, _rowCache)
            meshCellWS = ReadMappedMeshProfile(n2p, n2pi, _rowCache)

            Dim lastMesh = _d2FlowArea.MeshCount
            ' First, we compute sloping face-wise values; which require sloping terrain calculations
            ' Note that sometimes the cells contain bad data.
            meshFaceWSValues = New FaceValues(lastMesh - 1)() {}
            ' VB array declarations give the upper bound, so lastMesh - 1 yields exactly lastMesh
            ' slots. With three meshes the indices are 0 to 2, matching the loop.
            meshFaceTrueVels = New Tuple(Of Vector2D, Vector2D)(lastMesh - 1)() {}
            meshFPVels = New FacePointVels(lastMesh - 1)() {}
            For meshIt = 0 To lastMesh - 1
                Dim mesh = _d2FlowArea.Meshes(meshIt)

                ' Both later steps take these sloping face water-surface values as input, so this
                ' step must run first for each mesh.
                meshFaceWSValues(meshIt) = SlopingFactors.ComputeSlopingWSFaceFactors(mesh, meshCellWS(meshIt))

                ' Next, compute "true" face velocities using the sloping-face-computed values.
                ' This needs to be computed into a stencil, because the stencil is what goes
                ' out to the terrain and uses that to compute an upwinded true velocity
                If SharedData.VelocityRenderMode = SharedData.VelocityRenderMethod.CIndependent Then
                    ' The global render mode picks one of three stencils, each giving a pair of
                    ' vectors per face. Any other mode throws, so an unsupported mode fails while
                    ' the closure is being built, not when it runs.
                    meshFaceTrueVels(meshIt) = mesh.ComputeFaceTrueVelocities_CStencilIndependent(meshFaceWSValues(meshIt), meshFaceVectors(meshIt))
                ElseIf SharedData.VelocityRenderMode = SharedData.VelocityRenderMethod.CAveraged Then
                    meshFaceTrueVels(meshIt) = mesh.ComputeFaceTrueVelocities_CStencilAveraged(meshFaceWSValues(meshIt), meshFaceVectors(meshIt))
                ElseIf SharedData.VelocityRenderMode = SharedData.VelocityRenderMethod.CandH Then
                    meshFaceTrueVels(meshIt) = mesh.ComputeFaceTrueVelocities_CandHStencil(meshFaceWSValues(meshIt), meshFaceVectors(meshIt))
                Else
                    Throw New NotImplementedException
                End If


                ' FaceTrueVelocityWeighted consumes meshFaceTrueVels, so the true velocity step above
                ' must run first for the same mesh.
                If SharedData.FacePointMode = SharedData.FacePointComputeMethod.FacePerpLeastSquaresWeighted Then
                    ' Least-squares face-point velocities use the raw face-normal values, while
                    ' the true-velocity-weighted mode uses the pairs from the stencil step. An
                    ' unsupported face-point mode also throws here.
                    meshFPVels(meshIt) = mesh.ComputeSlopingFacepointVelocities_LeastSquares(meshFaceVectors(meshIt), meshFaceWSValues(meshIt))
                ElseIf SharedData.FacePointMode = SharedData.FacePointComputeMethod.FaceTrueVelocityWeighted Then
                    meshFPVels(meshIt) = mesh.ComputeSlopingFacepointVelocities_AvgTrueVels(meshFaceTrueVels(meshIt), meshFaceWSValues(meshIt))
                Else
                    Throw New NotImplementedException
                End If
            Next
        End If

        ' Each call takes three buffers from the pool, and every write indexes them by point, so
        ' pool buffers need room for mps.InputCount entries.
        Return Function(mps As RASGeometryMapPoints, terrain As Single()) As Single()
                   Dim outVelocity As Single() = GetReusableBuffer()
                   Dim outVelocityX As Single() = GetReusableBuffer()
                   Dim outVelocityY As Single() = GetReusableBuffer()

                   Utility.Math.ArraySetAll(outVelocity, -9999.0F, mps.InputCount)
                   ' BlockCopy counts bytes, four per Single, so a 1,000-element buffer copies
                   ' 4,000 bytes. This gives X and Y the same -9999 fill as the magnitude.
                   Buffer.BlockCopy(outVelocity, 0, outVelocityX, 0, outVelocity.Count * 4)
                   Buffer.BlockCopy(outVelocity, 0, outVelocityY, 0, outVelocity.Count * 4)

                   Dim allTasks As New List(Of Task)
                   ' Depths are computed before any task starts, because every task reads them to
                   ' skip or zero points by wetness. The depth array is handed back to the pool at
                   ' the end.
                   Dim outDepths = depthComputer(mps, terrain)

                   ' As in the preprocessing, Integer.MaxValue and Integer.MinValue interpolate
                   ' stored 1D velocities and all other profiles compute them from flow and water
                   ' surface. Either branch is skipped when the map points include no 1D areas.
                   If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then
                       If no1 IsNot Nothing AndAlso mps.HasMapped1DAreas Then allTasks.Add(Task.Factory.StartNew(Sub() ComputeVelocityInternal1DFromVelocity(xs, mps, outDepths, outVelocityX, outVelocityY, outVelocity)))
                   Else
                       If noFlow IsNot Nothing AndAlso n1p IsNot Nothing AndAlso mps.HasMapped1DAreas Then allTasks.Add(Task.Factory.StartNew(Sub() ComputeVelocityInternal1DFromFlow(xsFlow, xsWS, mps, outDepths, outVelocityX, outVelocityY, outVelocity)))
                   End If

                   ' Storage areas get no velocity field: each wet point gets magnitude 0 and dry
                   ' points stay at -9999. Only the magnitude array is changed here, unlike in
                   ' Compute.
                   If mps.HasMappedStorageAreas Then
                       allTasks.Add(Task.Factory.StartNew(
                        Sub()
                            For Each sa In mps.MappedSAs
                                Utility.Parallel.SmartFor(
                                    sa.MapPoints.Count,
                                    Sub(start, finish)
                                        For i = start To finish
                                            Dim pointIndex As Integer = sa.MapPoints(i)
                                            If outDepths(pointIndex) > 0 Then
                                                outVelocity(pointIndex) = 0.0
                                            End If
                                        Next
                                    End Sub, 4000)
                            Next
                        End Sub))
                   End If

                   If Not noS.IsNullOrEmpty AndAlso Not n2p.IsNullOrEmpty AndAlso mps.HasMapped2DCells Then
                       ' Now that we have face and cell ws values interpolated,
                       ' we need to figure out the face-aligned depth at the center of the face
                       ' so we can interpolate face-aligned velocities.
                       allTasks.Add(Task.Factory.StartNew(
                        Sub()
                            ' The precomputed face water surfaces, true velocities and face-point
                            ' velocities are passed in, so the only work per call is mapping them
                            ' onto points.
                            ComputeVelocity2D(meshFaceVectors, meshCellWS, mps, outDepths, outVelocityX, outVelocityY, outVelocity, meshFaceWSValues, meshFaceTrueVels, meshFPVels)
                        End Sub))
                   End If

                   ' All tasks write into the same output arrays. The X, Y and depth buffers can
                   ' therefore go back to the pool only after every task has finished; returning
                   ' them earlier would let another user of the pool get memory that is still
                   ' being written.
                   Task.WaitAll(allTasks.ToArray())
                   ReturnReusableBuffer(outVelocityX)
                   ReturnReusableBuffer(outVelocityY)
                   ReturnReusableBuffer(outDepths)
                   ' Only the magnitude is handed out; X and Y serve as scratch here and their
                   ' contents are dropped.
                   Return outVelocity
               End Function
    End Function

    ''' <summary>
    ''' Consider this with depthv
    ''' </summary>
    Public Shared Function GetDVProfileComputer(res As RASResults, profile As Integer, dvMethod As DepthVelocityMethod, cache As CacheCollection, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())
        ' Builds a renderer and returns its depth-velocity closure for the given method.
        Dim renderer As VelocityRenderer = New VelocityRenderer(res, cache)
        Return renderer.GetDVProfileComputer(profile, dvMethod, GetReusableBuffer, ReturnReusableBuffer)
    End Function

    ''' <summary>
    ''' The returned function computes velocity magnitude into outVelocity and depth into outDepths. It
    ''' then combines them in place into outVelocity according to dvMethod.
    ''' </summary>
    Public Function GetDVProfileComputer(profile As Integer, dvMethod As DepthVelocityMethod, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())

        Dim interpComputer As VelocityComputerHelper

        ' Only ordinary profiles are supported: Integer.MaxValue and every negative value,
        ' including Integer.MinValue, throw before any data is read.
        If profile = Integer.MaxValue OrElse profile < 0 Then
            Throw New NotImplementedException
        End If

        ' Runs the same per-mesh pipeline as GetComputer, but packs the results into a helper
        ' object that the closure captures.
        interpComputer = PreprocessComputer(profile, GetReusableBuffer, ReturnReusableBuffer)

        Return Function(mps As RASGeometryMapPoints, terrain As Single()) As Single()
                   Dim outVelocity As Single() = GetReusableBuffer()
                   Dim outVelocityX As Single() = GetReusableBuffer()
                   Dim outVelocityY As Single() = GetReusableBuffer()

                   ' Same fill and byte copy as in GetComputer: magnitude, X and Y all start at
                   ' -9999.
                   Utility.Math.ArraySetAll(outVelocity, -9999.0F, mps.InputCount)
                   Buffer.BlockCopy(outVelocity, 0, outVelocityX, 0, outVelocity.Count * 4)
                   Buffer.BlockCopy(outVelocity, 0, outVelocityY, 0, outVelocity.Count * 4)

                   Dim allTasks As New List(Of Task)
                   ' Depths are computed once per call. They clip velocities during the tasks and,
                   ' once the tasks finish, serve as the depth factor in the combination step.
                   Dim outDepths = interpComputer.DepthComputer(mps, terrain)

                   ' The depth array outDepths is passed as the clip depths, and the magnitude lands
                   ' in outVelocity.
                   If interpComputer.FlowXS IsNot Nothing AndAlso interpComputer.WsXS IsNot Nothing AndAlso mps.HasMapped1DAreas Then allTasks.Add(Task.Factory.StartNew(Sub() ComputeVelocityInternal1DFromFlow(interpComputer.FlowXS, interpComputer.WsXS, mps, outDepths, outVelocityX, outVelocityY, outVelocity)))

                   ' Wet storage-area points get magnitude 0, so all three combinations give 0
                   ' there, while dry points stay -9999.
                   If mps.HasMappedStorageAreas Then
                       allTasks.Add(Task.Factory.StartNew(
                        Sub()
                            For Each sa In mps.MappedSAs
                                Utility.Parallel.SmartFor(
                                    sa.MapPoints.Count,
                                    Sub(start, finish)
                                        For i = start To finish
                                            Dim pointIndex As Integer = sa.MapPoints(i)
                                            If outDepths(pointIndex) > 0 Then
                                                outVelocity(pointIndex) = 0.0
                                            End If
                                        Next
                                    End Sub, 4000)
                            Next
                        End Sub))
                   End If

                   ' 2D work runs only when the helper holds the mesh arrays, which happens when
                   ' both 2D names resolved.
                   If interpComputer.MeshCellWS IsNot Nothing AndAlso interpComputer.MeshFaceVels IsNot Nothing AndAlso mps.HasMapped2DCells Then allTasks.Add(Task.Factory.StartNew(Sub() ComputeVelocity2D(interpComputer.MeshFaceVels, interpComputer.MeshCellWS, mps, outDepths, outVelocityX, outVelocityY, outVelocity, interpComputer.MeshFaceWSValues, interpComputer.MeshFaceTrueVels, interpComputer.MeshFPVels)))

                   ' The combination below still reads outDepths, so only X and Y go back to the
                   ' pool now; outDepths is returned after the loops.
                   Task.WaitAll(allTasks.ToArray())
                   ReturnReusableBuffer(outVelocityX)
                   ReturnReusableBuffer(outVelocityY)

                   ' A point with -9999 in either velocity or depth stays -9999. Otherwise, with v
                   ' = 2 and d = 1.5, depth times velocity gives 3.
                   If dvMethod = DepthVelocityMethod.DepthTimesVelocity Then
                       Utility.Parallel.SmartFor(outVelocity.Length,
                        Sub(start, fin)
                            For i = start To fin
                                Dim v = outVelocity(i)
                                Dim d = outDepths(i)
                                If v <> -9999 AndAlso d <> -9999 Then
                                    outVelocity(i) = d * v
                                Else
                                    outVelocity(i) = -9999
                                End If
                            Next
                        End Sub, 256)
                   ElseIf dvMethod = DepthVelocityMethod.DepthTimesVelocitySquared Then
                       ' Same no-data rule; with v = 2 and d = 1.5 this gives 1.5 * 2 * 2 = 6.
                       Utility.Parallel.SmartFor(outVelocity.Length,
                        Sub(start, fin)
                            For i = start To fin
                                Dim v = outVelocity(i)
                                Dim d = outDepths(i)
                                If v <> -9999 AndAlso d <> -9999 Then
                                    outVelocity(i) = d * v * v
                                Else
                                    outVelocity(i) = -9999
                                End If
                            Next
                        End Sub, 256)
                   ElseIf dvMethod = DepthVelocityMethod.Froude Then
                       ' Gravity is read once, outside the parallel loop. The result is v / sqrt(g
                       ' * d): with g = 32.2, d = 2 and v = 4, sqrt(64.4) is about 8.02, giving
                       ' about 0.50. Any other dvMethod leaves outVelocity as the plain magnitude.
                       Dim grav As Single = SharedData.Gravity
                       Utility.Parallel.SmartFor(outVelocity.Length,
                        Sub(start, fin)
                            For i = start To fin
                                Dim v = outVelocity(i)
                                Dim d = outDepths(i)
                                If v <> -9999 AndAlso d <> -9999 Then
                                    outVelocity(i) = v / System.Math.Sqrt(grav * d)
                                Else
                                    outVelocity(i) = -9999
                                End If
                            Next
                        End Sub, 256)
                   End If

                   ' The magnitude buffer, now holding the combined value, goes to the caller, who
                   ' owns it; the depth buffer goes back to the pool.
                   ReturnReusableBuffer(outDepths)
                   Return outVelocity
               End Function

    End Function

    ''' <summary>
    ''' Holds everything PreprocessComputer prepares for one profile: per-mesh jagged arrays indexed
    ''' by mesh position, the depth closure, and the 1D flow and water-surface rows. A field left
    ''' Nothing marks an area type the closure must skip.
    ''' </summary>
    Private Class VelocityComputerHelper
        Public MeshFaceVels As Single()() = Nothing
        Public MeshCellWS As Single()() = Nothing
        Public MeshFaceWSValues As FaceValues()() = Nothing
        Public MeshFaceTrueVels As Tuple(Of Vector2D, Vector2D)()() = Nothing
        Public MeshFPVels As FacePointVels()() = Nothing
        Public DepthComputer As Func(Of RASGeometryMapPoints, Single(), Single())
        Public FlowXS As Single() = Nothing
        Public WsXS As Single() = Nothing

    End Class

    ''' <summary>
    ''' Resolves names, reads rows and runs the per-mesh sloping, stencil and face-point steps just
    ''' as GetComputer does, but stores the results on a VelocityComputerHelper instead of in
    ''' captured locals. The 1D rows are kept only for profiles from 0 to Integer.MaxValue - 1.
    ''' </summary>
    Private Function PreprocessComputer(profile As Integer, GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single())) As VelocityComputerHelper
        Dim outHelper = New VelocityComputerHelper

        ' The DepthRenderer is used to compute the actual depth a given point, since actual terrain may vary.
        outHelper.DepthComputer = DepthRenderer.GetComputer(_result, profile, _cache, GetReusableBuffer, ReturnReusableBuffer, False)

        Dim n1p As String = "" ' water surface elev 1D
        Dim n1i As Integer
        Dim no1 As String = Nothing ' face velocity normal to face 1D
        Dim noS As List(Of String) = Nothing ' face velocity n2 profile
        Dim noI As Integer
        Dim noFlow As String = "" ' flow 1D
        Dim noFlowI As Integer
        Dim n2p As List(Of String) = Nothing ' water surface elev 2D
        Dim n2pi As Integer

        _velNames.Get1D(profile, no1, 0)
        _velNames.Get2D(profile, noS, noI)
        _flowNames.Get1D(profile, noFlow, noFlowI)
        _wsNames.Get1D(profile, n1p, n1i)
        _wsNames.Get2D(profile, n2p, n2pi)

        Dim xs As Dictionary(Of Integer, Single()) = Nothing
        If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then
            If no1 IsNot Nothing Then
                xs = ReadMappedXSProfile(no1, _rowCache)
            End If
        End If
        ' The DV closure runs the 1D task only when these rows are set; leaving them Nothing
        ' switches it off.
        If profile >= 0 AndAlso profile < Integer.MaxValue AndAlso noFlow IsNot Nothing AndAlso n1p IsNot Nothing Then
            outHelper.FlowXS = _rowCache.EnsureGetRow(noFlow, noFlowI)
            outHelper.WsXS = _rowCache.EnsureGetRow(n1p, n1i)
        End If

        ' Mesh arrays are filled only when both 2D names resolved, and the closure tests for them
        ' again before it runs the 2D task.
        If Not noS.IsNullOrEmpty AndAlso Not n2p.IsNullOrEmpty Then

            outHelper.MeshFaceVels = ReadMappedMeshProfile(noS, noI, _rowCache)
            outHelper.MeshCellWS = ReadMappedMeshProfile(n2p, n2pi, _rowCache)

            Dim lastMesh = _d2FlowArea.MeshCount
            ' First, we compute sloping face-wise values; which require sloping terrain calculations
            ' Note that sometimes the cells contain bad data.
            outHelper.MeshFaceWSValues = New FaceValues(lastMesh - 1)() {}
            outHelper.MeshFaceTrueVels = New Tuple(Of Vector2D, Vector2D)(lastMesh - 1)() {}
            outHelper.MeshFPVels = New FacePointVels(lastMesh - 1)() {}
            For meshIt = 0 To lastMesh - 1
                Dim mesh = _d2FlowArea.Meshes(meshIt)

                ' These face water-surface values feed both the true-velocity step and the
                ' face-point step below, so this step comes first for each mesh.
                outHelper.MeshFaceWSValues(meshIt) = SlopingFactors.ComputeSlopingWSFaceFactors(mesh, outHelper.MeshCellWS(meshIt))

                ' Next, compute "true" face velocities using the sloping-face-computed values.
                ' This needs to be computed into a stencil, because the stencil is what goes
                ' out to the terrain and uses that to compute an upwinded true velocity
                If SharedData.VelocityRenderMode = SharedData.VelocityRenderMethod.CIndependent Then
                    ' An unrecognised render mode throws here, while the helper is being built.
                    outHelper.MeshFaceTrueVels(meshIt) = mesh.ComputeFaceTrueVelocities_CStencilIndependent(outHelper.MeshFaceWSValues(meshIt), outHelper.MeshFaceVels(meshIt))
                ElseIf SharedData.VelocityRenderMode = SharedData.VelocityRenderMethod.CAveraged Then
                    outHelper.MeshFaceTrueVels(meshIt) = mesh.ComputeFaceTrueVelocities_CStencilAveraged(outHelper.MeshFaceWSValues(meshIt), outHelper.MeshFaceVels(meshIt))
                ElseIf SharedData.VelocityRenderMode = SharedData.VelocityRenderMethod.CandH Then
                    outHelper.MeshFaceTrueVels(meshIt) = mesh.ComputeFaceTrueVelocities_CandHStencil(outHelper.MeshFaceWSValues(meshIt), outHelper.MeshFaceVels(meshIt))
                Else
                    Throw New NotImplementedException
                End If


                ' FaceTrueVelocityWeighted reads MeshFaceTrueVels for this mesh, so it depends on
                ' the stencil step above having run.
                If SharedData.FacePointMode = SharedData.FacePointComputeMethod.FacePerpLeastSquaresWeighted Then
                    outHelper.MeshFPVels(meshIt) = mesh.ComputeSlopingFacepointVelocities_LeastSquares(outHelper.MeshFaceVels(meshIt), outHelper.MeshFaceWSValues(meshIt))
                ElseIf SharedData.FacePointMode = SharedData.FacePointComputeMethod.FaceTrueVelocityWeighted Then
                    outHelper.MeshFPVels(meshIt) = mesh.ComputeSlopingFacepointVelocities_AvgTrueVels(outHelper.MeshFaceTrueVels(meshIt), outHelper.MeshFaceWSValues(meshIt))
                Else
                    Throw New NotImplementedException
                End If
            Next
        End If
        Return outHelper
    End Function

    ''' <param name="outDepths">If a variable is passed in here, the Depths will be computed and passed out for reuse. 
    ''' If this method is called from Compute2D, the Depths are crucial for the performance, otherwise will be
    ''' re-computed several times.</param>
    Public Sub Compute(profile As Integer,
                 mps As RASGeometryMapPoints, terrain() As Single,
                 ByRef outVelocityX() As Single, ByRef outVelocityY() As Single, ByRef outVelocityMag() As Single,
                 Optional ByRef outDepths() As Single = Nothing)

        ' Outputs are reset to -9999 first, so any point that no task writes, dry or unmapped,
        ' ends up as no data.
        Utility.Math.ArraySetAll(outVelocityMag, -9999.0F, mps.InputCount)
        Utility.Math.ArraySetAll(outVelocityX, -9999.0F, mps.InputCount)
        Utility.Math.ArraySetAll(outVelocityY, -9999.0F, mps.InputCount)

        ' outDepths is passed on ByRef, so the caller sees whatever depth array
        ' DepthRenderer.Compute leaves in it.
        _depthRenderer.Compute(profile, mps, terrain, outDepths, False)

        Dim n1p As String = "" ' water surface elev 1D
        Dim n1i As Integer
        Dim no1 As String = Nothing ' face velocity normal to face 1D
        Dim noS As List(Of String) = Nothing ' face velocity n2 profile
        Dim noI As Integer
        Dim noFlow As String = "" ' flow 1D
        Dim noFlowI As Integer
        Dim n2p As List(Of String) = Nothing ' water surface elev 2D
        Dim n2pi As Integer

        _velNames.Get1D(profile, no1, 0)
        _velNames.Get2D(profile, noS, noI)
        _flowNames.Get1D(profile, noFlow, noFlowI)
        _wsNames.Get1D(profile, n1p, n1i)
        _wsNames.Get2D(profile, n2p, n2pi)

        ' VB lambdas cannot capture ByRef parameters, so the array references are copied into
        ' locals for the tasks. They are the same array objects, so task writes show through the
        ' caller's arguments.
        Dim allTasks As New List(Of Task)
        Dim velMag As Single() = outVelocityMag
        Dim velX As Single() = outVelocityX
        Dim velY As Single() = outVelocityY
        Dim depths As Single() = outDepths

        ' Unlike GetComputer, this path reads the cross-section profile for these map points only,
        ' and only when 1D areas are mapped.
        If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then

            If no1 IsNot Nothing AndAlso mps.HasMapped1DAreas Then
                Dim xs As Dictionary(Of Integer, Single()) = ReadMappedXSProfile(mps, no1, _rowCache)
                allTasks.Add(Task.Factory.StartNew(Sub() ComputeVelocityInternal1DFromVelocity(xs, mps, depths, velX, velY, velMag)))
            End If

        Else

            ' Both rows are read on the calling thread before the task starts.
            If noFlow IsNot Nothing AndAlso n1p IsNot Nothing AndAlso mps.HasMapped1DAreas Then
                Dim xsFlow As Single() = _rowCache.EnsureGetRow(noFlow, noFlowI)
                Dim xsWS As Single() = _rowCache.EnsureGetRow(n1p, n1i)
                allTasks.Add(Task.Factory.StartNew(Sub() ComputeVelocityInternal1DFromFlow(xsFlow, xsWS, mps, depths, velX, velY, velMag)))
            End If

        End If

        ' On this path X, Y and magnitude are all set to zero at wet storage-area points.
        If mps.HasMappedStorageAreas Then
            allTasks.Add(Task.Factory.StartNew(
            Sub()
                For Each sa In mps.MappedSAs
                    Utility.Parallel.SmartFor(
                                sa.MapPoints.Count,
                                Sub(start, finish)
                                    For i = start To finish
                                        Dim pointIndex As Integer = sa.MapPoints(i)
                                        If depths(pointIndex) > 0 Then
                                            velX(pointIndex) = 0.0
                                            velY(pointIndex) = 0.0
                                            velMag(pointIndex) = 0.0
                                        End If
                                    Next
                                End Sub, 4000)
                Next
            End Sub))
        End If

        ' Mesh data is read for the given map points only, and no sloping, stencil or face-point
        ' values are precomputed.
        If Not noS.IsNullOrEmpty AndAlso Not n2p.IsNullOrEmpty AndAlso mps.HasMapped2DCells Then
            Dim meshFaceVectors = ReadMappedMeshProfile(noS, noI, _rowCache, mps)
            Dim meshCellWS = ReadMappedMeshProfile(n2p, n2pi, _rowCache, mps)

            ' Now that we have face and cell ws values interpolated,
            ' we need to figure out the face-aligned depth at the center of the face
            ' so we can interpolate face-aligned velocities.
            If SharedData.VelocityRenderMode = 0 Then
                ' Mode value 0 selects the face-perpendicular method. Any other mode calls
                ' ComputeVelocity2D with Nothing for the three precomputed inputs, which it passes
                ' on as Nothing to the node-weighted step.
                allTasks.Add(Task.Factory.StartNew(
                    Sub()
                        ComputeFromFacePerpendicular2DValues(meshFaceVectors, meshCellWS, mps, depths, velX, velY, velMag)
                    End Sub))
            Else
                allTasks.Add(Task.Factory.StartNew(
                    Sub()
                        ComputeVelocity2D(meshFaceVectors, meshCellWS, mps, depths, velX, velY, velMag, Nothing, Nothing, Nothing)
                    End Sub))
            End If
        End If

        ' The method returns only after every task has written its results into the caller's
        ' arrays.
        Task.WaitAll(allTasks.ToArray())
    End Sub

    ''' <summary>
    ''' Runs only the storage-area and 2D parts. When inDepths is supplied, depth computation is
    ''' skipped and those depths are used as given.
    ''' </summary>
    Public Sub Compute2DWithKnownDepths(profile As Integer, mps As RASGeometryMapPoints, terrain() As Single, ByRef outVelocityX() As Single, ByRef outVelocityY() As Single, ByRef outVelocityMag() As Single, Optional inDepths As Single() = Nothing)
        ' Nothing is passed for the ByRef outDepths, so depths computed inside when inDepths is
        ' Nothing are not handed back.
        Compute2DInternal(profile, mps, terrain, outVelocityX, outVelocityY, outVelocityMag, inDepths, Nothing)
    End Sub

    ''' Not really ideal for general Compute2D, but is a branch needed for Velocity-based Depth Averaged Probes
    Protected Sub Compute2DInternal(profile As Integer,
             mps As RASGeometryMapPoints, terrain() As Single,
             ByRef outVelocityX() As Single, ByRef outVelocityY() As Single, ByRef outVelocityMag() As Single, inDepths As Single(), ByRef outDepths() As Single)

        Utility.Math.ArraySetAll(outVelocityMag, -9999.0F, mps.InputCount)
        Utility.Math.ArraySetAll(outVelocityX, -9999.0F, mps.InputCount)
        Utility.Math.ArraySetAll(outVelocityY, -9999.0F, mps.InputCount)

        ' The supplied array is assigned by reference, not copied, and becomes outDepths.
        If Not inDepths Is Nothing Then
            outDepths = inDepths
        Else
            _depthRenderer.Compute(profile, mps, terrain, outDepths, False)
        End If

        ' Only the 2D names are resolved; 1D cross sections are never computed in this method, so
        ' their points keep -9999.
        Dim noS As List(Of String) = Nothing ' face velocity n2 profile
        Dim noI As Integer
        Dim n2p As List(Of String) = Nothing ' water surface elev 2D
        Dim n2pi As Integer

        _velNames.Get2D(profile, noS, noI)
        _wsNames.Get2D(profile, n2p, n2pi)

        ' Locals again stand in for the ByRef arrays that the lambdas cannot capture.
        Dim allTasks As New List(Of Task)
        Dim velMag As Single() = outVelocityMag
        Dim velX As Single() = outVelocityX
        Dim velY As Single() = outVelocityY
        Dim depths As Single() = outDepths

        If mps.HasMappedStorageAreas Then
            allTasks.Add(Task.Factory.StartNew(
            Sub()
                For Each sa In mps.MappedSAs
                    Utility.Parallel.SmartFor(
                                sa.MapPoints.Count,
                                Sub(start, finish)
                                    For i = start To finish
                                        Dim pointIndex As Integer = sa.MapPoints(i)
                                        If depths(pointIndex) > 0 Then
                                            velX(pointIndex) = 0.0
                                            velY(pointIndex) = 0.0
                                            velMag(pointIndex) = 0.0
                                        End If
                                    Next
                                End Sub, 4000)
                Next
            End Sub))
        End If

        If Not noS.IsNullOrEmpty AndAlso Not n2p.IsNullOrEmpty AndAlso mps.HasMapped2DCells Then
            Dim meshFaceVectors = ReadMappedMeshProfile(noS, noI, _rowCache, mps)
            Dim meshCellWS = ReadMappedMeshProfile(n2p, n2pi, _rowCache, mps)

            ' Now that we have face and cell ws values interpolated,
            ' we need to figure out the face-aligned depth at the center of the face
            ' so we can interpolate face-aligned velocities.
            If SharedData.VelocityRenderMode = 0 Then
                allTasks.Add(Task.Factory.StartNew(
                    Sub()
                        ComputeFromFacePerpendicular2DValues(meshFaceVectors, meshCellWS, mps, depths, velX, velY, velMag)
                    End Sub))
            Else
                allTasks.Add(Task.Factory.StartNew(
                    Sub()
                        ComputeVelocity2D(meshFaceVectors, meshCellWS, mps, depths, velX, velY, velMag, Nothing, Nothing, Nothing)
                    End Sub))
            End If
        End If

        Task.WaitAll(allTasks.ToArray())
    End Sub


    ''' <summary>
    ''' For each entry from JoinedMappedMeshes, keyed by mesh index, face-perpendicular
    ''' interpolation runs first and node-donated weighting second, both writing into the same
    ''' output arrays. Each optional argument is a per-mesh precomputation; when it is Nothing, that
    ''' mesh's slice is passed as Nothing.
    ''' </summary>
    Protected Sub ComputeVelocity2D(meshFaceVectors As Single()(), meshCellWS As Single()(), mps As RASGeometryMapPoints, clipPixelDepths() As Single,
                                                    valueX() As Single, valueY() As Single, valueMagnitude() As Single,
                                                    Optional meshFaceWSValues As FaceValues()() = Nothing,
                                                    Optional meshFaceTrueVels As Tuple(Of Vector2D, Vector2D)()() = Nothing,
                                                    Optional meshFPVels As FacePointVels()() = Nothing)
        For Each pair In mps.JoinedMappedMeshes()
            Dim meshIt = pair.Key
            Dim fvm = pair.Value.Item1
            Dim smm = pair.Value.Item2
            Dim cellWS = meshCellWS(meshIt)
            Dim vectors = meshFaceVectors(meshIt)
            ' The face-perpendicular pass comes before the node-weighted pass on the same arrays,
            ' so swapping the two calls changes which result remains wherever both write.
            ComputeFromFacePerpValues(fvm, vectors, valueX, valueY, valueMagnitude, cellWS, clipPixelDepths)
            Dim wsVals As FaceValues() = Nothing
            If meshFaceWSValues IsNot Nothing Then
                wsVals = meshFaceWSValues(meshIt)
            End If
            Dim trueFaceVels As Tuple(Of Vector2D, Vector2D)() = Nothing
            If meshFaceTrueVels IsNot Nothing Then
                trueFaceVels = meshFaceTrueVels(meshIt)
            End If
            Dim fpVels As FacePointVels() = Nothing
            If meshFPVels IsNot Nothing Then
                fpVels = meshFPVels(meshIt)
            End If
            Render2D_NodeDonatedWeights(smm, vectors, valueX, valueY, valueMagnitude, cellWS, clipPixelDepths, wsVals, trueFaceVels, fpVels)
        Next
    End Sub


    ''' <summary>
    ''' Runs only when a flow distribution exists; without one, 1D points keep their -9999 fill.
    ''' Each interpolation surface gets its own VelocityComputer1D loaded with the water surface and
    ''' flow, so parallel iterations share no computer state.
    ''' </summary>
    Private Sub ComputeVelocityInternal1DFromFlow(xsFlows() As Single, xsWaterSurfaces() As Single, mps As RASGeometryMapPoints, clipDepths() As Single,
                                                              velX() As Single, velY() As Single, velMag() As Single)
        If Not Me._flowDistribution Is Nothing Then
            System.Threading.Tasks.Parallel.ForEach(mps.MappedXSISs,
            Sub(interpSurface As MappedXSIS)
                Dim computer As New VelocityComputer1D(_flowDistribution, _XS, _XSIS)
                computer.UpdateXSIS(interpSurface.ID, xsWaterSurfaces, xsFlows)
                computer.ComputeVelocity(interpSurface.MapPoints, clipDepths, velMag, velX, velY)
            End Sub)
        End If
    End Sub

    ''' <summary>
    ''' For each interpolation surface, the velocities at the upstream and downstream cross sections
    ''' are averaged at the point's station and blended with point.Z as the upstream weight. The
    ''' blend is then laid along the point's stream direction.
    ''' </summary>
    Private Sub ComputeVelocityInternal1DFromVelocity(xsVelSubsections As Dictionary(Of Integer, Single()), mps As RASGeometryMapPoints, clipDepths() As Single,
                                                              velX() As Single, velY() As Single, velMag() As Single)
        System.Threading.Tasks.Parallel.ForEach(mps.MappedXSISs,
        Sub(interpSurface As MappedXSIS)
            Dim uId As Integer = _XSIS.GetUpstreamXSID(interpSurface.ID)
            Dim dId As Integer = _XSIS.GetDownstreamXSID(interpSurface.ID)
            ' Both cross-section IDs must be keys of the dictionary, or the indexer throws.
            Dim u As Single() = xsVelSubsections(uId)
            Dim d As Single() = xsVelSubsections(dId)
            ' The station computers convert the point's M value to a station on each cross section
            ' before the averaged value is taken.
            Dim uStation As Func(Of Single, Single) = _XS.GetStationComputer(uId)
            Dim dStation As Func(Of Single, Single) = _XS.GetStationComputer(dId)
            Utility.Parallel.SmartFor(
                interpSurface.MapPoints.Count,
                Sub(start, finish)
                    For i = start To finish
                        Dim point As XSISMapPoint = interpSurface.MapPoints(i)
                        ' Dry points and points with a -9999 depth are skipped and keep their
                        ' -9999 fill.
                        If clipDepths(point.Index) <= 0 Then
                            Continue For
                        End If
                        Dim uV As Single = Me._flowDistribution.AveragedMValue(uId, uStation(point.M), u)
                        Dim dV As Single = Me._flowDistribution.AveragedMValue(dId, dStation(point.M), d)
                        ' With point.Z = 0.25, uV = 2 and dV = 4, the magnitude is 2 * 0.25 + 4 *
                        ' 0.75 = 3.5.
                        Dim uDweight As Single = point.Z
                        Dim dDweight As Single = 1 - uDweight
                        Dim harmonic As Single = uV * uDweight + dV * dDweight
                        ' The components are the magnitude scaled by StreamNX and StreamNY, so the
                        ' vector's length equals the magnitude when those form a unit vector.
                        Dim harmonicX As Single = harmonic * point.StreamNX
                        Dim harmonicY As Single = harmonic * point.StreamNY
                        velX(point.Index) = harmonicX
                        velY(point.Index) = harmonicY
                        ' The magnitude is the blended value itself, not a length recomputed from
                        ' X and Y.
                        velMag(point.Index) = harmonic
                    Next
                End Sub, 4000)
        End Sub)
    End Sub
End Class
End Namespace
