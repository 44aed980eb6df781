Imports RasMapperLib.Mapping
Imports RasMapperLib.Utility.Math


Namespace Render
''' <summary>
''' Produces water surface elevations at each map point for one profile. It combines 1D, SA and 2D
''' results, then optionally clips the result against the terrain.
''' </summary>
Public Class WaterSurfaceExtentRenderer
    Inherits WaterSurfaceRenderer

    Public Shared Overloads Sub Compute(ByVal res As RASResults _
                              , ByVal profile As Integer _
                              , ByVal mps As RASGeometryMapPoints _
                              , ByRef waterSurfaces As Single() _
                              , Optional ByVal clipTerrain As Single() = Nothing _
                              , Optional cache As H5Assist.Caching.CacheCollection = Nothing)
        Dim wsr As WaterSurfaceExtentRenderer = New WaterSurfaceExtentRenderer(res, cache)
        wsr.Compute(profile, mps, waterSurfaces, clipTerrain)
    End Sub

    Public Sub New(ByVal res As RASResults, Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
        MyBase.New(res, cache)
    End Sub

#Region " Cell, face and point values "

    ''' <summary>
    ''' Every input point starts at -9999, so unmapped points remain no-data. The 1D, SA and 2D
    ''' parts write into the same array concurrently.
    ''' </summary>
    Public Overrides Sub Compute(ByVal profile As Integer _
                                 , ByVal mps As RASGeometryMapPoints _
                                 , ByRef waterSurfaces As Single() _
                                 , Optional clipTerrain As Single() = Nothing _
                                 , Optional ByRef outputTimes As Single() = Nothing)

        'Compute the water surface for all maps
        'Set the water surface to Invalid if the clipTerrain is defined and the ws is below the terrain
        'All 1D computation is analytical and point-based only
        '2D computation is also point-based
        'All point-based computations are independent and can be computed simultaneously
        'We will make use of the Task library for parallel computation
        ArraySetAll(waterSurfaces, -9999.0F, mps.InputCount)

        Dim cells As New List(Of Task)

        ' This local exists because VB lambdas cannot capture the ByRef waterSurfaces.
        Dim clipWaterSurfaces As Single() = waterSurfaces

        'Compute the 1D interpolated water surfaces
        Dim name As String = Nothing
        Dim row As Integer
        _names.Get1D(profile, name, row)

        If Not String.IsNullOrEmpty(name) AndAlso mps.MappedXSISs.Count > 0 Then
            ' Rows are read on the calling thread before the tasks start; the tasks only compute.
            Dim wsiRowVals As Single() = _rowCache.EnsureGetRow(name, row)
            Dim xsEncroachments As Tuple(Of Single, Single)() = _result.ReadXSEncroachments(profile)
            '1D computation
            cells.Add(Task.Factory.StartNew(Sub() ComputeWaterSurface1DInternal(mps, _
                                                                                wsiRowVals, _
                                                                                xsEncroachments, _
                                                                                clipWaterSurfaces)))
        End If


        Dim sasName As String = Nothing
        Dim sasRow As Integer
        _names.GetSA(profile, sasName, sasRow)

        If Not String.IsNullOrEmpty(sasName) AndAlso mps.MappedSAs.Count > 0 Then
            Dim waterSurfaceSA As Single() = _rowCache.EnsureGetRow(sasName, sasRow)
            'Compute the interpolation between sa's
            cells.Add(Task.Factory.StartNew(Sub() ComputeWaterSurfaceInternalSA(mps, waterSurfaceSA, clipWaterSurfaces)))
        End If

        'Compute the 2D interpolated face and point values
        Dim meshCellWaterSurfacesNames As List(Of String) = Nothing
        Dim meshCellWaterSurfacesRow As Integer


        _names.Get2D(profile, meshCellWaterSurfacesNames, meshCellWaterSurfacesRow)

        ' The mesh profile is read synchronously here. The returned tasks are already running and
        ' are joined with the 1D and SA tasks below.
        cells.AddRange(ComputeWaterSurfaceExtentInternal2D(mps, ReadMappedMeshProfile(meshCellWaterSurfacesNames, meshCellWaterSurfacesRow, _rowCache, mps), waterSurfaces))

        ' The Integer count converts to Boolean, so any nonzero count is True. With no tasks, the
        ' terrain clip is skipped and every point stays -9999.
        If cells.Count Then

            Task.WaitAll(cells.ToArray)

            'We cannot clip with the terrain until all point values are assigned since this can come entirely from a single point that is interpolated
            If Not (clipTerrain Is Nothing) Then
                Utility.Parallel.SmartFor(waterSurfaces.Count, _
                                          Sub(start, finish)
                                              For i As Integer = start To finish
                                                  ' Example: with terrain 100.0 and a tolerance of
                                                  ' 0.01, a water surface of 100.005 becomes -9999. A
                                                  ' terrain value of -9999 also invalidates the point.
                                                  If (clipWaterSurfaces(i) < clipTerrain(i) + MinWSPlotTolerance OrElse clipTerrain(i) = -9999.0F) Then
                                                      clipWaterSurfaces(i) = -9999.0F
                                                  End If
                                              Next
                                          End Sub)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns tasks that are already started but not awaited. The caller must wait on them before
    ''' reading outWaterSurfaces.
    ''' </summary>
    Protected Function ComputeWaterSurfaceExtentInternal2D(ByVal mps As RASGeometryMapPoints _
                                                           , ByVal meshCellWaterSurfaces As Single()() _
                                                           , ByVal outWaterSurfaces As Single()) As List(Of Task)
        Dim cells As New List(Of Task)

        If Not (meshCellWaterSurfaces Is Nothing) Then

            '-- Flat region
            For Each areaFlatMap As FlatMeshMap In mps.FlatMapped2DAreas
                ' MeshIndex selects the per-mesh cell array returned by ReadMappedMeshProfile.
                Dim wsCell1d As Single() = meshCellWaterSurfaces(areaFlatMap.MeshIndex)
                cells.Add(Task.Factory.StartNew(Sub() ComputeCellValuesFlat(areaFlatMap, wsCell1d, outWaterSurfaces, Nothing, wsCell1d)))
            Next

            '-- Sloped region
            For Each areaSlopedMap As SlopingMeshMap In mps.SlopingMapped2DAreas
                Dim wsCell1d As Single() = meshCellWaterSurfaces(areaSlopedMap.MeshIndex)

                ' AsComputed treats each sloped cell as flat, and Pretty uses the sloped
                ' computation. Any other mode throws on the calling thread.
                If SharedData.CellRenderMode = SharedData.CellRenderMethod.AsComputed Then
                    cells.Add(Task.Factory.StartNew(Sub() ComputeCellValuesFlat(areaSlopedMap, wsCell1d, outWaterSurfaces, Nothing, wsCell1d)))

                ElseIf SharedData.CellRenderMode = SharedData.CellRenderMethod.Pretty Then
                    cells.Add(Task.Factory.StartNew(Sub() ComputeWS2DSloped(areaSlopedMap, wsCell1d, outWaterSurfaces)))

                Else
                    Throw New NotImplementedException
                End If

            Next
        End If

        Return cells

    End Function

#End Region

End Class
End Namespace
