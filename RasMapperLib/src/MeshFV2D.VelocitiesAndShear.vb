Imports System.Collections.Generic
Imports RasMapperLib.Mesh
Imports System.Linq
Imports RasMapperLib.Utility
Imports System.Drawing

Partial Public Class MeshFV2D
    Inherits Feature

    ''' <summary>
    ''' For each face of a facepoint, averages the true velocities of the faces on its hydraulically connected arc,
    ''' weighted by the inverse face lengths.
    ''' </summary>
    Public Function ComputeFacePointVelocity_FaceTrueVelAvg_Weighted(fp As Integer, faceTrueVelocities() As Tuple(Of Vector2D, Vector2D), faceWSs() As FaceValues) As FacePointVels
        Dim fpObj As FacePoint = Me.FacePoints(fp)

        Dim vels As Vector2D() = Enumerable.Range(0, fpObj.Faces.Count).Select(Function(i) New Vector2D()).ToArray()
        ' -9999 marks a dry value. One wet side on any face is enough to leave the dry case, so
        ' the loop stops at the first one.
        Dim allDry As Boolean = True
        For i = 0 To fpObj.Faces.Count - 1
            Dim f = fpObj.Faces(i)
            'It should be safe to choose ValueA or ValueB so long as they agree with one another on dry/wet/nearly point
            If faceWSs(f).ValueA <> -9999.0F Then
                allDry = False
                Exit For
            End If
            If faceWSs(f).ValueB <> -9999.0F Then
                allDry = False
                Exit For
            End If
        Next

        ' The array is filled with zero vectors, so the untouched array holds zero vectors and a fully dry
        ' facepoint gets zero velocity on every face.
        If allDry Then
            'Just leave it zero.
            Return New FacePointVels(vels)
        End If

        For lfI = 0 To fpObj.Faces.Count - 1
            'lfI = LocalFaceIndex as in the index of this Face in fpObj.Faces
            Dim sLfI, eLfI As Integer
            Me.GetHydraulicallyConnectedArc(fp, lfI, faceWSs, sLfI, eLfI)

            Dim lfJ As Integer = sLfI
            Dim uSum As Single = 0.0
            Dim vSum As Single = 0.0
            Dim lenSum As Single = 0.0
            ' The body runs at least once, so the sum always has a term. When start and end are
            ' equal, the loop covers the whole ring and stops on coming back to the start.
            Do
                'Always use the true velocities ONLY from the CCW directions.
                Dim tfi = fpObj.Faces(lfJ)
                Dim fVels = faceTrueVelocities(tfi)
                Dim invLen As Single = Me.FaceInvLengths(tfi)

                ' Faces after the start are all hydraulically connected and always read Item1.
                ' ComputeFaceVelocity_CAveragedStencil gives both items the same mean on such
                ' faces, so the side makes no difference there.
                If lfJ = sLfI Then
                    'This is the start of the arc.
                    'Use true velocities associated with the starting face.
                    If Me.Faces(fpObj.Faces(lfJ)).fpA = fp Then
                        uSum += fVels.Item1.X * invLen
                        vSum += fVels.Item1.Y * invLen
                    Else
                        uSum += fVels.Item2.X * invLen
                        vSum += fVels.Item2.Y * invLen
                    End If
                Else
                    'Use true velocities associated with lfJ.
                    uSum += fVels.Item1.X * invLen
                    vSum += fVels.Item1.Y * invLen
                End If

                ' The weights are inverse face lengths, so shorter faces count more. Example:
                ' lengths 2 and 4 give weights 0.5 and 0.25, and X velocities 1 and 4 average to
                ' (0.5 + 1) / 0.75 = 2.
                lenSum += invLen
                lfJ = fpObj.CCWFaceByLocalIndex(lfJ)
            Loop While lfJ <> eLfI

            'lfJ should now be equal to eLfI.
            'The true velocities of the ending face are not included in the loop,
            'so we will add on the contribution of the ending face.
            Dim eaf = fpObj.Faces(eLfI)
            ' The end face joins the sum only when it bounds the arc. When every face is
            ' connected, the loop has already counted it as the start face, and adding it here
            ' would count it twice. When start and end are the same unconnected face, each of its
            ' two sides is counted once.
            If faceWSs(eaf).IsHydraulicallyConnected = False Then
                Dim vfv2 = faceTrueVelocities(eaf)
                Dim invLen As Single = Me.FaceInvLengths(eaf)
                If Me.Faces(eaf).fpA = fp Then
                    uSum += vfv2.Item2.X * invLen
                    vSum += vfv2.Item2.Y * invLen
                Else
                    uSum += vfv2.Item1.X * invLen
                    vSum += vfv2.Item1.Y * invLen
                End If
                lenSum += invLen
            End If

            Dim vel As New Vector2D
            vel.X = uSum / lenSum
            vel.Y = vSum / lenSum

            vels(lfI) = vel
        Next

        Return New FacePointVels(vels)
    End Function

    ''' <summary>
    ''' Similar to ComputeCellVelocity_LeastSquares, but only uses perpendicularFaceVelocities, 
    ''' instead of including the face true velocities.
    ''' </summary>
    ''' <param name="localFaceVelocities">
    ''' The velocities on each face of a facepoint neighborhood: 
    ''' Indexed according to Me.FacePoints(fpIdx).Faces with static size equal to Me.FacePoints(fpIdx).Faces.Size</param>
    Public Function ComputeFacePointVelocity_FacePerpLeastSquares_Weighted_Local(fpIdx As Integer, localFaceVelocities() As Single) As Vector2D
        ' localFaceVelocities is indexed by local face index, while FaceNormal and FaceInvLengths
        ' take the global index read from fp.Faces. Mixing the two indexings gives wrong results
        ' without any error.
        Dim fp As FacePoint = Me.FacePoints(fpIdx)

        Dim coefs As New FaceVelocityCoef

        Dim massFlux As Single = 0.0
        Dim massFluxY As Single = 0.0

        For lfIdx = 0 To fp.Faces.Count - 1

            'gfIdx := "GlobalFaceIndex", lfIdx := "LocalFaceIndex" (Local to the facepoint, FacePoints(fp).Faces(lfIdx) = gfIdx)
            Dim gfIdx = fp.Faces(lfIdx)
            Dim fnormal = Me.FaceNormal(gfIdx)
            Dim perpV As Single = localFaceVelocities(lfIdx)

            ' Each face asks that the unknown vector, projected on its normal, equal its normal
            ' velocity, weighted by inverse length. These two sums are the weighted X and Y
            ' right-hand sides of that least-squares fit.
            massFlux += fnormal.X * perpV * Me.FaceInvLengths(gfIdx)
            massFluxY += fnormal.Y * perpV * Me.FaceInvLengths(gfIdx)

            coefs.AddWeightedFaceNormal(fnormal, Me.FaceInvLengths(gfIdx))
        Next

        ' Complete must come after the last face is added and before Compute.
        coefs.Complete()
        Return coefs.Compute(massFlux, massFluxY)
    End Function

    ''' <summary>
    ''' Does not try to maintain silk smooth water surface.
    ''' </summary>
    Public Function ComputeFacePointDV_FacePerpLeastSquares_Weighted(fp As Integer, faceDVs() As Single, faceWSs() As FaceValues, getFaceApplicationPoint As Func(Of Integer, Point2Double)) As Single()
        Dim fpPt As FacePoint = Me.FacePoints(fp)

        Dim dvs(fpPt.Faces.Count - 1) As Single
        Dim allDry As Boolean = True
        ' Unlike the velocity version this loop does not stop at the first wet face; the outcome
        ' is the same.
        For lfI = 0 To fpPt.Faces.Count - 1
            Dim fI = fpPt.Faces(lfI)
            'It should be safe to choose ValueA or ValueB so long as they agree with one another on dry/wet/nearly point
            If faceWSs(fI).ValueA <> -9999.0F Then
                allDry = False
            End If
            If faceWSs(fI).ValueB <> -9999.0F Then
                allDry = False
            End If
        Next

        If allDry Then
            'Just leave it zero.
            Return dvs
        End If

        'All points on the plane.
        Dim pr As New PlanarRegressionZ(fpPt.Point)

        For lfI = 0 To fpPt.Faces.Count - 1
            'lfI = LocalFaceIndex as in the index of this Face in fpObj.Faces
            pr.Clear()
            Dim sLfI, eLfI As Integer
            Me.GetHydraulicallyConnectedArc(fp, lfI, faceWSs, sLfI, eLfI)

            Dim lfJ As Integer = sLfI
            Do
                Dim tfi = fpPt.Faces(lfJ)
                Dim dv = faceDVs(tfi)

                pr.Add(getFaceApplicationPoint(tfi), dv)


                lfJ = fpPt.CCWFaceByLocalIndex(lfJ)
            Loop While lfJ <> eLfI

            'Add in the contribution of the end face.
            Dim eaf = fpPt.Faces(eLfI)
            ' As in the velocity average, the end face is added only when it bounds the arc, so a
            ' fully connected ring does not count its start face twice.
            If faceWSs(eaf).IsHydraulicallyConnected = False Then
                Dim fn = Me.FaceNormal(eaf)
                Dim dv As Single = faceDVs(eaf)

                pr.Add(getFaceApplicationPoint(eaf), dv)
            End If

            dvs(lfI) = CSng(pr.SolveZ)
        Next

        Return dvs
    End Function

    ''' <summary>
    ''' Returns the run of faces around the facepoint that share one body of water with
    ''' localFaceIdx. The end is the first face CCW of localFaceIdx that is not hydraulically
    ''' connected. The start is localFaceIdx, or the nearest face CW of it that is not connected.
    ''' Every face strictly between start and end is connected. If every face is connected, both
    ''' indices come back equal to localFaceIdx.
    ''' </summary>
    Private Sub GetHydraulicallyConnectedArc(fpIdx As Integer, localFaceIdx As Integer, faceWSs() As FaceValues, ByRef startLocalFaceIdx As Integer, ByRef endLocalFaceIdx As Integer)
        Dim fp As FacePoint = Me.FacePoints(fpIdx)

        endLocalFaceIdx = localFaceIdx
        Do
            ' The body runs before the test, so the end only stays on localFaceIdx after a full
            ' trip round the facepoint.
            endLocalFaceIdx = fp.CCWFaceByLocalIndex(endLocalFaceIdx)
        Loop While faceWSs(fp.Faces(endLocalFaceIdx)).IsHydraulicallyConnected _
                  AndAlso endLocalFaceIdx <> localFaceIdx

        startLocalFaceIdx = localFaceIdx
        ' This guard is what lets the CW walk end. When the indices differ, the end face is not
        ' connected, so the walk stops there at the latest. With every face connected, the walk
        ' below would never stop.
        If startLocalFaceIdx <> endLocalFaceIdx Then
            Do While faceWSs(fp.Faces(startLocalFaceIdx)).IsHydraulicallyConnected
                startLocalFaceIdx = fp.CWFaceByLocalIndex(startLocalFaceIdx)
            Loop
        End If
    End Sub


    ''' <summary>
    ''' We don't want to consider velocities of faces that are dry. They return NaN.
    ''' </summary>
    Public Function ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities() As Single, faceWSs() As FaceValues) As FacePointVels()
        Dim fpVels() As FacePointVels = Nothing
        ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities, faceWSs, fpVels)

        Return fpVels
    End Function

    ''' <summary>
    ''' We don't want to consider velocities of faces that are dry. They return NaN.
    ''' </summary>
    Public Function ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities() As Single, faceWSs() As FaceValues, uniqueFaceList As List(Of Integer)) As FacePointVels()
        Dim fpVels() As FacePointVels = Nothing
        ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities, faceWSs, fpVels, uniqueFaceList)

        Return fpVels
    End Function

    ''' <summary>
    ''' We don't want to consider velocities of faces that are dry. They return NaN.
    ''' </summary>
    Public Function ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities() As Single, faceWSs() As FaceValues, slopedArea As Mapping.SlopingMeshMap) As FacePointVels()
        Dim fpVels() As FacePointVels = Nothing
        Dim uniqueFaceVals As List(Of Integer)

        uniqueFaceVals = Nothing
        ' A missing area or an empty UniqueFacePoints list means every facepoint is computed.
        If Not slopedArea Is Nothing Then
            If Not slopedArea.UniqueFacePoints.IsNullOrEmpty() Then
                uniqueFaceVals = slopedArea.UniqueFacePoints
            End If
        End If
        ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities, faceWSs, fpVels, uniqueFaceVals)

        Return fpVels
    End Function

    ''' <summary>
    ''' Builds a FacePointVels for every Me.FacePoints using the normals of the faces associated 
    ''' with the FacePoint (all faces, not just wet ones, or just ones on the arc we intend to use).
    ''' </summary>
    ''' <param name="perpendicularFaceVelocities">The perpendicular velocities on each face of this mesh.</param>
    ''' <param name="faceWSs">The wet/dry status of each face</param>
    ''' <param name="fpVelocities">The computed velocities. Allocated if Nothing or of the wrong size.</param>
    Private Sub ComputeSlopingFacepointVelocities_LeastSquares(perpendicularFaceVelocities() As Single,
                                                               faceWSs() As FaceValues,
                                                               ByRef fpVelocities() As FacePointVels,
                                                               Optional uniqueFacePts As List(Of Integer) = Nothing)

        'We don't want to consider velocities of faces that are dry. They return NaN.

        If fpVelocities Is Nothing OrElse fpVelocities.Count <> Me.FacePoints.Count Then
            fpVelocities = New FacePointVels(Me.FacePoints.Count - 1) {}
        End If
        Dim fpVels() As FacePointVels = fpVelocities

        EnsureFaceVelocityParameters()

        If Not uniqueFacePts.IsNullOrEmpty Then
            ' SmartFor passes inclusive bounds. Each pass writes only the slot of its own facepoint,
            ' and a repeated entry just computes the same slot again. Facepoints not in the list
            ' keep the value already in fpVels, which is the default when the array was just made.
            Parallel.SmartFor(uniqueFacePts.Count, Sub(start, [end])
                                                       For ufp = start To [end]
                                                           Dim fp = uniqueFacePts(ufp)
                                                           fpVels(fp) = Me.ComputeFacePointVelocity_FacePerpLeastSquares_Weighted(fp, perpendicularFaceVelocities, faceWSs)
                                                       Next
                                                   End Sub, 4000)
        Else
            Parallel.SmartFor(Me.FacePoints.Count, Sub(start, [end])
                                                       For fp = start To [end]
                                                           fpVels(fp) = Me.ComputeFacePointVelocity_FacePerpLeastSquares_Weighted(fp, perpendicularFaceVelocities, faceWSs)
                                                       Next
                                                   End Sub, 4000)
        End If
    End Sub

    ''' <summary>
    ''' Appropriate to call on an entire dataset only if you already have all true velocities
    ''' or don't have all normal velocities (optical gauge arrays). Otherwise, call on a Mapping.SlopingMesh object for 
    ''' area of interest.
    ''' </summary>
    ''' <param name="faceTrueVels">The true velocities on each face of this mesh.</param>
    ''' <param name="faceWSs">The wet/dry status of each face</param>
    ''' <param name="slopedArea">Only compute FacePoints referenced by this area (can return null, FacePointVel objects (Mapping.SlopingMesh.UniqueFacePoints))</param>
    Public Function ComputeSlopingFacepointVelocities_AvgTrueVels(faceTrueVels() As Tuple(Of Vector2D, Vector2D),
                                                                  faceWSs() As FaceValues, Optional slopedArea As Mapping.SlopingMeshMap = Nothing) As FacePointVels()

        Dim fpVels() As FacePointVels = Nothing
        Dim uniqueFaceVals As List(Of Integer)

        uniqueFaceVals = Nothing
        If Not slopedArea Is Nothing Then
            If Not slopedArea.UniqueFacePoints.IsNullOrEmpty() Then
                uniqueFaceVals = slopedArea.UniqueFacePoints
            End If
        End If
        ComputeSlopingFacepointVelocities_AvgTrueVels(faceTrueVels, faceWSs, fpVels, uniqueFaceVals)

        Return fpVels
    End Function

    ''' <summary>
    ''' Builds a FacePointVels for every Me.FacePoints from the true velocities of the faces associated 
    ''' with the FacePoint.
    ''' </summary>
    ''' <param name="faceTrueVels">The true velocities on each face of this mesh.</param>
    ''' <param name="faceWSs">The wet/dry status of each face</param>
    ''' <param name="fpVelocities">The computed velocities. Allocated if Nothing or of the wrong size.</param>
    Private Sub ComputeSlopingFacepointVelocities_AvgTrueVels(faceTrueVels() As Tuple(Of Vector2D, Vector2D),
                                                              faceWSs() As FaceValues,
                                                              ByRef fpVelocities() As FacePointVels,
                                                              Optional uniqueFacePts As List(Of Integer) = Nothing)

        'We don't want to consider velocities of faces that are dry. They return NaN.

        If fpVelocities Is Nothing OrElse fpVelocities.Count <> Me.FacePoints.Count Then
            fpVelocities = New FacePointVels(Me.FacePoints.Count - 1) {}
        End If
        Dim fpVels() As FacePointVels = fpVelocities

        EnsureFaceVelocityParameters()

        If Not uniqueFacePts.IsNullOrEmpty Then
            Parallel.SmartFor(uniqueFacePts.Count, Sub(start, [end])
                                                       For ufp = start To [end]
                                                           Dim fp = uniqueFacePts(ufp)
                                                           fpVels(fp) = Me.ComputeFacePointVelocity_FaceTrueVelAvg_Weighted(fp, faceTrueVels, faceWSs)
                                                       Next
                                                   End Sub, 4000)
        Else
            Parallel.SmartFor(Me.FacePoints.Count, Sub(start, [end])
                                                       For fp = start To [end]
                                                           fpVels(fp) = Me.ComputeFacePointVelocity_FaceTrueVelAvg_Weighted(fp, faceTrueVels, faceWSs)
                                                       Next
                                                   End Sub, 4000)
        End If
    End Sub

    ''' <summary>
    ''' Provides a face velocity for every face based on the entire set of perpendicular normal face velocities and independent
    ''' C stencils (left and right cell centers with face as bndy)
    ''' </summary>
    Public Function ComputeFaceTrueVelocities_CStencilIndependent(faceWSValues() As FaceValues,
                                                                  facePerpVelocities() As Single,
                                                                  Optional slopedArea As Mapping.SlopingMeshMap = Nothing) As Tuple(Of Vector2D, Vector2D)()
        ' Tuple is a reference type, so faces not listed in a sloped area stay Nothing. Neighbour
        ' faces are read from the full input arrays, so facePerpVelocities and faceWSValues must
        ' cover every face even when only some are computed.
        Dim fVels(FaceCount - 1) As Tuple(Of Vector2D, Vector2D)

        If Not slopedArea Is Nothing AndAlso Not slopedArea.UniqueFaces.IsNullOrEmpty Then
            Parallel.SmartFor(slopedArea.UniqueFaces.Count, Sub(start, [end])
                                                                For usIdx = start To [end]
                                                                    Dim fIdx = slopedArea.UniqueFaces(usIdx)
                                                                    ' A later read of an unlisted entry, such as the
                                                                    ' facepoint averaging over every face round a listed
                                                                    ' facepoint, fails on Nothing. The listed faces must
                                                                    ' therefore cover those neighbourhoods.
                                                                    fVels(fIdx) = Me.ComputeFaceVelocity_CIndependentStencil(fIdx, facePerpVelocities, faceWSValues)
                                                                Next
                                                            End Sub, 4000)
        Else
            Parallel.SmartFor(FaceCount, Sub(start, [end])
                                             For fIdx = start To [end]
                                                 fVels(fIdx) = Me.ComputeFaceVelocity_CIndependentStencil(fIdx, facePerpVelocities, faceWSValues)
                                             Next
                                         End Sub, 4000)
        End If

        Return fVels
    End Function

    ''' <summary>
    ''' Provides a face velocity for every face based on the entire set of perpendicular normal face velocities and averaging independent
    ''' C stencils (left and right cell centers with face as bndy)
    ''' </summary>
    Public Function ComputeFaceTrueVelocities_CStencilAveraged(faceWSValues() As FaceValues,
                                                               facePerpVelocities() As Single,
                                                               Optional slopedArea As Mapping.SlopingMeshMap = Nothing) As Tuple(Of Vector2D, Vector2D)()
        Dim fVels(FaceCount - 1) As Tuple(Of Vector2D, Vector2D)

        If Not slopedArea Is Nothing AndAlso Not slopedArea.UniqueFaces.IsNullOrEmpty Then
            Parallel.SmartFor(slopedArea.UniqueFaces.Count, Sub(start, [end])
                                                                For usIdx = start To [end]
                                                                    Dim fIdx = slopedArea.UniqueFaces(usIdx)
                                                                    fVels(fIdx) = Me.ComputeFaceVelocity_CAveragedStencil(fIdx, facePerpVelocities, faceWSValues)
                                                                Next
                                                            End Sub, 4000)
        Else
            Parallel.SmartFor(FaceCount, Sub(start, [end])
                                             For fIdx = start To [end]
                                                 fVels(fIdx) = Me.ComputeFaceVelocity_CAveragedStencil(fIdx, facePerpVelocities, faceWSValues)
                                             Next
                                         End Sub, 4000)
        End If

        Return fVels
    End Function

    ''' <summary>
    ''' Provides a face velocity for every face based on the entire set of perpendicular normal face velocities and
    ''' C stencils (left and right cell centers with face as bndy)
    ''' </summary>
    Public Function ComputeFaceTrueVelocities_CandHStencil(faceWSValues() As FaceValues,
                                                           facePerpVelocities() As Single,
                                                           Optional slopedArea As Mapping.SlopingMeshMap = Nothing) As Tuple(Of Vector2D, Vector2D)()
        Dim fVels(FaceCount - 1) As Tuple(Of Vector2D, Vector2D)

        If Not slopedArea Is Nothing AndAlso Not slopedArea.UniqueFaces.IsNullOrEmpty Then
            Parallel.SmartFor(slopedArea.UniqueFaces.Count, Sub(start, [end])
                                                                For usIdx = start To [end]
                                                                    Dim fIdx = slopedArea.UniqueFaces(usIdx)
                                                                    fVels(fIdx) = Me.ComputeFaceVelocity_CandHStencil(fIdx, facePerpVelocities, faceWSValues)
                                                                Next
                                                            End Sub, 4000)
        Else
            Parallel.SmartFor(FaceCount, Sub(start, [end])
                                             For fIdx = start To [end]
                                                 fVels(fIdx) = Me.ComputeFaceVelocity_CandHStencil(fIdx, facePerpVelocities, faceWSValues)
                                             Next
                                         End Sub, 4000)
        End If

        Return fVels
    End Function

    Private Sub ComputeFaceVelocityStencils()
        Dim sw As Stopwatch = Stopwatch.StartNew
        sw.Stop()

        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' stencilA comes from cell A and stencilB from cell B. Each uses the face's CW and CCW
    ''' neighbours in that cell plus the face itself. New objects replace whatever the caller passed
    ''' in.
    ''' </summary>
    Private Sub ComputeStencils(fidx As Integer, ByRef stencilA As FaceVelocityCoef, ByRef stencilB As FaceVelocityCoef)
        stencilA = New FaceVelocityCoef
        stencilB = New FaceVelocityCoef

        'The red stencils. Which means we sample velocity normal to faces at the two adjacent cell centers and center face.
        Dim f = Me.Faces(fidx)
        ' Both f.cellA and f.cellB must index _cells.
        Dim cA = Me._cells(f.cellA)
        Dim cB = Me._cells(f.cellB)

        'The CW and CCW neighbors of this face in each adjacent cell.
        Dim cAcw = cA.NextCWFaceByGlobalIndex(fidx)
        Dim cAccw = cA.NextCCWFaceByGlobalIndex(fidx)
        Dim cBcw = cB.NextCWFaceByGlobalIndex(fidx)
        Dim cBccw = cB.NextCCWFaceByGlobalIndex(fidx)

        'The normal velocities on each of these faces is uj, ui, uFc, and uFk

        Dim coefs As Vector2D = Me.FaceNormal(cAcw)
        stencilA.AddFaceNormal(coefs)
        coefs = Me.FaceNormal(cAccw)
        stencilA.AddFaceNormal(coefs)
        coefs = Me.FaceNormal(fidx)
        stencilA.AddFaceNormal(coefs)
        stencilA.Complete()

        coefs = Me.FaceNormal(cBcw)
        stencilB.AddFaceNormal(coefs)
        coefs = Me.FaceNormal(cBccw)
        stencilB.AddFaceNormal(coefs)
        coefs = Me.FaceNormal(fidx)
        stencilB.AddFaceNormal(coefs)
        stencilB.Complete()
    End Sub

    ''' <summary>
    ''' Solves for the vector at each face that is 
    ''' solved by solving Ax = b where A is a 2x2 matrix of coefficients based on central difference weights applied
    ''' to two cells adjacent to the face.
    ''' </summary>
    Public Function ComputeFaceVelocity_CIndependentStencil(fIdx As Integer, perpendicularFaceVelocities() As Single, faceWSs() As FaceValues) As Tuple(Of Vector2D, Vector2D)
        ' Item1 is the vector on the cell A side and Item2 the one on the cell B side.
        ' ComputeFacePointVelocity_FaceTrueVelAvg_Weighted relies on this pairing when it picks an
        ' item by whether fp is the face's fpA.
        Dim f = Me.Faces(fIdx)


        Dim fNormal = Me.FaceNormal(fIdx)
        'u_b = perpV * fNormal = u_bx coef(2,1), u_by = perpV * fNormal = u_by coef(2,2)
        'Recall that there are two stencils, one on each side of the face.
        Dim perpV = perpendicularFaceVelocities(fIdx)
        Dim stencilA As FaceVelocityCoef
        Dim stencilB As FaceVelocityCoef
        Me.ComputeStencils(fIdx, stencilA, stencilB)

        'FIRST FACE
        Dim cA = Me._cells(f.cellA)
        Dim fAcw = cA.NextCWFaceByGlobalIndex(fIdx)
        Dim fAccw = cA.NextCCWFaceByGlobalIndex(fIdx)

        'The normal velocities on each of these faces is uj, ui, and uFc
        Dim fAcwNormal As Vector2D = Me.FaceNormal(fAcw)
        Dim facwPerp As Single = perpendicularFaceVelocities(fAcw)
        Dim fAccwNormal As Vector2D = Me.FaceNormal(fAccw)
        Dim faccwPerp As Single = perpendicularFaceVelocities(fAccw)

        Dim fAv = Me.SolveFaceVectorC(stencilA, fNormal, perpV, fAcwNormal, facwPerp, faceWSs(fAcw).IsHydraulicallyConnected, fAccwNormal, faccwPerp, faceWSs(fAccw).IsHydraulicallyConnected)

        'SECOND FACE
        Dim cB = Me._cells(f.cellB)
        Dim fBcw = cB.NextCWFaceByGlobalIndex(fIdx)
        Dim fBccw = cB.NextCCWFaceByGlobalIndex(fIdx)

        'The normal velocities on each of these faces is uj, ui, uFc, NOT TRUE VELOCITIES! IS ONLY PERPENDICULAR VELOCITIES AFAICT!
        Dim fBcwNormal As Vector2D = Me.FaceNormal(fBcw)
        Dim fBcwPerp As Single = perpendicularFaceVelocities(fBcw)
        Dim fBccwNormal As Vector2D = Me.FaceNormal(fBccw)
        Dim fBccwPerp As Single = perpendicularFaceVelocities(fBccw)

        Dim fBv = Me.SolveFaceVectorC(stencilB, fNormal, perpV, fBcwNormal, fBcwPerp, faceWSs(fBcw).IsHydraulicallyConnected, fBccwNormal, fBccwPerp, faceWSs(fBccw).IsHydraulicallyConnected)
        Return New Tuple(Of Vector2D, Vector2D)(fAv, fBv)
    End Function

    ''' <summary>
    ''' Solves for the vector at each face that is 
    ''' solved by solving Ax = b where A is a 2x2 matrix of coefficients based on central difference weights applied
    ''' to two cells adjacent to the face.
    ''' </summary>
    Public Function ComputeFaceVelocity_CAveragedStencil(fIdx As Integer, perpendicularFaceVelocities() As Single, faceWSs() As FaceValues) As Tuple(Of Vector2D, Vector2D)
        Dim f = Me.Faces(fIdx)


        Dim fNormal = Me.FaceNormal(fIdx)
        'u_b = perpV * fNormal = u_bx coef(2,1), u_by = perpV * fNormal = u_by coef(2,2)
        'Recall that there are two stencils, one on each side of the face.
        Dim perpV = perpendicularFaceVelocities(fIdx)
        Dim stencilA As FaceVelocityCoef
        Dim stencilB As FaceVelocityCoef
        Me.ComputeStencils(fIdx, stencilA, stencilB)

        'FIRST FACE
        Dim cA = Me._cells(f.cellA)
        Dim fAcw = cA.NextCWFaceByGlobalIndex(fIdx)
        Dim fAccw = cA.NextCCWFaceByGlobalIndex(fIdx)

        'The normal velocities on each of these faces is uj, ui, and uFc
        Dim fAcwNormal As Vector2D = Me.FaceNormal(fAcw)
        Dim facwPerp As Single = perpendicularFaceVelocities(fAcw)
        Dim fAccwNormal As Vector2D = Me.FaceNormal(fAccw)
        Dim faccwPerp As Single = perpendicularFaceVelocities(fAccw)

        Dim fAv = Me.SolveFaceVectorC(stencilA, fNormal, perpV, fAcwNormal, facwPerp, faceWSs(fAcw).IsHydraulicallyConnected, fAccwNormal, faccwPerp, faceWSs(fAccw).IsHydraulicallyConnected)

        'SECOND FACE
        Dim cB = Me._cells(f.cellB)
        Dim fBcw = cB.NextCWFaceByGlobalIndex(fIdx)
        Dim fBccw = cB.NextCCWFaceByGlobalIndex(fIdx)

        'The normal velocities on each of these faces is uj, ui, uFc, NOT TRUE VELOCITIES! IS ONLY PERPENDICULAR VELOCITIES AFAICT!
        Dim fBcwNormal As Vector2D = Me.FaceNormal(fBcw)
        Dim fBcwPerp As Single = perpendicularFaceVelocities(fBcw)
        Dim fBccwNormal As Vector2D = Me.FaceNormal(fBccw)
        Dim fBccwPerp As Single = perpendicularFaceVelocities(fBccw)

        Dim fBv = Me.SolveFaceVectorC(stencilB, fNormal, perpV, fBcwNormal, fBcwPerp, faceWSs(fBcw).IsHydraulicallyConnected, fBccwNormal, fBccwPerp, faceWSs(fBccw).IsHydraulicallyConnected)

        'And now average them...
        If faceWSs(fIdx).IsHydraulicallyConnected Then
            ' Across a connected face both sides share one flow, so both items get the mean; (1,
            ' 0) and (3, 2) give (2, 1). An unconnected face keeps a separate vector for each
            ' side.
            Dim m = New Vector2D((fAv.X + fBv.X) / 2.0F, (fAv.Y + fBv.Y) / 2.0F)
            Return New Tuple(Of Vector2D, Vector2D)(m, m)
        Else
            Return New Tuple(Of Vector2D, Vector2D)(fAv, fBv)
        End If
    End Function

    ''' <summary>
    ''' Solves for the vector on each side of the face with the independent C stencils.
    ''' Not implemented for hydraulically connected faces.
    ''' </summary>
    Public Function ComputeFaceVelocity_CandHStencil(fIdx As Integer, perpendicularFaceVelocities() As Single, faceWSs() As FaceValues) As Tuple(Of Vector2D, Vector2D)
        Dim f = Me.Faces(fIdx)


        Dim fNormal = Me.FaceNormal(fIdx)
        'u_b = perpV * fNormal = u_bx coef(2,1), u_by = perpV * fNormal = u_by coef(2,2)
        'Recall that there are two stencils, one on each side of the face.
        Dim perpV = perpendicularFaceVelocities(fIdx)
        Dim fCon = faceWSs(fIdx).IsHydraulicallyConnected
        Dim stencilAIndepOnF As FaceVelocityCoef
        Dim stencilBIndepOnF As FaceVelocityCoef
        Me.ComputeStencils(fIdx, stencilAIndepOnF, stencilBIndepOnF)

        'FIRST FACE
        Dim cA = Me._cells(f.cellA)
        Dim fAcw = cA.NextCWFaceByGlobalIndex(fIdx)
        Dim fAccw = cA.NextCCWFaceByGlobalIndex(fIdx)

        'The normal velocities on each of these faces is uj, ui, and uFc
        Dim fAcwNormal As Vector2D = Me.FaceNormal(fAcw)
        Dim facwPerp As Single = perpendicularFaceVelocities(fAcw)
        Dim facwCon = faceWSs(fAcw).IsHydraulicallyConnected
        Dim fAccwNormal As Vector2D = Me.FaceNormal(fAccw)
        Dim faccwPerp As Single = perpendicularFaceVelocities(fAccw)
        Dim faccwCon = faceWSs(fAccw).IsHydraulicallyConnected

        'SECOND FACE
        Dim cB = Me._cells(f.cellB)
        Dim fBcw = cB.NextCWFaceByGlobalIndex(fIdx)
        Dim fBccw = cB.NextCCWFaceByGlobalIndex(fIdx)

        'The normal velocities on each of these faces is uj, ui, uFc, NOT TRUE VELOCITIES! IS ONLY PERPENDICULAR VELOCITIES AFAICT!
        Dim fBcwNormal As Vector2D = Me.FaceNormal(fBcw)
        Dim fBcwPerp As Single = perpendicularFaceVelocities(fBcw)
        Dim fBcwCon = faceWSs(fBcw).IsHydraulicallyConnected
        Dim fBccwNormal As Vector2D = Me.FaceNormal(fBccw)
        Dim fBccwPerp As Single = perpendicularFaceVelocities(fBccw)
        Dim fBccwCon = faceWSs(fBccw).IsHydraulicallyConnected

        ' A connected face throws here, after all the neighbour lookups. Inputs to
        ' ComputeFaceTrueVelocities_CandHStencil must have no connected face among those it
        ' visits.
        If fCon Then
            Throw New NotImplementedException()
        End If


        Dim fAv = Me.SolveFaceVectorC(stencilAIndepOnF, fNormal, perpV, fAcwNormal, facwPerp, facwCon, fAccwNormal, faccwPerp, faccwCon)
        Dim fBv = Me.SolveFaceVectorC(stencilBIndepOnF, fNormal, perpV, fBcwNormal, fBcwPerp, fBcwCon, fBccwNormal, fBccwPerp, fBccwCon)

        Return New Tuple(Of Vector2D, Vector2D)(fAv, fBv)
    End Function

    ''' <summary>
    ''' Solves for the higher order velocity on the face assuming that the weights
    ''' are consistent with those on the faces of the cell.
    ''' </summary>
    ''' <param name="cwFaceConnected">Hydraulically connected</param>
    ''' <param name="ccwFaceConnected">Hydraulically connected</param>
    Private Function SolveFaceVectorC(coefMatrix As FaceVelocityCoef,
                                      faceNormalVec As Vector2D, faceVelocity As Single,
                                      cwFaceNormal As Vector2D, cwFaceVelocity As Single, cwFaceConnected As Boolean,
                                      ccwFaceNormal As Vector2D, ccwFaceVelocity As Single, ccwFaceConnected As Boolean) As Vector2D
        'The face normals are used to create the "cell center velocity vector"
        'that is projected onto the face tangent.

        Dim faceTrueNormal As New Vector2D(faceNormalVec.Y, -faceNormalVec.X)

        'Perpendicular (normal) velocity. Assumed 90 degree difference.
        Dim faceTrueVel As Single = 0

        ' The tangent (n.Y, -n.X) is the normal turned 90 degrees clockwise; normal (1, 0) gives
        ' tangent (0, -1). If neither neighbouring face is hydraulically connected, the tangential
        ' part stays zero and the result is the normal velocity alone.
        If cwFaceConnected OrElse ccwFaceConnected Then
            'Determine the cell velocity vector and properly compute faceTrueVel.

            Dim uiSumX As Single = cwFaceNormal.X * cwFaceVelocity
            ' Unweighted sums over the same three faces that ComputeStencils adds with
            ' AddFaceNormal: the CW face, the CCW face and the face itself. The set of faces must
            ' match the one the matrix was built from.
            Dim uiSumY As Single = cwFaceNormal.Y * cwFaceVelocity

            uiSumX += ccwFaceNormal.X * ccwFaceVelocity
            uiSumY += ccwFaceNormal.Y * ccwFaceVelocity

            uiSumX += faceNormalVec.X * faceVelocity
            uiSumY += faceNormalVec.Y * faceVelocity

            Dim uFc As New Vector2D
            ' This is the inverse of the symmetric matrix [[A11, A12], [A12, A22]] in adjugate
            ' form, and no determinant division happens here. The coefficients must already carry
            ' that scale after Complete for uFc to solve the system.
            uFc.X = coefMatrix.A22 * uiSumX - coefMatrix.A12 * uiSumY
            uFc.Y = -coefMatrix.A12 * uiSumX + coefMatrix.A11 * uiSumY

            faceTrueVel = uFc.X * faceTrueNormal.X + uFc.Y * faceTrueNormal.Y
        End If

        ' The normal velocity goes along the normal and the tangential part along the tangent.
        ' With a unit normal, projecting the result back on the normal returns faceVelocity.
        ' Example: normal (0.6, 0.8), velocity 2 and no tangential part give (1.2, 1.6).
        Dim faceTrueV As New Vector2D(faceTrueVel * faceTrueNormal.X, faceTrueVel * faceTrueNormal.Y)

        'Add the normal velocity component to the tangential component.
        Dim orthoV As New Vector2D(faceVelocity * faceNormalVec.X, faceVelocity * faceNormalVec.Y)
        Return New Vector2D(orthoV.X + faceTrueV.X, orthoV.Y + faceTrueV.Y)
    End Function

    ''' <summary>
    ''' Solves for the higher order velocity on the face assuming that the weights
    ''' are consistent with the average of all neighboring faces and the corresponding normal velocity.
    ''' </summary>
    Private Function SolveFaceVectorH(coefMatrix As FaceVelocityCoef,
                                      faceNormalVec As Vector2D, faceVelocity As Single,
                                      cwAFaceNormal As Vector2D, cwAFaceVelocity As Single,
                                      ccwAFaceNormal As Vector2D, ccwAFaceVelocity As Single,
                                      cwBFaceNormal As Vector2D, cwBFaceVelocity As Single,
                                      ccwBFaceNormal As Vector2D, ccwBFaceVelocity As Single) As Vector2D

        'The face normals are used to create the "cell center velocity vector"
        'that is projected onto the face tangent.

        Dim faceTrueNormal As New Vector2D(faceNormalVec.Y, -faceNormalVec.X)

        'So we gather up all the normals.
        Dim uiSumX As Single = cwAFaceNormal.X * cwAFaceVelocity
        ' Four neighbour faces, two from each adjacent cell, and not the face itself. coefMatrix
        ' must be built from these same four normals, unweighted, for the solve to match.
        Dim uiSumY As Single = cwAFaceNormal.Y * cwAFaceVelocity

        uiSumX += ccwAFaceNormal.X * ccwAFaceVelocity
        uiSumY += ccwAFaceNormal.Y * ccwAFaceVelocity

        uiSumX += cwBFaceNormal.X * cwBFaceVelocity
        uiSumY += cwBFaceNormal.Y * cwBFaceVelocity

        uiSumX += ccwBFaceNormal.X * ccwBFaceVelocity
        uiSumY += ccwBFaceNormal.Y * ccwBFaceVelocity

        Dim uFc As New Vector2D
        uFc.X = coefMatrix.A22 * uiSumX - coefMatrix.A12 * uiSumY
        uFc.Y = -coefMatrix.A12 * uiSumX + coefMatrix.A11 * uiSumY

        'Project the cell velocity vector onto the face tangent.
        Dim faceTrueVel As Single = uFc.X * faceTrueNormal.X + uFc.Y * faceTrueNormal.Y

        Dim faceTrueV As New Vector2D(faceTrueVel * faceTrueNormal.X, faceTrueVel * faceTrueNormal.Y)

        'Add the normal velocity component to the tangential component.
        Dim orthoV As New Vector2D(faceVelocity * faceNormalVec.X, faceVelocity * faceNormalVec.Y)

        Return New Vector2D(orthoV.X + faceTrueV.X, orthoV.Y + faceTrueV.Y)
    End Function

    ''' <summary>
    ''' Computes face velocity vectors on all faces.
    ''' </summary>
    ''' <param name="faceWSValues">For each face</param>
    ''' <param name="fpVels">For each facepoint</param>
    ''' <param name="slopedArea">Only compute FacePoints referenced by this area (can return null, FacePointVel objects (Mesh.SlopingMesh.ControlFaces))</param>
    Public Function ComputeFaceTrueVelocities(faceWSValues() As FaceValues, fpVels() As FacePointVels,
                                              Optional slopedArea As Mapping.SlopingMeshMap = Nothing) As Vector2D()
        'The base velocity the average of the two normal facepoint velocities
        Dim fVels As Vector2D() = Enumerable.Range(0, FaceCount).Select(Function(i) New Vector2D()).ToArray()

        ' Only hydraulically connected faces get a value; all other faces keep a zero vector.
        ' fpVels(f.fpA) must have been computed, so a sloped-area facepoint run must have included
        ' fpA.
        If Not slopedArea Is Nothing AndAlso Not slopedArea.UniqueFaces.IsNullOrEmpty Then
            Parallel.SmartFor(slopedArea.UniqueFaces.Count, Sub(start, [end])
                                                                For usIdx = start To [end]
                                                                    Dim fIdx = slopedArea.UniqueFaces(usIdx)
                                                                    If faceWSValues(fIdx).IsHydraulicallyConnected Then

                                                                        Dim f = Me.Faces(fIdx)
                                                                        'fpVels(f.fpA) may be bad data.
                                                                        fVels(fIdx) = fpVels(f.fpA).Velocity(Me.FacePoints(f.fpA).Faces.IndexOf(fIdx))

                                                                        'EXPERIMENTAL LOGIC to avoid structure/abrupt change issues.
                                                                        If Not slopedArea.Contains(f.fpB) Then
                                                                            fVels(fIdx) = fpVels(f.fpA).Velocity(Me.FacePoints(f.fpA).Faces.IndexOf(fIdx)) - (New Vector2D(Me.FaceNormal(fIdx).Y,
                                                                                                                           -Me.FaceNormal(fIdx).X) * (fVels(fIdx) * Me.FaceNormal(fIdx)))
                                                                        End If
                                                                    End If
                                                                Next
                                                            End Sub, 4000)
        Else
            ' This branch also runs when slopedArea is given with an empty UniqueFaces list. The
            ' Contains test below then still changes faces whose fpB lies outside the area.
            Parallel.SmartFor(FaceCount, Sub(start, [end])
                                             For fIdx = start To [end]
                                                 If faceWSValues(fIdx).IsHydraulicallyConnected Then

                                                     Dim f = Me.Faces(fIdx)
                                                     'fpVels(f.fpA) may be bad data.
                                                     fVels(fIdx) = fpVels(f.fpA).Velocity(Me.FacePoints(f.fpA).Faces.IndexOf(fIdx))

                                                     'EXPERIMENTAL LOGIC to avoid structure/abrupt change issues.
                                                     If Not slopedArea Is Nothing AndAlso Not slopedArea.Contains(f.fpB) Then
                                                         fVels(fIdx) = fpVels(f.fpA).Velocity(Me.FacePoints(f.fpA).Faces.IndexOf(fIdx)) - (New Vector2D(Me.FaceNormal(fIdx).Y,
                                                                                                        -Me.FaceNormal(fIdx).X) * (fVels(fIdx) * Me.FaceNormal(fIdx)))

                                                     End If
                                                 End If
                                             Next
                                         End Sub, 4000)
        End If

        Return fVels
    End Function

    ''' <summary>
    ''' Computes the face true shear for each face.
    ''' </summary>
    Public Function ComputeFaceTrueShear(faceTrueVels() As Vector2D, faceMann() As Single,
                                         faceHydrRad() As Single, Optional slopedArea As Mapping.SlopingMeshMap = Nothing) As Vector2D()
        Dim fShears As Vector2D() = Enumerable.Range(0, FaceCount).Select(Function(i) New Vector2D()).ToArray()
        Dim Gamma As Single = 0.0
        ' Gamma is chosen once before the loops. Any other unit setting throws before any shear is
        ' computed.
        If SharedData.Units = SharedData.EnumUnits.SIUnits Then
            Gamma = siGamma
        ElseIf SharedData.Units = SharedData.EnumUnits.USCustomary Then
            Gamma = 28.258362F
        Else
            Throw New NotImplementedException
        End If
        If Not slopedArea Is Nothing AndAlso Not slopedArea.UniqueFaces.IsNullOrEmpty Then
            Parallel.SmartFor(slopedArea.UniqueFaces.Count, Sub(start, [end])
                                                                For usIdx = start To [end]
                                                                    Dim fIdx = slopedArea.UniqueFaces(usIdx)
                                                                    ' Shear is Gamma times hydraulic radius times
                                                                    ' faceMann times each velocity component, so it
                                                                    ' points the same way as the velocity. Example in
                                                                    ' SI: 9810 x 0.5 x 0.002 = 9.81, so velocity (1, 0)
                                                                    ' gives (9.81, 0). Faces outside the area stay zero.
                                                                    fShears(fIdx) = New Vector2D(Gamma * faceHydrRad(fIdx) * faceMann(fIdx) * faceTrueVels(fIdx).X,
                                                                                                 Gamma * faceHydrRad(fIdx) * faceMann(fIdx) * faceTrueVels(fIdx).Y)
                                                                Next
                                                            End Sub, 4000)
        Else
            Parallel.SmartFor(FaceCount, Sub(start, [end])
                                             For fIdx = start To [end]
                                                 fShears(fIdx) = New Vector2D(Gamma * faceHydrRad(fIdx) * faceMann(fIdx) * faceTrueVels(fIdx).X,
                                                                              Gamma * faceHydrRad(fIdx) * faceMann(fIdx) * faceTrueVels(fIdx).Y)
                                             Next
                                         End Sub, 4000)
        End If

        Return fShears
    End Function

    ''' <summary>
    ''' Computes the face normal shear stress for each face. OPTGauge used normal velocities for face velocities and
    ''' could compute face mass fluxes as well so this was a way to compute face normal shear stress.
    ''' Otherwise, both the normal and true velocities must be known. True velocities could be averaged
    ''' as in the case of the face normal gauge.
    ''' </summary>
    Public Function ComputeFaceNormalShear(faceNormalVels() As Single, faceMann() As Single,
                                           faceHydrRad() As Single, Optional slopedArea As Mapping.SlopingMeshMap = Nothing) As Single()
        Dim fShears(FaceCount - 1) As Single
        Dim Gamma As Single = 0.0
        If SharedData.Units = SharedData.EnumUnits.SIUnits Then
            Gamma = siGamma
        ElseIf SharedData.Units = SharedData.EnumUnits.USCustomary Then
            Gamma = 28.258362F
        Else
            Throw New NotImplementedException
        End If
        If Not slopedArea Is Nothing AndAlso Not slopedArea.UniqueFaces.IsNullOrEmpty Then
            Parallel.SmartFor(slopedArea.UniqueFaces.Count, Sub(start, [end])
                                                                For usIdx = start To [end]
                                                                    Dim fIdx = slopedArea.UniqueFaces(usIdx)
                                                                    ' A signed scalar whose sign follows the normal
                                                                    ' velocity, and so the face's normal direction.
                                                                    ' Faces outside the area stay zero.
                                                                    fShears(fIdx) = Gamma * faceHydrRad(fIdx) * faceMann(fIdx) * faceNormalVels(fIdx)
                                                                Next
                                                            End Sub, 4000)
        Else
            Parallel.SmartFor(FaceCount, Sub(start, [end])
                                             For fIdx = start To [end]
                                                 fShears(fIdx) = Gamma * faceHydrRad(fIdx) * faceMann(fIdx) * faceNormalVels(fIdx)
                                             Next
                                         End Sub, 4000)
        End If

        Return fShears
    End Function

End Class
