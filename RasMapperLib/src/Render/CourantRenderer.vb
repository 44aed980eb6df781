' Computes a Courant-type number per map point for 1D channel reaches and 2D flow areas, with a
' second entry point that runs the same pipeline with the method flag off. The constructor gathers
' velocity, flow, water surface and 1D channel and total velocity dataset names, validates them,
' and prepares a row cache and a depth renderer. Compute fills the output with -9999, computes
' depths, writes 1D values from averaged channel velocities over reach length, then processes each
' mapped mesh with its own computation timestep. The flag selects either per-face velocity times
' timestep over cell spacing, or outflow volume per step divided by cell volume.
Imports H5Assist

Namespace Render
Public Class CourantRenderer
    Inherits RasMapperLib.Render.Renderer

    Private ReadOnly _flowNames As Names
    Private ReadOnly _velNames As Names
    Private ReadOnly _vel1DChanNames As Names
    Private ReadOnly _vel1DTotalNames As Names
    Private ReadOnly _wsNames As Names

    Private ReadOnly _rowCache As H5Assist.Caching.H5RowCache(Of Single)
    Private ReadOnly _depthRenderer As RasMapperLib.Render.DepthRenderer

    ''' <summary>
    ''' True, as set by Compute, selects the per-face method; False, as set by ComputeResidenceTime,
    ''' selects the volume-delta method.
    ''' </summary>
    Dim _useGarysMethod As Boolean

    Public Shared Sub Compute(ByVal res As RASResults, ByVal profile As Integer, ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), ByRef courantValues As Single(), Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)

        Dim r As New RasMapperLib.Render.CourantRenderer(res, True, cache)
        r.Compute(profile, mps, terrain, courantValues)
    End Sub

    ''' <summary>
    ''' Runs the same Compute path with the flag off, so 2D values come from outflow volume divided
    ''' by cell volume.
    ''' </summary>
    Public Shared Sub ComputeResidenceTime(ByVal res As RASResults, ByVal profile As Integer, ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), ByRef courantValues As Single(), Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)

        Dim r As New RasMapperLib.Render.CourantRenderer(res, False, cache)
        r.Compute(profile, mps, terrain, courantValues)
    End Sub


    Public Sub New(ByVal res As RASResults, ByVal useGarysMethod As Boolean, Optional ByVal cache As H5Assist.Caching.CacheCollection = Nothing)
        MyBase.New(res, cache, True, False)

        _useGarysMethod = useGarysMethod
        GetVelocityDatasetNames(_velNames, _flowNames, _wsNames)
        GetVelocity1DDatasetNames(_vel1DChanNames, _vel1DTotalNames)

        _velNames.Validate(_hdfFilename)
        _wsNames.Validate(_hdfFilename)
        _flowNames.Validate(_hdfFilename)

        _vel1DTotalNames.Validate(_hdfFilename)
        _vel1DChanNames.Validate(_hdfFilename)

        _rowCache = _cache.GetRowCache(Of Single)(_hdfFilename)
        _depthRenderer = New RasMapperLib.Render.DepthRenderer(res, cache, 0.0)
    End Sub


    Public Sub Compute(ByVal profile As Integer, ByVal mps As RASGeometryMapPoints, ByVal terrain As Single(), ByRef outCourant As Single())

        RasMapperLib.Utility.Math.ArraySetAll(outCourant, -9999.0!, mps.InputCount)

        ' Max and min profiles return here, leaving every point at -9999.
        If profile = Integer.MaxValue OrElse profile = Integer.MinValue Then Return

        Dim depths As Single() = Nothing

        Dim flowOwner As String = ""
        Dim flowRow As Integer

        Dim meshNames As List(Of String) = Nothing
        Dim meshWSNames As List(Of String) = Nothing
        Dim meshOwner As Integer
        Dim meshWSOwner As Integer

        Dim xsWSName As String = "", xsWSRow As Integer

        Dim xsTotalVelName As String = "", xsChanVelName As String = "", xsVelRow As Integer

        Dim timestep As Single

        Dim meshCellVolTableOffsets As List(Of Point2DCollection)()
        Dim meshFaceAreaTableOffsets As List(Of Point2DCollection)()

        _depthRenderer.Compute(profile, mps, terrain, depths, False)


        'Get names to place in the cache
        _velNames.Get2D(profile, meshNames, meshOwner)
        _flowNames.Get1D(profile, flowOwner, flowRow)
        _wsNames.Get2D(profile, meshWSNames, meshWSOwner)
        _wsNames.Get1D(profile, xsWSName, xsWSRow)

        ' Both calls write xsVelRow; the channel velocity call runs last, so its row is the one
        ' used with xsChanVelName below.
        _vel1DTotalNames.Get1D(profile, xsTotalVelName, xsVelRow)
        _vel1DChanNames.Get1D(profile, xsChanVelName, xsVelRow)

        ' 1D runs only when the total velocity name resolved, yet it reads the channel velocity
        ' row. A zero computation timestep leaves all 1D points at nodata.
        If Not String.IsNullOrEmpty(xsTotalVelName) Then
            timestep = _result.GetComputationTimestepSeconds()
            If timestep <> 0 Then
                Dim vel1DChanBuf As Single() = _rowCache.EnsureGetRow(xsChanVelName, xsVelRow)
                ComputeCourant1DChannel(mps, timestep, vel1DChanBuf, depths, outCourant)
            End If
        End If


        If Not meshNames.IsNullOrEmpty() AndAlso Not meshWSNames.IsNullOrEmpty() AndAlso mps.HasMapped2DCells Then
            ' Per-mesh timestep arrays are keyed by mesh name and indexed by profile, so each mesh
            ' can use a different step.
            Dim meshTimeStepSeconds As Dictionary(Of String, Single()) = _result.GetMeshComputationTimestepSeconds()

            Dim meshVels As Single()() = ReadMappedMeshProfile(meshNames, meshOwner, _rowCache, mps)
            Dim meshWS As Single()() = ReadMappedMeshProfile(meshWSNames, meshWSOwner, _rowCache, mps)

            ' Sized to the total mesh count but filled only for meshes that reach the volume-delta
            ' path; other entries stay Nothing.
            meshCellVolTableOffsets = New List(Of Point2DCollection)(Me._d2FlowArea.MeshCount - 1) {}
            meshFaceAreaTableOffsets = New List(Of Point2DCollection)(Me._d2FlowArea.MeshCount - 1) {}
            For Each mesh As Integer In mps.AllMappedMeshIndexes()
                Dim meshname As String = Me._d2FlowAreaNames(mesh)
                Dim meshF As MeshFV2D = _d2FlowArea.Meshes()(mesh)
                Dim meshtimeSec As Single() = Nothing
                meshTimeStepSeconds.TryGetValue(meshname, meshtimeSec)
                ' A mesh with no timestep entry, or fewer entries than profile + 1, is skipped and
                ' its points stay nodata.
                If meshtimeSec Is Nothing OrElse meshtimeSec.Count <= profile Then Continue For

                'ensure that no mesh data is read that is associated with not-computed profiles for the mesh.
                'This eliminates -9999 values getting into computations.
                Dim dtt As Single = meshtimeSec(profile)

                ' Only this mesh's velocities are passed, so each mesh is computed with its own time step.
                Dim thisMeshVels As Single()() = New Single(meshVels.Length - 1)() {}
                ' All other slots stay Nothing, which the per-mesh routines treat as "skip this
                ' mesh", even though they still iterate every joined mesh.
                thisMeshVels(mesh) = meshVels(mesh)

                If _useGarysMethod Then
                    ComputeCourantByFaceValues(thisMeshVels, meshWS, dtt, mps, depths, outCourant)
                    Continue For
                End If


                ' Tables are read fresh on each call, so the in-place inversion below cannot
                ' accumulate across calls.
                Dim volTables As List(Of Point2DCollection) = _d2FlowArea.ReadCellVolumeTables(meshname, Nothing)
                meshCellVolTableOffsets(mesh) = volTables
                Dim faceAreaTables As List(Of Point2DCollection) = _d2FlowArea.ReadFaceAreaTables(meshname, Nothing)
                meshFaceAreaTableOffsets(mesh) = faceAreaTables


                ' InvertXY mutates the tables in place; afterward ComputeVolumeAcrossFaces and
                ' ComputeCourantByVolumeDelta query them with a water surface elevation. Only
                ' non-virtual cells are inverted, matching the non-virtual loop that queries them.
                For i As Integer = 0 To meshF.NonVirtualCellCount - 1
                    volTables(i).InvertXY()
                Next
                For i As Integer = 0 To faceAreaTables.Count - 1
                    faceAreaTables(i).InvertXY()
                Next

                ' Earlier meshes' table slots remain filled, but thisMeshVels limits the work to
                ' the current mesh.
                ComputeCourantByVolumeDelta(thisMeshVels, meshWS, meshCellVolTableOffsets, meshFaceAreaTableOffsets, dtt, mps, depths, outCourant)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Per interpolation surface, the Courant value is the mean of upstream and downstream channel
    ''' velocities times the timestep divided by the surface's Courant length. Example: velocities 3
    ''' and 5 average to 4; with a timestep of 10 s and length 200 the value is 4*10/200 = 0.2,
    ''' written to every wet point of that surface.
    ''' </summary>
    Private Sub ComputeCourant1DChannel(ByVal mps As RASGeometryMapPoints, ByVal timestep As Single, ByVal xsChannelVelocities As Single(), ByVal clipPixelDepths As Single(), ByVal outCourants As Single())

        Dim xsInterpSurface As RASXSInterpolationSurface
        xsInterpSurface = Me._geometry.XSInterpolationSurface

        Dim xs As RASXS = _geometry.XS
        ' The feature table and Courant lengths are prepared before Parallel.ForEach, so the
        ' worker lambdas only look values up.
        xs.FeatureTable()
        xsInterpSurface.EnsureLengthsForCourant()

        System.Threading.Tasks.Parallel.ForEach(mps.MappedXSISs,
          Sub(interpSurface)
              Dim interpid As Integer = interpSurface.ID
              Dim usxs As Integer = _XSIS.GetUpstreamXSID(interpid)
              Dim dsxs As Integer = _XSIS.GetDownstreamXSID(interpid)
              Dim usVel As Single = xsChannelVelocities(usxs)
              Dim dsVel As Single = xsChannelVelocities(dsxs)
              Dim usDs As Single

              Dim avgVel As Single = (usVel + dsVel) / 2
              usDs = CSng(xsInterpSurface.GetLengthsForCourant(interpid))

              Dim courant As Single = (timestep * avgVel / usDs)

              For Each mp As RasMapperLib.Mapping.XSISMapPoint In interpSurface.MapPoints
                  ' Dry points keep -9999.
                  If clipPixelDepths(mp.Index) <= 0 Then Continue For
                  outCourants(mp.Index) = courant
              Next

          End Sub)

    End Sub
    Private Sub ComputeCourant1DAveraged(ByVal mps As RASGeometryMapPoints, ByVal timestep As Single, ByVal xsTotalVelocities As Single(), ByVal clipPixelDepths As Single(), ByVal outCourants As Single())

        Dim xsInterpSurface As RASXSInterpolationSurface
        xsInterpSurface = Me._geometry.XSInterpolationSurface

        Dim xs As RASXS = _geometry.XS
        xs.FeatureTable()

        System.Threading.Tasks.Parallel.ForEach(mps.MappedXSISs,
          Sub(interpSurface)
              Dim interpid As Integer = interpSurface.ID
              Dim usxs As Integer = _XSIS.GetUpstreamXSID(interpid)
              Dim dsxs As Integer = _XSIS.GetDownstreamXSID(interpid)
              Dim usVel As Single = xsTotalVelocities(usxs)
              Dim dsVel As Single = xsTotalVelocities(dsxs)

              Dim avgVel As Single = (usVel + dsVel) / 2

              Dim t As Single = xs.GetChannelLength(usxs)
              Dim o1 As Single = xs.GetLeftOverbankLength(usxs)
              Dim o2 As Single = xs.GetRightOverbankLength(usxs)

              Dim uTC As Single = (timestep * avgVel / t)
              Dim uTO1 As Single = (timestep * avgVel / o1)
              Dim uTO2 As Single = (timestep * avgVel / o2)

              For Each mp As RasMapperLib.Mapping.XSISMapPoint In interpSurface.MapPoints
                  If mp.M <= -1 Then
                      outCourants(mp.Index) = uTO1
                  ElseIf mp.M >= 1 Then
                      outCourants(mp.Index) = uTO2
                  Else
                      outCourants(mp.Index) = uTC
                  End If

              Next

          End Sub)
    End Sub
    ''' <summary>
    ''' For each joined mesh: face volume per step is wet face area times timestep times signed
    ''' velocity; each mapped cell sums the volume leaving it and divides by its volume at the
    ''' current water surface. Example: 50 units leaving a cell holding 200 gives 0.25. Results are
    ''' then spread to pixels through both mesh maps.
    ''' </summary>
    Protected Sub ComputeCourantByVolumeDelta(ByVal meshFaceVelocities As Single()(), ByVal meshCellWS As Single()(), ByVal meshCellVolTables As List(Of Point2DCollection)(), meshFaceAreaTables As List(Of Point2DCollection)(), ByVal timestep As Single, ByVal mps As RASGeometryMapPoints, ByVal clipPixelDepths As Single(), ByVal outCourant As Single())

        For Each meshPair As KeyValuePair(Of Integer, Tuple(Of RasMapperLib.Mapping.FlatMeshMap, RasMapperLib.Mapping.SlopingMeshMap)) In mps.JoinedMappedMeshes

            Dim meshIndex As Integer = meshPair.Key
            Dim flatmesh As RasMapperLib.Mapping.FlatMeshMap = meshPair.Value.Item1
            Dim slopingMap As RasMapperLib.Mapping.SlopingMeshMap = meshPair.Value.Item2

            Dim mesh As MeshFV2D = Me._d2FlowArea.Meshes(meshIndex)
            Dim cell_wses As Single() = meshCellWS(meshIndex)
            Dim faceVels As Single() = meshFaceVelocities(meshIndex)
            ' Meshes with no velocities passed are skipped.
            If faceVels Is Nothing Then Continue For
            Dim faceAreaTables As List(Of Point2DCollection) = meshFaceAreaTables(meshIndex)
            Dim cellVolTables As List(Of Point2DCollection) = meshCellVolTables(meshIndex)
            ' Face water surfaces come from the sloping factors; faces with no hydraulic
            ' connection produce zero volume.
            Dim wsFaceFactor As RasMapperLib.Mesh.FaceValues() = SlopingFactors.ComputeSlopingWSFaceFactors(_d2FlowArea, cell_wses, slopingMap)

            Dim volumeTransferAcrossFaces As Single() = ComputeVolumeAcrossFaces(mesh, wsFaceFactor, faceVels, faceAreaTables, timestep)
            ' Sized to the full cell count; only cells named by either map receive a sum, the rest
            ' stay zero.
            Dim volSumByCell As Single() = New Single(mesh.CellCount - 1) {}

            SumVolumeLeaving(volumeTransferAcrossFaces, mesh, slopingMap, volSumByCell)
            ' Both maps are passed so every cell touched by the sloping or the flat map gets its
            ' outflow sum; shared cells are simply overwritten with the same value.
            SumVolumeLeaving(volumeTransferAcrossFaces, mesh, flatmesh, volSumByCell)

            ' The division covers every non-virtual cell; cell polygon area is passed to the table
            ' query for linear extrapolation.
            For i As Integer = 0 To mesh.NonVirtualCellCount - 1
                volSumByCell(i) /= cellVolTables(i).QueryWithLinearExtrapolation(cell_wses(i), mesh.CellPolygonArea(i))
            Next

            ComputeCellValuesFlat(slopingMap, volSumByCell, outCourant, clipPixelDepths, cell_wses)
            ComputeCellValuesFlat(flatmesh, volSumByCell, outCourant, clipPixelDepths, cell_wses)

        Next
    End Sub
    ''' <summary>
    ''' Each face gets |velocity| times timestep divided by the distance between its two cell center
    ''' points, and each mapped cell takes the largest absolute value among its faces. Example:
    ''' velocity -2, timestep 5, center spacing 20 gives 0.5.
    ''' </summary>
    Protected Sub ComputeCourantByFaceValues(ByVal meshFaceVelocities As Single()(), ByVal meshCellWS As Single()(), ByVal timestep As Single, ByVal mps As RASGeometryMapPoints, ByVal clipPixelDepths As Single(), ByVal outCourant As Single())

        For Each meshPair As KeyValuePair(Of Integer, Tuple(Of RasMapperLib.Mapping.FlatMeshMap, RasMapperLib.Mapping.SlopingMeshMap)) In mps.JoinedMappedMeshes

            Dim meshIndex As Integer = meshPair.Key
            Dim flatmesh As RasMapperLib.Mapping.FlatMeshMap = meshPair.Value.Item1
            Dim slopingMap As RasMapperLib.Mapping.SlopingMeshMap = meshPair.Value.Item2

            Dim mesh As MeshFV2D = Me._d2FlowArea.Meshes(meshIndex)
            Dim cell_wses As Single() = meshCellWS(meshIndex)
            Dim faceVels As Single() = meshFaceVelocities(meshIndex)
            ' Meshes with no velocities passed are skipped.
            If faceVels Is Nothing Then Continue For

            Dim courantAcrossFaces As Single() = New Single(mesh.FaceCount - 1) {}
            For iFace As Integer = 0 To mesh.FaceCount - 1
                Dim meshFace As RasMapperLib.Mesh.Face = mesh.Faces(iFace)
                Dim cellA As RasMapperLib.Mesh.Cell = mesh.Cell(meshFace.cellA)
                Dim faceLength As Single = cellA.Point.DistanceTo(mesh.Cell(meshFace.cellB).Point)
                courantAcrossFaces(iFace) = System.Math.Abs(faceVels(iFace)) * timestep / faceLength
            Next

            Dim cellValues2 As Single() = New Single(mesh.NonVirtualCellCount) {}
            MaximumABSFaceScalarsToCellValues(mesh, courantAcrossFaces, cellValues2, slopingMap.UniqueCells)
            MaximumABSFaceScalarsToCellValues(mesh, courantAcrossFaces, cellValues2, flatmesh.UniqueCells)

            ComputeCellValuesFlat(slopingMap, cellValues2, outCourant, clipPixelDepths, cell_wses)
            ComputeCellValuesFlat(flatmesh, cellValues2, outCourant, clipPixelDepths, cell_wses)

        Next
    End Sub

    ''' <summary>
    ''' Positive face volume is taken as flowing from cellA toward cellB, so it counts as leaving
    ''' cellA when positive and leaving cellB when negative. Example: volume -3 on a face where the
    ''' cell is B adds 3. Inflow is ignored and each cell's slot is assigned, not accumulated.
    ''' </summary>
    Private Sub SumVolumeLeaving(ByVal faceVolumeTransfer As Single(), ByVal mesh As MeshFV2D, ByVal meshmap As RasMapperLib.Mapping.MeshMap, outCellVolSum As Single())

        For Each cellId As Integer In meshmap.UniqueCells

            Dim cell As RasMapperLib.Mesh.Cell = mesh.Cell(cellId)
            Dim totalVolume As Single = 0
            For Each faceId As Integer In cell.Faces
                Dim volume As Single = faceVolumeTransfer(faceId)
                If mesh.Faces(faceId).cellA = cellId Then
                    If volume > 0 Then totalVolume += volume
                Else
                    If volume < 0 Then totalVolume += -1 * volume
                End If
            Next
            outCellVolSum(cellId) = totalVolume

        Next


    End Sub
    Protected Sub ComputeCourantOld(ByVal meshFaceVelocities As Single()(), ByVal meshCellWS As Single()(), ByVal meshCellVolTables As List(Of Point2DCollection)(), meshFaceAreaTables As List(Of Point2DCollection)(), ByVal mps As RASGeometryMapPoints, ByVal clipPixelDepths As Single(), ByVal outCourant As Single())


        For Each meshPair As KeyValuePair(Of Integer, Tuple(Of RasMapperLib.Mapping.FlatMeshMap, RasMapperLib.Mapping.SlopingMeshMap)) In mps.JoinedMappedMeshes

            Dim meshIndex As Integer = meshPair.Key
            Dim flatmesh As RasMapperLib.Mapping.FlatMeshMap = meshPair.Value.Item1
            Dim slopingMap As RasMapperLib.Mapping.SlopingMeshMap = meshPair.Value.Item2

            Dim mesh As MeshFV2D = Me._d2FlowArea.Meshes(meshIndex)
            Dim cell_wses As Single() = meshCellWS(meshIndex)
            Dim faceVels As Single() = meshFaceVelocities(meshIndex)
            Dim faceAreaTables As List(Of Point2DCollection) = meshFaceAreaTables(meshIndex)
            Dim cellAreaTables As List(Of Point2DCollection) = meshCellVolTables(meshIndex)
            Dim wsFaceFactor As RasMapperLib.Mesh.FaceValues() = SlopingFactors.ComputeSlopingWSFaceFactors(_d2FlowArea, cell_wses, slopingMap)
            Dim courantFaceFactor As Single() = ComputeCourantFactorAcrossFaces(mesh, wsFaceFactor, cell_wses, faceVels, faceAreaTables, cellAreaTables, 10.0)

            SharedData.RasMapper.StatusMessageAdd("Courant is still using a fake timestep")

            Dim cellValues2 As Single() = New Single(mesh.FacePointCount - 1) {}
            For iCornerPoint As Integer = 0 To mesh.FacePointCount - 1
                Dim cornerPoint As RasMapperLib.Mesh.FacePoint = mesh.FacePoints(iCornerPoint)
                Dim sum As Single = 0
                Dim positiveCount As Integer = 0
                For Each faceIndex As Integer In cornerPoint.Faces
                    Dim value As Single = courantFaceFactor(faceIndex)
                    If value > 0 Then
                        positiveCount += 1
                        sum += value
                    End If
                Next

                If positiveCount > 0 Then cellValues2(iCornerPoint) = sum / positiveCount
            Next

            ComputeFromFacepointValues(slopingMap, cellValues2, outCourant, clipPixelDepths, cell_wses)
        Next

    End Sub
    ''' <summary>
    ''' For each connected face, the higher of the two side water surfaces is looked up in the face
    ''' area table, using the face's simple length for extrapolation, then multiplied by timestep
    ''' and velocity. The result keeps the velocity's sign, which SumVolumeLeaving depends on.
    ''' </summary>
    Private Function ComputeVolumeAcrossFaces(ByVal mesh As MeshFV2D,
                           ByVal faceWSs As RasMapperLib.Mesh.FaceValues(),
                                      ByVal perpFaceVels As Single(),
                           ByVal faceAreaTables As List(Of Point2DCollection),
                           ByVal timestep As Single) As Single()

        Dim courantFaceFactor As Single() = New Single(faceWSs.Length - 1) {}
        For iface As Integer = 0 To faceWSs.Length - 1

            Dim v As RasMapperLib.Mesh.FaceValues = faceWSs(iface)
            If v.HydraulicConnection = RasMapperLib.Mesh.HydraulicConnection.None Then
                courantFaceFactor(iface) = 0
                Continue For
            End If

            Dim ws As Single = System.Math.Max(v.ValueA, v.ValueB)
            Dim a As Single = faceAreaTables(iface).QueryWithLinearExtrapolation(ws, mesh.FaceSimpleLength(iface))
            Dim volume As Single = a * timestep * perpFaceVels(iface)
            courantFaceFactor(iface) = volume
        Next

        Return courantFaceFactor
    End Function
    ''' <summary>
    ''' Divides each face's flux over timeSecs by the cell volume at its water surface: cellA's
    ''' volume when cellB is virtual, otherwise the smaller of the two cells' volumes. Unconnected
    ''' faces get zero.
    ''' </summary>
    Private Function ComputeCourantFactorAcrossFaces(ByVal mesh As MeshFV2D, ByVal faceWSs As RasMapperLib.Mesh.FaceValues(), ByVal cellWaterSurface As Single(), ByVal perpFaceVels As Single(), ByVal faceAreaTables As List(Of Point2DCollection), ByVal cellVolTables As List(Of Point2DCollection), ByVal timeSecs As Double) As Single()

        Dim courantFaceFactor As Single() = New Single(faceWSs.Length - 1) {}
        For iface As Integer = 0 To faceWSs.Length - 1

            Dim v As RasMapperLib.Mesh.FaceValues = faceWSs(iface)
            If v.HydraulicConnection = RasMapperLib.Mesh.HydraulicConnection.None Then
                courantFaceFactor(iface) = 0
                Continue For
            End If

            Dim ws As Single = System.Math.Max(v.ValueA, v.ValueB)
            Dim a As Single = faceAreaTables(iface).QueryWithLinearExtrapolation(ws, mesh.FacePolylineLength(iface))

            Dim f As RasMapperLib.Mesh.Face = mesh.Faces(iface)
            Dim wsA As Single = cellWaterSurface(f.cellA)

            Dim facevol As Single = cellVolTables(f.cellA).QueryWithLinearExtrapolation(wsA, mesh.CellPolygonArea(f.cellA))

            If mesh.CellIsVirtual(f.cellB) Then
                courantFaceFactor(iface) = CSng(a * perpFaceVels(iface) * timeSecs / facevol)
            Else
                Dim wsB As Single = cellWaterSurface(f.cellB)

                Dim facevolB As Single = cellVolTables(f.cellB).QueryWithLinearExtrapolation(wsB, mesh.CellPolygonArea(f.cellB))
                Dim cfl = a * perpFaceVels(iface) * timeSecs / System.Math.Min(facevol, facevolB)
                courantFaceFactor(iface) = CSng(cfl)
            End If
        Next

        Return courantFaceFactor
    End Function


End Class
End Namespace
