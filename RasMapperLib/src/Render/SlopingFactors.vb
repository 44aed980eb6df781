' Turns per-cell water-surface values of a 2D mesh into per-face values and, where needed,
' per-face-point values, using the mesh's own ComputeFaceWaterSurfaces and ComputeFacePointWSs.
' Each routine picks a mesh, sizes an output array to that mesh's face or face-point count, then
' fills it in chunks through Parallel.SmartFor, with each index written by exactly one iteration.
' When a mesh map lists unique faces and face points, only those indices are filled. Face-point
' values are computed after the face values, because they are built from the face array. One
' variant applies the same scheme to another cell variable, using the water surface only to decide
' which faces are hydraulically connected.
Imports RasMapperLib.Mesh
Imports RasMapperLib.Utility

Namespace Render
Public Class SlopingFactors
    ''' <summary> 
    ''' Must conver to cells first
    ''' </summary>
    Public Overloads Shared Function ComputeSlopingWSFaceFactors(d2FlowArea As RASD2FlowArea,
                                     cellWaterSurface() As Single, meshMap As Mapping.MeshMap) As FaceValues()
        ' The mesh is chosen by meshMap.MeshIndex, so cellWaterSurface must be indexed by the
        ' cells of that mesh.
        Dim mesh = d2FlowArea.Meshes(meshMap.MeshIndex)
        ' The array spans every face even when only unique faces are computed, so its index is
        ' always the mesh face index; faces that are not computed keep the default FaceValues.
        Dim outSlopingFaceWS(mesh.FaceCount - 1) As FaceValues
        ' Without unique faces every face is computed, otherwise only the unique faces
        If meshMap.UniqueFaces.IsNullOrEmpty Then
            ' With "standard" loops
            Parallel.SmartFor(mesh.FaceCount,
            Sub(start, finish)
                For iFace = start To finish
                    ' Each iteration writes only its own slot, so the parallel chunks never write
                    ' to the same element.
                    outSlopingFaceWS(iFace) = mesh.ComputeFaceWaterSurfaces(iFace, cellWaterSurface)
                Next
            End Sub, 1000)
        Else
            ' With Strict-ized cells
            Parallel.SmartFor(meshMap.UniqueFaces.Count,
            Sub(start, finish)
                For iFaceIdx = start To finish
                    ' The loop runs over positions in UniqueFaces, and this translates a position
                    ' into a mesh face index. A repeated index only recomputes the same slot.
                    Dim iFace = meshMap.UniqueFaces(iFaceIdx)
                    outSlopingFaceWS(iFace) = mesh.ComputeFaceWaterSurfaces(iFace, cellWaterSurface)
                Next
            End Sub, 1000)
        End If

        Return outSlopingFaceWS
    End Function

    ''' <summary>
    ''' Variant without a mesh map that computes every face of the given mesh.
    ''' </summary>
    Public Overloads Shared Function ComputeSlopingWSFaceFactors(mesh As MeshFV2D,
                                                                 cellWaterSurface() As Single) As FaceValues()
        Dim outSlopingFaceWS(mesh.FaceCount - 1) As FaceValues
        ' (N.B. Indidividual faces at a time here is much less efficient than using ComputeSlopingWSFaceFactors(d2FlowArea As RASD2FlowArea...) )
        Parallel.SmartFor(mesh.FaceCount,
        Sub(start, finish)
            For iFace = start To finish
                outSlopingFaceWS(iFace) = mesh.ComputeFaceWaterSurfaces(iFace, cellWaterSurface)
            Next
        End Sub, 1000)
        Return outSlopingFaceWS
    End Function

    ''' <summary>
    ''' Incremental variant: faceWS is reallocated only when it is missing or its length differs
    ''' from the face count, so faces not listed in facesToCompute keep whatever the caller's array
    ''' already held.
    ''' </summary>
    Public Overloads Shared Sub ComputeSlopingWSFaceFactors(mesh As MeshFV2D,
                                     cellWaterSurface() As Single,
                                     facesToCompute As List(Of Integer), ByRef faceWS() As FaceValues)

        If faceWS Is Nothing OrElse faceWS.Count <> mesh.FaceCount Then ReDim faceWS(mesh.FaceCount - 1)
        ' Lambdas cannot capture a ByRef parameter, so the array reference is copied to a local;
        ' both names point to the same array.
        Dim faceWSLocal = faceWS
        Parallel.SmartFor(facesToCompute.Count,
        Sub(start, finish)
            For i = start To finish
                Dim iFace As Integer = facesToCompute(i)
                faceWSLocal(iFace) = mesh.ComputeFaceWaterSurfaces(iFace, cellWaterSurface)
            Next
        End Sub, 100)
    End Sub
    ''' <summary>
    ''' Sequential variant that takes water surfaces keyed by cell index. It returns a list in the
    ''' same order as facesToCompute, not indexed by face.
    ''' </summary>
    Public Overloads Shared Function ComputeSlopingWSFaceFactors(mesh As MeshFV2D,
                                 cellWaterSurface As Dictionary(Of Integer, Single),
                                 facesToCompute As List(Of Integer)) As List(Of FaceValues)

        Dim faceWS As New List(Of FaceValues)
        For Each iFace In facesToCompute
            ' Entry k of the result belongs to facesToCompute(k); passing a face twice gives two
            ' entries.
            faceWS.Add(mesh.ComputeFaceWaterSurfaces(iFace, cellWaterSurface, False))
        Next
        Return faceWS

    End Function

    ''' <summary>
    ''' Must convert to Cells first
    ''' </summary>
    Public Overloads Shared Sub ComputeSlopingWSFPValues(d2FlowArea As RASD2FlowArea, ByVal meshMap As Mapping.MeshMap,
                                                         ByVal cellWaterSurface() As Single,
                                                         ByRef faceWS() As FaceValues,
                                                         ByRef facePointValues()() As Single)

        Dim mi = meshMap.MeshIndex
        Dim mesh = d2FlowArea.Meshes(mi)
        ' The face-location function for this mesh is passed to ComputeFacePointWSs for each face
        ' point.
        Dim getLoc = d2FlowArea.GetFaceLocationFunc(mi)
        ' As in the incremental variant, both output arrays are reused when their lengths already
        ' match the mesh, and reallocated otherwise.
        If faceWS Is Nothing OrElse faceWS.Length <> mesh.FaceCount Then ReDim faceWS(mesh.FaceCount - 1)
        If facePointValues Is Nothing OrElse facePointValues.Length <> mesh.FacePointCount Then ReDim facePointValues(mesh.FacePointCount - 1)
        Dim faceWSLocal = faceWS
        Dim fpValues = facePointValues

        ' The restricted path needs both lists to be non-empty. If either list is empty, every
        ' face and every face point of the mesh is computed.
        If Not meshMap.UniqueFacePoints.IsNullOrEmpty AndAlso Not meshMap.UniqueFaces.IsNullOrEmpty Then
            Parallel.SmartFor(meshMap.UniqueFaces.Count,
            Sub(start, finish)
                For i = start To finish
                    Dim iFace As Integer = meshMap.UniqueFaces(i)
                    faceWSLocal(iFace) = mesh.ComputeFaceWaterSurfaces(iFace, cellWaterSurface)
                Next
            End Sub, 100)
            ' This runs after the face loop because ComputeFacePointWSs reads faceWSLocal. A face
            ' that is not in UniqueFaces still holds whatever the reused array contained before.
            Parallel.SmartFor(meshMap.UniqueFacePoints.Count,
            Sub(start, finish)
                For i = start To finish
                    Dim iFacePoint As Integer = meshMap.UniqueFacePoints(i)
                    fpValues(iFacePoint) = mesh.ComputeFacePointWSs(iFacePoint, faceWSLocal, getLoc)
                Next
            End Sub, 100)

        Else
            Parallel.SmartFor(mesh.FaceCount,
            Sub(start, finish)
                For iFace = start To finish
                    faceWSLocal(iFace) = mesh.ComputeFaceWaterSurfaces(iFace, cellWaterSurface)
                Next
            End Sub, 100)
            Parallel.SmartFor(mesh.FacePointCount,
            Sub(start, finish)
                For iFacePoint = start To finish
                    fpValues(iFacePoint) = mesh.ComputeFacePointWSs(iFacePoint, faceWSLocal, getLoc)
                Next
            End Sub, 100)
        End If

    End Sub

    ''' <summary>
    ''' Computes faces and face points for every mesh in the flow area. The outputs are jagged by
    ''' mesh, so meshFaceWS(m) and meshFacePointValues(m) belong to mesh m.
    ''' </summary>
    Public Overloads Shared Sub ComputeAllSlopingWSFacePointValues(d2FlowArea As RASD2FlowArea,
                                                                   meshCellWaterSurfaces()() As Single,
                                                                   ByRef meshFaceWS()() As FaceValues,
                                                                   ByRef meshFacePointValues()()() As Single)
        ' Any arrays the caller passed in are discarded and replaced by arrays sized to the mesh
        ' count.
        ReDim meshFaceWS(d2FlowArea.MeshCount - 1)
        ReDim meshFacePointValues(d2FlowArea.MeshCount - 1)
        For mesh As Integer = 0 To d2FlowArea.MeshCount - 1
            ' The arrays are reset to Nothing on each pass so the callee allocates new arrays for
            ' this mesh instead of sharing storage with the previous one.
            Dim faceWS() As FaceValues = Nothing
            Dim facePointValues()() As Single = Nothing
            ComputeSlopingWSFacePointValues(d2FlowArea, mesh, meshCellWaterSurfaces(mesh), faceWS, facePointValues)
            meshFaceWS(mesh) = faceWS
            meshFacePointValues(mesh) = facePointValues
        Next
    End Sub

    ''' <summary>
    ''' Full-mesh variant addressed by mesh index. It has no unique lists, so it always fills every
    ''' face and every face point.
    ''' </summary>
    Public Overloads Shared Sub ComputeSlopingWSFacePointValues(d2FlowArea As RASD2FlowArea, ByVal meshIdx As Integer,
                                                                ByVal cellWaterSurface() As Single,
                                                                ByRef faceWS() As FaceValues,
                                                                ByRef facePointValues()() As Single)
        Dim mesh = d2FlowArea.Meshes(meshIdx)
        Dim getLoc = d2FlowArea.GetFaceLocationFunc(meshIdx)
        If faceWS Is Nothing OrElse faceWS.Length <> mesh.FaceCount Then ReDim faceWS(mesh.FaceCount - 1)
        If facePointValues Is Nothing OrElse facePointValues.Length <> mesh.FacePointCount Then ReDim facePointValues(mesh.FacePointCount - 1)
        Dim faceWSLocal = faceWS
        Dim fpValues = facePointValues

        Parallel.SmartFor(mesh.FaceCount,
        Sub(start, finish)
            For iFace = start To finish
                faceWSLocal(iFace) = mesh.ComputeFaceWaterSurfaces(iFace, cellWaterSurface)
            Next
        End Sub, 1000)
        ' The face-point pass comes second because it interpolates from the face values just
        ' written to faceWSLocal.
        Parallel.SmartFor(mesh.FacePointCount,
        Sub(start, finish)
            For iFacePoint = start To finish
                fpValues(iFacePoint) = mesh.ComputeFacePointWSs(iFacePoint, faceWSLocal, getLoc)
            Next
        End Sub, 1000)

    End Sub

    ''' <summary>
    ''' Produces face-point values of an arbitrary cell variable such as depth or velocity. The
    ''' sloping water surface serves only to classify each face as connected or not, and the
    ''' variable itself is then spread to faces and face points.
    ''' </summary>
    Public Overloads Shared Sub ComputeSlopingVariableFPValues(d2FlowArea As RASD2FlowArea,
                                                               ByVal area As Mapping.SlopingMeshMap,
                                                               ByVal cellWaterSurface() As Single,
                                                               ByVal cellVariable() As Single,
                                                               ByRef facePointValues()() As Single)

        Dim mi = area.MeshIndex
        Dim mesh = d2FlowArea.Meshes(mi)
        Dim getLoc = d2FlowArea.GetFaceLocationFunc(mi)

        ' Both face arrays are new locals on every call. faceWS holds the water-surface
        ' classification and outValue holds the variable's face values.
        Dim outValue(mesh.FaceCount - 1), faceWS(mesh.FaceCount - 1) As FaceValues

        ' Only the face-point output is reused across calls; it is reallocated when its length
        ' does not match the mesh.
        If facePointValues Is Nothing OrElse facePointValues.Length <> mesh.FacePointCount Then ReDim facePointValues(mesh.FacePointCount - 1)
        Dim fpValues = facePointValues
        If Not area.UniqueFacePoints.IsNullOrEmpty AndAlso Not area.UniqueFaces.IsNullOrEmpty Then
            Parallel.SmartFor(area.UniqueFaces.Count,
            Sub(start, finish)
                For i = start To finish
                    Dim iFace As Integer = area.UniqueFaces(i)
                    faceWS(iFace) = mesh.ComputeFaceWaterSurfaces(iFace, cellWaterSurface)
                Next
            End Sub, 100)
            ' The second pass reads the faceWS entries that the first pass wrote for the same
            ' unique faces, so the two passes cannot be merged into one unordered loop.
            Parallel.SmartFor(area.UniqueFaces.Count,
            Sub(start, finish)
                For i = start To finish
                    Dim iFace As Integer = area.UniqueFaces(i)
                    Dim face = mesh.Faces(iFace),
            wsValues = faceWS(iFace)
                    Dim outValues As FaceValues
                    ' The "RethinkWSE" style
                    If wsValues.IsHydraulicallyConnected Then
                        ' On a connected face both sides get the mean of the two cells. For
                        ' example, cellA = 2.0 and cellB = 4.0 give ValueA = ValueB = 3.0, which
                        ' leaves no jump across the face.
                        outValues.HydraulicConnection = HydraulicConnection.DownhillDeep
                        Dim f = (cellVariable(face.cellA) + cellVariable(face.cellB)) / 2.0F
                        outValues.ValueA = f : outValues.ValueB = f
                    Else
                        ' On a face that is not connected, each side keeps its own cell's value,
                        ' so a step between 2.0 and 4.0 remains across the face.
                        outValues.HydraulicConnection = HydraulicConnection.None
                        outValues.ValueA = cellVariable(face.cellA)
                        outValues.ValueB = cellVariable(face.cellB)
                    End If
                    outValue(iFace) = outValues
                Next
            End Sub, 100)
            Parallel.SmartFor(area.UniqueFacePoints.Count,
            Sub(start, finish)
                For i = start To finish
                    Dim iFacePoint As Integer = area.UniqueFacePoints(i)
                    ' outValue is passed in place of water surfaces, so the face-point
                    ' interpolation works on the variable's face values.
                    fpValues(iFacePoint) = mesh.ComputeFacePointWSs(iFacePoint, outValue, getLoc)
                Next
            End Sub, 100)

        Else
            ' Same three passes as above, but over every face and every face point of the mesh.
            Parallel.SmartFor(mesh.FaceCount,
            Sub(start, finish)
                For iFace = start To finish
                    faceWS(iFace) = mesh.ComputeFaceWaterSurfaces(iFace, cellWaterSurface)
                Next
            End Sub, 100)
            Parallel.SmartFor(mesh.FaceCount,
            Sub(start, finish)
                For iFace = start To finish
                    Dim face = mesh.Faces(iFace),
                wsValues = faceWS(iFace)
                    Dim outValues As FaceValues
                    ' The "RethinkWSE" style
                    If wsValues.IsHydraulicallyConnected Then
                        outValues.HydraulicConnection = HydraulicConnection.DownhillDeep
                        Dim f = (cellVariable(face.cellA) + cellVariable(face.cellB)) / 2.0F
                        outValues.ValueA = f : outValues.ValueB = f
                    Else
                        outValues.HydraulicConnection = HydraulicConnection.None
                        outValues.ValueA = cellVariable(face.cellA)
                        outValues.ValueB = cellVariable(face.cellB)
                    End If
                    outValue(iFace) = outValues
                Next
            End Sub, 100)
            Parallel.SmartFor(mesh.FacePointCount,
            Sub(start, finish)
                For iFacePoint = start To finish
                    ' This reads outValue entries that the face pass above filled for every face.
                    fpValues(iFacePoint) = mesh.ComputeFacePointWSs(iFacePoint, outValue, getLoc)
                Next
            End Sub, 100)
        End If

    End Sub

End Class
End Namespace
