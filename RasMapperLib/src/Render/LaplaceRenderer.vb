' Maps the two Laplacian components, U and V, from 2-D mesh results onto geometry map points for
' one profile. The constructor resolves and validates the water-surface and Laplacian dataset
' names and takes a shared row cache. Compute resets both outputs, gets pixel depths from a
' DepthRenderer and reads each mapped mesh's row. ComputeVelocity2D then averages face values onto
' face points and interpolates them to pixels, clipped by depth.
Imports H5Assist
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh

Namespace Render
Public Class LaplaceRenderer
    Inherits Renderer

    Private ReadOnly _lpUNames As Names
    Private ReadOnly _lpVNames As Names
    Private ReadOnly _wsNames As Names
    Private ReadOnly _rowCache As H5RowCache(Of Single)
    Private ReadOnly _depthRenderer As DepthRenderer

    Public Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
        MyBase.New(res, cache, True, False)

        ' Validate clears a name whose dataset is absent and empties a 2-D list when any one of
        ' its datasets is absent, so Compute skips the 2-D branch instead of failing on a read.
        Me.GetLPSurfaceDatasetNames(_wsNames, _lpUNames, _lpVNames)
        _wsNames.Validate(_hdfFilename)
        _lpUNames.Validate(_hdfFilename)
        _lpVNames.Validate(_hdfFilename)

        _rowCache = _cache.GetRowCache(Of Single)(_hdfFilename)
        ' The depth renderer shares this cache; its depths serve only as the clip mask for output
        ' pixels.
        _depthRenderer = New DepthRenderer(res, cache, 0.0)
    End Sub

    ''' <summary>
    ''' Both components are computed and only the one chosen by isLPU is returned, so a caller
    ''' needing both should use the instance Compute once.
    ''' </summary>
    Public Overloads Shared Sub Compute(res As RASResults, profile As Integer, mps As RASGeometryMapPoints, terrain As Single(), ByRef laplacianValues As Single(), isLPU As Boolean, Optional cache As CacheCollection = Nothing)
        Dim lr As New LaplaceRenderer(res, cache)
        Dim uVals As Single() = Nothing
        Dim vVals As Single() = Nothing
        lr.Compute(profile, mps, terrain, uVals, vVals)
        If isLPU Then
            laplacianValues = uVals
        Else
            laplacianValues = vVals
        End If
    End Sub

    Public Overloads Sub Compute(profile As Integer, mps As RASGeometryMapPoints, terrain As Single(), ByRef outLPU As Single(), ByRef outLPV As Single())


        ' allocate output arrays if they are empty, or reset values to NODATA

        RasMapperLib.Utility.Math.ArraySetAll(outLPU, -9999.0F, mps.InputCount)
        RasMapperLib.Utility.Math.ArraySetAll(outLPV, -9999.0F, mps.InputCount)


        Dim flowDepths As Single() = Nothing
        ' Depths are computed before any Laplacian read because they decide which pixels get a
        ' value; pixels not written later keep -9999.
        _depthRenderer.Compute(profile, mps, terrain, flowDepths, False)

        Dim ds2DWS As List(Of String) = Nothing, curRowWS As Integer
        Dim ds2DLPU As List(Of String) = Nothing, curRowLPU As Integer
        Dim ds2DLPV As List(Of String) = Nothing, curRowLPV As Integer
        Me._lpUNames.Get2D(profile, ds2DLPU, curRowLPU)
        Me._lpVNames.Get2D(profile, ds2DLPV, curRowLPV)

        Me._wsNames.Get2D(profile, ds2DWS, curRowWS)


        ' All three dataset lists are required, since the interpolation needs the cell water
        ' surface as well as both face Laplacians; if any is missing both outputs stay NODATA.
        If Not (ds2DLPU.IsNullOrEmpty OrElse ds2DLPV.IsNullOrEmpty OrElse ds2DWS.IsNullOrEmpty) AndAlso mps.HasMapped2DCells Then

            Dim pxLPU As Single()() = ReadMappedMeshProfile(ds2DLPU, curRowLPU, Me._rowCache, mps)
            Dim pxLPV As Single()() = ReadMappedMeshProfile(ds2DLPV, curRowLPV, Me._rowCache, mps)
            Dim pxWS As Single()() = ReadMappedMeshProfile(ds2DWS, curRowWS, Me._rowCache, mps)

            ComputeVelocity2D(pxLPU, pxLPV, pxWS, mps, flowDepths, outLPU, outLPV)

        End If ' 2-D velocities
    End Sub


    ''' <summary>
    ''' For each mapped mesh, face Laplacians are averaged onto the unique face points of its
    ''' sloping map, then interpolated to pixels using the cell water surface and the depth clip. U
    ''' and V run through the same path, so they share mask and geometry.
    ''' </summary>
    Protected Sub ComputeVelocity2D(meshFaceLaplacianU As Single()(), meshFaceLaplacianV As Single()(), meshCellWS As Single()(), mps As RASGeometryMapPoints, clipPixelDepths As Single(), outLaplacianU As Single(), outLaplacianV As Single())

        For Each joinedMap In mps.JoinedMappedMeshes
            Dim meshIdx = joinedMap.Key
            Dim flatMap As FlatMeshMap = joinedMap.Value.Item1
            Dim slopeMap As SlopingMeshMap = joinedMap.Value.Item2

            ' The per-mesh arrays are indexed by mesh index, matching the keys of
            ' JoinedMappedMeshes.
            Dim pxWS As Single() = meshCellWS(meshIdx)
            Dim pxLPU As Single() = meshFaceLaplacianU(meshIdx)
            Dim pxLPV As Single() = meshFaceLaplacianV(meshIdx)

            Dim pxCellLPUFp = AverageFaceScalarsToFacepointValuesSA(_d2FlowArea.Meshes(slopeMap.MeshIndex), pxLPU, slopeMap.UniqueFacePoints)
            Dim pxCellLPVFp = AverageFaceScalarsToFacepointValuesSA(_d2FlowArea.Meshes(slopeMap.MeshIndex), pxLPV, slopeMap.UniqueFacePoints)

            ComputeFromFacepointValues(slopeMap, pxCellLPUFp, outLaplacianU, clipPixelDepths, pxWS)
            ComputeFromFacepointValues(slopeMap, pxCellLPVFp, outLaplacianV, clipPixelDepths, pxWS)
        Next
    End Sub

End Class
End Namespace
