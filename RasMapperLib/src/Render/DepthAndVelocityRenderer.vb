' Computes depth-velocity style rasters (depth × velocity, depth × velocity², or Froude number) at
' map points from RAS results, relying on a VelocityRenderer for per-point velocity and depth. A
' single profile can be run through the shared Compute, which fills an output array in place.
' Alternatively, GetComputer or GetDVComputer returns a closure that takes its result arrays from
' a buffer pool the caller supplies. The profile values Int32.MaxValue and Int32.MinValue ask for
' a maximum or minimum over all profiles, merged point by point from one per-profile computer
' each. -9999 marks no data, and both the arithmetic in Compute and the min/max merge skip it.
Option Explicit On
Option Strict On
Imports H5Assist
Imports RasMapperLib.Mesh
Imports RasMapperLib.Mapping
Imports System.Threading.Tasks
Imports System.Collections.Concurrent

Namespace Render
''' <summary>
''' Compute and GetDVComputer get velocity and depth from the wrapped VelocityRenderer and only
''' combine them according to the chosen DepthVelocityMethod; the private 1D and 2D helpers do their
''' own velocity work.
''' </summary>
Public Class DepthAndVelocityRenderer
    Inherits Renderer

    ''' <summary>
    ''' Built in the constructor from the same results; it supplies velocity and depth for single
    ''' profiles and is made to load every profile dataset before a max/min computer is built.
    ''' </summary>
    Private _velRenderer As VelocityRenderer
    ''' <summary>
    ''' Selects the formula; a value that Compute does not handle leaves its output at -9999, while
    ''' the 1D and 2D helpers throw NotImplementedException for anything besides the two product
    ''' methods.
    ''' </summary>
    Private _dvMethod As DepthVelocityMethod

#Region "Static Methods"

    ''' <summary>
    ''' Builds a throwaway renderer and runs the instance Compute; with profile Int32.MaxValue or
    ''' Int32.MinValue the output stays all -9999, because only GetDVComputer handles max/min.
    ''' </summary>
    Public Shared Sub Compute(ByVal res As RASResults, ByVal profile As Int32, ByVal mps As RASGeometryMapPoints, ByVal terrain() As Single,
ByRef outputDVValues() As Single, ByVal dvMethod As DepthVelocityMethod, Optional ByVal cache As CacheCollection = Nothing)

        Dim r As New DepthAndVelocityRenderer(res, cache, dvMethod)
        r.Compute(profile, mps, terrain, outputDVValues)

    End Sub

#End Region

    ''' <summary>
    ''' Single-valued HDF row cache taken from the shared cache collection for this result's HDF
    ''' file.
    ''' </summary>
    Private _resRowCache As H5RowCache(Of Single)

    ''' <summary>
    ''' _cache, _hdfFilename and _result are read after the base constructor returns, so it must
    ''' have set them.
    ''' </summary>
    Protected Sub New(ByVal res As RASResults, ByVal cache As CacheCollection, ByVal dvMethod As DepthVelocityMethod)
        MyBase.New(res, cache, True, False)
        _dvMethod = dvMethod

        _resRowCache = _cache.GetRowCache(Of Single)(_hdfFilename)

        ' Receives the caller's cache argument, which may be Nothing, rather than _cache.
        _velRenderer = New VelocityRenderer(_result, cache)

    End Sub

    ''' <summary>
    ''' Velocity and depth arrays come from the velocity renderer; each point where both are valid
    ''' gets the formula result, and every other point stays -9999.
    ''' </summary>
    Protected Sub Compute(ByVal profile As Int32, ByVal mps As RASGeometryMapPoints, ByVal terrain() As Single,
ByRef output() As Single)
        ' Presets output to -9999, sized by mps.InputCount, so that points the formulas skip keep
        ' the no-data value.
        Utility.Math.ArraySetAll(output, -9999.0F, mps.InputCount)
        Dim outVals As Single() = output ' lambdas can't capture the ByRef parameter

        ' The max/min sentinels skip all work here, leaving output entirely at -9999.
        If profile <> Int32.MaxValue AndAlso profile <> Int32.MinValue Then
            'Single profile - have to compute velocity and water surface (to get hydr depth)
            Dim velVals() As Single = Nothing, WS() As Single = Nothing
            ' velVals is indexed with the same i as WS, so it must be at least as long as WS.
            _velRenderer.Compute(profile, mps, terrain, Nothing, Nothing, velVals, WS)

            If _dvMethod = DepthVelocityMethod.DepthTimesVelocity Then
                ' Work is split into chunks of 4000 indices run in parallel, with start and fin
                ' inclusive. Example: depth 2 and velocity 3 give 6.
                Utility.Parallel.SmartFor(WS.Length, Sub(start, fin)
                                                         For i = start To fin
                                                             Dim w As Single = WS(i), v As Single = velVals(i)
                                                             If w <> -9999.0F AndAlso v <> -9999.0F Then outVals(i) = w * v
                                                         Next
                                                     End Sub, 4000)
            ElseIf _dvMethod = DepthVelocityMethod.DepthTimesVelocitySquared Then
                ' Example: depth 2 and velocity 3 give 2 × 3 × 3 = 18.
                Utility.Parallel.SmartFor(WS.Length, Sub(start, fin)
                                                         For i = start To fin
                                                             Dim w As Single = WS(i), v As Single = velVals(i)
                                                             If w <> -9999.0F AndAlso v <> -9999.0F Then outVals(i) = w * v * v
                                                         Next
                                                     End Sub, 4000)
            ElseIf _dvMethod = DepthVelocityMethod.Froude Then
                ' Gravity is read once, outside the loop. With g = 9.81, d = 2 and v = 3,
                ' sqrt(19.62) ≈ 4.43, so the Froude number is ≈ 0.68. A depth of exactly 0 passes
                ' the no-data test and yields infinity, or NaN when v is also 0.
                Dim g As Single = SharedData.Gravity
                Utility.Parallel.SmartFor(WS.Length, Sub(start, fin)
                                                         For i = start To fin
                                                             Dim w As Single = WS(i), v As Single = velVals(i)
                                                             If w <> -9999.0F AndAlso v <> -9999.0F Then outVals(i) = CSng(v / Math.Sqrt(g * w))
                                                         Next
                                                     End Sub, 4000)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Shared factory; the renderer only carries the results, method and cache into GetDVComputer.
    ''' </summary>
    Public Shared Function GetComputer(ByVal res As RASResults, ByVal profile As Int32, ByVal dvMethod As DepthVelocityMethod, ByVal cache As CacheCollection, _
        ByVal GetReusableBuffer As Func(Of Single()), ByVal ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())

        Dim r As New DepthAndVelocityRenderer(res, cache, dvMethod)
        Return r.GetDVComputer(profile, GetReusableBuffer, ReturnReusableBuffer)

    End Function

    ''' <summary>
    ''' Returns a function from (map points, terrain) to a result array taken from
    ''' GetReusableBuffer. For max/min, every per-profile computer is built once here, and each call
    ''' of the returned function runs all of them and merges the results.
    ''' </summary>
    Public Function GetDVComputer(ByVal profile As Int32,
        ByVal GetReusableBuffer As Func(Of Single()), ByVal ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())


        If profile = Int32.MaxValue OrElse profile = Int32.MinValue Then

            '----------------------------
            'Compute Multiprofile Max(Min)
            '----------------------------

            'Have to get the individual profile renderers
            'Design decision: worry about the memory here once, rather than having 5 or 6 renderers each doing their own thing

            _velRenderer.ForceLoadProfileDatasets()

            ' One computer per profile index from 0 to ProfileCount - 1; with zero profiles the
            ' merge loop never runs and every point stays -9999.
            Dim profRends As New List(Of Func(Of RASGeometryMapPoints, Single(), Single()))
            For i As Integer = 0 To _result.ProfileCount - 1
                profRends.Add(VelocityRenderer.GetDVProfileComputer(_result, i, _dvMethod, _cache, GetReusableBuffer, ReturnReusableBuffer))
            Next

            ' MinValue selects the minimum; MaxValue falls to the maximum branch.
            If profile = Int32.MinValue Then
                Return Function(mps, terrain)
                           Dim outputArr() As Single = GetReusableBuffer()
                           Utility.Math.ArraySetAll(outputArr, -9999.0F, mps.InputCount)

                           ' Each profile's array is merged and then handed back to the pool right
                           ' away, so besides outputArr only one profile array is held at a time.
                           For Each profRend In profRends
                               Dim arr() As Single = profRend(mps, terrain)

                               ' The loop length comes from the profile array, so outputArr must
                               ' be at least as long as each profile array.
                               For i As Integer = 0 To arr.Count - 1
                                   Dim curval As Single = outputArr(i)
                                   Dim profval As Single = arr(i)

                                   ' A no-data slot takes the profile value as is, possibly -9999
                                   ' again; a valid slot changes only when the profile value is
                                   ' also valid. Example over three profiles -9999, 4, 2: the slot
                                   ' stays -9999, becomes 4, then Min gives 2.
                                   If curval = -9999.0F Then
                                       outputArr(i) = profval
                                   ElseIf profval <> -9999.0F Then
                                       outputArr(i) = Math.Min(curval, profval)
                                   End If
                               Next
                               ReturnReusableBuffer(arr)
                           Next

                           ' outputArr is not returned to the pool here; releasing it is left to
                           ' whoever receives it.
                           Return outputArr
                       End Function
            Else
                ' Same merge as the minimum branch but with Math.Max, so the sequence -9999, 4, 2
                ' ends at 4.
                Return Function(mps, terrain)
                           Dim outputArr() As Single = GetReusableBuffer()
                           Utility.Math.ArraySetAll(outputArr, -9999.0F, mps.InputCount)

                           For Each profRend In profRends
                               Dim arr() As Single = profRend(mps, terrain)

                               For i As Integer = 0 To arr.Count - 1
                                   Dim curval As Single = outputArr(i)
                                   Dim profval As Single = arr(i)

                                   If curval = -9999.0F Then
                                       outputArr(i) = profval
                                   ElseIf profval <> -9999.0F Then
                                       outputArr(i) = Math.Max(curval, profval)
                                   End If
                               Next
                               ReturnReusableBuffer(arr)
                           Next

                           Return outputArr
                       End Function
            End If


        Else
            ' A single profile needs no merging, so the velocity renderer's own per-profile
            ' computer is returned directly.
            Return VelocityRenderer.GetDVProfileComputer(_result, profile, _dvMethod, _cache, GetReusableBuffer, ReturnReusableBuffer)
        End If

    End Function

#Region "Internal Methods"

#Region "Depth and Velocity Computation"

    ''' <summary>
    ''' Runs one parallel task per mapped cross-section interpolation surface; each task passes its
    ''' surface's map points to a velocity computer that writes into the shared output array.
    ''' </summary>
    Private Sub ComputeDVInternal1DProfile(ByVal xsWaterSurfaces() As Single, ByVal xsFlows() As Single, ByVal mps As RASGeometryMapPoints, ByVal clipDepths() As Single,
ByVal output() As Single)

        'Let's just do this in parallel.

        Parallel.ForEach(mps.MappedXSISs, Sub(interpSurface)
                                              ' A fresh VelocityComputer1D per task keeps
                                              ' per-surface state separate across parallel
                                              ' iterations.
                                              Dim velComp As New VelocityComputer1D(_flowDistribution, _XS, _XSIS)

                                              ' The surface must be loaded with this profile's
                                              ' cross-section water surfaces and flows before
                                              ' either DV call.
                                              velComp.UpdateXSIS(interpSurface.ID, xsWaterSurfaces, xsFlows)
                                              If _dvMethod = DepthVelocityMethod.DepthTimesVelocity Then
                                                  velComp.ComputeDV(interpSurface.MapPoints, clipDepths, output)
                                              ElseIf _dvMethod = DepthVelocityMethod.DepthTimesVelocitySquared Then
                                                  velComp.ComputeDVSquared(interpSurface.MapPoints, clipDepths, output)
                                              Else
                                                  ' Froude and any other method throw here; from
                                                  ' inside Parallel.ForEach the exception reaches the
                                                  ' caller wrapped in an AggregateException.
                                                  Throw New NotImplementedException
                                              End If

                                          End Sub)

    End Sub

    ''' <summary>
    ''' For each joined mesh, flat-map cells get one value per cell, while sloping-map cells are
    ''' computed at facepoints and then spread to pixels.
    ''' </summary>
    Private Sub ComputeDVInternal2D(ByVal mps As RASGeometryMapPoints, ByVal meshCellWSEL As Single()(), ByVal meshFaceDepths As Single()(), ByVal meshFaceVels As Single()(),
                                             ByVal clipPixelDepths() As Single, ByVal output() As Single)

        For Each gpair In mps.JoinedMappedMeshes
            ' The key of each pair is the mesh index, which selects the flow mesh and every
            ' per-mesh result array below.
            Dim meshIndex As Int32 = gpair.Key, flowMesh As MeshFV2D = _d2FlowArea.Meshes(meshIndex)
            Dim flatMap As FlatMeshMap = gpair.Value.Item1
            Dim slopMap As Mapping.SlopingMeshMap = gpair.Value.Item2

            Dim cellWSEL() As Single = meshCellWSEL(meshIndex)
            Dim meshFlatFaceVels() As Single = meshFaceVels(meshIndex)
            Dim meshSlopFaceDepths() As Single = meshFaceDepths(meshIndex)

            ' Face locations feed both the flat planar depth estimate and the facepoint depth
            ' computation.
            Dim facepointLocationFunc As Func(Of Int32, Point2Double) = _d2FlowArea.GetFaceLocationFunc(meshIndex)

            'Flat - Flat compute (interpolation) - compute velocity at cell center, interpolate depth at cell center, take their product
            If Not flatMap Is Nothing AndAlso flatMap.Cells.Count > 0 Then

                Parallel.ForEach(flatMap.Cells, Sub(flatCell)
                                                    Dim meshCell As Cell = flowMesh.Cell(flatCell.Index)

                                                    ' Dry cells, where the water surface is not above
                                                    ' the cell minimum plus the plot tolerance, are
                                                    ' skipped and keep their existing output value.
                                                    If cellWSEL(flatCell.Index) <= meshCell.MinimumElevation + MinWSPlotTolerance Then Exit Sub

                                                    ' Velocity at the cell center comes from a
                                                    ' least-squares fit of face-perpendicular
                                                    ' velocities, and depth from a plane through the
                                                    ' face depths. Example: speed 2 and depth 1.5 paint
                                                    ' 3 for DV or 6 for DV² across the cell.
                                                    Dim pfcv As ParticleTracking.Vector2D = flowMesh.ComputeCellValue_FacePerpLeastSquares(flatCell.Index, meshFlatFaceVels)
                                                    Dim pfeDepth As Single = flowMesh.ComputeCellValue_FacePlanarZ(flatCell.Index, meshSlopFaceDepths, facepointLocationFunc)
                                                    Dim vel As Single = pfcv.Magnitude
                                                    If _dvMethod = DepthVelocityMethod.DepthTimesVelocity Then
                                                        SimplePaint(flatCell, vel * pfeDepth, output)
                                                    ElseIf _dvMethod = DepthVelocityMethod.DepthTimesVelocitySquared Then
                                                        SimplePaint(flatCell, (vel * vel) * pfeDepth, output)
                                                    Else
                                                        Throw New NotImplementedException
                                                    End If

                                                End Sub)
            End If


            'Sloping - Sloping compute [Velocity at the cell center, Depth at the cell center], multiply them]
            If Not slopMap Is Nothing AndAlso slopMap.Cells.Count > 0 Then
                ' Face factors derived from cell water surfaces feed the sloping facepoint
                ' velocity fit.
                Dim FaceFactors() As Mesh.FaceValues = SlopingFactors.ComputeSlopingWSFaceFactors(_d2FlowArea, cellWSEL, slopMap)
                'The output facepoint values are based undered underlying facepoint index of 0..max2dFacepointIndexFound
                Dim avgFPVels() As Mesh.FacePointVels = flowMesh.ComputeSlopingFacepointVelocities_LeastSquares(meshFaceVels(meshIndex), FaceFactors, slopMap)
                ' Depths are computed for all facepoints, so FPDepths(i) shares the facepoint
                ' index used for avgFPVels.
                Dim FPDepths() As Single = flowMesh.ComputeAllFacepointHydrDepths(meshSlopFaceDepths, facepointLocationFunc)

                ' One slot per facepoint index; slots the loops below do not visit remain Nothing.
                Dim outputArrays(avgFPVels.Count - 1)() As Single

                ' With a unique facepoint list, only those facepoints are computed; without one,
                ' all of them are.
                If slopMap.UniqueFacePoints.IsNullOrEmpty = False Then
                    'The output arrays are based on underlying facepoint index of 0..Max2dFacepointIndexFound
                    Utility.Parallel.SmartFor(slopMap.UniqueFacePoints.Count, Sub(start, finish)
                                                                                  For k = start To finish
                                                                                      Dim i As Int32 = slopMap.UniqueFacePoints(k)
                                                                                      ' A facepoint can carry several velocity vectors;
                                                                                      ' each yields its own output value, all scaled by
                                                                                      ' that facepoint's single depth.
                                                                                      Dim fpv As Mesh.FacePointVels = avgFPVels(i)

                                                                                      'Make room for output
                                                                                      Dim outputArr(fpv.Velocity.Count - 1) As Single


                                                                                      For v = 0 To outputArr.Count - 1
                                                                                          Dim vel As Single = fpv.Velocity(v).Magnitude

                                                                                          If _dvMethod = DepthVelocityMethod.DepthTimesVelocity Then
                                                                                              outputArr(v) = vel * FPDepths(i)
                                                                                          ElseIf _dvMethod = DepthVelocityMethod.DepthTimesVelocitySquared Then
                                                                                              outputArr(v) = vel * vel * FPDepths(i)
                                                                                          Else
                                                                                              Throw New NotImplementedException
                                                                                          End If


                                                                                      Next

                                                                                      ' Stored by underlying facepoint index i, not by
                                                                                      ' position k in the unique list.
                                                                                      outputArrays(i) = outputArr
                                                                                  Next
                                                                              End Sub, 4000)
                Else
                    Utility.Parallel.SmartFor(avgFPVels.Count, Sub(start, finish)
                                                                   For i = start To finish
                                                                       Dim fpv As Mesh.FacePointVels = avgFPVels(i)

                                                                       'Make room for output
                                                                       Dim outputArr(fpv.Velocity.Count - 1) As Single


                                                                       For v = 0 To outputArr.Count - 1
                                                                           Dim vel As Single = fpv.Velocity(v).Magnitude

                                                                           If _dvMethod = DepthVelocityMethod.DepthTimesVelocity Then
                                                                               outputArr(v) = vel * FPDepths(i)
                                                                           ElseIf _dvMethod = DepthVelocityMethod.DepthTimesVelocitySquared Then
                                                                               outputArr(v) = vel * vel * FPDepths(i)
                                                                           Else
                                                                               Throw New NotImplementedException
                                                                           End If


                                                                       Next

                                                                       ' Each index i belongs to exactly one chunk, so
                                                                       ' parallel writes to outputArrays never collide.
                                                                       outputArrays(i) = outputArr
                                                                   Next
                                                               End Sub, 4000)
                End If


                ' Facepoint arrays become pixel values here, using the clipped pixel depths and
                ' the cell water surfaces.
                Me.ComputeFromFacepointValues(slopMap, outputArrays, output, clipPixelDepths, cellWSEL)

            End If

        Next


    End Sub

#End Region
#End Region

#Region "Additional Info and Naming Methods"

    ''' <summary>
    ''' Picks HDF dataset paths for velocity, water surface and flow according to whether the
    ''' results are unsteady or steady.
    ''' </summary>
    Protected Sub GetDatasetNames(ByRef velNames As Names, ByRef wsNames As Names, ByRef flowNames As Names, _
    ByVal dvMethod As DepthVelocityMethod)

        ' velNames and flowNames are replaced with fresh objects, but wsNames is not, so any of
        ' its fields not assigned below keep what the caller passed in.
        velNames = New Names()
        flowNames = New Names()

        If _result.UnsteadyHydraulics Then

            '----------------------------
            'Case: MAX (at least for 2D stuff I think)
            '----------------------------
            wsNames.Max2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MaxWaterSurface.Name(_d2FlowAreaNames)
            ' Row 0 is recorded for both the max and min summary datasets.
            wsNames.Max2DRow = 0
            wsNames.Min2D = RasMapperLib.Names.ResultsDatasets.Unsteady.SummaryOutput.FlowAreas.MinWaterSurface.Name(_d2FlowAreaNames)
            wsNames.Min2DRow = 0


            ' Unsteady 1D uses fixed time-series paths for water surface and flow, and no 1D
            ' velocity name is set.
            wsNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"
            flowNames.Profile1D = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow"

            ' Unsteady 2D paths are built from the flow area names.
            wsNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.WaterSurface(_d2FlowAreaNames)
            velNames.Profile2D = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.FaceVelocity(_d2FlowAreaNames)

        ElseIf _result.SteadyHydraulics Then
            ' Steady results set only the 1D water surface and flow paths and leave velNames
            ' empty; results that are neither steady nor unsteady set nothing beyond what wsNames
            ' already held.
            wsNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Water Surface"
            flowNames.Profile1D = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Flow"
        End If


    End Sub
#End Region

End Class
End Namespace
