Option Strict On

Imports HdfRas.RAS2D
Imports H5Assist
Imports System.Drawing
Imports RasMapperLib.Mesh
Imports RasMapperLib.Executables
Imports RasMapperLib.Utility
Imports System.Drawing.Drawing2D

Partial Public Class MeshFV2D
    Inherits Feature

#Region "Fields"

#End Region

#Region "Compute Cell and Component Water Surfaces"

    ''' <summary>
    ''' Returns one depth per face point, indexed like FacePoints. faceHydrDepths is indexed by
    ''' global face index.
    ''' </summary>
    Public Function ComputeAllFacepointHydrDepths(faceHydrDepths() As Single, GetFaceLoc As Func(Of Integer, Point2Double)) As Single()
        Dim facepointHydrDepths(FacePointCount - 1) As Single

        For fpIdx As Integer = 0 To FacePointCount - 1
            Dim fp As RasMapperLib.Mesh.FacePoint = FacePoints(fpIdx)
            Dim regressionZ As New PlanarRegressionZ(fp.Point)

            ' For each face connected to facepoint, build the regressionZ from the face hydraulic depth
            For fIdx As Integer = 0 To fp.Faces.Count - 1
                Dim fIdxI As Integer = fp.Faces(fIdx)
                Dim faceHydrDepth As Single = faceHydrDepths(fIdxI)

                ' If the face hyd depth is zero, don't include it
                If faceHydrDepth = 0 Then Continue For

                regressionZ.Add(GetFaceLoc(fIdxI), faceHydrDepth)
            Next

            ' A face point whose faces all have zero depth gets 0.
            If regressionZ.Count = 0 Then
                facepointHydrDepths(fpIdx) = 0
            Else
                facepointHydrDepths(fpIdx) = CSng(regressionZ.SolveZ())
            End If
        Next

        Return facepointHydrDepths
    End Function

    ''' <summary>
    ''' Compute face wsel values depending on the adjacent cell wsels, face minimum elevations and cell minimum elevations
    ''' </summary>
    ''' <param name="f">The face index</param>
    ''' <param name="cellWSA">The adjacent cell water surface at the end of the table</param>
    ''' <param name="cellWSB">The adjacent cell water surface at the beginning of the table</param>
    ''' <returns>The trinary wsel values for the face.</returns>
    ''' <remarks>Note that the direction of the face is irrelevent (doesn't matter what which cell was 'A' or 'B' from
    ''' the RAS volume table perspective.</remarks>
    Public Function ComputeFaceWSsBENPrev(f As Integer, cellWSA As Single, cellWSB As Single) As Mesh.FaceValues

        Dim face As Face = Faces(f)
        Dim cAl As Integer = face.cellA ' cell A index
        Dim cBl As Integer = face.cellB ' cell B index
        Dim cella As Cell = _cells(cAl)
        Dim cellB As Cell = _cells(cBl)

        ' Establish variables that will simplify referencing the elevation data
        Dim eA As Single = cella.MinimumElevation
        Dim eB As Single = cellB.MinimumElevation
        Dim eFace As Single = face.MinimumElevation

        Dim cellAIsVirtual As Boolean = CellIsVirtual(cAl)
        Dim cellBIsVirtual As Boolean = CellIsVirtual(cBl)
        ' A virtual cell takes the face elevation as its bottom for the dry test and the slope.
        ' Only one side is replaced: when cell A is virtual, cell B is not checked.
        If cellAIsVirtual Then
            eA = eFace
        ElseIf cellBIsVirtual Then
            eB = eFace
        End If

        ' A side counts as dry when its water surface is within MinWSPlotTolerance of its cell
        ' bottom.
        Dim ADry As Boolean = cellWSA <= eA + RASResults.MinWSPlotTolerance
        Dim BDry As Boolean = cellWSB <= eB + RASResults.MinWSPlotTolerance

        ' All dry or perimeter face: If there is no flow connection between the cells
        If ADry OrElse BDry OrElse FaceIsPerimeter(f) Then
            If ADry Then
                ' -9999 marks a dry side. ComputeFacePointWSs compares against exactly -9999, so
                ' any other marker would be read as water.
                ComputeFaceWSsBENPrev.ValueA = -9999
            Else
                ComputeFaceWSsBENPrev.ValueA = cellWSA
            End If
            If BDry Then
                ComputeFaceWSsBENPrev.ValueB = -9999
            Else
                ComputeFaceWSsBENPrev.ValueB = cellWSB
            End If
            ComputeFaceWSsBENPrev.HydraulicConnection = Mesh.HydraulicConnection.None
            Exit Function
        End If

        ' Both Cells Are Dry: This case should be unreachable due to above logic.  Just leaving it here as a sanity check
        If cellWSA <= eFace AndAlso cellWSB <= eFace Then
            ComputeFaceWSsBENPrev.ValueA = cellWSA
            ComputeFaceWSsBENPrev.ValueB = cellWSB
            ComputeFaceWSsBENPrev.HydraulicConnection = Mesh.HydraulicConnection.None
            Exit Function
        End If

        ' Backfill:  If there is no downhill condition between the cells
        Dim upIdx As Integer = 0 ' Index of upstream cell.
        Dim up As Single = 0 ' Water surface in upstream cell
        If cellWSA > cellWSB Then
            upIdx = cAl
            up = cellWSA
        Else
            upIdx = cBl
            up = cellWSB
        End If
        Dim de As Single = eB - eA ' Difference in elevation
        ' Backfill when the higher water surface sits on ground that is no higher than the other
        ' cell's, or when the two bottoms are level (de=0 always lands here). Example: eA=10,
        ' eB=12, wsA=15, wsB=14: (14-15)*2=-2, so both sides take 15.
        If (cellWSB - cellWSA) * de <= 0 Then
            ComputeFaceWSsBENPrev.ValueA = up
            ComputeFaceWSsBENPrev.ValueB = up
            ComputeFaceWSsBENPrev.HydraulicConnection = Mesh.HydraulicConnection.Backfill
            Exit Function
        End If

        Dim de2 As Single = System.Math.Abs(de) ' Difference in elevation

        ' Reads the stored cell bottom, so the virtual-cell substitution made to eA/eB above does
        ' not apply to eUp.
        Dim eUp As Single = _cells(upIdx).MinimumElevation ' Elevation of upstream cell (min elevation)
        Dim du2 As Single = up - eUp ' Difference in depth
        ' Deep when the upstream depth is at least twice the drop between cell bottoms. Example:
        ' eUp=10, drop 2, up=14: depth 4 >= 4, so both sides take 14.
        If du2 >= 2 * de2 Then
            ' Downhill Deep: If WSEL delta between cells is >= the elevation, DATA, delta between the cells
            ComputeFaceWSsBENPrev.ValueA = up
            ComputeFaceWSsBENPrev.ValueB = up
            ComputeFaceWSsBENPrev.HydraulicConnection = Mesh.HydraulicConnection.DownhillDeep
        Else
            ' Compute an Intermediate wsel
            Dim wsMin As Single = System.Math.Min(cellWSA, cellWSB)
            Dim du As Single
            Dim eMax As Single = System.Math.Max(eFace, wsMin)
            du = eMax - eUp
            ' Shallow estimate. Example: eUp=10, down-cell bottom 7 (de2=3), up=12 (du2=2),
            ' wsMin=8, eFace=9: eMax=9, du=-1, result 9+(4-1)/6=9.5. Both sides of the face get
            ' the same value.
            Dim wsDownEst As Single = eMax + (du2 * du2 - du * du) / (2 * de2)
            If du2 > de2 Then
                ' Linear blend between the shallow estimate and the upstream level. At du2=de2 it
                ' gives the shallow estimate and at du2=2*de2 it gives up, so it joins the shallow
                ' and deep branches without a jump. Example: de2=3, du2=4, up=14, estimate 11.5:
                ' ((6-4)*11.5+(4-3)*14)/3=12.33.
                wsDownEst = ((2 * de2 - du2) * wsDownEst + (du2 - de2) * up) / de2
                ComputeFaceWSsBENPrev.HydraulicConnection = Mesh.HydraulicConnection.DownhillIntermediate
            Else
                ComputeFaceWSsBENPrev.HydraulicConnection = Mesh.HydraulicConnection.DownhillShallow
            End If

            ComputeFaceWSsBENPrev.ValueA = wsDownEst
            ComputeFaceWSsBENPrev.ValueB = wsDownEst
        End If
    End Function

    ''' <summary>
    ''' Compute face wsel values depending on the adjacent cell wsels, face minimum elevations and cell minimum elevations
    ''' </summary>
    ''' <param name="f">The face index</param>
    ''' <param name="cellWSA">The adjacent cell water surface at the end of the table</param>
    ''' <param name="cellWSB">The adjacent cell water surface at the beginning of the table</param>
    ''' <returns>The trinary wsel values for the face.</returns>
    ''' <remarks>Note that the direction of the face is irrelevent (doesn't matter what which cell was 'A' or 'B' from
    ''' the RAS volume table perspective.</remarks>
    Public Function ComputeFaceWSsNew(f As Integer, cellWSA As Single, cellWSB As Single) As Mesh.FaceValues

        Dim face As Face = Faces(f)
        Dim cAl As Integer = face.cellA ' cell A index
        Dim cBl As Integer = face.cellB ' cell B index
        Dim cella As Cell = _cells(cAl)
        Dim cellB As Cell = _cells(cBl)

        ' Establish variables that will simplify referencing the elevation data
        Dim eA As Single = cella.MinimumElevation
        Dim eB As Single = cellB.MinimumElevation
        Dim eFace As Single = face.MinimumElevation

        Dim ADry As Boolean = cellWSA <= eA + RASResults.MinWSPlotTolerance
        Dim BDry As Boolean = cellWSB <= eB + RASResults.MinWSPlotTolerance

        ' All dry or perimeter face: If there is no flow connection between the cells
        If ADry OrElse BDry OrElse FaceIsPerimeter(f) Then
            ' Unlike ComputeFaceWSsBENPrev, a virtual cell keeps its own bottom for the dry test.
            ' On a face with no flow connection, its side is always reported as -9999.
            If ADry OrElse CellIsVirtual(cAl) Then
                ComputeFaceWSsNew.ValueA = -9999
            Else
                ComputeFaceWSsNew.ValueA = cellWSA
            End If
            If BDry OrElse CellIsVirtual(cBl) Then
                ComputeFaceWSsNew.ValueB = -9999
            Else
                ComputeFaceWSsNew.ValueB = cellWSB
            End If
            ComputeFaceWSsNew.HydraulicConnection = Mesh.HydraulicConnection.None
            Exit Function
        End If

        ' Both Cells Are Dry: This case should be unreachable due to above logic.  Just leaving it here as a sanity check
        If cellWSA <= eFace AndAlso cellWSB <= eFace Then
            ComputeFaceWSsNew.ValueA = cellWSA
            ComputeFaceWSsNew.ValueB = cellWSB
            ComputeFaceWSsNew.HydraulicConnection = Mesh.HydraulicConnection.None
            Exit Function
        End If

        ' Terms UP and Down (upstream and downstream) indicate the upstream and downstream cell.

        Dim up As Single ' Water surface in upstream cell
        Dim wsMin As Single ' Minimum of the two water surfaces
        Dim upIdx As Integer ' Index of upstream cell.
        Dim eUP As Single
        ' When the two surfaces are equal, cell B is taken as upstream.
        If cellWSA > cellWSB Then
            upIdx = cAl
            up = cellWSA
            wsMin = cellWSB
            eUP = _cells(upIdx).MinimumElevation
        Else
            upIdx = cBl
            up = cellWSB
            wsMin = cellWSA
            eUP = _cells(upIdx).MinimumElevation
        End If

        Dim dz As Single = eB - eA ' Cell change in elevation (delta Z)
        Dim de2 As Single = System.Math.Abs(dz)
        Dim eMax As Single = System.Math.Max(eFace, wsMin) ' Maximum of face elevation or minimum wsel.

        Dim du2 As Single = up - eUP ' Difference in depth
        Dim du As Single = eMax - eUP ' Cell depth computed from max(face elevation, wsel of the lowest cell water surface)
        Dim dff As Single = up - eFace ' Difference between Upstream WSEL and adjacent face elevation (based on EG formula)

        Dim wasCritCapUsed As Boolean
        ' The average or critical-capped value eEst and the wasCritCapUsed flag from this call
        ' feed the branches below.
        Dim eEst As Single = AvgWaterSurfaceWithCritCheck(cellWSA, cellWSB, up, eFace, wasCritCapUsed)

        ' Check for levee scenario
        If wasCritCapUsed AndAlso du2 / dff > 2 Then
            If upIdx = cAl Then
                ComputeFaceWSsNew.ValueA = eEst
                ComputeFaceWSsNew.ValueB = cellWSB
            Else
                ComputeFaceWSsNew.ValueA = cellWSA
                ComputeFaceWSsNew.ValueB = eEst
            End If
            ComputeFaceWSsNew.HydraulicConnection = Mesh.HydraulicConnection.Levee
            Exit Function
        End If

        ' Check for backfill case
        If (cellWSB - cellWSA) * dz <= 0 Then
            ComputeFaceWSsNew.ValueA = eEst
            ComputeFaceWSsNew.ValueB = eEst
            ComputeFaceWSsNew.HydraulicConnection = Mesh.HydraulicConnection.Backfill
            Exit Function
        End If

        If du2 >= 2 * de2 Then
            ' Downhill Deep: If WSEL delta between cells is >= the elevation, DATA, delta between the cells
            ComputeFaceWSsNew.ValueA = eEst
            ComputeFaceWSsNew.ValueB = eEst
            ComputeFaceWSsNew.HydraulicConnection = Mesh.HydraulicConnection.DownhillDeep
        Else
            ' Compute an Intermediate wsel
            Dim wsDownEst As Single = eMax + (du2 * du2 - du * du) / (2 * de2)
            If du2 > de2 Then
                ' Same blend as in ComputeFaceWSsBENPrev: it equals the shallow estimate at
                ' du2=de2 and equals eEst at du2=2*de2.
                wsDownEst = ((2 * de2 - du2) * wsDownEst + (du2 - de2) * eEst) / de2
                ComputeFaceWSsNew.HydraulicConnection = Mesh.HydraulicConnection.DownhillIntermediate
            Else
                ComputeFaceWSsNew.HydraulicConnection = Mesh.HydraulicConnection.DownhillShallow
            End If

            ComputeFaceWSsNew.ValueA = wsDownEst
            ComputeFaceWSsNew.ValueB = wsDownEst
        End If
    End Function

    ''' <summary>
    ''' Compute face wsel values depending on the adjacent cell wsels, face minimum elevations and cell minimum elevations
    ''' </summary>
    ''' <param name="f">The face index</param>
    ''' <param name="cellWS">The full cell water surface array</param>
    ''' <returns>The trinary wsel values for the face.</returns>
    ''' <remarks>Note that the direction of the face is irrelevent (doesn't matter what which cell was 'A' or 'B' from
    ''' the RAS volume table perspective.</remarks>
    Public Function ComputeFaceWaterSurfaces(f As Integer, cellWS() As Single) As Mesh.FaceValues
        Dim face As Face = Faces(f)
        ' The global FaceWSMode picks the method for every mesh.
        If SharedData.FaceWSMode = SharedData.FaceWSMethod.Adjusted Then
            Return ComputeFaceWSsNew(f, cellWS(face.cellA), cellWS(face.cellB))
        Else
            Return ComputeFaceWSsBENPrev(f, cellWS(face.cellA), cellWS(face.cellB))
        End If
    End Function

    ''' <summary>
    ''' Compute face wsel values depending on the adjacent cell wsels, face minimum elevations and cell minimum elevations
    ''' </summary>
    ''' <param name="f">The face index</param>
    ''' <param name="cellWS">Dictionary of cell water surfaces, by cell index, so that, as part of some optimization, only a subset of the cells needing to be were loaded.</param>
    ''' <param name="forceBensMode">This option forces the face computation to use the previous method instead of the new method.</param>
    ''' <returns>The trinary wsel values for the face.</returns>
    ''' <remarks>Note that the direction of the face is irrelevent (doesn't matter what which cell was 'A' or 'B' from
    ''' the RAS volume table perspective.</remarks>
    Public Function ComputeFaceWaterSurfaces(f As Integer, cellWS As Dictionary(Of Integer, Single), Optional forceBensMode As Boolean = False) As Mesh.FaceValues
        Dim face As Face = Faces(f)
        ' forceBensMode selects the previous method even when the Adjusted mode is set.
        If SharedData.FaceWSMode = SharedData.FaceWSMethod.Adjusted AndAlso Not forceBensMode Then
            ' Both cells of the face must be keys in cellWS; a missing key makes the Dictionary
            ' indexer throw KeyNotFoundException.
            Return ComputeFaceWSsNew(f, cellWS(face.cellA), cellWS(face.cellB))
        Else
            Return ComputeFaceWSsBENPrev(f, cellWS(face.cellA), cellWS(face.cellB))
        End If
    End Function

    ''' <summary>
    ''' Computes the average water surface between two cells, unless the average falls more than two-thirds below the difference between the highest cell WSEL and the face elevation (zface)
    ''' </summary>
    ''' <param name="cellWSA">Water surface on end of the table (order is irrelevent).</param>
    ''' <param name="cellWSB">Water surface on beginning of the table (order is irrelevent).</param>
    ''' <param name="maxWSEL">WSEL of the highest cell.</param>
    ''' <param name="minZFace">Min elevation of flow area separating the two cells.</param>
    ''' <param name="wasCritCapUsed">Boolean for reporting if the critical capped used instead of the average.</param>
    ''' <returns>Average of wsels or two-thirds crit value.</returns>
    ''' <remarks>Used for computing WSEL values for the three-value representation.</remarks>
    Private Function AvgWaterSurfaceWithCritCheck(cellWSA As Single, cellWSB As Single, maxWSEL As Single, minZFace As Single, ByRef wasCritCapUsed As Boolean) As Single
        Dim avg As Single = (cellWSA + cellWSB) * 0.5F ' Average of the two water surfaces
        ' Two-thirds of the way from the face crest up to the highest surface. Example:
        ' maxWSEL=14, minZFace=11 gives crit=13. Surfaces 14 and 10 average 12, which is <= 13, so
        ' crit is returned and the flag is set. A tie also takes the cap.
        Dim crit As Single = (maxWSEL - minZFace) * (2.0F / 3.0F) + minZFace

        If avg > crit Then
            wasCritCapUsed = False
            Return avg
        Else
            wasCritCapUsed = True
            Return crit
        End If
    End Function

    ''' <summary>
    ''' Compute face point water-surface values as the piecewise planar regression fit to face
    ''' water-surface values for the hydraulically connected faces.
    ''' </summary>
    ''' <param name="fp">Face point index for computation.</param>
    ''' <param name="faceWSs">Calculated water surfaces for every face in the mesh.</param>
    ''' <returns>An array of water-surface values for the input face point.</returns>
    Public Function ComputeFacePointWSs(fp As Integer, faceWSs() As Mesh.FaceValues, GetFaceApplicationPoint As Func(Of Integer, Point2Double)) As Single()
        Dim facepointCalcWSs() As Single
        Dim fpData As Mesh.FacePoint = FacePoints(fp)
        ' One value per face around the point, in the face point's local face order.
        Dim wsVals(fpData.Faces.Count - 1) As Single
        Dim facesAreDry As Boolean = True

        For fCount As Integer = 0 To fpData.Faces.Count - 1 ' Initialize all values and check whether any face has a water surface.
            wsVals(fCount) = -9999
            Dim f As Integer = fpData.Faces(fCount)
            If faceWSs(f).ValueA <> -9999 Then facesAreDry = False
            If faceWSs(f).ValueB <> -9999 Then facesAreDry = False
        Next

        ' Every face around the point has both sides at -9999, so each local face returns -9999.
        If facesAreDry Then
            facepointCalcWSs = wsVals
        Else
            Dim norCell As PlanarRegressionZ = New PlanarRegressionZ(fpData.Point)
            Dim connValues As New List(Of Tuple(Of Point2Double, Single, Single))

            For count As Integer = 0 To fpData.Faces.Count - 1 ' Loop through every face traversing counter-clockwise.
                If wsVals(count) = -9999 Then ' This test makes sure that each cell is computed only once and also prevents infinite loops in cases where raster points are not loaded correctly and each face is dry.
                    norCell.Clear()
                    Dim z As Double

                    ' Find the end of the series of connected cells.  n points to the first invalid cell (or wraps around).
                    Dim n As Integer = count
                    ' Post-test loop: n first advances one face, then stops at the first face that
                    ' is not connected, or back at count when every face around the point is
                    ' connected.
                    Do
                        n = fpData.CCWFaceByLocalIndex(n)
                    Loop While faceWSs(fpData.Faces(n)).IsHydraulicallyConnected And n <> count

                    ' Find the beginning of the series of connected cells.  begin points to the first live cell.
                    Dim begin As Integer = count
                    ' When n came back to count the whole ring is connected. Walking clockwise
                    ' would then never find a stopping face, so begin stays at count.
                    If begin <> n Then
                        Do While faceWSs(fpData.Faces(begin)).IsHydraulicallyConnected
                            begin = fpData.CWFaceByLocalIndex(begin) ' Moving clockwise until an invalid cell is found.
                        Loop
                    End If

                    Dim i As Integer = begin ' Use 'i' as an iterator through the series of connected cells until it gets back to 'n'

                    ' Traverse counter-clockwise until an invalid cell is found, adding the live cell values to the regression
                    Do
                        Dim f As Integer = fpData.Faces(i) ' Local variable to avoid reacquiring this value
                        If Faces(f).fpA = fp Then
                            z = faceWSs(f).ValueA
                        Else
                            z = faceWSs(f).ValueB
                        End If
                        If Not z = -9999 Then norCell.Add(GetFaceApplicationPoint.Invoke(f), z) ' Don't add inactive points

                        ' Overwriting -9999 marks the face as visited, so the outer loop skips it.
                        ' If every z in the run was -9999, the run stays -9999.
                        wsVals(i) = CSng(z) ' Placing the value in this array so that the cell will be skipped in the outer loop
                        i = fpData.CCWFaceByLocalIndex(i)
                    Loop While i <> n ' This loop adds cell water surfaces until it gets to a new series of connected cells.

                    ' Now i points to the first invalid cell (n).

                    ' Add one more point, the first invalid cell, This invalid cell will always border at least one of the previous cells and its
                    ' projection back via the planar regression is used to fit this series of connected faces.
                    Dim f2 As Integer = fpData.Faces(i) ' Local variable to avoid reacquiring this value
                    ' The A/B choice here is the reverse of the one in the run loop above.
                    If Not faceWSs(f2).IsHydraulicallyConnected Then ' Making sure the face is dry and since the face is dry the cell 'value' is -9999.  No clip is necessary.
                        If Faces(f2).fpA = fp Then
                            z = faceWSs(f2).ValueB
                        Else
                            z = faceWSs(f2).ValueA
                        End If
                        If Not z = -9999 Then norCell.Add(GetFaceApplicationPoint.Invoke(f2), z) ' Don't add inactive points
                    End If

                    ' With no usable points, the run keeps its temporary values. Otherwise every
                    ' face in the run gets one shared regression value.
                    If norCell.Count > 0 Then ' Only fill in values if there are values to fill in.
                        Dim estCellVal As Single = CSng(norCell.SolveZ())

                        ' The previous loop (the i loop) stepped through the connected faces.  This loop steps through them again, overwriting
                        ' the values that were temporarily stored.
                        i = begin
                        Do
                            wsVals(i) = estCellVal
                            i = fpData.CCWFaceByLocalIndex(i)
                        Loop While i <> n
                    End If

                    ' A fully connected ring was handled in one pass, so no other runs remain.
                    If begin = n Then Exit For ' Don't step any more if all hydraulically active faces have been visited
                End If
            Next

            facepointCalcWSs = wsVals
        End If

        Return facepointCalcWSs
    End Function

#End Region

#Region " Face Midside (new) "

    Public Sub EnsureFaceMidsideCached()
        If USE_FACE_MIDSIDE_CACHING Then
            ' Built once. Later calls reuse the array until _faceMidside is set back to Nothing.
            If _faceMidside Is Nothing Then
                ReDim _faceMidside(Faces.Count - 1)
                For fIdx As Integer = 0 To Faces.Count - 1
                    _faceMidside(fIdx) = ComputeFaceMidSide(fIdx)
                Next
            End If
        End If
    End Sub

    Public Function EnsureFaceCentroidCached(d2FlowArea As RASD2FlowArea, meshName As String) As Boolean
        Return EnsureFaceCentroidCached(d2FlowArea.SourceFilename, meshName)
    End Function

    Public Function EnsureFaceCentroidCached(hdfFilename As String, meshName As String) As Boolean
        ' Once loaded, later calls return True without reading, whatever file or mesh name they
        ' pass.
        If _faceCentroidStation IsNot Nothing Then Return True

        Dim groupName As String = MakeMeshGroupName(meshName)

        Using hdf5 As New H5Assist.H5Reader(hdfFilename)
            Dim dataName As String = groupName & "/Faces Low Elevation Centroid"
            ' Returns False with the cache still Nothing, so a later call tries again. The Using
            ' block still disposes the reader on this early return.
            If Not hdf5.ExistsAsDataset(dataName) Then Return False
            Dim data As Single() = Nothing
            hdf5.ReadDataset(dataName, data)
            _faceCentroidStation = data
        End Using

        Return True
    End Function

    ''' <summary>
    ''' Valid only after EnsureFaceCentroidCached has returned True; before that the array is
    ''' Nothing.
    ''' </summary>
    Public Function FaceCentroidDistance(fidx As Integer) As Single
        Return _faceCentroidStation(fidx)
    End Function

    Public Function FaceCentroidPoint(fidx As Integer) As PointM
        Dim segment As SegmentM = FaceSegment(fidx)
        Dim dist As Single = FaceCentroidDistance(fidx)
        Return segment.PointAtDistance(dist)
    End Function


    Public Function GetFaceMidSide(fIdx As Integer) As Mesh.FaceMidside

        If USE_FACE_MIDSIDE_CACHING Then
            If _faceMidside Is Nothing Then EnsureFaceMidsideCached()
            Return _faceMidside(fIdx)
        Else
            Return ComputeFaceMidSide(fIdx)
        End If

    End Function

    Private Function ComputeFaceMidSide(fIdx As Integer) As Mesh.FaceMidside

        Dim f As Mesh.Face = Faces(fIdx)

        Dim perim As Polyline = FacePolyline(fIdx)

        Dim midPoint As PointOnPolyline = Nothing

        'For Faces that are not on the perim, make sure you get a reasonable width face.
        If Not f.cellA = -1 AndAlso Not f.cellB = -1 Then

            'Check to see if the intersection of the 2 cell centers is contained over the face perim
            Dim centerLine As SegmentM = New SegmentM(_cells(f.cellA).Point, _cells(f.cellB).Point)
            Dim intersect As PointIntersect = perim.GetLineIntersection(centerLine)

            If intersect IsNot Nothing Then
                Dim lenFrac As Double = perim.DistanceAlong(intersect.APointOnPolyline) / perim.Length
                ' Example: on a 100 m face, a crossing at 3 m gives lenFrac 0.03 and is
                ' rejected, so the midpoint at 50 m is used. A crossing at 40 m is kept.
                If lenFrac > DefaultMinFaceLengthRatio And lenFrac < (1 - DefaultMinFaceLengthRatio) Then
                    midPoint = intersect.APointOnPolyline
                End If
            End If

        End If

        If midPoint Is Nothing Then
            midPoint = perim.Midpoint()
        End If

        Dim outFaceMidside As Mesh.FaceMidside
        outFaceMidside.Point.X = midPoint.PointM.X
        outFaceMidside.Point.Y = midPoint.PointM.Y
        outFaceMidside.SegmentIndex = midPoint.SegmentIndex

        Return outFaceMidside

    End Function

#End Region

#Region " Plot Mesh "
    Public Sub PlotMeshEdges(plot As Plot, g As Graphics, symbology As Symbology)
        If FacePoints.Count = 0 Then Exit Sub
        Dim raster As RasterM = plot.Raster ' Careful not to modify the raster properties directly.  It is used for everything below.

        Dim pLoc() As System.Drawing.Point

        ' Zero means the average area is unknown, so edges are always drawn then. Otherwise faces
        ' are drawn only when the average cell covers more than 16 raster cells. Example: raster
        ' cell area 25 gives a threshold of 400, so an average of 300 draws only the hatched
        ' perimeter and 500 draws faces.
        If _cellAverageArea = 0 OrElse _cellAverageArea > raster.CellArea * 16 Then
            ReDim pLoc(FacePoints.Count - 1)
            Dim inExtent() As Boolean
            ReDim inExtent(FacePoints.Count - 1)

            ' Face points outside the raster keep inExtent False and a default pixel location.
            ' Faces touching them are clipped from the map segment instead.
            For fp As Integer = 0 To FacePoints.Count - 1
                Dim p As Point2Double = FacePoints(fp).Point
                If raster.Contains(p) Then
                    pLoc(fp) = raster.CreatePixelPoint(p)
                    inExtent(fp) = True
                End If
            Next

            Using path As New GraphicsPath
                For f As Integer = 0 To Faces.Count - 1
                    Dim face As Face = Faces(f)
                    ' Faces with a missing face point are not drawn.
                    If face.fpA <> -1 AndAlso face.fpB <> -1 Then
                        If face.InternalPoints Is Nothing OrElse face.InternalPoints.Count = 0 Then
                            If inExtent(face.fpA) AndAlso inExtent(face.fpB) Then
                                path.AddLine(pLoc(face.fpA), pLoc(face.fpB))
                                ' Closing each one-line figure keeps GraphicsPath from joining the
                                ' end of one face to the start of the next.
                                path.CloseFigure()
                            Else
                                Dim clipped As SegmentM = FaceSegment(f)
                                If clipped.ClipToExtent(raster) Then
                                    Dim a As System.Drawing.Point = raster.CreatePixelPoint(clipped.A)
                                    Dim b As System.Drawing.Point = raster.CreatePixelPoint(clipped.B)
                                    path.AddLine(a, b)
                                    path.CloseFigure()
                                End If
                            End If
                        Else ' Need to draw many small lines to account for internal points.
                            Dim segment As SegmentM
                            ' Count+1 segments: fpA to the first internal point, between internal
                            ' points, and the last one to fpB. Two internal points give three
                            ' segments.
                            For i As Integer = 0 To face.InternalPoints.Count
                                If i = 0 Then
                                    segment.A = New PointM(FacePoints(face.fpA).Point)
                                Else
                                    segment.A = face.InternalPoints(i - 1)
                                End If
                                If i = face.InternalPoints.Count Then
                                    segment.B = New PointM(FacePoints(face.fpB).Point)
                                Else
                                    segment.B = face.InternalPoints(i)
                                End If
                                If segment.ClipToExtent(raster) Then
                                    Dim a As System.Drawing.Point = raster.CreatePixelPoint(segment.A)
                                    Dim b As System.Drawing.Point = raster.CreatePixelPoint(segment.B)
                                    path.AddLine(a, b)
                                    path.CloseFigure()
                                End If
                            Next
                        End If
                    End If
                Next
                g.DrawPath(symbology.Pen, path)
            End Using
        Else
            ' Doesn't make much sense to draw face boundaries.  Just draw the perimeter polygon
            If Not _perimeter Is Nothing Then _perimeter.PlotHatched(plot, g, symbology.Pen)
        End If
    End Sub

    Public Sub PlotFaceMidpoints(plot As Plot, g As Graphics, symbology As Symbology)
        Dim raster As RasterM = plot.Raster
        Dim fSym As New PointSymbol(PointSymbolType.Square, 8, Color.Black, Color.Aquamarine)

        For f As Integer = 0 To Faces.Count - 1
            Dim fullPoint As Point2Double = GetFaceMidSide(f).Point
            If raster.Contains(fullPoint) Then
                fSym.Plot(g, raster.Col(fullPoint.X), raster.Row(fullPoint.Y))
            End If
        Next

    End Sub

    Public Sub PlotTinCells(plot As Plot, g As Graphics, symbology As Symbology)
        Dim raster As RasterM = plot.Raster
        Dim rastTri As New RasterizeTriangle(raster)
        Dim pointMs As New PointMs
        _tinHeights = New Single(raster.CellCount - 1) {}
        Utility.Math.ArraySetAll(_tinHeights, Single.NaN)

        For i As Integer = 0 To _cells.Count - 1
            Dim cell As Cell = _cells(i)
            ' Each remaining face adds triangles fanned from the cell point, split at the face
            ' midside.
            If cell.Faces.Count <= 2 Then Continue For  ' Can't triangulate a cell with only two faces.

            Dim cellPoint As PointM = New PointM(cell.Point.X, cell.Point.Y)

            For Each fIdx As Integer In cell.Faces
                Dim face As Face = Faces(fIdx)
                ' With caching off, the midside is recomputed here for every face of every cell,
                ' so shared faces are computed twice.
                Dim fullPoint As Mesh.FaceMidside = GetFaceMidSide(fIdx)

                PointsOnFaceBeforeMidside(face, fullPoint, pointMs) ' There should almost always be two points.
                pointMs.SetLinearZ(0, 1)
                For j As Integer = 0 To pointMs.Count - 2
                    _tinTriangle = {cellPoint, pointMs(j), pointMs(j + 1)}
                    rastTri.ComputeCellsBarycentric(cellPoint, pointMs(j), pointMs(j + 1), AddressOf InterpolateHeight)
                Next

                PointsOnFaceAfterMidside(face, fullPoint, pointMs) ' There should almost always be two points.
                pointMs.SetLinearZ(1, 0)
                For j As Integer = 0 To pointMs.Count - 2
                    _tinTriangle = {cellPoint, pointMs(j + 1), pointMs(j)}
                    rastTri.ComputeCellsBarycentric(cellPoint, pointMs(j + 1), pointMs(j), AddressOf InterpolateHeight)
                Next
            Next
        Next
        ' Each plot cell is one pixel; the height (0 to 1) sets the opacity of the symbology's pen colour.
        Using bmp As New System.Drawing.Bitmap(raster.Cols, raster.Rows)
            For idx As Integer = 0 To _tinHeights.Length - 1
                If Single.IsNaN(_tinHeights(idx)) Then Continue For
                Dim alpha As Integer = CInt(255 * System.Math.Max(0, System.Math.Min(1, _tinHeights(idx))))
                bmp.SetPixel(idx Mod raster.Cols, idx \ raster.Cols, Color.FromArgb(alpha, symbology.Pen.Color))
            Next
            g.DrawImage(bmp, 0, 0)
        End Using
    End Sub

    ' The triangle PlotTinCells is rasterizing, and the heights InterpolateHeight writes, one per plot cell.
    Private _tinTriangle() As PointM
    Private _tinHeights() As Single

    ''' <summary>
    ''' Stores the triangle's Z at the cell, from the barycentric weights of its three vertices.
    ''' Vertex 0 is the cell point, which has no Z and stands at 0.
    ''' </summary>
    Private Sub InterpolateHeight(cellIdx As Integer, w0 As Single, w1 As Single, w2 As Single)
        _tinHeights(cellIdx) = CSng(w1 * _tinTriangle(1).Z + w2 * _tinTriangle(2).Z)
    End Sub
#End Region

#Region " Plot Errors "

    Public Sub PlotMeshErrors(plot As Plot, g As Graphics, symbology As Symbology, Optional plotStatus As Boolean = True)
        ' Nothing is drawn when the mesh is complete, including the status text.
        If MeshCompletionState <> Mesh.MeshStatus.Complete Then
            If MeshCompletionState = Mesh.MeshStatus.PointsOutsidePerimeter Then
                PlotCellsBadIndexes(plot.Raster, g, symbology)
            ElseIf MeshCompletionState = Mesh.MeshStatus.DuplicatePoints Then
                PlotCellsBadIndexes(plot.Raster, g, symbology)
            ElseIf MeshCompletionState = Mesh.MeshStatus.DisconnectedGraphs Then
                PlotCellsBadIndexes(plot.Raster, g, symbology)
            ElseIf MeshCompletionState = Mesh.MeshStatus.FacePerimeterConnectionError Then
                PlotCellsBadIndexes(plot.Raster, g, symbology)
            ElseIf MeshCompletionState = Mesh.MeshStatus.MaxFacesExceeded Then
                PlotCellsBadIndexes(plot.Raster, g, symbology)
            ElseIf MeshCompletionState = Mesh.MeshStatus.FewerThanMinPerimeterPoints OrElse MeshCompletionState = Mesh.MeshStatus.FewerThanMinNumCells Then
                'Nothing to plot here
            ElseIf MeshCompletionState = Mesh.MeshStatus.CellAreaTotalError Then
                'OK, see the error message in the Error Messages
                PlotCellsBadIndexes(plot.Raster, g, symbology)
            ElseIf MeshCompletionState = Mesh.MeshStatus.MinFaceLenError Then
                'OK, see the error message in the Error Messages
                PlotCellsBadIndexes(plot.Raster, g, symbology)
            ElseIf MeshCompletionState = Mesh.MeshStatus.PerimeterPolygonError Then
                'OK, see the error message in the Error Messages
                For Each Index As Integer In BadIndexes
                    _perimeter.PointM(Index).PlotGraphic(plot.Raster, g, symbology)
                Next
            End If

            If plotStatus Then
                PlotStatusMessage(plot.Raster, g, GetMeshErrorMessage())
            End If

        End If

    End Sub


    Public Function GetMeshErrorMessage() As String
        If MeshCompletionState = Mesh.MeshStatus.Complete Then
            Return ""
        ElseIf MeshCompletionState = Mesh.MeshStatus.PointsOutsidePerimeter Then
            Return BadIndexes.Count.ToString() & " Error(s) - Points Outside of Perimeter"
        ElseIf MeshCompletionState = Mesh.MeshStatus.DuplicatePoints Then
            Return BadIndexes.Count.ToString() & " Error(s) - Duplicate Cell Points"
        ElseIf MeshCompletionState = Mesh.MeshStatus.DisconnectedGraphs Then
            Return "Error - Disconnected Mesh Sections"
        ElseIf MeshCompletionState = Mesh.MeshStatus.FacePerimeterConnectionError Then
            Return (BadIndexes.Count.ToString() & " Error(s) - Face Perimeter Connection Error")
        ElseIf MeshCompletionState = Mesh.MeshStatus.MaxFacesExceeded Then
            Return (BadIndexes.Count.ToString() & " Error(s) - Maximum 8 Faces per Cell")
        ElseIf MeshCompletionState = Mesh.MeshStatus.FewerThanMinPerimeterPoints Then
            Return "Error - Needs More Perimeter Points"
        ElseIf MeshCompletionState = Mesh.MeshStatus.FewerThanMinNumCells Then
            Return "Error - Needs > 1 Cell"
        ElseIf MeshCompletionState = Mesh.MeshStatus.CellAreaTotalError Then
            Return "Cell Area Error"
        ElseIf MeshCompletionState = Mesh.MeshStatus.MinFaceLenError Then
            Return (BadIndexes.Count.ToString() & " Error(s) - Minimum Face Length Exceeded")
        ElseIf MeshCompletionState = Mesh.MeshStatus.PerimeterPolygonError Then
            Return _statusMessage
        Else
            Return "Unknown Error"
        End If
    End Function

    Private Sub PlotCellsBadIndexes(raster As RasterM, g As Graphics, Optional symb As Symbology = Nothing)
        If symb Is Nothing Then symb = SharedData.LayerSymbology.Errors

        For Each Index As Integer In BadIndexes
            _cells(Index).Point.PlotGraphic(raster, g, symb)
        Next
    End Sub

    Private Sub PlotStatusMessage(raster As RasterM, g As Graphics, err As String)
        ' Placed 5 pixels from the left and 25 pixels above the bottom of the raster.
        g.DrawString(err, SharedData.ItalicFont, Brushes.Red, 5, raster.Rows - 25)
    End Sub

#End Region


#Region " Feature Overrides "

    Public Overrides Function PlotFeature(plot As Plot, g As Graphics, symbology As Symbology, Optional plotOptions As PlotOptionCollection = Nothing) As Boolean
        Dim raster As RasterM = plot.Raster
        If plotOptions Is Nothing Then plotOptions = New PlotOptionCollection()

        If Not raster.Overlaps(Me) Then Return False

        Dim plotted As Boolean = False
        Dim perim As Polygon = Perimeter
        ' The return value reflects only the perimeter. Edges, labels and overlays drawn below do
        ' not change it.
        If perim IsNot Nothing AndAlso perim.PlotFeature(plot, g, symbology, Nothing) Then plotted = True

        If Not plotOptions(sDisableEdgeLines) Then PlotMeshEdges(plot, g, symbology)
        If plotOptions(sFaceMidpoints) Then PlotFaceMidpoints(plot, g, symbology)
        If plotOptions(sRasterizeTin) Then PlotTinCells(plot, g, symbology)

        If plotOptions(sCellNumbers) OrElse plotOptions(sFacePointNumbers) OrElse plotOptions(sFaceNumbers) OrElse plotOptions(sFaceMinimumElevation) OrElse plotOptions(sGraphConnectivity) Then
            Dim font As Font = SharedData.RegularFont
            ' The same mask is passed to every label call below, across cell, face point and face
            ' labels.
            Dim mask() As Byte = plot.BufferMask()
            Dim pixel As System.Drawing.Point
            Dim dotSize As Integer = 8
            Dim halfDot As Integer = dotSize \ 2

            If plotOptions.Contains(sCellNumbers) Then
                Dim textBrush As Brush = Brushes.Black
                Dim cellTotal As Integer = CellCount
                ' With face numbers also shown, only cells 0 to NonVirtualCellCount-1 are
                ' labelled.
                If plotOptions.Contains(sFaceNumbers) Then cellTotal = NonVirtualCellCount
                For c As Integer = 0 To cellTotal - 1
                    If raster.Contains(_cells(c).Point) Then
                        pixel = raster.CreatePixelPoint(_cells(c).Point)
                        g.FillEllipse(Brushes.Black, pixel.X - halfDot, pixel.Y - halfDot, dotSize, dotSize)
                        RasMapperLib.Utility.Drawing.DrawStringCheckOverlap(raster, mask, g, font, textBrush, RasMapperLib.Utility.Drawing.StringPosition.Centered, pixel.X, pixel.Y, "c" & c.ToString())
                    End If
                Next
            End If

            If plotOptions.Contains(sFacePointNumbers) Then
                Dim dashPen As New Pen(Color.DarkGreen, 6)
                dashPen.DashStyle = DashStyle.Dash
                For fp As Integer = 0 To FacePoints.Count - 1
                    If raster.Contains(FacePoints(fp).Point) Then
                        pixel = raster.CreatePixelPoint(FacePoints(fp).Point)
                        g.FillEllipse(Brushes.Red, pixel.X - halfDot, pixel.Y - halfDot, dotSize, dotSize)
                        RasMapperLib.Utility.Drawing.DrawStringCheckOverlap(raster, mask, g, font, Brushes.DarkRed, RasMapperLib.Utility.Drawing.StringPosition.Centered, pixel.X, pixel.Y, "fp" & fp.ToString())
                    End If
                Next
            End If

            If plotOptions.Contains(sFaceNumbers) Or plotOptions.Contains(sFaceMinimumElevation) Then
                Dim showNumbers As Boolean = plotOptions.Contains(sFaceNumbers)
                Dim showMinElevation As Boolean = plotOptions.Contains(sFaceMinimumElevation)
                Dim mid As Point2Double
                Dim faceSeg As SegmentM
                For f As Integer = 0 To Faces.Count - 1
                    Dim face As Face = Faces(f)
                    If face.InternalPoints Is Nothing Then
                        Dim fpA As Integer = face.fpA
                        Dim fpB As Integer = face.fpB
                        Dim facePointA As Mesh.FacePoint = FacePoints(fpA)
                        mid = facePointA.Point.MidPoint(FacePoints(fpB).Point)
                    Else
                        ' Faces with internal points are labelled halfway along the polyline
                        ' instead of at the straight midpoint.
                        Dim midM As PointM = PointsOnFace(f).PointAtFraction(0.5).PointM
                        mid.X = midM.X
                        mid.Y = midM.Y
                    End If
                    If raster.Contains(mid) Then
                        pixel = raster.CreatePixelPoint(mid)
                        Dim label As String = ""
                        If showNumbers Then label = label & "f" & f.ToString()
                        If showMinElevation Then label = label & " min=" & face.MinimumElevation.ToString()
                        RasMapperLib.Utility.Drawing.DrawStringCheckOverlap(raster, mask, g, font, Brushes.Red, RasMapperLib.Utility.Drawing.StringPosition.Centered, pixel.X, pixel.Y, label)
                    End If
                    ' The arrow runs from 20% to 80% of the straight fpA-to-fpB segment, so it
                    ' shows face direction. It is drawn even when the label point lies outside the
                    ' raster.
                    faceSeg.Assign(FacePoints(face.fpA).Point, FacePoints(face.fpB).Point)
                    Dim arrow As SegmentM = faceSeg.Portion(0.2, 0.8)
                    RasMapperLib.Utility.Drawing.DrawArrow(plot, g, Pens.Red, arrow)
                Next
            End If

            If plotOptions.Contains(sGraphConnectivity) Then
                Dim link As SegmentM
                For f As Integer = 0 To Faces.Count - 1
                    ' Perimeter faces are skipped, so only cell-to-cell links are drawn.
                    If Not FaceIsPerimeter(f) Then
                        Dim face As Face = Faces(f)
                        link.A = New PointM(_cells(face.cellA).Point)
                        link.B = New PointM(_cells(face.cellB).Point)
                        link.PlotGraphic(raster, g, Pens.Gray)
                    End If
                Next
            End If
        End If

        Return plotted
    End Function

    ''' <summary>
    ''' Selection draws nothing for a mesh and reports that nothing was plotted.
    ''' </summary>
    Public Overrides Function PlotSelectedFeature(plot As Plot, g As System.Drawing.Graphics, symbology As Symbology) As Boolean
        Return False
    End Function

    Public Overrides Function PlotHighlightedFeature(plot As Plot, g As System.Drawing.Graphics, symbology As Symbology) As Boolean
        Return False
    End Function

#End Region

End Class
