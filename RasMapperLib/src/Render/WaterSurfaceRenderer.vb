' Computes a water-surface elevation for every map point of a RASGeometryMapPoints set from one
' result profile, and can also compute the time at which each point took that surface. 1D
' cross-section interpolation surfaces, storage areas and 2D mesh areas each render into one
' shared output array through parallel tasks. Dataset names come from _names and rows are read
' through _rowCache. Compute waits for all tasks before clipping against terrain. GetComputer does
' the profile reads once and returns a closure that can be called for many point sets.
Imports System.Runtime.InteropServices
Imports RasMapperLib.Utility
Imports RasMapperLib.Mapping

Namespace Render
Public Class WaterSurfaceRenderer
    Inherits Renderer

    ''' <summary>
    ''' Dataset names for the 1D, storage-area and 2D results. The constructor fills and validates
    ''' them, and every compute path queries them by profile.
    ''' </summary>
    Protected _names As Names
    ''' <summary>
    ''' Row cache for _hdfFilename, shared by every read in this instance so repeated profile rows
    ''' are not re-read from the file.
    ''' </summary>
    Protected _rowCache As H5Assist.Caching.H5RowCache(Of Single)

    ''' <summary>
    ''' Computes time values as well as water surfaces, so the profile must be Integer.MaxValue or
    ''' Integer.MinValue, or Compute throws.
    ''' </summary>
    Public Shared Sub ComputeTimeAtWaterSurface(res As RASResults, profile As Integer, mps As RASGeometryMapPoints, ByRef waterSurfaces() As Single, _
                                                ByRef times As Single(), _
                                        Optional ByVal clipTerrain As Single() = Nothing, _
                                        Optional cache As H5Assist.Caching.CacheCollection = Nothing)
        ' Passing Nothing as the depth threshold gives 0.0, so the shallow-cell reset in
        ' ComputeWaterSurfaceInternal2D is skipped.
        Dim wsr As New Render.WaterSurfaceRenderer(res, cache, Nothing)
        wsr.ReportTimeAtWaterSurface = True
        wsr.Compute(profile, mps, waterSurfaces, clipTerrain, times)
    End Sub

    ''' <summary>
    ''' Convenience wrapper that builds a throwaway renderer with no depth threshold and no time
    ''' reporting.
    ''' </summary>
    Public Shared Sub Compute(res As RASResults, profile As Integer, mps As RASGeometryMapPoints, ByRef waterSurfaces() As Single, _
                                        Optional ByVal clipTerrain As Single() = Nothing, _
                                        Optional cache As H5Assist.Caching.CacheCollection = Nothing)
        Dim wsr As New Render.WaterSurfaceRenderer(res, cache, Nothing)
        wsr.Compute(profile, mps, waterSurfaces, clipTerrain)
    End Sub

    ''' <summary>
    ''' A Nothing depthThreshold becomes 0.0, which turns off the depth-threshold reset because that
    ''' step runs only when the value is above zero.
    ''' </summary>
    Public Sub New(ByVal res As RASResults, Optional cache As H5Assist.Caching.CacheCollection = Nothing, Optional ByVal depthThreshold As Double = Nothing)
        MyBase.New(res, cache, False, False)
        ' The names must exist before Validate checks them against the results file. A failing
        ' validation stops construction before the row cache is made.
        _names = Me.GetWaterSurfaceDatasetNames()

        _depthThreshold = depthThreshold
        _names.Validate(_hdfFilename)

        _rowCache = _cache.GetRowCache(Of Single)(_hdfFilename)
    End Sub

    ''' <summary>
    ''' Static entry point for callers that render many tiles. Building the renderer and
    ''' precomputing face-point values happen here once, not on each call.
    ''' </summary>
    Public Shared Function GetComputer(res As RASResults, profile As Integer, cache As H5Assist.Caching.CacheCollection, _
                                       GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single()), _
                                       Optional allowNegativeValues As Boolean = False) As Func(Of RASGeometryMapPoints, Single(), Single())
        Dim wsr As New WaterSurfaceRenderer(res, cache, Nothing)
        Return wsr.GetComputer(profile, allowNegativeValues, GetReusableBuffer, ReturnReusableBuffer)
    End Function

    ''' <summary>
    ''' Reads every profile row and derived mesh value up front and captures them in the returned
    ''' closure. Each closure call then only fills a pooled buffer for its map points and masks it
    ''' against the given terrain.
    ''' </summary>
    Public Function GetComputer(profile As Integer, allowNegativeValues As Boolean, _
            GetReusableBuffer As Func(Of Single()), ReturnReusableBuffer As Action(Of Single())) As Func(Of RASGeometryMapPoints, Single(), Single())
        ' 1D Setup
        Dim xis_dsn As String = Nothing
        Dim num As Integer
        ' num is the row index within the dataset named by xis_dsn. It is passed by reference and
        ' read back on the next line.
        _names.Get1D(profile, xis_dsn, num)
        Dim xs_wses As Single() = Nothing
        Dim xs_enc As Tuple(Of Single, Single)() = Nothing
        ' Holds a failed 1D read so the error is raised only when a later call actually maps
        ' cross-section points. Calls that map only storage areas or meshes still work.
        Dim xs_err As Exception = Nothing


        Dim sa_dsn As String = Nothing
        Dim saNum As Integer
        _names.GetSA(profile, sa_dsn, saNum)
        Dim sa_wses As Single() = Nothing

        ' 2D Setup

        Dim mesh_dsn_arr As List(Of String) = Nothing
        Dim num_2d As Integer
        _names.Get2D(profile, mesh_dsn_arr, num_2d)

        If Not String.IsNullOrEmpty(xis_dsn) Then
            Try
                ' Both reads sit in one Try, so a failure of either leaves xs_err set and blocks
                ' all 1D rendering in the closure.
                xs_wses = _rowCache.EnsureGetRow(xis_dsn, num)
                xs_enc = _result.ReadXSEncroachments(profile)
            Catch ex As Exception
                ' This must be a cross sections free Unsteady Result.
                xs_err = ex
            End Try
        End If

        If Not String.IsNullOrEmpty(sa_dsn) Then
            ' Unlike the 1D read this is not guarded, so a failure here propagates out of
            ' GetComputer itself.
            sa_wses = _rowCache.EnsureGetRow(sa_dsn, saNum)
        End If

        Dim meshCellWaterSurfaces As Single()() = Nothing
        Dim fpe As RasMapperLib.Mesh.FaceValues()() = Nothing
        Dim fpWSE As Single()()() = Nothing
        Dim fpLocalWSE As Single()()() = Nothing

        ' Get the Face point Water Surface by mesh and break the aliasing for each mesh.
        ' Do not thread the mesh loop, threading occurs in each mesh's face points and face aliasing.
        If Not mesh_dsn_arr.IsNullOrEmpty() Then
            ' Passing Nothing for the map points reads cell values for every mesh rather than only
            ' the mapped ones, because the closure can later serve any point set.
            meshCellWaterSurfaces = Me.ReadMappedMeshProfile(mesh_dsn_arr, num_2d, _rowCache, Nothing)
            ' Fills fpWSE with face-point water surfaces for each mesh. Later steps index it by
            ' mesh and then by face point.
            SlopingFactors.ComputeAllSlopingWSFacePointValues(_d2FlowArea, meshCellWaterSurfaces, fpe, fpWSE)

            ' Regroups face-point values per cell, indexed as mesh, then cell, then that cell's
            ' face points. This is the layout the Pretty render mode consumes.
            fpLocalWSE = New Single(_d2FlowArea.MeshCount - 1)()() {}
            For meshIdx As Integer = 0 To _d2FlowArea.MeshCount - 1
                Dim m As MeshFV2D = _d2FlowArea.Meshes()(meshIdx)
                Dim meshFPWSE As Single()() = fpWSE(meshIdx)
                Dim cellFPWSE As Single()() = New Single(m.CellCount - 1)() {}
                For cellIdx As Integer = 0 To m.CellCount - 1
                    cellFPWSE(cellIdx) = m.GetFPLocalValues(cellIdx, meshFPWSE)
                Next
                fpLocalWSE(meshIdx) = cellFPWSE
            Next
        End If

        Return Function(mps, terrain)
                   ' A fresh or pooled buffer is reset to -9999 up to InputCount. Any pixel that
                   ' no task writes keeps that fill value.
                   Dim waterSurfaces = GetReusableBuffer()
                   Utility.Math.ArraySetAll(waterSurfaces, -9999.0F, mps.InputCount)
                   Dim tasks As New List(Of Task)

                   ' For each mapped XS interpolation surfaces, render the pixels into it

                   If Not String.IsNullOrEmpty(xis_dsn) AndAlso mps.MappedXSISs.Count > 0 Then
                       ' The buffer goes back to the pool before throwing, so a failed 1D read
                       ' does not leak pooled arrays.
                       If xs_err IsNot Nothing Then
                           If ReturnReusableBuffer IsNot Nothing Then ReturnReusableBuffer(waterSurfaces)
                           Throw New InvalidOperationException("Cross section results could not be read.", xs_err)
                       End If
                       tasks.Add(Task.Factory.StartNew(
                           Sub()
                               Me.ComputeWaterSurface1DInternal(mps, xs_wses, xs_enc, waterSurfaces)
                           End Sub))
                   End If

                   ' For each mapped SA, render the pixels into it
                   If Not String.IsNullOrEmpty(sa_dsn) AndAlso mps.MappedSAs.Count > 0 Then
                       tasks.Add(Task.Factory.StartNew(
                           Sub()
                               Me.ComputeWaterSurfaceInternalSA(mps, sa_wses, waterSurfaces)
                           End Sub))
                   End If

                   ' For each mapped mesh, render the pixels into it
                   If Not meshCellWaterSurfaces.IsNullOrEmpty AndAlso mps.HasMapped2DCells Then
                       ' Flat areas always use the cell value directly, whatever the render mode.
                       For Each fma In mps.FlatMapped2DAreas
                           Dim meshVals As Single() = meshCellWaterSurfaces(fma.MeshIndex)
                           tasks.Add(Task.Factory.StartNew(Sub()
                                                               Me.ComputeCellValuesFlat(fma, meshVals, waterSurfaces, Nothing, meshVals)
                                                           End Sub))
                       Next

                       For Each sma In mps.SlopingMapped2DAreas
                           Dim meshVals As Single() = meshCellWaterSurfaces(sma.MeshIndex)
                           ' Per-cell face-point values come from the setup above, so no
                           ' face-point computation happens per call.
                           Dim faceVals As Single()() = fpLocalWSE(sma.MeshIndex)

                           ' AsComputed draws sloping areas flat like the loop above. Pretty
                           ' interpolates inside each cell from its face points. Any other mode
                           ' throws.
                           If SharedData.CellRenderMode = SharedData.CellRenderMethod.AsComputed Then
                               tasks.Add(Task.Factory.StartNew(
                                        Sub()
                                            Me.ComputeCellValuesFlat(sma, meshVals, waterSurfaces, Nothing, meshVals)
                                        End Sub))
                           ElseIf SharedData.CellRenderMode = SharedData.CellRenderMethod.Pretty Then
                               tasks.Add(Task.Factory.StartNew(
                                Sub()
                                    Me.ComputeFromFacepointValuesPixelParallelCellLocal(sma, faceVals, waterSurfaces, Nothing, meshVals)
                                End Sub))
                           Else
                               Throw New NotImplementedException
                           End If
                       Next
                   End If

                   ' When nothing rendered, the buffer is returned without terrain masking. It is
                   ' still all fill values.
                   If tasks.Count = 0 Then Return waterSurfaces

                   ' All tasks write into the same buffer, so masking must wait until every task
                   ' finishes.
                   Task.WaitAll(tasks.ToArray)

                   ' With negative values allowed, only pixels with fill-value terrain are
                   ' cleared. Surfaces below the ground are kept.
                   If allowNegativeValues Then
                       Parallel.SmartFor(waterSurfaces.Count,
                                          Sub(start, finish)
                                              For i = start To finish
                                                  If terrain(i) = -9999.0F Then
                                                      waterSurfaces(i) = -9999.0F
                                                  End If
                                              Next
                                          End Sub, 256)
                   Else
                       Parallel.SmartFor(waterSurfaces.Count,
                                      Sub(start, finish)
                                          For i = start To finish
                                              ' Clears dry pixels. With terrain 100.0 and
                                              ' MinWSPlotTolerance 0.01, a surface of 100.005 is
                                              ' below 100.01 and becomes -9999.
                                              If waterSurfaces(i) < terrain(i) + Me.MinWSPlotTolerance OrElse _
                                                  terrain(i) = -9999.0F Then
                                                  waterSurfaces(i) = -9999.0F
                                              End If
                                          Next
                                      End Sub, 256)
                   End If

                   Return waterSurfaces
               End Function
    End Function

    ''' <summary>
    ''' Main entry point. It fills waterSurfaces and, when ReportTimeAtWaterSurface is set,
    ''' outputTimes. Clipping and time masking happen only if clipTerrain is given.
    ''' </summary>
    Public Overridable Sub Compute(profile As Integer, mps As RASGeometryMapPoints, ByRef waterSurfaces() As Single, _
                                        Optional ByVal clipTerrain As Single() = Nothing, _
                               Optional ByRef outputTimes As Single() = Nothing)

        If ReportTimeAtWaterSurface Then
            ' Time reporting accepts only the Integer.MaxValue and Integer.MinValue profiles. Each
            ' time row read below is a fixed row index that does not depend on the profile.
            If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then
                ' ok
            Else
                Throw New Exception("Option ReportTimeAtWaterSurface can only be used with Max or Min profiles.")
            End If
            ' The times are prefilled so pixels that get no time keep -9999. This includes pixels
            ' skipped by the 1D levee test, because no time is written for them.
            Utility.Math.ArraySetAll(outputTimes, -9999.0F, mps.InputCount)
        End If

        ' Runs after the time-option check, so an invalid profile with time reporting fails on the
        ' first message.
        ValidateProfileIndex(profile)

        Utility.Math.ArraySetAll(waterSurfaces, -9999.0F, mps.InputCount)
        Dim tasks As New List(Of Task)
        ' A copy of the ByRef parameter's reference, because lambdas cannot capture a ByRef
        ' parameter. The tasks write through this alias.
        Dim outWaterSurfaces As Single() = waterSurfaces

        ' 1D Setup
        Dim xis_dsn As String = Nothing
        Dim num As Integer
        _names.Get1D(profile, xis_dsn, num)

        ' For each mapped XS interpolation surfaces, render the pixels into it

        If Not String.IsNullOrEmpty(xis_dsn) AndAlso mps.MappedXSISs.Count > 0 Then
            Dim xs_wses As Single() = _rowCache.EnsureGetRow(xis_dsn, num)
            Dim xs_enc As Tuple(Of Single, Single)() = _result.ReadXSEncroachments(profile)

            Dim inject_time As Action(Of Integer, Integer, XSISMapPoint, Single) = Nothing
            If Me.ReportTimeAtWaterSurface Then
                Dim outTimes As Single() = outputTimes
                ' The time row is read from the same dataset as the surfaces but at fixed row 2,
                ' per the existing note.
                Dim t1d As Single() = _rowCache.EnsureGetRow(xis_dsn, 2) ' assumes Max has been processed

                ' Interpolates time with the same weights as the surface. With Z = 0.25, an
                ' upstream time of 8 and a downstream time of 12, the result is 8*0.25 + 12*0.75 =
                ' 11.
                inject_time = Sub(usxs, dsxs, pixel, ws)
                                  If ws = -9999.0F Then
                                      outTimes(pixel.Index) = -9999.0F
                                      Return
                                  End If
                                  ' The injector receives cross-section IDs, so t1d is indexed per
                                  ' cross section just like xs_wses.
                                  Dim time_us As Single = t1d(usxs)
                                  Dim time_ds As Single = t1d(dsxs)
                                  Dim d2 As Single = (1.0F - pixel.Z)
                                  Dim time_pixel As Single = time_us * pixel.Z + time_ds * d2
                                  outTimes(pixel.Index) = time_pixel
                              End Sub
            End If

            tasks.Add(Task.Factory.StartNew(
                            Sub()
                                Me.ComputeWaterSurface1DInternal(mps, xs_wses, xs_enc, outWaterSurfaces, inject_time)
                            End Sub))
        End If

        Dim sa_dsn As String = Nothing
        Dim saNum As Integer
        _names.GetSA(profile, sa_dsn, saNum)

        ' For each mapped SA, render the pixels into it
        If Not String.IsNullOrEmpty(sa_dsn) AndAlso mps.MappedSAs.Count > 0 Then
            Dim sa_wses As Single() = _rowCache.EnsureGetRow(sa_dsn, saNum)

            If Me.ReportTimeAtWaterSurface Then
                Dim outTimes As Single() = outputTimes
                ' Storage-area times come from row 1 of the storage-area dataset, indexed by
                ' storage-area ID.
                Dim t1d As Single() = _rowCache.EnsureGetRow(sa_dsn, 1)

                ' Times are written synchronously here, before the storage-area surface task
                ' starts. Every map point of a storage area gets that area's single time.
                For Each sm In mps.MappedSAs
                    Dim t As Single = t1d(sm.ID)
                    Dim mapPoints As List(Of Integer) = sm.MapPoints
                    Parallel.SmartFor(mapPoints.Count,
                                Sub(start, finish)
                                    For i = start To finish
                                        outTimes(mapPoints(i)) = t
                                    Next
                                End Sub, 256)
                Next
            End If

            tasks.Add(Task.Factory.StartNew(
                            Sub()
                                Me.ComputeWaterSurfaceInternalSA(mps, sa_wses, outWaterSurfaces)
                            End Sub))
        End If

        ' 2D Setup

        Dim mesh_dsn_arr As List(Of String) = Nothing
        Dim num_2d As Integer
        _names.Get2D(profile, mesh_dsn_arr, num_2d)

        Dim meshCellWaterSurfaces As Single()() = Nothing
        Dim meshCellInTimes As Single()() = Nothing

        ' The mapped point set is passed, unlike GetComputer. A Nothing result is handled by
        ' ComputeWaterSurfaceInternal2D, which then returns no tasks.
        meshCellWaterSurfaces = Me.ReadMappedMeshProfile(mesh_dsn_arr, num_2d, _rowCache, mps)
        meshCellInTimes = Nothing

        If Me.ReportTimeAtWaterSurface Then
            ' Mesh times are row 1 of the same mesh datasets, read for the same mapped points as
            ' the surfaces.
            Dim t1d = Me.ReadMappedMeshProfile(mesh_dsn_arr, 1, _rowCache, mps)
            meshCellInTimes = t1d
        End If

        ' Passes the ByRef waterSurfaces directly because it is not captured in a lambda here. It
        ' refers to the same array as outWaterSurfaces.
        tasks.AddRange(ComputeWaterSurfaceInternal2D(mps, meshCellWaterSurfaces, waterSurfaces, meshCellInTimes, outputTimes))


        ' Returns without clipping when no source produced a task, so the output remains all fill
        ' values.
        If tasks.Count = 0 Then Return
        Task.WaitAll(tasks.ToArray)

        ' Without terrain, surfaces are left as rendered, including any below ground.
        If clipTerrain Is Nothing Then Return

        Parallel.SmartFor(waterSurfaces.Count,
                                Sub(start, finish)
                                    For i = start To finish
                                        ' The same dry test as in GetComputer: a pixel is cleared
                                        ' when it is below ground plus tolerance or when the
                                        ' terrain there is the fill value.
                                        If outWaterSurfaces(i) < clipTerrain(i) + Me.MinWSPlotTolerance OrElse _
                                            clipTerrain(i) = -9999.0F Then
                                            outWaterSurfaces(i) = -9999.0F
                                        End If
                                    Next
                                End Sub, 4000)

        ' Runs after the surface clipping, so it compares against surfaces that may already be set
        ' to -9999.
        If Me.ReportTimeAtWaterSurface Then
            Dim outTimes As Single() = outputTimes
            Parallel.SmartFor(waterSurfaces.Count,
                        Sub(start, finish)
                            For i = start To finish
                                If outWaterSurfaces(i) < clipTerrain(i) + Me.MinWSPlotTolerance OrElse _
                                   clipTerrain(i) = -9999.0F Then
                                    outTimes(i) = -9999.0F
                                End If
                            Next
                        End Sub, 4000)
        End If

    End Sub

    ''' <summary>
    ''' Returns cell surfaces for all meshes in the profile. Passing Nothing for the map points
    ''' means the read is not limited to any mapped subset.
    ''' </summary>
    Public Function GetMeshCellWaterSurface(profile As Integer) As Single()()
        Dim mesh_dsn_arr As List(Of String) = Nothing
        Dim num_2d As Integer
        _names.Get2D(profile, mesh_dsn_arr, num_2d)
        Return Me.ReadMappedMeshProfile(mesh_dsn_arr, num_2d, _rowCache, Nothing)
    End Function

    ''' <summary>
    ''' Renders only the 1D contribution, without time reporting, clipping or the storage-area and
    ''' 2D sources. The output is prefilled so unmapped pixels stay at -9999.
    ''' </summary>
    Public Sub ComputeWaterSurface1D(mps As RASGeometryMapPoints, profile As Integer, ByRef outWSEL As Single())
        Utility.Math.ArraySetAll(outWSEL, -9999.0F, mps.InputCount)
        Dim xis_dsn As String = Nothing
        Dim num As Integer
        _names.Get1D(profile, xis_dsn, num)
        ' Gets the row cache from _cache here instead of using the _rowCache field.
        Dim rowCache As H5Assist.Caching.H5RowCache(Of Single) = _cache.GetRowCache(Of Single)(_hdfFilename)

        If Not String.IsNullOrEmpty(xis_dsn) AndAlso mps.MappedXSISs.Count > 0 Then
            Dim wses As Single() = rowCache.EnsureGetRow(xis_dsn, num)
            Dim encs As Tuple(Of Single, Single)() = _result.ReadXSEncroachments(profile)
            ComputeWaterSurface1DInternal(mps, wses, encs, outWSEL)
        End If
    End Sub

    ''' <summary>
    ''' Renders only the 2D mesh contribution for the given profile and blocks until every mesh task
    ''' completes. No terrain clipping is done.
    ''' </summary>
    Public Sub ComputeWaterSurface2D(mps As RASGeometryMapPoints, profile As Integer, ByRef outWSEL As Single())
        Utility.Math.ArraySetAll(outWSEL, -9999.0F, mps.InputCount)

        ' 2D Setup
        Dim mesh_dsn_arr As List(Of String) = Nothing
        Dim num_2d As Integer
        _names.Get2D(profile, mesh_dsn_arr, num_2d)
        Dim rowCache As H5Assist.Caching.H5RowCache(Of Single) = _cache.GetRowCache(Of Single)(_hdfFilename)

        Dim meshWSEs As Single()() = ReadMappedMeshProfile(mesh_dsn_arr, num_2d, rowCache, mps)
        ' Passing no time arrays is valid only because ReportTimeAtWaterSurface is not expected to
        ' be set on this path. If it were set, meshInTimes would be Nothing when indexed.
        Dim tasks = ComputeWaterSurfaceInternal2D(mps, meshWSEs, outWSEL)
        Task.WaitAll(tasks.ToArray)
    End Sub

    ''' <summary>
    ''' Each mapped interpolation surface takes the bounding upstream and downstream cross sections.
    ''' Pixels are linearly weighted by Z, and pixels outside levees or encroachments are skipped or
    ''' cleared. The injector, when given, gets every pixel that receives a surface.
    ''' </summary>
    Protected Sub ComputeWaterSurface1DInternal(mps As RASGeometryMapPoints, xsWaterSurfaces As Single(), xsEncroachments As Tuple(Of Single, Single)(), _
                                                outWaterSurfaces As Single(), _
                                                Optional injector As Action(Of Integer, Integer, XSISMapPoint, Single) = Nothing)

        Dim interpSurfaces = _geometry.XSInterpolationSurface

        Dim xs As RASXS = _geometry.XS
        xs.FeatureTable() ' Build the table for feature because it is not thread safe

        ' Each interpolation surface writes to different portion of the output array, so no need to worry locking 
        System.Threading.Tasks.Parallel.ForEach(mps.MappedXSISs, _
                Sub(interpSurface)
                    ' We need the pixel's z and m values
                    Dim xsisID = interpSurface.ID

                    Dim usXSID As Integer = _XSIS.GetUpstreamXSID(xsisID)
                    Dim dsXSID As Integer = _XSIS.GetDownstreamXSID(xsisID)

                    ' Surfaces whose cross-section IDs fall outside the result row are skipped,
                    ' and their pixels keep the prefilled value.
                    If xsWaterSurfaces.Length <= usXSID OrElse _
                        xsWaterSurfaces.Length <= dsXSID Then Exit Sub


                    Dim us As Single = xsWaterSurfaces(usXSID)
                    Dim ds As Single = xsWaterSurfaces(dsXSID)

                    Dim usXSLevees As LeveeProperties = xs.GetLeveeProperties(usXSID)
                    Dim dsXSLevees As LeveeProperties = xs.GetLeveeProperties(dsXSID)

                    Dim leftLevee As Boolean = False
                    ' A levee limits the surface only when it exists at both bounding sections and
                    ' its crest is above the water surface at each. If it is overtopped on either
                    ' side, flow spreads past it.
                    If usXSLevees.LeftExists AndAlso dsXSLevees.LeftExists AndAlso _
                        (usXSLevees.LeftElevation > us AndAlso dsXSLevees.LeftElevation > ds) Then
                        leftLevee = True
                    End If

                    Dim rightLevee As Boolean = False
                    If usXSLevees.RightExists AndAlso dsXSLevees.RightExists AndAlso _
                        (usXSLevees.RightElevation > us AndAlso dsXSLevees.RightElevation > ds) Then
                        rightLevee = True
                    End If

                    ' Default bounds used when no encroachment data applies. Pixels are cleared
                    ' only if their M value falls outside this range.
                    Dim usLeft = -2.0F
                    Dim usRight = 2.0F
                    Dim dsLeft = -2.0F
                    Dim dsRight = 2.0F
                    If Not xsEncroachments.IsNullOrEmpty Then
                        Dim enc1 As Tuple(Of Single, Single) = xsEncroachments(usXSID)
                        Dim enc2 As Tuple(Of Single, Single) = xsEncroachments(dsXSID)

                        ' A side gets encroachment bounds only when both sections give a non-NaN
                        ' station. ComputeM converts that station into the same M scale that
                        ' pixels carry.
                        If Not Single.IsNaN(enc1.Item1) AndAlso Not Single.IsNaN(enc2.Item1) Then
                            usLeft = xs.ComputeM(usXSID, enc1.Item1)
                            dsLeft = xs.ComputeM(dsXSID, enc2.Item1)
                        End If

                        If Not Single.IsNaN(enc1.Item2) AndAlso Not Single.IsNaN(enc2.Item2) Then
                            usRight = xs.ComputeM(usXSID, enc1.Item2)
                            dsRight = xs.ComputeM(dsXSID, enc2.Item2)
                        End If
                    End If

                    For Each pixel In interpSurface.MapPoints
                        Dim d2 As Single = (1.0F - pixel.Z)

                        ' Z is the upstream weight. With us = 10, ds = 6 and Z = 0.25, ws =
                        ' 10*0.25 + 6*0.75 = 7.0.
                        Dim ws As Single = us * pixel.Z + ds * d2
                        If leftLevee Then
                            ' The levee position is interpolated like the surface. With upstream
                            ' LeftM 0.2, downstream LeftM 0.4 and Z = 0.5, the limit is 0.3, so a
                            ' pixel at M = 0.25 is skipped.
                            Dim xsXL = usXSLevees.LeftM * pixel.Z + dsXSLevees.LeftM * d2
                            If pixel.M < xsXL Then
                                ' Skipped pixels are not written at all, so they keep whatever
                                ' value the caller put there, which is -9999 in every caller
                                ' shown.
                                Continue For
                            End If
                        End If

                        If rightLevee Then
                            Dim rb = usXSLevees.RightM * pixel.Z + dsXSLevees.RightM * d2
                            If pixel.M > rb Then
                                Continue For
                            End If
                        End If

                        Dim lb = usLeft * pixel.Z + dsLeft * d2
                        Dim rb2 = usRight * pixel.Z + dsRight * d2

                        ' Pixels outside the interpolated encroachment bounds are explicitly set
                        ' to -9999. The injector is called only for pixels inside them.
                        If pixel.M < lb OrElse pixel.M > rb2 Then
                            outWaterSurfaces(pixel.Index) = -9999.0F
                        Else
                            outWaterSurfaces(pixel.Index) = ws
                            If injector IsNot Nothing Then
                                injector(usXSID, dsXSID, pixel, ws)
                            End If
                        End If
                    Next
                End Sub)
    End Sub

    ''' <summary>
    ''' Each storage area gives one constant surface, indexed by its ID, and that value is copied to
    ''' all of its map points. The areas run sequentially, and each area's point copy runs in
    ''' parallel.
    ''' </summary>
    Protected Sub ComputeWaterSurfaceInternalSA(ByVal mps As RASGeometryMapPoints, ByVal saWaterSurfaces() As Single, ByVal waterSurfaces() As Single)
        For Each sa In mps.MappedSAs
            Dim saWS As Single = saWaterSurfaces(sa.ID)
            Dim mapPoints As List(Of Integer) = sa.MapPoints

            Parallel.SmartFor(mapPoints.Count,
                                Sub(start, finish)
                                    For i = start To finish
                                        waterSurfaces(mapPoints(i)) = saWS
                                    Next
                                End Sub, 256)
        Next
    End Sub

    ''' <summary>
    ''' Builds, but does not wait for, one rendering task per flat or sloping mesh area, plus one
    ''' time task each when time reporting is on. The caller must wait on the returned tasks before
    ''' reading the outputs.
    ''' </summary>
    Protected Function ComputeWaterSurfaceInternal2D(mps As RASGeometryMapPoints, meshCellWaterSurfaces As Single()(), _
                    ByVal outWaterSurfaces() As Single, _
                    Optional ByVal meshInTimes As Single()() = Nothing, _
                    Optional ByVal outTimes As Single() = Nothing) As List(Of Task)

        Dim tasks As New List(Of Task)

        ' A Nothing cell array means no 2D data, so an empty list is returned and callers can
        ' WaitAll or AddRange without a special case.
        If meshCellWaterSurfaces Is Nothing Then Return tasks


        ' For each mapped slope mesh surfaces WSE, render the pixels into it

        For Each fma In mps.FlatMapped2DAreas
            Dim meshVals As Single() = meshCellWaterSurfaces(fma.MeshIndex)
            Dim meshTimes As Single() = Nothing

            If Me.ReportTimeAtWaterSurface Then
                meshTimes = meshInTimes(fma.MeshIndex)
            End If

            ' Shallow-cell reset. With a cell surface of 100.02, a cell minimum of 100.0 and a
            ' threshold of 0.05, the depth is 0.02, so the cell is set to 100.0. This changes
            ' meshVals in place before rendering.
            If Me._depthThreshold > 0.0 Then
                Dim m = _d2FlowArea.Meshes()(fma.MeshIndex)
                Parallel.SmartFor(fma.Cells.Count,
                    Sub(start, fin)
                        For i = start To fin
                            Dim c As Integer = fma.Cells(i).Index
                            Dim minc As Single = m.CellMinimumElevation(c)
                            Dim d = meshVals(c) - minc
                            If d < Me._depthThreshold Then
                                meshVals(c) = minc
                            End If
                        Next
                    End Sub, 4000)
            End If

            tasks.Add(Task.Factory.StartNew(
                Sub()
                    ' meshVals is also passed as the last argument. The time task below passes it
                    ' the same way, so time rendering sees the same, possibly reset, surfaces.
                    Me.ComputeCellValuesFlat(fma, meshVals, outWaterSurfaces, Nothing, meshVals)
                End Sub))

            If Me.ReportTimeAtWaterSurface Then
                tasks.Add(Task.Factory.StartNew(
                    Sub()
                        ' Times are always drawn flat per cell, even in the sloping loop below.
                        Me.ComputeCellValuesFlat(fma, meshTimes, outTimes, Nothing, meshVals)
                    End Sub))
            End If

        Next


        For Each sma In mps.SlopingMapped2DAreas
            Dim meshVals As Single() = meshCellWaterSurfaces(sma.MeshIndex)
            Dim meshTimes As Single() = Nothing

            If Me.ReportTimeAtWaterSurface Then
                meshTimes = meshInTimes(sma.MeshIndex)
            End If

            ' The same depth reset as for flat areas, applied before the sloping face-point
            ' interpolation uses these cell values.
            If Me._depthThreshold > 0.0 Then
                Dim m = _d2FlowArea.Meshes()(sma.MeshIndex)
                Parallel.SmartFor(sma.Cells.Count,
                    Sub(start, fin)
                        For i = start To fin
                            Dim c As Integer = sma.Cells(i).Index
                            Dim minc As Single = m.CellMinimumElevation(c)
                            Dim d = meshVals(c) - minc
                            If d < Me._depthThreshold Then
                                meshVals(c) = minc
                            End If
                        Next
                    End Sub, 4000)
            End If

            ' Sloping areas follow the global render mode. Pretty computes face-point surfaces
            ' from the cell values on each call, unlike GetComputer, which precomputes them.
            If SharedData.CellRenderMode = SharedData.CellRenderMethod.AsComputed Then
                tasks.Add(Task.Factory.StartNew(
                    Sub()
                        Me.ComputeCellValuesFlat(sma, meshVals, outWaterSurfaces, Nothing, meshVals)
                    End Sub))
            ElseIf SharedData.CellRenderMode = SharedData.CellRenderMethod.Pretty Then
                tasks.Add(Task.Factory.StartNew(
                    Sub()
                        Me.ComputeWS2DSloped(sma, meshVals, outWaterSurfaces)
                    End Sub))
            Else
                Throw New NotImplementedException
            End If

            If Me.ReportTimeAtWaterSurface Then
                tasks.Add(Task.Factory.StartNew(
                    Sub()
                        Me.ComputeCellValuesFlat(sma, meshTimes, outTimes, Nothing, meshVals)
                    End Sub))
            End If

        Next

        Return tasks
    End Function

    ''' <summary>
    ''' Derives face-point surfaces for one sloping area, then chooses the per-pixel stencil from
    ''' the global stencil mode and shallow-behavior settings. Unknown stencil modes throw.
    ''' </summary>
    Protected Sub ComputeWS2DSloped(ByVal slopedArea As SlopingMeshMap, ByVal cellWaterSurface() As Single, ByVal output() As Single)
        ' An empty area returns before the face-point computation.
        If slopedArea Is Nothing OrElse slopedArea.Cells.Count = 0 Then Return

        Dim fpe As RasMapperLib.Mesh.FaceValues() = Nothing
        Dim fpWS As Single()() = Nothing
        SlopingFactors.ComputeSlopingWSFPValues(_d2FlowArea, slopedArea, cellWaterSurface, fpe, fpWS)

        If SharedData.CellStencilMode = SharedData.CellStencilMethod.WithFaces Then
            Render2D_NodeDonatedWeights_WaterSurface(slopedArea, fpe, fpWS, cellWaterSurface, output)
            Return
        ElseIf SharedData.CellStencilMode = SharedData.CellStencilMethod.JustFacepoints Then
            ' With the face-point-only stencil, ReduceToHorizontal uses the shallow-aware variant.
            ' Any other shallow setting uses the downward face-point adjustment.
            If SharedData.ShallowBehaviorMode = SharedData.ShallowBehavior.ReduceToHorizontal Then
                ComputeFromFacepointValuesWithShallowConsiderations(slopedArea, fpe, fpWS, output, cellWaterSurface)
                Return
            Else
                ComputeFromFacepointValuesWithDownwardFPAdjustment(slopedArea, fpWS, output, Nothing, cellWaterSurface)
                Return
            End If
        Else
            Throw New NotImplementedException
        End If
    End Sub

    ''' <summary>
    ''' Accepts the two special profile values used for Max and Min. Otherwise the index must lie in
    ''' 0 to ProfileCount - 1. With 5 profiles, 4 passes and 5 throws.
    ''' </summary>
    Private Sub ValidateProfileIndex(ByVal pfIndex As Integer)
        If pfIndex = Integer.MaxValue OrElse _
             pfIndex = Integer.MinValue Then
            Exit Sub
        End If

        If pfIndex < 0 OrElse _
            pfIndex >= _result.ProfileCount Then
            Throw New Exception("Invalid profile index: " & pfIndex.ToString)
        End If
    End Sub

    ''' <summary>
    ''' Depth below which a cell's surface is reset to its minimum elevation. It is set only by the
    ''' constructor, and a value of 0.0 turns the reset off.
    ''' </summary>
    Private _depthThreshold As Double = 0.0
    ''' <summary>
    ''' Public switch read by Compute and ComputeWaterSurfaceInternal2D. It must be set before
    ''' Compute is called, and it requires a Max or Min profile.
    ''' </summary>
    Public ReportTimeAtWaterSurface As Boolean = False
End Class
End Namespace
