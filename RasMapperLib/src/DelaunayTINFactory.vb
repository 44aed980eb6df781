Imports RasMapperLib.TinHelpers
Imports RasMapperLib.Utility
Imports RasMapperLib.CompoundTinHelpers

''' <summary>
''' A 2D Delaunay Tin generator with inserted point, breakline consstruction and stitch constraints. 
''' </summary>
Public Class DelaunayTINFactory
    Inherits TINFactory


#Region " Instance variables "

    ' Super points are those with indexes 0 .. 7, created when this factory is initialized.
    Public Shared SUPER_POINT_COUNT As Integer = 8

    ' triangles are produced that connect super points with regular points. Those will be
    ' deleted at the end of the process, but they are included as part of the result for
    ' IsCounterClockwise()  and other checks that cycle around all triangles associated
    ' with a point.

    ' These variables exist for the duration of a ComputeTIN call. They get set at the 
    ' start and reset to Nothing at the end of the call.
    Private _perimeter As Polygon = Nothing
    Private _breaklines As List(Of Polyline) = Nothing
    Private _massPoints As IPoints = Nothing
    Private _stitches As Terrain.StitchCache = Nothing

    ' The maximum length of the edges in the mesh. Set only prior to ComputeTIN call,
    ' used by computeTIN and reset to double.NaN at the end of the process.
    Private _maxEdgeLen As Double = Double.NaN

    ' Callback to mark duplicate points to caller; set while ComputeTIN() inserts mass points.
    Private _markDupes As Action(Of Integer)

    ' When using MBRs, permits the data to be positioned near the origin to avoid
    ' roundoff errors that can wreck the TinFactory.
    Private _normalizedOffset As PointM

    ' Index of the first point inserted as a mass point; -1 once deleted triangles are removed.
    Public MassPointInsertionsStartHere As Integer

#End Region


#Region " Construction "
    ''' <summary>
    ''' Construct the factory.
    ''' </summary>
    ''' <param name="NearPointTolerance">Distance below which point insertion will return that the input point has collapsed to an existing point.</param>
    Public Sub New(NearPointTolerance As Double)
        MyBase.New(NearPointTolerance)
    End Sub

#End Region


    Private Sub ResetGlobalVars()
        _stitches = Nothing
        _massPoints = Nothing
        _breaklines = Nothing
        _maxEdgeLen = Double.NaN
        _points = New PointMs()
        _triangles = New List(Of DevelopmentTriangle)()
        _deletedTrianglesStack = New Stack(Of Integer)()
    End Sub

    ''' <summary>
    ''' Compute a new Delaunay Tin.
    ''' </summary>
    ''' <param name="perimeter">The perimeter polygon/polygon. If present, the surface will include ONLY (and all) triangles within the region.</param>
    ''' <param name="breaklines">The breaklines. If present, SEGMENTS in the surface will follow the input segments </param>
    ''' <param name="massPoints">The mass points. If present, mass points areused in the surface; local mesh adaption may cluster triangles to their vertexes.</param>
    ''' <param name="stitches">The stitches. If present ALL segments in the surface connecting left and right banks will include the given segments.</param>
    ''' <param name="removeDeletedTriangles">If False, deleted triangles will return remain, marked as deleted.</param>
    ''' <param name="edgeLen">The maximum length for segments in the output surface. If not present, the default is no length constraint.</param>
    ''' <param name="ProgressReport">A callback for reporting progress. If null, not progress is reported.</param>
    ''' <param name="CheckPendingCancellation">A callback for halting algorithm processing when a cancel is pending. If null, processing always proceeds to completion.</param>
    ''' <param name="MarkDuplicates">If non-null, callback for marking duplicate points.</param>
    ''' <returns>The computed DevelopmentTin</returns>
    Public Function ComputeTIN( _
        ByVal perimeter As Polygon, _
        Optional ByVal breaklines As List(Of Polyline) = Nothing, _
        Optional ByVal massPoints As IPoints = Nothing, _
        Optional ByVal stitches As Terrain.StitchCache = Nothing, _
        Optional ByVal removeDeletedTriangles As Boolean = True, _
        Optional ByVal edgeLen As Double = Double.NaN, _
        Optional ByVal ProgressReport As Action(Of Integer) = Nothing, _
        Optional ByVal CheckPendingCancellation As Func(Of Boolean) = Nothing, _
        Optional ByVal MarkDuplicates As Action(Of Integer) = Nothing, _
        Optional MBR As Extent = Nothing, _
        Optional ByVal largestFlatTriangleEdge As Double = Double.NaN
        ) As DevelopmentTin
        ' Per-call state lives in fields, so two ComputeTIN calls overlapping on one instance
        ' would share it.
        _perimeter = perimeter
        _breaklines = breaklines
        _massPoints = massPoints
        _stitches = stitches
        _maxEdgeLen = edgeLen
        _markDupes = Nothing
        ' An empty stitch cache is treated as none, so it neither satisfies the input check below
        ' nor takes a share of the progress range.
        If _stitches IsNot Nothing AndAlso _stitches.Count = 0 Then
            _stitches = Nothing
        End If

        ' An empty but non-null perimeter, breakline list or point set still passes this check; when
        ' all of them are empty the extent below comes out Nothing, and that is refused the same way.
        If _perimeter Is Nothing AndAlso
           _breaklines Is Nothing AndAlso
           _massPoints Is Nothing AndAlso
           _stitches Is Nothing Then

            Throw New ArgumentException("DelaunayTINFactory: At least 1 of the following inputs/constraints should be non-null: Perimeter, Breaklines, MassPoints, Stitches.")
        End If

        If ProgressReport Is Nothing Then
            ' Missing callbacks are replaced with do-nothing delegates so later calls need no null
            ' checks.
            ProgressReport = Sub(i) Exit Sub
        End If

        If CheckPendingCancellation Is Nothing Then
            CheckPendingCancellation = Function() False
        End If

        ' progress will be reported in 2 phases, for mass points and stitches.
        Dim totalStitches As Double = If(_stitches Is Nothing, 0, _stitches.Count * 2)
        ' Progress is split by weight: each stitch counts two and each mass point one. With 50
        ' stitches and 900 mass points, strictPortion is 100 / 1000 = 0.1, so mass points report 0
        ' to 90 and stitches report 90 to 100.
        Dim totalMassPts As Double = If(_massPoints Is Nothing, 0, _massPoints.PointMCount())
        Dim strictPortion As Double = totalStitches / (totalStitches + totalMassPts)
        Dim lessenedPortion As Double = 1 - strictPortion

        ' Initially set extent to cover all Perimeter, Breaklines, MassPoints and Stitches.
        Dim newExtent As Extent = ComputeMaximalExtent()
        If newExtent Is Nothing Then
            Throw New ArgumentException("DelaunayTINFactory: At least 1 of the following inputs/constraints should be non-empty: Perimeter, Breaklines, MassPoints, Stitches.")
        End If

        ' It is possible that all objects are co-located. Enforce small tolerances to avoid that problem
        ' Also make sure the extent is 'squoctagonable' by the AddOctagonPointsAndTriangles() function.
        newExtent = newExtent.EnforceMinDimensions((_tolerance * 10), (_tolerance * 10))
        newExtent = newExtent.EnforceMinDXDYRatio(0.125)

        ' If the caller specifies an MBR, then the extent should be at least as large as the MBR
        If MBR IsNot Nothing Then
            newExtent = newExtent.UnionXY(MBR)
        End If

        ' The offset is the negated lower-left corner of the final extent, with Z and M set to
        ' zero so only X and Y move. For an extent starting at (500000, 4200000), every point is
        ' shifted by (-500000, -4200000). The offset has to be fixed before the super points are
        ' built, and it is undone only after triangles are marked.
        _normalizedOffset = ComputeOffset(newExtent)

        ' The algorithm is dependent on building a super-triangle that has numerically 
        ' huge distances between the SuperPoints and the Real Points. Without this, the
        ' top and bottom SuperPoints would encroach on (often capturing) the Real Points.
        AddOctagonPointsAndTriangles(newExtent)

        ' Demand that the perimeter follows itself as Tin edges, or at least a sequence of shorter edges
        InsertPerimeterPoints()

        ' Demand that each breakline cleaved by introducing the breakline points into the Tin.
        InsertBreaklinePoints()

        ' Use incremental delaunay insertion to add new points to the super triangulation.
        ' The resulting triangulation will be a Delaunay triangulation.           
        '
        ' Insert the mass points. 

        ' The first part of the deletion phase starts here; however, we can't delete any deleteable
        ' triangles until after inserting the stitch points, so any triangles added will not be
        ' deleted until after we're done inserting points and  have inserted the stitches
        MassPointInsertionsStartHere = _points.Count
        ' MassPointInsertionsStartHere was read after the eight super points, the perimeter points
        ' and the breakline points went in, so moving those inserts after it would change its
        ' meaning. Mass-point progress is scaled by lessenedPortion into the first part of the
        ' range.
        _markDupes = MarkDuplicates
        InsertMassPoints(Sub(i) ProgressReport(CInt(i * lessenedPortion)))
        _markDupes = Nothing

        ' The algorithm always withstands the inclusion of a new point, returning a 
        ' False if the new point collapsed to an existing point.
        ' 
        ' The 'stitch' introduction code ensures that segments that cross left and
        ' right banks are barricaded from Tin's made on either bank. This merges the left and right
        ' triangulations into a single integrated triangulation.
        '
        ' Insert the stitch points; then enforce the stitches to be followed by their stitch edges
        InsertStitchSegments(Sub(i) ProgressReport(CInt(100 * lessenedPortion + i * strictPortion)), CheckPendingCancellation)
        ' InsertStitchSegments only stops early. The pending cancel is checked again here, and if
        ' it is still set the partial mesh is dropped and Nothing is returned.
        If CheckPendingCancellation.Invoke() Then
            ResetGlobalVars()
            Return Nothing
        End If

        ' Splits flat triangles whose longest edge exceeds largestFlatTriangleEdge. A triangle
        ' counts as flat when its three Z values, or its three M values, are defined and equal.
        ' Each pass picks the single longest such triangle and inserts its centroid, so the mesh
        ' is rescanned after every insertion.
        If Not double.IsNaN(largestFlatTriangleEdge) Then

            Dim maxLongestEdge As Double
            Dim largestTriangleIdx As Integer = -1

            Do
                ' Double.MinValue means no candidate was found in this pass, which ends the loop.
                maxLongestEdge = Double.MinValue
                For t As Integer = 0 To _triangles.Count - 1
                    ' Only triangles whose three vertexes are all super points are skipped;
                    ' triangles with one or two super points are still scanned.
                    If Not IsSuperTriangle(t) Then

                        Dim triangle As DevelopmentTriangle = _triangles(t)
                        Dim pt0 As PointM = _points(triangle.p0)
                        Dim pt1 As PointM = _points(triangle.p1)
                        Dim pt2 As PointM = _points(triangle.p2)

                        If Not Double.IsNaN(pt0.Z) AndAlso Not Double.IsNaN(pt1.Z) AndAlso Not Double.IsNaN(pt2.Z) Then
                            ' Triangle is in the Z plane
                            If (pt0.Z = pt1.Z AndAlso pt1.Z = pt2.Z) Then
                                ' Triangle is flat (planar)
                                Dim maxEdgeLengthZ As Double = TriangleMaxEdgeLength(pt0, pt1, pt2)
                                ' Both tests compare the same length, so a triangle that is flat
                                ' in both Z and M is still a single candidate.
                                If maxEdgeLengthZ > largestFlatTriangleEdge AndAlso maxEdgeLengthZ > maxLongestEdge Then
                                    maxLongestEdge = maxEdgeLengthZ
                                    largestTriangleIdx = t
                                End If
                            End If
                        End If

                        If Not Double.IsNaN(pt0.M) AndAlso Not Double.IsNaN(pt1.M) AndAlso Not Double.IsNaN(pt2.M) Then
                            ' Triangle is in the M plane
                            If (pt0.M = pt1.M AndAlso pt1.M = pt2.M) Then
                                ' Triangle is flat (planar)
                                Dim maxEdgeLengthM As Double = TriangleMaxEdgeLength(pt0, pt1, pt2)
                                If maxEdgeLengthM > largestFlatTriangleEdge AndAlso maxEdgeLengthM > maxLongestEdge Then
                                    maxLongestEdge = maxEdgeLengthM
                                    largestTriangleIdx = t
                                End If
                            End If
                        End If

                    End If
                Next

                If Not maxLongestEdge = Double.MinValue Then
                    ' We found a triangle that needs to be split, do it now
                    Dim centerPoint As PointM = TriangleCenter(largestTriangleIdx)
                    ' The centroid is already in normalized space, so it is inserted with False.
                    ' If it collapses onto an existing point the mesh does not change and the same
                    ' triangle would be picked again, so the loop stops.
                    Dim insertionSuccessful As Boolean = DelaunayInsertPoint(centerPoint, False)
                    If Not insertionSuccessful Then
                        ' Abort the process, we can't make any more progress
                        maxLongestEdge = Double.MinValue
                    End If
                End If

            Loop Until maxLongestEdge = Double.MinValue
        End If

        ' The local mesh density condition is last because it is the most transient; perimeter and stitches
        ' may create long edges, accidentally.
        EnforceInternalMaxEdgeLengthConstraint()

        ' The perimeter and breakline points are embedded in the edges, cleaving them as necessary. 
        EnforceBreakLineEdges()

        ' The perimeter is put last and should throw out triangles outside the perimeter even
        ' if that violates the above density condition. This is by design.
        EnforcePerimeterEdges()


        ' Now mark triangles as deleted outside the perimeter (when given) or crossing stitches.
        ' The perimeter deletion is here in MarkBadTrianglesAsDeleted(),
        ' while the stitches are barricaded in.
        MarkBadTrianglesAsDeleted()
        ' All geometric work uses normalized coordinates, so points move back only after triangles
        ' have been marked; the super points move too. newExtent was never translated and already
        ' matches the restored points.
        Dim offsetback As PointM = _normalizedOffset.NegateXY()
        For i As Integer = 0 To _points.Count - 1
            _points(i) = _points(i).Translate(offsetback)
        Next

        ' Build the DevelopmentTin and clean up the global variables
        Dim newDevTin As New DevelopmentTin(_triangles, _points, newExtent)
        ' ResetGlobalVars assigns new lists rather than clearing the old ones, so the lists just
        ' handed to the DevelopmentTin are not emptied by the factory.
        ResetGlobalVars()

        ' The DevelopmentTin is in memory. Now remove the deleted triangles to improve processing speed
        If removeDeletedTriangles Then
            ' After removal MassPointInsertionsStartHere reads -1; with removeDeletedTriangles
            ' False it keeps the index of the first mass point.
            newDevTin.RemoveDeletedTriangles()
            MassPointInsertionsStartHere = -1
        End If

        Return newDevTin
    End Function


    ''' <summary>
    ''' This holds because AddOctagonPointsAndTriangles adds its eight points first, at indexes 0 to
    ''' 7.
    ''' </summary>
    Private Function IsSuperPoint(idx As Integer) As Boolean
        Return idx < SUPER_POINT_COUNT
    End Function

    ''' <summary>
    ''' True only when all three vertexes are super points.
    ''' </summary>
    Private Function IsSuperTriangle(t As Integer) As Boolean
        Dim triangle = _triangles(t)
        If triangle.p0 < SUPER_POINT_COUNT AndAlso triangle.p1 < SUPER_POINT_COUNT AndAlso triangle.p2 < SUPER_POINT_COUNT Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function TriangleMaxEdgeLength(pt0 As PointM, pt1 As PointM, pt2 As PointM) As Double
        Dim len01 = pt0.DistanceTo(pt1)
        Dim len12 = pt1.DistanceTo(pt2)
        Dim len20 = pt2.DistanceTo(pt0)
        Return Utility.Math.Max3(len01, len12, len20)
    End Function

    ''' <summary>
    ''' Centroid in X and Y only; no Z or M is passed. For (0,0), (6,0) and (0,3) it gives (2,1).
    ''' </summary>
    Private Function TriangleCenter(t As Integer) As PointM
        Dim triangle As DevelopmentTriangle = _triangles(t)
        Dim pt0 As PointM = _points(triangle.p0)
        Dim pt1 As PointM = _points(triangle.p1)
        Dim pt2 As PointM = _points(triangle.p2)

        Dim maxX As Double = (pt0.X + pt1.X + pt2.X) / 3
        Dim maxY As Double = (pt0.Y + pt1.Y + pt2.Y) / 3

        Return New PointM(maxX, maxY)
    End Function

    Private Function TrianglesMaxM(t As Integer) As Double
        Dim tp0 As Integer = _triangles(t).p0
        Dim tp1 As Integer = _triangles(t).p1
        Dim tp2 As Integer = _triangles(t).p2
        Return Utility.Math.Max3(_points(tp0).M, _points(tp1).M, _points(tp2).M)
    End Function


#Region " Delaunay insertion Functions "


    ''' <summary>
    ''' Index of the point currently being inserted; passed to the duplicate marker callback.
    ''' </summary>
    Dim _currentIndex As Integer = 0

    ''' <summary>
    ''' Insert points in the points parameter into the TinFactory. Invokes ProgressReport when done with every 1000 points if ProgressReport is not Nothing.
    ''' </summary>
    ''' <param name="points"></param>
    ''' <param name="translatePoint"></param>
    ''' <param name="ProgressReport"></param>
    Private Sub DelaunayInsertPoints(points As IPoints, translatePoint As Boolean, ProgressReport As Action(Of Integer))
        ' A Nothing batch is skipped. Progress is a percentage of this batch, sent at i = 0, 1000,
        ' 2000 and so on; for 2500 points the values are 0, 40 and 80.
        If points IsNot Nothing Then
            For i As Integer = 0 To points.PointMCount() - 1
                ' _currentIndex is set only here, to the index within the batch being inserted.
                ' Single insertions made elsewhere leave it as it was; the duplicate callback is
                ' set only while mass points are inserted.
                _currentIndex = i
                Dim pointM As PointM = points.PointM(i)
                ' The result is ignored because a duplicate has already been merged into the
                ' existing point.
                DelaunayInsertPoint(pointM, translatePoint)
                If ProgressReport IsNot Nothing AndAlso ((i Mod 1000) = 0) Then
                    ProgressReport(CInt(100.0 * (CDbl(i) / points.PointMCount)))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Incremental insertion: find the triangle holding the point, grow a hole of triangles whose
    ''' circumcircle contains it, then refill the hole around the new vertex. When the point lands
    ''' within tolerance of an existing point, it returns False and adds nothing; that point's Z and
    ''' M are merged instead.
    ''' </summary>
    Private Function DelaunayInsertPoint(point As PointM, translatePoint As Boolean) As Boolean
        If translatePoint Then
            ' Only input-space points are translated. Points made inside the factory, such as
            ' centroids and edge midpoints, are already normalized and must be passed with
            ' translatePoint False, or they would be shifted twice.
            point = point.Translate(_normalizedOffset)
        End If

        Dim triangle_index As Integer, pointIndex As Integer

        ' pointIndex is not multiplied by three because we index into points with it, not triangles.
        FindTriangleAndPointIndexes(point, triangle_index, pointIndex)

        ' If the point coords exist the points list, update the M value with the max of the current M value and the input M value and return false
        If pointIndex >= 0 Then
            UpdatePointZM(pointIndex, point)

            ' If given a dupe marker callback, invoke it on the index with index of the most recently processed mass point.
            If _markDupes IsNot Nothing Then
                _markDupes.Invoke(_currentIndex)
            End If

            Return False
        End If

        ' Otherwise, if the point is not already in the point list, prepare to add it
        pointIndex = _points.Count
        _points.Add(point)

        ' Now make the insertion hole, starting as trianges, deletion empty triangles, computing the insertion edges, filling, insert new triangles and 
        ' then fix the adjacent triangle pointers.
        Dim edgeTriangleStack As New Stack(Of Integer)()     '' Stack to check for triangle insertion hole edges.
        edgeTriangleStack.Push(triangle_index)               '' Push the first triangle to check.
        While edgeTriangleStack.Count <> 0                   '' While && stack has triangles to check
            triangle_index = edgeTriangleStack.Pop()            '' Get and remove top triangle
            ' A triangle is marked deleted as soon as it is popped. IsTriangleInsideInsertionHole
            ' rejects deleted triangles, which keeps the walk from turning back into the hole.
            _deletedTrianglesStack.Push(triangle_index)         '' Delete triangle
            Dim triangle As DevelopmentTriangle = _triangles(triangle_index)
            triangle.MarkDeleted()
            If IsTriangleInsideInsertionHole(triangle.at0, point) Then edgeTriangleStack.Push(triangle.at0)  '' If the adjacent triangle edge is within the insertion hole add edgeTriangle.auxiliary_triangle_neighbors[0] to the stack and mark it deleted.
            If IsTriangleInsideInsertionHole(triangle.at1, point) Then edgeTriangleStack.Push(triangle.at1)  '' If the adjacent triangle edge is within the insertion hole add edgeTriangle.auxiliary_triangle_neighbors[1] to the stack and mark it deleted.
            If IsTriangleInsideInsertionHole(triangle.at2, point) Then edgeTriangleStack.Push(triangle.at2)  '' If the adjacent triangle edge is within the insertion hole add edgeTriangle.auxiliary_triangle_neighbors[2] to the stack and mark it deleted.
        End While
        ' The insertion hole has been created. Fill the hole and return the triangle list.
        MakeInsertionHoleFromDeletedTrianglesAndFill(pointIndex)
        Return True
    End Function

    Private Function IsColinear(idx As Integer) As Boolean
        Dim tri As DevelopmentTriangle = _triangles(idx)
        If _points(tri.p0).Y = _points(tri.p1).Y AndAlso _points(tri.p0).Y = _points(tri.p2).Y Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Fills the hole left by the triangles on _deletedTrianglesStack with a fan of new triangles
    ''' around point p. A hole edge is any edge of a hole triangle whose neighbour is the mesh
    ''' border (-1) or a triangle not marked deleted. Each such edge (p0, p1) becomes the new
    ''' triangle (p0, p1, p), so edge 0 of every new triangle is the old hole edge, edge 1 runs from
    ''' p1 to p and edge 2 runs from p to p0.
    ''' </summary>
    Private Function MakeInsertionHoleFromDeletedTrianglesAndFill(p As Integer) As List(Of InsertionHoleEdge)
        Dim insertionHoleEdges As New List(Of InsertionHoleEdge)()
        ' Fill insert_edge_list with triangle adjacent properties of t.
        For Each t As Integer In _deletedTrianglesStack
            Dim triangle = _triangles(t)
            If triangle.at0 = -1 OrElse Not _triangles(triangle.at0).IsDeleted Then
                Dim ie As New InsertionHoleEdge(triangle.p0, triangle.p1, triangle.at0)
                insertionHoleEdges.Add(ie)
            End If
            If triangle.at1 = -1 OrElse Not _triangles(triangle.at1).IsDeleted Then
                Dim ie As New InsertionHoleEdge(triangle.p1, triangle.p2, triangle.at1)
                insertionHoleEdges.Add(ie)
            End If
            If (triangle.at2 = -1 OrElse Not _triangles(triangle.at2).IsDeleted) Then
                Dim ie As New InsertionHoleEdge(triangle.p2, triangle.p0, triangle.at2)
                insertionHoleEdges.Add(ie)
            End If
        Next

        ' insert_point_triangles contains the neighboring triangles.
        Dim insert_point_triangles As New Dictionary(Of Integer, InsertionHolePointTriangles)()

        ' Make the new triangles
        For i As Integer = 0 To insertionHoleEdges.Count - 1
            Dim ie = insertionHoleEdges(i)
            ie.insideTriangle = AddTriangle(ie.p0, ie.p1, p, ie.outsideTriangle)

            ' ie is a copy taken from the list; writing it back keeps insideTriangle for the
            ' neighbour pass below and for callers of the returned list.
            insertionHoleEdges(i) = ie

            ' Each hole vertex is recorded with the new triangle that starts at it (triangleRight)
            ' and the one that ends at it (triangleLeft). TryGetValue leaves iht0 or iht1 at its
            ' default when the key is new, and the fields are set on that local copy, so the entry
            ' has to be stored back with the indexer or Add below.
            Dim iht0, iht1 As InsertionHolePointTriangles
            Dim iht0_exists As Boolean = insert_point_triangles.TryGetValue(ie.p0, iht0)
            Dim iht1_exists As Boolean = insert_point_triangles.TryGetValue(ie.p1, iht1)
            iht0.triangleRight = ie.insideTriangle
            iht1.triangleLeft = ie.insideTriangle
            If iht0_exists Then insert_point_triangles(ie.p0) = iht0 Else insert_point_triangles.Add(ie.p0, iht0)
            If iht1_exists Then insert_point_triangles(ie.p1) = iht1 Else insert_point_triangles.Add(ie.p1, iht1)


            If ie.outsideTriangle >= 0 Then
                ' Update adjacent triangle auxiliary_triangle_neighbors
                Dim t_adj As DevelopmentTriangle = _triangles(ie.outsideTriangle)
                Dim outsideTriangleIsBreakline As Boolean
                Dim outsideTriangleIsPerimeter As Boolean
                ' The outside triangle holds the shared edge in the opposite direction, from p1 to
                ' p0. Edge k of a triangle starts at its point k, so the edge starting at ie.p1 is
                ' the one that now faces the new triangle.
                If t_adj.p0 = ie.p1 Then
                    t_adj.at0 = ie.insideTriangle
                    outsideTriangleIsBreakline = t_adj.IsEdge0Breakline
                    outsideTriangleIsPerimeter = t_adj.IsEdge0Perimeter
                ElseIf t_adj.p1 = ie.p1 Then
                    t_adj.at1 = ie.insideTriangle
                    outsideTriangleIsBreakline = t_adj.IsEdge1Breakline
                    outsideTriangleIsPerimeter = t_adj.IsEdge1Perimeter
                ElseIf t_adj.p2 = ie.p1 Then
                    t_adj.at2 = ie.insideTriangle
                    outsideTriangleIsBreakline = t_adj.IsEdge2Breakline
                    outsideTriangleIsPerimeter = t_adj.IsEdge2Perimeter
                End If

                ' If any triangles that were split (the outside triangles) were breaklines and/or perimeter, then
                ' the newly created triangles that split the outside triangles should also be marked
                If (outsideTriangleIsBreakline Or outsideTriangleIsPerimeter) Then
                    ' The constraint flag on the outside triangle's shared edge is copied to edge
                    ' 0 of the new triangle, so an existing breakline or perimeter survives the
                    ' refill; outsideTriangleIsPerimeter is passed to choose which kind.
                    _triangles(ie.insideTriangle).SetEdge(0, outsideTriangleIsPerimeter)
                End If

            End If
        Next

        ' Update triangle auxiliary_triangle_neighbors
        For Each ie As InsertionHoleEdge In insertionHoleEdges
            ' Edge 1 (p1 to p) is shared with the new triangle that starts at p1, and edge 2 (p to
            ' p0) with the one that ends at p0. This pairing needs the hole boundary to be one
            ' closed ring, in which every vertex starts exactly one hole edge and ends exactly
            ' one.
            Dim t As DevelopmentTriangle = _triangles(ie.insideTriangle)
            t.at1 = insert_point_triangles(ie.p1).triangleRight
            t.at2 = insert_point_triangles(ie.p0).triangleLeft
        Next

        Return insertionHoleEdges
    End Function

    ''' <summary>
    ''' Decides whether neighbour at joins the hole. The border (-1) and triangles already in the
    ''' hole never do; any other triangle joins only if the point lies in its circumcircle.
    ''' </summary>
    Private Function IsTriangleInsideInsertionHole(at As Integer, point As PointM) As Boolean
        If at = -1 Then Return False
        Dim triangle As DevelopmentTriangle = _triangles(at)
        If triangle.IsDeleted() Then Return False

        ' Do circum circle test.
        If triangle.CircumCircleCompute(_points).ContainsPoint(point) Then
            ' The extra test keeps a triangle out of the hole when the point is exactly in line
            ' with one of its axis-parallel edges but lies past both ends. With an edge from (0,0)
            ' to (0,4) and the point at (0,6), the triangle is left out even if its circumcircle
            ' holds the point. Only exact X or Y equality counts.
            Dim pp0 As PointM, pp1 As PointM, pp2 As PointM
            pp0 = _points(triangle.p0)
            pp1 = _points(triangle.p1)
            pp2 = _points(triangle.p2)
            ' Check if any part of the triangle is colinear with the node point and 2 triangle points
            'Lawson's algorithm doesn't check triangle brother who have an common edge with colinear point.
            'We add this check in order to solve the colinear point in edge problem.
            If Not ((IsXColinear(pp0, pp1, point) AndAlso ((point.Y > pp0.Y AndAlso point.Y > pp1.Y) _
                                                      OrElse (point.Y < pp0.Y AndAlso point.Y < pp1.Y))) _
                OrElse (IsXColinear(pp0, pp2, point) AndAlso ((point.Y > pp0.Y AndAlso point.Y > pp2.Y) _
                                                              OrElse (point.Y < pp0.Y AndAlso point.Y < pp2.Y))) _
                OrElse (IsXColinear(pp1, pp2, point) AndAlso ((point.Y > pp1.Y AndAlso point.Y > pp2.Y) _
                                                              OrElse (point.Y < pp1.Y AndAlso point.Y < pp2.Y))) _
                OrElse (IsYColinear(pp0, pp1, point) AndAlso ((point.X > pp0.X AndAlso point.X > pp1.X) _
                                                              OrElse (point.X < pp0.X AndAlso point.X < pp1.X))) _
                OrElse (IsYColinear(pp0, pp2, point) AndAlso ((point.X > pp0.X AndAlso point.X > pp2.X) _
                                                              OrElse (point.X < pp0.X AndAlso point.X < pp2.X))) _
                OrElse (IsYColinear(pp1, pp2, point) AndAlso ((point.X > pp1.X AndAlso point.X > pp2.X) _
                                                              OrElse (point.X < pp1.X AndAlso point.X < pp2.X)))) Then
                Return True
            End If
        End If
        ' None of the tests for inclusion in the hole succeeded.
        Return False
    End Function

    Private Function IsXColinear(p1 As PointM, p2 As PointM, p3 As PointM) As Boolean
        Return (p1.X = p2.X AndAlso p2.X = p3.X)
    End Function

    Private Function IsYColinear(p1 As PointM, p2 As PointM, p3 As PointM) As Boolean
        Return (p1.Y = p2.Y AndAlso p2.Y = p3.Y)
    End Function

#End Region


#Region " Breakline and Perimeter Functions "

    Private Sub EnforceEdgeSegments(segments As ISegments, perimeter As Boolean)
        If segments IsNot Nothing Then
            For i As Integer = 0 To segments.SegmentCount() - 1
                EnforceEdgeSegment(segments.Segment(i), perimeter)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Forces the segment to appear as a chain of mesh edges. It walks from A toward B through the
    ''' fan of triangles around the current vertex. Where the segment leaves through the opposite
    ''' edge, it either snaps to that edge's end point or splits the edge with a new point, then
    ''' starts again from there. It ends once the triangle reached has the end vertex.
    ''' </summary>
    Private Sub EnforceEdgeSegment(segment As SegmentM, perimeter As Boolean)
        ' Segments arrive in input coordinates and must be moved by the same offset as the
        ' inserted points before any lookup.
        segment = segment.Translate(_normalizedOffset)
        Dim t_end As Integer, pt_end_idx As Integer

        ' Find the triangles containing the end points.
        FindTriangleAndNearestPointIndex(segment.B, t_end, pt_end_idx)
        ' Both ends are snapped to the nearest existing mesh point, so the end points have to be
        ' inserted before this runs. ComputeTIN inserts the perimeter, breakline and stitch points
        ' before enforcing any of them.
        segment.B = _points(pt_end_idx)

        Dim t As Integer, pt_idx As Integer
        Dim triangle As DevelopmentTriangle
        Dim edge_to_check As SegmentM
        Dim indexOfEdgeRightOf_tri_p_inTriangle_q As Integer, tri_q_atEdge As Integer, tri_q_atR As Integer
        Do
            FindTriangleAndNearestPointIndex(segment.A, t, pt_idx)
            segment.A = _points(pt_idx)

            ' Move around the triangles until we get to the triangle containing the second point.
            Do
                triangle = _triangles(t)

                ' Picks the edge opposite the current vertex and the two neighbours across the
                ' edges that meet at that vertex. The walk rotates into one of those neighbours
                ' until the target lies between the two edges through the vertex.
                If pt_idx = triangle.p0 Then
                    indexOfEdgeRightOf_tri_p_inTriangle_q = 1
                    tri_q_atEdge = triangle.at0
                    tri_q_atR = triangle.at2
                ElseIf pt_idx = triangle.p1 Then
                    indexOfEdgeRightOf_tri_p_inTriangle_q = 2
                    tri_q_atEdge = triangle.at1
                    tri_q_atR = triangle.at0
                Else
                    indexOfEdgeRightOf_tri_p_inTriangle_q = 0
                    tri_q_atEdge = triangle.at2
                    tri_q_atR = triangle.at1
                End If

                edge_to_check = Edge(t, indexOfEdgeRightOf_tri_p_inTriangle_q)
                ' The two cross-product signs tell whether B lies outside the wedge at the vertex,
                ' on one side or the other. When neither holds, the segment leaves through
                ' edge_to_check.
                If CrossProduct(_points(pt_idx), edge_to_check.A, segment.B) < 0 Then
                    '     triangle_p is edgeTriangle_t edgeToCheck.P0
                    t = tri_q_atEdge
                ElseIf CrossProduct(_points(pt_idx), edge_to_check.B, segment.B) > 0 Then
                    '     triangle_p is edgeTriangle_t edgeToCheck.P1
                    t = tri_q_atR
                Else
                    Exit Do
                End If
            Loop

            ' Now check if we have traversed completely to the end point
            If triangle.p0 = pt_end_idx OrElse triangle.p1 = pt_end_idx OrElse triangle.p2 = pt_end_idx Then
                ' The segment is already added to triEdgeOf_t. Finish the function
                SetEdgeType(t, pt_idx, pt_end_idx, perimeter)
                Return
            End If

            ' We have reached an end line edgeTriangle where the edge is between pi and piplus1
            ' Now we will find the side of the edge line the segment exists. 
            Dim intersectX As Double
            Dim intersectY As Double, segmentFraction As Double, edgeFraction As Double

            ' Only segmentFraction is used: the fraction along the segment where it crosses edge_to_check,
            ' which places the new point.
            segment.Intersects(edge_to_check, intersectX, intersectY, segmentFraction, edgeFraction, 0)
            Dim newPoint As PointM = segment.PointAtFraction(segmentFraction)

            Dim piIdx As Integer = EdgeFirstPoint(t, indexOfEdgeRightOf_tri_p_inTriangle_q)
            Dim pip1Idx As Integer = EdgeLastPoint(t, indexOfEdgeRightOf_tri_p_inTriangle_q)

            '' If the endpoint is sufficiently near the edge's endpoint, just flip the edge toward that direction. Do not insert a new point.
            If (newPoint.CloseTo(edge_to_check.A, _tolerance)) Then
                ' A crossing within _tolerance of an edge end reuses that vertex instead of adding
                ' a near-duplicate point. The vertex takes the crossing's Z and M through
                ' UpdatePointZM and becomes the new start.
                SetEdgeType(t, pt_idx, piIdx, perimeter)
                pt_idx = piIdx
                UpdatePointZM(pt_idx, newPoint)
                segment.A = _points(pt_idx)
                '' Same with the end point
            ElseIf (newPoint.CloseTo(edge_to_check.B, _tolerance)) Then
                SetEdgeType(t, pt_idx, pip1Idx, perimeter)
                pt_idx = pip1Idx
                UpdatePointZM(pt_idx, newPoint)
                segment.A = _points(pt_idx)
            Else
                ' Otherwise, split the edge by adding the point.
                Dim edgeR_point_count As Integer = _points.Count
                _points.Add(newPoint)

                '      Get the adjacent triangle on the 0 side of the current triangle
                Dim atSideQ_tri_q_atEdge As Integer = AdjacentTriangle(t, indexOfEdgeRightOf_tri_p_inTriangle_q)

                ' The crossed edge's flags are read before its triangles are deleted. When the
                ' crossed edge is itself a breakline or perimeter, both halves, from piIdx and
                ' from pip1Idx to the new point, must carry the flag.
                Dim is_breakline As Boolean, is_perim As Boolean
                If indexOfEdgeRightOf_tri_p_inTriangle_q = 0 Then
                    is_breakline = triangle.IsEdge0Breakline
                    is_perim = triangle.IsEdge0Perimeter
                ElseIf indexOfEdgeRightOf_tri_p_inTriangle_q = 1 Then
                    is_breakline = triangle.IsEdge1Breakline
                    is_perim = triangle.IsEdge1Perimeter
                Else
                    is_breakline = triangle.IsEdge2Breakline
                    is_perim = triangle.IsEdge2Perimeter
                End If

                ' Breaks the triangles t and atSideP_tri_q_atEdge into 4 traingles created by adding point ePointIdx at the intersection of the segment and triangle edge
                _deletedTrianglesStack.Push(t)
                _deletedTrianglesStack.Push(atSideQ_tri_q_atEdge)
                _triangles(t).MarkDeleted()
                _triangles(atSideQ_tri_q_atEdge).MarkDeleted()

                Dim insertionHoleEdges As List(Of InsertionHoleEdge) = MakeInsertionHoleFromDeletedTrianglesAndFill(edgeR_point_count)

                '' Check to see if the edges in the InsertionHole are colinear
                If (is_breakline Or is_perim) Then
                    Dim insertionHoleIdx As Integer
                    For insertionHoleIdx = 0 To insertionHoleEdges.Count - 1
                        Dim splitEdges = insertionHoleEdges(insertionHoleIdx)
                        SetEdgeType(splitEdges.insideTriangle, edgeR_point_count, piIdx, is_perim)
                        SetEdgeType(splitEdges.insideTriangle, edgeR_point_count, pip1Idx, is_perim)
                    Next
                End If

                Dim _triangleIdx As Integer = _triangles.Count - 1
                SetEdgeType(_triangleIdx, pt_idx, edgeR_point_count, perimeter)

                ' The new point becomes the start; the next pass snaps A to it again through
                ' FindTriangleAndNearestPointIndex.
                segment.A = newPoint
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Walks along a stitch from A to B the same way as EnforceEdgeSegment. At each crossed edge it
    ''' deletes the triangle on one side, together with every triangle around that triangle's three
    ''' vertexes. Both stitch end points must already be mesh points, and the loop ends only when
    ''' the current vertex comes within _tolerance of B.
    ''' </summary>
    Private Sub DeleteTrianglesLeftOfStitchEdge(segment As SegmentM)
        '   Enforce the edge segments in the right order
        '   creating new vertexes when required. Update the segmentEdges set
        '   if an edge has a new left or right neighboring triangle

        segment = segment.Translate(_normalizedOffset)

        Dim t As Integer, pt_idx As Integer

        '    Find the triangles containing the end points.
        FindTriangleAndPointIndexes(segment.A, t, pt_idx)

        '' Move around the triangles until we get to the triangle containing the second point.
        Do
            Dim triangle As DevelopmentTriangle = _triangles(t)

            Dim Pi_inTi As Integer, ti_atEdge As Integer, tiat_rightsideEddge As Integer
            If pt_idx = triangle.p0 Then
                Pi_inTi = 1
                ti_atEdge = triangle.at0
                tiat_rightsideEddge = triangle.at2
            ElseIf pt_idx = triangle.p1 Then
                Pi_inTi = 2
                ti_atEdge = triangle.at1
                tiat_rightsideEddge = triangle.at0
            Else
                Pi_inTi = 0
                ti_atEdge = triangle.at2
                tiat_rightsideEddge = triangle.at1
            End If

            Dim edge_to_check As SegmentM = Edge(t, Pi_inTi)
            If CrossProduct(_points(pt_idx), edge_to_check.A, segment.B) < 0 Then
                t = ti_atEdge
            ElseIf CrossProduct(_points(pt_idx), edge_to_check.B, segment.B) > 0 Then
                t = tiat_rightsideEddge
            Else
                ' The segment is beyond the FIRST crossed edge. At this point we know that
                ' the stitch edge begins in triangle t and "pt_idx" is one of its vertexes.
                ' Must also know if the stitch edge and FIRST crossed edge comprise a V, \ or / configuration.

                ' compute the distance from the segment to edge points A and B and compare
                Dim relativePosition As SegmentM.RelativePosition = SegmentM.RelativePosition.Undefined
                Dim distA As Double = segment.DistanceToPoint(edge_to_check.A, relativePosition)
                relativePosition = SegmentM.RelativePosition.Undefined
                Dim distB As Double = segment.DistanceToPoint(edge_to_check.B, relativePosition)

                If distA < distB Then
                    ' If Pit is closer to the edge's P0 point, then this represents a / - or V-pair configuration
                    ' delete triangle on the P0 side of the edge and remove triangles from the 124 neighbor
                    pt_idx = EdgeFirstPoint(t, Pi_inTi)
                    ' e012Before gives the edge index before Pi_inTi, so the triangle deleted is
                    ' the neighbour across that preceding edge.
                    Pi_inTi = e012Before(Pi_inTi)
                    Dim loTriangleAtEdge As Integer = AdjacentTriangle(t, Pi_inTi)
                    _triangles(loTriangleAtEdge).MarkDeleted()
                    RotateAroundPoint_DeleteTriangles(loTriangleAtEdge)
                Else
                    ' If Pit is closer to the edge's P1 point, then this represents a \ - or V-pair configuration.
                    ' Mark the (pi ti) triangle deleted (by definition the triangle has 2 stitched edges).
                    ' Delete the triangles on the hi neighbor.
                    pt_idx = EdgeLastPoint(t, Pi_inTi)
                    _triangles(t).MarkDeleted()
                    RotateAroundPoint_DeleteTriangles(t)
                End If

                ' Abort this loop when the intersection point is reached. This avoids bogus new triangles that lie outside the perimeter.
                If (_points(pt_idx).CloseTo(segment.B, _tolerance)) Then
                    Exit Do
                End If
            End If
        Loop
    End Sub

    Private Sub DeleteTrianglesLeftOfStitchEdge_DeleteAdjacentTriangles(t As Integer)
        ' Remove all triangles that are adjacent to the current triangle.
        '
        '      The adjancet triangles are D,E,F and we are going to remove D',E', F' 
        '      These triangles will be labelled as deleted.
        '
        '          A            A
        '         /|\          /|\
        '        / | \        / | \
        '       / | B \       /  |  \
        '      /  |/ \ \     / D'|E'\  \
        '     / F'|\D'\ \   /  /A\  \ \
        '    /  / E'\ \  \ / B/ F\ \  \ \
        '   / B/____\ \  \ C_________\  \ \
        '  / /       \ \  \ /         \  \ \
        ' /  /         \F  \/          E \  \ \
        '  /            \ /\           / \  \
        ' /              \C D\        /   \  \
        '/________________\   \      /_____\  \
        '                   \ G'\    /      \  \
        '                    \  \ \  /   G'   \  \
        '                     \  \ \/_________ \  \
        '                      \G \D/    G    \E \
        '                       \ /_____________\ /
        '
        If _triangles(t).at0 <> -1 AndAlso Not _triangles(_triangles(t).at0).IsAnyEdgePerimOrBreakline() Then
            _triangles(_triangles(t).at0).MarkDeleted()
        End If
        If _triangles(t).at1 <> -1 AndAlso Not _triangles(_triangles(t).at1).IsAnyEdgePerimOrBreakline() Then
            _triangles(_triangles(t).at1).MarkDeleted()
        End If
        If _triangles(t).at2 <> -1 AndAlso Not _triangles(_triangles(t).at2).IsAnyEdgePerimOrBreakline() Then
            _triangles(_triangles(t).at2).MarkDeleted()
        End If
    End Sub

    ''' <summary>
    ''' Deletes the whole fan around each of the three vertexes of tStart.
    ''' </summary>
    Private Sub RotateAroundPoint_DeleteTriangles(tStart As Integer)
        Dim triangle As DevelopmentTriangle = _triangles(tStart)
        RotateAroundPoint_DeleteTriangles(tStart, triangle.p0)   '' Check the triangle's 0th point
        RotateAroundPoint_DeleteTriangles(tStart, triangle.p1)   '' Check the triangle's 1st point
        RotateAroundPoint_DeleteTriangles(tStart, triangle.p2)   '' Check the triangle's 2nd point
    End Sub

    ''' <summary>
    ''' Marks every triangle around pt as deleted, walking clockwise and then counter-clockwise.
    ''' Each walk stops at the mesh border (-1), on returning to tStart, or when the neighbour call
    ''' sets reached.
    ''' </summary>
    Private Sub RotateAroundPoint_DeleteTriangles(tStart As Integer, pt As Integer)

        Dim triangle As DevelopmentTriangle = _triangles(tStart)

        ' Delete the start triangle
        triangle.MarkDeleted()

        ' Move the triangle in the CW direction of the starting triangle around the center point pt and delete the triangles along the way
        Dim t As Integer = tStart
        Dim reached As Boolean
        Do
            t = triangle.GetCWTriangle(pt, reached)
            If reached OrElse (t = -1) OrElse (t = tStart) Then
                Exit Do
            Else
                triangle = _triangles(t)
                triangle.MarkDeleted()
            End If
        Loop

        ' Move the triangle in the CCW direction of the starting triangle around the center point pt and delete the triangles along the way
        reached = False
        t = tStart
        triangle = _triangles(tStart)
        Do
            t = triangle.GetCCWTriangle(pt, reached)
            If reached OrElse (t = -1) OrElse (t = tStart) Then
                Exit Do
            Else
                triangle = _triangles(t)
                triangle.MarkDeleted()
            End If
        Loop
    End Sub

#End Region ' Breakline and Perimeter Functions


#Region " OctagonTriangles Setup/Teardown functions "

    ''' <summary>
    ''' Builds the eight super points as an octagon around the normalized extent and splits it into
    ''' six triangles. Corners are pushed out by 5% of the larger side in X and Y, and midsides by
    ''' 10%. For an extent of 0..100 by 0..40 the buffer is 5, giving top (50,50), upper right
    ''' (105,45) and right (110,20).
    ''' </summary>
    Private Sub AddOctagonPointsAndTriangles(extent As Extent)

        ' Translate the maximal extent according to the normalizedOffset
        Dim extentTrans As Extent = extent.Translate(_normalizedOffset)

        ' Buffer the extent by 5% for octagon creation
        Dim bufferDist As Double = extentTrans.MaxDeltaXY * .05
        ' Points go clockwise from the top at indexes 0 to 7, matching SUPER_POINT_COUNT and
        ' IsSuperPoint.
        _points.Add(extentTrans.UpperMidside().Translate(0, bufferDist * 2))      '' Top                 
        _points.Add(extentTrans.UpperRightPoint().Translate(bufferDist, bufferDist))    '' Upper right           
        _points.Add(extentTrans.RightMidside().Translate(bufferDist * 2, 0))              '' Right               
        _points.Add(extentTrans.LowerRightPoint().Translate(bufferDist, -bufferDist))  '' Lower right        
        _points.Add(extentTrans.LowerMidside().Translate(0, -bufferDist * 2))     '' Bottom              
        _points.Add(extentTrans.LowerLeftPoint().Translate(-bufferDist, -bufferDist))   '' Lower left              
        _points.Add(extentTrans.LeftMidside().Translate(-bufferDist * 2, 0))             '' Left                 
        _points.Add(extentTrans.UpperLeftPoint().Translate(-bufferDist, bufferDist))    '' Upper left   

        ' Each triangle lists its points counter-clockwise, followed by the neighbours across
        ' edges p0-p1, p1-p2 and p2-p0 given by creation index, so the six calls must stay in this
        ' order. A wide extent is split by the top-bottom diagonal 0-4, a tall one by the
        ' left-right diagonal 6-2.
        If (extent.DeltaX > extent.DeltaY) Then
            AddTriangle(0, 7, 6, -1, -1, 4)
            AddTriangle(6, 5, 4, -1, -1, 4)
            AddTriangle(4, 3, 2, -1, -1, 5)
            AddTriangle(2, 1, 0, -1, -1, 5)
            AddTriangle(0, 6, 4, 0, 1, 5)
            AddTriangle(0, 4, 2, 4, 2, 3)
        Else
            AddTriangle(0, 7, 6, -1, -1, 4)
            AddTriangle(6, 5, 4, -1, -1, 5)
            AddTriangle(4, 3, 2, -1, -1, 5)
            AddTriangle(2, 1, 0, -1, -1, 4)
            AddTriangle(0, 6, 2, 0, 5, 3)
            AddTriangle(6, 4, 2, 1, 2, 4)
        End If
    End Sub

    Private Sub AddSuperTriangle(extent As Extent)

        ' Translate the maximal extent according to the normalizedOffset
        Dim extentTrans As Extent = extent.Translate(_normalizedOffset)

        ' Triangles bounded by the extent which include the perimeter
        Dim deltaX As Double = extentTrans.MaxX - extentTrans.MinX
        Dim deltaY As Double = extentTrans.MaxY - extentTrans.MinY
        Dim deltaDelta As Double = extentTrans.MaxDeltaXY
        _points.Add(extentTrans.LowerRightPoint().Translate(deltaX * 1.0, deltaY * -1.0))      '' Lower right                 
        _points.Add(extentTrans.UpperLeftPoint().Translate(deltaX * 0.5, deltaY * 1.5))      '' Top                 
        _points.Add(extentTrans.LowerLeftPoint().Translate(deltaX * -1.0, deltaY * -1.0))    '' Bottom              
        AddTriangle(0, 1, 2)
    End Sub

    ''' <summary>
    ''' Returns Nothing when every input is absent or empty; empty perimeters and breaklines add
    ''' nothing to the extent.
    ''' </summary>
    Private Function ComputeMaximalExtent() As Extent    ' An extent containing the surface perimeter, breaklines, MassPoints and stitches.
        Dim extent As Extent = Nothing

        If _perimeter IsNot Nothing AndAlso (CType(_perimeter, Points)).Count <> 0 Then
            extent = Utilities.Vector.MaximumExtent(extent, _perimeter)    '' Include the perimeter
        End If

        If _breaklines IsNot Nothing Then
            For Each breakline As Polyline In _breaklines
                If breakline IsNot Nothing AndAlso (CType(breakline, Points)).Count <> 0 Then
                    extent = Utilities.Vector.MaximumExtent(extent, breakline)    ' Include the breaklines
                End If
            Next
        End If

        If _massPoints IsNot Nothing AndAlso _massPoints.PointMCount <> 0 Then
            extent = Utilities.Vector.MaximumExtent(extent, _massPoints.ComputeExtent())
        End If

        If _stitches IsNot Nothing Then
            For Each segment As SegmentM In _stitches.Stitches
                extent = Utilities.Vector.MaximumExtent(extent, segment)
            Next
        End If
        Return extent
    End Function

    Private Function ComputeOffset(extent As Extent) As PointM
        Dim normTranslation As PointM = extent.LowerLeftPoint.NegateXY
        normTranslation.Z = 0
        normTranslation.M = 0
        Return normTranslation
    End Function

    Private Sub InsertMassPoints(ProgressReport As Action(Of Integer))
        If _massPoints IsNot Nothing Then
            DelaunayInsertPoints(_massPoints, True, ProgressReport)
        End If
    End Sub

    ''' <summary>
    ''' Perimeter vertexes go in first. When a maximum edge length is set, densify points along each
    ''' perimeter segment follow; all of these are in input coordinates and are therefore
    ''' translated.
    ''' </summary>
    Private Sub InsertPerimeterPoints()
        If _perimeter IsNot Nothing Then
            '      Insert perimeter points according to the normalized offset; include the perimeter edges

            DelaunayInsertPoints(_perimeter, True, Nothing)

            ' add perimeter Densify points
            If Not Double.IsNaN(_maxEdgeLen) Then
                Dim rightDensifyPoints As PointMs
                For i As Integer = 0 To _perimeter.SegmentCount - 1
                    rightDensifyPoints = _perimeter.Segment(i).AddDensifyPoints(_maxEdgeLen)
                    If rightDensifyPoints.Count <> 0 Then
                        DelaunayInsertPoints(rightDensifyPoints, True, Nothing)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same as the perimeter, for each breakline in turn.
    ''' </summary>
    Private Sub InsertBreaklinePoints()
        If _breaklines IsNot Nothing Then
            Dim rightDensifyPoints As PointMs
            For Each breakline As Polyline In _breaklines
                DelaunayInsertPoints(breakline, True, Nothing)
                ' Add breakline Densify points
                If Not Double.IsNaN(_maxEdgeLen) Then
                    For i As Integer = 0 To breakline.SegmentCount - 1
                        rightDensifyPoints = breakline.Segment(i).AddDensifyPoints(_maxEdgeLen)
                        If rightDensifyPoints.Count <> 0 Then
                            DelaunayInsertPoints(rightDensifyPoints, True, Nothing)
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Two passes: every stitch end point is inserted before any stitch is enforced, because
    ''' EnforceEdgeSegment snaps both ends to existing points. The first pass reports 0 to 50 and
    ''' the second 50 to 100, every 100 stitches, and cancellation is checked at the same moments.
    ''' With 250 stitches the reports are 0, 20 and 40, then 50, 70 and 90.
    ''' </summary>
    Private Sub InsertStitchSegments(ProgressReport As Action(Of Integer), CheckPendingCancellation As Func(Of Boolean))
        If _stitches IsNot Nothing Then

            ' First pass to insert stitch points
            Dim i As Integer = 0
            For Each segment As SegmentM In _stitches.Stitches
                DelaunayInsertPoint(segment.A, True)
                DelaunayInsertPoint(segment.B, True)
                If i Mod 100 = 0 Then
                    ProgressReport.Invoke(CInt(50 * (CDbl(i) / _stitches.Count)))
                    If CheckPendingCancellation() Then
                        Exit Sub
                    End If
                End If
                i += 1
            Next

            ' Second pass to enforce stitch edges
            i = 0
            For Each segment In _stitches.Stitches
                EnforceEdgeSegment(segment, False)
                If i Mod 100 = 0 Then
                    ProgressReport.Invoke(50 + CInt(50 * (CDbl(i + 1) / _stitches.Count)))
                    If CheckPendingCancellation() Then
                        Exit Sub
                    End If
                End If
                i += 1

            Next
        End If
    End Sub

    ' Check that the triangles generated satisfy the maximum edge length condition
    ' and insert interior points until the condition is satisfied.
    Private Sub EnforceInternalMaxEdgeLengthConstraint()
        ' Repeats full passes until a pass inserts nothing. The For bound is evaluated once, so
        ' triangles made during a pass are checked in the next pass. Edges touching a super point
        ' are ignored, and each edge that is too long gets its midpoint. With a limit of 10, an
        ' edge of 25 becomes two edges of 12.5, then four of 6.25 over later passes.
        If Not Double.IsNaN(_maxEdgeLen) Then
            Dim loopCount As Integer
            Do
                loopCount = 0
                For t As Integer = 0 To _triangles.Count - 1
                    Dim edgeIdx As Integer = 0
                    Do
                        If Not IsSuperPoint(EdgeFirstPoint(t, edgeIdx)) AndAlso Not IsSuperPoint(EdgeLastPoint(t, edgeIdx)) Then
                            Dim edge As SegmentM = Me.Edge(t, edgeIdx)
                            If edge.Length > _maxEdgeLen Then
                                Dim midPoint As PointM = edge.MidPointXY()
                                Dim success As Boolean = DelaunayInsertPoint(midPoint, False)
                                ' A midpoint that collapses onto an existing point adds nothing
                                ' and only ends the check of this triangle's remaining edges.
                                If Not success Then Exit Do
                                loopCount += 1
                            End If
                        End If
                        edgeIdx += 1
                    Loop Until edgeIdx > 2
                Next
            Loop Until loopCount = 0
        End If
    End Sub

    Private Sub EnforceBreakLineEdges()
        If _breaklines IsNot Nothing Then
            For Each breakline In _breaklines
                EnforceEdgeSegments(breakline, False)
            Next
        End If
    End Sub

    Private Sub EnforcePerimeterEdges()
        If _perimeter IsNot Nothing Then
            EnforceEdgeSegments(_perimeter, True)
        End If
    End Sub

    ''' <summary>
    ''' A missing or single-part perimeter uses a flood that stops at perimeter edges. Several parts
    ''' need a flood that switches state at each perimeter edge.
    ''' </summary>
    Private Sub MarkBadTrianglesAsDeleted()
        If (_perimeter Is Nothing OrElse _perimeter.PartsCount() = 1) Then
            MarkBadTrianglesAsDeleted_SinglePart()
        Else
            MarkBadTrianglesAsDeleted_MultiPart()
        End If
    End Sub

    Private Sub Case123()

    End Sub

    ' Single part perimeters: flood deletion from the super points up to the perimeter.
    Private Sub MarkBadTrianglesAsDeleted_SinglePart()
        ' Store all the deleted triangle in a stack.
        Dim deletedTrianglesStack As New Stack(Of Integer)

        ' Mark triangles sharing super point as deleted
        ' They are obviously bad triangles
        Dim i As Integer
        ' Every triangle touching a super point lies outside the input and seeds the flood.
        For i = 0 To _triangles.Count - 1
            Dim triangle As DevelopmentTriangle = _triangles(i)
            If IsSuperPoint(triangle.p0) OrElse IsSuperPoint(triangle.p1) OrElse IsSuperPoint(triangle.p2) Then
                triangle.MarkDeleted()
                deletedTrianglesStack.Push(i)
            End If
        Next

        ' If the perimeter is present, delete all triangles in and connected to the perimeter
        If _perimeter IsNot Nothing AndAlso _perimeter.Count() > 3 Then
            Dim te As Integer ''   Mark the 3 adjacent triangles as deleted. 
            Dim triangle_e As DevelopmentTriangle

            ' Deletion spreads across every edge not flagged as perimeter, so everything reachable
            ' from the super points without crossing the perimeter is deleted. Without a perimeter
            ' of more than three points, only the seed triangles are deleted.
            While deletedTrianglesStack.Count <> 0
                te = deletedTrianglesStack.Pop()
                triangle_e = _triangles(te)
                triangle_e.MarkDeleted()

                If triangle_e.at0 <> -1 AndAlso Not _triangles(triangle_e.at0).IsDeleted AndAlso Not (triangle_e.IsEdge0Perimeter) Then
                    deletedTrianglesStack.Push(triangle_e.at0)
                End If
                If triangle_e.at1 <> -1 AndAlso Not _triangles(triangle_e.at1).IsDeleted AndAlso Not (triangle_e.IsEdge1Perimeter) Then
                    deletedTrianglesStack.Push(triangle_e.at1)
                End If
                If triangle_e.at2 <> -1 AndAlso Not _triangles(triangle_e.at2).IsDeleted AndAlso Not (triangle_e.IsEdge2Perimeter) Then
                    deletedTrianglesStack.Push(triangle_e.at2)
                End If
            End While
        End If

        If _stitches IsNot Nothing Then
            ' this function selectively deletes triangles that cross a stitch
            ' it also deletes triangles that touch in two places.  

            ' Prune DT triangles based on  bounding box tolerance
            ' We NEED to make the tolerance no smaller than the bounding box of the largest edge length
            ' Bounding box is not good enough for skew/angle edges
            Dim maxM As Double = 0.0
            ' The limit is 2.0001 times the largest M found on a stitch start point. With a
            ' largest M of 30, any remaining triangle with an edge spanning more than 60.003 in X
            ' or in Y is deleted. If no start point has a positive M, the limit stays 0 and every
            ' remaining triangle with any spread in X or Y is deleted.
            For Each segment As SegmentM In _stitches.Stitches
                If maxM < segment.A.M Then
                    maxM = segment.A.M
                End If
            Next
            Dim fudgeFactor As Double = 2.0001     ' increase by this factor
            maxM *= fudgeFactor

            For i = 0 To _triangles.Count - 1
                Dim triangle As DevelopmentTriangle = _triangles(i)
                If Not triangle.IsDeleted() Then ' if a triangle is already deleted don't bother checking for stitch exceedances
                    Dim pt0 As PointM = _points(triangle.p0)
                    Dim pt1 As PointM = _points(triangle.p1)
                    Dim pt2 As PointM = _points(triangle.p2)
                    If System.Math.Abs(pt0.X - pt1.X) > maxM OrElse System.Math.Abs(pt0.Y - pt1.Y) > maxM Then
                        triangle.MarkDeleted()
                    ElseIf System.Math.Abs(pt1.X - pt2.X) > maxM OrElse System.Math.Abs(pt1.Y - pt2.Y) > maxM Then
                        triangle.MarkDeleted()
                    ElseIf System.Math.Abs(pt2.X - pt0.X) > maxM OrElse System.Math.Abs(pt2.Y - pt0.Y) > maxM Then
                        triangle.MarkDeleted()
                    End If
                End If
            Next

            ' explicitly deleted triangles left of stitch lines
            For Each segment As SegmentM In _stitches.Stitches
                ' This runs after the size pruning, on the triangles still standing.
                DeleteTrianglesLeftOfStitchEdge(segment)
            Next
        End If
    End Sub

    ' Multipolygon perimeters require deletion of triangles centered in the part interiors.
    Private Sub MarkBadTrianglesAsDeleted_MultiPart()
        ' Store all the deleted triangle in a stack.
        Dim deletedTrianglesStack As New Stack(Of Integer)

        ' Mark triangles sharing super point as deleted
        ' They are obviously bad triangles
        Dim i As Integer
        ' visited is sized before the flood; no triangles are added after this point, so every
        ' index fits.
        Dim visited As New BitArray(_triangles.Count)
        For i = 0 To _triangles.Count - 1
            Dim triangle As DevelopmentTriangle = _triangles(i)
            If IsSuperPoint(triangle.p0) OrElse IsSuperPoint(triangle.p1) OrElse IsSuperPoint(triangle.p2) Then
                visited.Set(i, True)
                deletedTrianglesStack.Push(i)
                triangle.MarkDeleted()
            End If
        Next


        ' If the perimeter is present, delete all triangles in and connected to the perimeter
        If _perimeter IsNot Nothing AndAlso _perimeter.Count() > 3 Then

            ' This is the heart of multiple interior peninsula polygons
            ' We proceed from triangle to triangle from the superpoint, following adjacent triangle
            ' navigation, and deleting all triangles that we traverse to. We abort movement past
            ' any triangle edge that represents the perimeter. This cleaves the triangle mesh at the
            ' perimeter lines, leaving us with a list of the interior triangles we want to delete, and 
            ' a list of interior triangles we want to retain (marked for deletion), representing a
            ' separate polygon part.
            ' 
            ' The code here just combines the pushes in the deleteStack and the _triangles
            ' perimeter edge test to make it simple for the BitArray visited code to work. 
            Dim MarkTrianglesAsDeleted As Action(Of Integer, Integer, Boolean) = _
                Sub(triIdx As Integer, atIdx As Integer, crossesPerim As Boolean)
                    ' Each triangle is reached once. Crossing a perimeter edge flips the state:
                    ' from a kept triangle the one reached is deleted, and from a deleted one it
                    ' is left unmarked. A plain edge copies the state. Moving inward from the
                    ' super points, the area outside every part is deleted, part interiors are
                    ' kept, holes in a part are deleted and islands in those holes are kept.
                    If atIdx <> -1 AndAlso Not visited(atIdx) Then
                        deletedTrianglesStack.Push(atIdx)
                        visited.Set(atIdx, True)
                        Dim source = _triangles(triIdx)
                        Dim reached = _triangles(atIdx)
                        If crossesPerim Then
                            If Not source.IsDeleted Then
                                reached.MarkDeleted()
                            End If
                        Else
                            If source.IsDeleted Then
                                reached.MarkDeleted()
                            End If
                        End If
                    End If
                End Sub

            ' Start at the various super points computed by AddOctagonPointsAndTriangles() and flood a deleted triangle status
            ' outward until a surface perimeter is reached. Using that information, a final perimeter deletion test can do the
            ' rest.
            While deletedTrianglesStack.Count <> 0
                Dim te As Integer = deletedTrianglesStack.Pop()
                Dim triangle_e As DevelopmentTriangle = _triangles(te)
                MarkTrianglesAsDeleted(te, triangle_e.at0, triangle_e.IsEdge0Perimeter)
                MarkTrianglesAsDeleted(te, triangle_e.at1, triangle_e.IsEdge1Perimeter)
                MarkTrianglesAsDeleted(te, triangle_e.at2, triangle_e.IsEdge2Perimeter)
            End While
        End If

        If _stitches IsNot Nothing Then
            ' this function selectively deletes triangles that cross a stitch
            ' it also deletes triangles that touch in two places.  

            ' Prune DT triangles based on  bounding box tolerance
            ' We NEED to make the tolerance no smaller than the bounding box of the largest edge length
            ' Bounding box is not good enough for skew/angle edges
            Dim maxM As Double = 0.0
            For Each segment As SegmentM In _stitches.Stitches
                If maxM < segment.A.M Then
                    maxM = segment.A.M
                End If
            Next
            Dim fudgeFactor As Double = 2.0001     ' increase by this factor
            maxM *= fudgeFactor

            For i = 0 To _triangles.Count - 1
                Dim triangle As DevelopmentTriangle = _triangles(i)
                If Not triangle.IsDeleted() Then ' if a triangle is already deleted don't bother checking for stitch exceedances
                    Dim pt0 As PointM = _points(triangle.p0)
                    Dim pt1 As PointM = _points(triangle.p1)
                    Dim pt2 As PointM = _points(triangle.p2)
                    If System.Math.Abs(pt0.X - pt1.X) > maxM OrElse System.Math.Abs(pt0.Y - pt1.Y) > maxM Then
                        triangle.MarkDeleted()
                    ElseIf System.Math.Abs(pt1.X - pt2.X) > maxM OrElse System.Math.Abs(pt1.Y - pt2.Y) > maxM Then
                        triangle.MarkDeleted()
                    ElseIf System.Math.Abs(pt2.X - pt0.X) > maxM OrElse System.Math.Abs(pt2.Y - pt0.Y) > maxM Then
                        triangle.MarkDeleted()
                    End If
                End If
            Next

            ' explicitly deleted triangles left of stitch lines
            For Each segment As SegmentM In _stitches.Stitches
                DeleteTrianglesLeftOfStitchEdge(segment)
            Next
        End If
    End Sub

#End Region

#Region "Debug/trace support fcns"

    ''' <summary>
    ''' Write the input points in to the immediate window in a code block that the programmer can use to generate the identical
    ''' breaklines, perimeter, and stitches, so that Tins computed with the identical input can be readily compared.
    ''' </summary>
    Public Sub WriteInputDataToImmediateWindow()
        ' Breaklines and stitches are cleared when ComputeTIN finishes, so if this is called
        ' afterwards it writes only the perimeter.
        If _perimeter IsNot Nothing Then
            Dim perimPoints = New PointMs()
            _perimeter.CopyTo(perimPoints)
            perimPoints.WriteToImmediateWindowAsPointMsCode("perimeter")
        End If

        If _breaklines IsNot Nothing Then
            For Each bkline As Polyline In _breaklines
                Dim breaklinePoints As New PointMs()
                bkline.CopyTo(breaklinePoints)
                breaklinePoints.WriteToImmediateWindowAsPointMsCode("breakline")
            Next
        End If

        If _stitches IsNot Nothing Then
            For Each stitch As SegmentM In _stitches.Stitches
                stitch.ToImmediateWindow()
            Next
        End If
    End Sub

#End Region

End Class
