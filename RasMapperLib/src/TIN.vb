' Holds a triangulated surface built on the inherited point list. Each triangle names three point
' indices, and the point list supplies X, Y, Z and M. Every constructor copies the points and
' triangles and then runs ComputeConnectivityAndEdges, which fills each triangle's neighbour links
' and the list of unique edges that the edge accessors and adjacency tests read. Per-triangle
' queries (bounds, area, contour pieces, aspect ratio) look the points up through the triangle's
' indices. The Laplace solver builds a sparse system from the same triangles to fill missing
' vertex values and returns a new TIN. Location queries go through a triangle spatial index that
' is built once under a lock and then serves point sampling, profiles and rasterizing.
Imports System.Drawing

Public Class TIN
    Inherits Points

    ''' <summary>
    ''' Unique undirected edges as pairs of point indices, each kept once in the direction of the
    ''' first triangle that used it. It stays an empty array until ComputeConnectivityAndEdges fills
    ''' it, so EdgeCount is 0 for a TIN with no points or no triangles.
    ''' </summary>
    Private _edge() As edgeStruct = New edgeStruct() {}
    ''' <summary>
    ''' Triangles as three point indices into the inherited point list, plus the neighbouring
    ''' triangle across each edge (-1 where there is none). Every vertex index must be below the
    ''' point count, or the lookups that index _pt fail.
    ''' </summary>
    Private _triangle() As TinHelpers.TriangleStruct
    ''' <summary>
    ''' True while the last SpatialSelect(Point) found a triangle containing the point.
    ''' </summary>
    Private _selected As Boolean

    ''' <summary>
    ''' The base's point list under the name the TIN code reads; Z and M are taken from the same
    ''' points. _z and _m are new arrays, for the code that copies or hands on all values at once.
    ''' </summary>
    Private ReadOnly Property _pt As IList(Of PointM)
        Get
            ' Returns the very list held in _pointM, so a write made through either name is seen
            ' through both.
            Return _pointM
        End Get
    End Property
    Private ReadOnly Property _z As Double()
        Get
            ' Builds a new array on every read, so the Laplace methods read it once and copy that
            ' array rather than indexing _z repeatedly.
            Return _pointM.Select(Function(p) p.Z).ToArray()
        End Get
    End Property
    Private ReadOnly Property _m As Double()
        Get
            Return _pointM.Select(Function(p) p.M).ToArray()
        End Get
    End Property

    ''' <summary>
    ''' Copies of the points with Z and M replaced by z and m where these are given (Nothing keeps
    ''' the points' own values).
    ''' </summary>
    Private Shared Function WithZM(pts As IList(Of PointM), z() As Double, m() As Double) As PointMs
        ' z and m, when given, are indexed by point position and need at least pts.Count entries.
        ' The output keeps the order of pts, so triangle vertex indices still refer to the same
        ' points.
        Dim result As New PointMs()
        For i As Integer = 0 To pts.Count - 1
            Dim p As PointM = pts(i)
            If z IsNot Nothing Then p.Z = z(i)
            If m IsNot Nothing Then p.M = m(i)
            result.Add(p)
        Next
        Return result
    End Function
    ''' <summary>
    ''' Index of the triangle found by the last successful SpatialSelect(Point). A search that finds
    ''' nothing leaves it as it was and only clears _selected.
    ''' </summary>
    Private _selectedTriangle As Integer
    ''' <summary>
    ''' Outcome of the most recent SolveLaplaceValues run. After SolveLaplaceZM it holds the result
    ''' of the M solve whenever the Z solve succeeded.
    ''' </summary>
    Private _laplaceConvergence As SparseSolver.enumConvergenceResult
    ''' <summary>
    ''' NaN means not yet summed. Area fills it on the first read and returns the stored total from
    ''' then on.
    ''' </summary>
    Private _area As Double = Double.NaN
    ''' <summary>
    ''' Names of the four attribute columns, handed out by ColumnName.
    ''' </summary>
    Public Const sArea As String = "Area"
    Public Const sPoints As String = "Points"
    Public Const sEdges As String = "Edges"
    Public Const sTriangles As String = "Triangles"

    ''' <summary>
    ''' Two point indices of one edge, in the order the first triangle using it listed them.
    ''' </summary>
    Public Structure edgeStruct
        Public p0 As Integer
        Public p1 As Integer
        Public Sub AssignPts(ByVal pt0 As Integer, ByVal pt1 As Integer)
            p0 = pt0
            p1 = pt1
        End Sub
    End Structure 'edgeStruct

    ''' <summary>
    ''' Triangle by point indices p0, p1 and p2, with at0, at1 and at2 the neighbouring triangle
    ''' across edge 0 (p0-p1), edge 1 (p1-p2) and edge 2 (p2-p0); -1 marks no neighbour. In the
    ''' members below, an edge or vertex number outside 0..2 falls through to edge 2 or vertex p2.
    ''' </summary>
    Public Structure TriangleStruct
        Public Sub AssignPoints(ByVal pt0 As Integer, ByVal pt1 As Integer, ByVal pt2 As Integer)
            p0 = pt0
            p1 = pt1
            p2 = pt2
            ' New vertices invalidate any earlier neighbours, so all three links are reset to
            ' none.
            at0 = -1
            at1 = -1
            at2 = -1
        End Sub

        Public p0 As Integer

        ''' <summary>
        ''' The match is unordered: (p1, p0) gives 0 just as (p0, p1) does. Any pair that is neither
        ''' edge 0 nor edge 1 gives 2, including points that are not in the triangle.
        ''' </summary>
        Public Function GetEdge(ByVal pt0 As Integer, ByVal pt1 As Integer) As Integer
            If (((pt0 = p0) And (pt1 = p1)) _
                    OrElse ((pt0 = p1) And (pt1 = p0))) Then
                Return 0
            ElseIf (((pt0 = p1) And (pt1 = p2)) _
                    OrElse ((pt0 = p2) And (pt1 = p1))) Then
                Return 1
            Else
                Return 2
            End If
        End Function 'GetEdge

        Public Function EdgePoint0(ByVal e012 As Integer) As Integer
            If (e012 = 0) Then
                Return p0
            ElseIf (e012 = 1) Then
                Return p1
            Else
                Return p2
            End If
        End Function 'EdgePoint0

        ''' <summary>
        ''' Together with EdgePoint0 this walks the edges around the triangle as
        ''' p0-&gt;p1-&gt;p2-&gt;p0; edge 2, for example, runs from p2 to p0.
        ''' </summary>
        Public Function EdgePoint1(ByVal e012 As Integer) As Integer
            If (e012 = 0) Then
                Return p1
            ElseIf (e012 = 1) Then
                Return p2
            Else
                Return p0
            End If
        End Function 'EdgePoint1

        ''' <summary>
        ''' p012 is compared as a number after late-bound conversion, and anything other than 0 or 1
        ''' yields p2.
        ''' </summary>
        Public Function Point(ByVal p012 As Object) As Integer
            If (p012 = 0) Then
                Return p0
            ElseIf (p012 = 1) Then
                Return p1
            Else
                Return p2
            End If
        End Function 'Point

        Public p1 As Integer

        ''' <summary>
        ''' Returns the first vertex that equals neither argument. For triangle (4, 7, 9),
        ''' ThirdPoint(7, 9) is 4 and ThirdPoint(9, 4) is 7. When both arguments are the same index,
        ''' the first other vertex is returned.
        ''' </summary>
        Public Function ThirdPoint(ByVal firstPoint As Integer, ByVal secondPoint As Integer) As Integer
            If ((p0 <> firstPoint) AndAlso (p0 <> secondPoint)) Then
                Return p0
            ElseIf ((p1 <> firstPoint) AndAlso (p1 <> secondPoint)) Then
                Return p1
            Else
                Return p2
            End If
        End Function 'ThirdPoint

        Public p2 As Integer

        ''' <summary>
        ''' Orders the vertices by v read at their point indices, and returns point indices rather
        ''' than values. Ties go to the first branch that holds, so equal values keep the order p0,
        ''' p1, p2. Example: v(p0)=5, v(p1)=2, v(p2)=3 fails the first three tests and matches the
        ''' fourth, giving min=p1, mid=p2, max=p0. If any of the three values is NaN, every
        ''' comparison fails and the last branch (p2, p1, p0) is taken.
        ''' </summary>
        Public Sub MinMidMaxV(ByVal v() As Double, ByRef min As Integer, ByRef mid As Integer, ByRef max As Integer)
            Dim z0 As Double = v(p0)
            Dim z1 As Double = v(p1)
            Dim z2 As Double = v(p2)
            If ((z0 <= z1) AndAlso (z1 <= z2)) Then
                min = p0
                mid = p1
                max = p2
            ElseIf ((z0 <= z2) AndAlso (z2 <= z1)) Then
                min = p0
                mid = p2
                max = p1
            ElseIf ((z1 <= z0) AndAlso (z0 <= z2)) Then
                min = p1
                mid = p0
                max = p2
            ElseIf ((z1 <= z2) AndAlso (z2 <= z0)) Then
                min = p1
                mid = p2
                max = p0
            ElseIf ((z2 <= z0) AndAlso (z0 <= z1)) Then
                min = p2
                mid = p0
                max = p1
            Else
                min = p2
                mid = p1
                max = p0
            End If
        End Sub 'MinMidMaxV

        ''' <summary>
        ''' Default property, so tri(e012) is True when a neighbour has been recorded across that
        ''' edge.
        ''' </summary>
        Default Public ReadOnly Property AdjacentTriangleExists(ByVal e012 As Integer) As Boolean
            Get
                If (e012 = 0) Then
                    Return (at0 >= 0)
                ElseIf (e012 = 1) Then
                    Return (at1 >= 0)
                Else
                    Return (at2 >= 0)
                End If
            End Get
        End Property

        Public at0 As Integer

        Public ReadOnly Property AdjacentTriangle(ByVal e012 As Integer) As Integer
            Get
                If (e012 = 0) Then
                    Return at0
                ElseIf (e012 = 1) Then
                    Return at1
                Else
                    Return at2
                End If
            End Get
        End Property


        ''' <summary>
        ''' Finds the edge by its two end points in either order. Any other pair reads or writes
        ''' at2.
        ''' </summary>
        Public Property AdjacentTriangle(ByVal firstpoint As Integer, ByVal secondPoint As Integer) As Integer
            Get
                If (((p0 = firstpoint) And (p1 = secondPoint)) _
                        OrElse ((p1 = firstpoint) And (p0 = secondPoint))) Then
                    Return at0
                ElseIf (((p1 = firstpoint) And (p2 = secondPoint)) _
                        OrElse ((p2 = firstpoint) And (p1 = secondPoint))) Then
                    Return at1
                Else
                    Return at2
                End If
            End Get
            Set(ByVal Value As Integer)
                If (((p0 = firstpoint) And (p1 = secondPoint)) _
                        OrElse ((p1 = firstpoint) And (p0 = secondPoint))) Then
                    at0 = Value
                ElseIf (((p1 = firstpoint) And (p2 = secondPoint)) _
                        OrElse ((p2 = firstpoint) And (p1 = secondPoint))) Then
                    at1 = Value
                Else
                    at2 = Value
                End If
            End Set
        End Property

        Public at1 As Integer

        Public at2 As Integer

        ''' <summary>
        ''' The normal (A, B, C) is the cross product of the edges p0-&gt;p1 and p0-&gt;p2, and D
        ''' puts the plane through p0. E..H repeat this with M in place of Z, so G equals C whenever
        ''' they are set. Example: points (0,0,z=0), (1,0,z=1) and (0,1,z=2) give A=-1, B=-2, C=1,
        ''' D=0, so Z(x, y) = x + 2y, which returns 1 at (1,0) and 2 at (0,1). When p0's M is NaN,
        ''' E..H stay 0 and M(x, y) returns 0.
        ''' </summary>
        Public Function PlaneCoeffients(ByVal TIN As TIN) As Plane
            Dim x1 As Double = TIN.X(p0)
            Dim y1 As Double = TIN.Y(p0)
            Dim z1 As Double = TIN.Z(p0)
            Dim m1 As Double = TIN.M(p0)
            Dim x2 As Double = TIN.X(p1)
            Dim y2 As Double = TIN.Y(p1)
            Dim z2 As Double = TIN.Z(p1)
            Dim m2 As Double = TIN.M(p1)
            Dim x3 As Double = TIN.X(p2)
            Dim y3 As Double = TIN.Y(p2)
            Dim z3 As Double = TIN.Z(p2)
            Dim m3 As Double = TIN.M(p2)
            Dim x2x1 As Double = x2 - x1
            Dim y2y1 As Double = y2 - y1
            Dim z2z1 As Double = z2 - z1
            Dim m2m1 As Double = m2 - m1
            Dim x3x1 As Double = x3 - x1
            Dim y3y1 As Double = y3 - y1
            Dim z3z1 As Double = z3 - z1
            Dim m3m1 As Double = m3 - m1
            Dim p As Plane
            p.A = y2y1 * z3z1 - z2z1 * y3y1
            p.B = z2z1 * x3x1 - x2x1 * z3z1
            p.C = x2x1 * y3y1 - y2y1 * x3x1
            p.D = -p.A * x1 - p.B * y1 - p.C * z1
            If (Not Double.IsNaN(m1)) Then
                p.E = y2y1 * m3m1 - m2m1 * y3y1
                p.F = m2m1 * x3x1 - x2x1 * m3m1
                p.G = x2x1 * y3y1 - y2y1 * x3x1
                p.H = -p.E * x1 - p.F * y1 - p.G * m1
            End If
            Return p
        End Function 'PlaneCoeffients
    End Structure 'TriangleStruct

    ''' <summary>
    ''' The plane A x + B y + C z + D = 0 for Z and the plane E x + F y + G m + H = 0 for M, both as
    ''' filled by PlaneCoeffients.
    ''' </summary>
    Public Structure Plane
        Public A As Double
        Public B As Double
        Public C As Double
        Public D As Double
        Public E As Double
        Public F As Double
        Public G As Double
        Public H As Double
        ''' <summary>
        ''' Solves the plane equation for z. C is 0 when the triangle's points are collinear in
        ''' plan, and then 0 is returned instead of dividing by zero.
        ''' </summary>
        Public Function Z(ByVal X As Double, ByVal y As Double) As Double
            If (C = 0) Then
                Return 0
            Else
                Return (-D - (A * X) - (B * y)) / C
            End If
        End Function
        ''' <summary>
        ''' Same as Z but for M, using G. It also returns 0 when PlaneCoeffients left E..H at zero
        ''' because p0's M was NaN.
        ''' </summary>
        Public Function M(ByVal X As Double, ByVal y As Double) As Double
            If (G = 0) Then
                Return 0
            Else
                Return (-H - (E * X) - (F * y)) / G
            End If
        End Function
    End Structure
    ''' <summary>
    ''' The points take their Z from z and keep their own M; then adjacency and edges are rebuilt.
    ''' Any neighbour links already in the passed triangles are cleared and recomputed.
    ''' </summary>
    Public Sub New(ByVal pt As IList(Of PointM), ByVal z() As Double, ByVal triangle() As TinHelpers.TriangleStruct)
        'create a TIN to contain triangles, persist points
        MyBase.New(WithZM(pt, z, Nothing))
        ReDim _triangle(Triangle.Count - 1)
        Array.Copy(triangle, _triangle, Triangle.Count)
        ComputeConnectivityAndEdges()
    End Sub 'New

    ''' <summary>
    ''' As above, but M is replaced from m as well. z or m may be Nothing to keep the points' own
    ''' values.
    ''' </summary>
    Public Sub New(ByVal pt As IList(Of PointM), ByVal z() As Double, ByVal m() As Double, ByVal triangle() As TinHelpers.TriangleStruct)
        'create a TIN to contain triangles persist points
        MyBase.New(WithZM(pt, z, m))
        ReDim _triangle(Triangle.Count - 1)
        Array.Copy(triangle, _triangle, Triangle.Count)
        ComputeConnectivityAndEdges()
    End Sub 'New

    ''' <summary>
    ''' Point i of the TIN is array element startIndex + i, so triangle vertex indices must be
    ''' counted from startIndex. All four arrays must cover startIndex to startIndex + count - 1.
    ''' </summary>
    Public Sub New(ByVal startIndex As Integer, ByVal count As Integer, _
            ByVal x() As Double, ByVal y() As Double, ByVal z() As Double, ByVal m() As Double, _
            ByVal triangle() As TinHelpers.TriangleStruct)
        'create a TIN to contain triangles
        MyBase.New(Enumerable.Range(startIndex, count).Select(Function(i) New PointM(x(i), y(i), z(i), m(i))).ToList())
        ReDim _triangle(Triangle.Count - 1)
        Array.Copy(triangle, _triangle, Triangle.Count)
        ComputeConnectivityAndEdges()
    End Sub 'New

    ''' <summary>
    ''' The points are copied; triangle adjacency and the edge list are rebuilt from the triangles.
    ''' </summary>
    Public Sub New(ByVal points As IList(Of PointM), ByVal triangle() As TinHelpers.TriangleStruct)
        MyBase.New(points)
        ReDim _triangle(triangle.Count - 1)
        Array.Copy(triangle, _triangle, triangle.Count)
        ComputeConnectivityAndEdges()
    End Sub

    ''' <summary>
    ''' Each Point becomes a PointM with the same X, Y, Z and M.
    ''' </summary>
    Public Sub New(ByVal points() As Point, ByVal triangle() As TinHelpers.TriangleStruct)
        'create a TIN to contain triangles
        MyBase.New(points.Select(Function(p) New PointM(p.X, p.Y, p.Z, p.M)).ToList())
        ReDim _triangle(Triangle.Count - 1)
        Array.Copy(triangle, _triangle, Triangle.Count)
        ComputeConnectivityAndEdges()
    End Sub 'New

    ''' <summary>
    ''' Only the first ptCount points and the first triangleCount triangles are used, so oversized
    ''' work arrays can be passed. A triangleCount of 0 gives an empty triangle array, and the edge
    ''' list then stays empty.
    ''' </summary>
    Public Sub New(ByVal ptCount As Integer, ByVal pt() As PointM, ByVal triangleCount As Integer, ByVal triangle() As TinHelpers.TriangleStruct)
        MyBase.New(pt.Take(ptCount).ToList())
        ReDim _triangle(triangleCount - 1)
        Array.Copy(triangle, _triangle, triangleCount)
        ComputeConnectivityAndEdges()
    End Sub 'New

    ''' <summary>
    ''' Rebuilds at0..at2 for every triangle and the list of unique edges. Each point keeps the
    ''' points it shares an edge with and, in a parallel list, the triangle that first produced that
    ''' edge. A later triangle on the same edge therefore finds its neighbour with one lookup. _edge
    ''' is left empty when there are no points or no triangles.
    ''' </summary>
    Private Sub ComputeConnectivityAndEdges()
        If ((_pt.Count > 0) And (_triangle.Count > 0)) Then
            Dim indexE As Integer = 0
            ' Each triangle adds at most three new edges, so 3 x triangles + 1 slots always
            ' suffice. The array is trimmed to the real count at the end.
            ReDim _edge(_triangle.Count * 3)
            ' pt0Pt1(i) lists the points already joined to point i by an edge. pt0Pt1Tri(i) holds,
            ' at the same position, the triangle that first produced that edge. Both ends of a new
            ' edge get an entry, so a later triangle finds the edge whichever end it starts from.
            Dim pt0Pt1(_pt.Count - 1) As List(Of Integer)
            Dim pt0Pt1Tri(_pt.Count - 1) As List(Of Integer)
            For iPt0 As Integer = 0 To _pt.Count - 1
                pt0Pt1(iPt0) = New List(Of Integer)
                pt0Pt1Tri(iPt0) = New List(Of Integer)
            Next
            ' Adjacency left over from any earlier run is cleared, so stale links cannot survive a
            ' rebuild.
            For iT1 As Integer = 0 To _triangle.Count - 1
                'no triangle has yet been set to an adjacent triangle
                With _triangle(iT1)
                    .at0 = -1
                    .at1 = -1
                    .at2 = -1
                End With
            Next iT1
            'search for triangles that share an edge, initialization
            For iT1a As Integer = 0 To _triangle.Count - 1
                'test each edge for commonality with each other triangle
                For e012 As Integer = 0 To 2
                    Dim pt0 As Integer = _triangle(iT1a).EdgePoint0(e012)
                    Dim pt1 As Integer = _triangle(iT1a).EdgePoint1(e012)
                    ' Example: triangle 0 = (0, 1, 2) adds edges 0-1, 1-2 and 2-0, leaving
                    ' pt0Pt1(2) = [1, 0] and pt0Pt1Tri(2) = [0, 0]. Triangle 1, with edges 2-1,
                    ' 1-3 and 3-2, then finds 1 at position 0 of pt0Pt1(2), so iT1b = 0 and
                    ' triangles 0 and 1 are linked across 1-2. Its edges 1-3 and 3-2 are new, for
                    ' five edges in all.
                    Dim iPt1 As Integer = pt0Pt1(pt0).IndexOf(pt1)
                    If (iPt1 = -1) Then
                        _edge(indexE).p0 = pt0
                        _edge(indexE).p1 = pt1
                        indexE += 1
                        pt0Pt1(pt0).Add(pt1)
                        pt0Pt1(pt1).Add(pt0)
                        pt0Pt1Tri(pt0).Add(iT1a)
                        pt0Pt1Tri(pt1).Add(iT1a)
                    Else
                        ' Links both triangles through the point-pair setter, so each records the
                        ' other on the edge made of pt0 and pt1.
                        Dim iT1b As Integer = pt0Pt1Tri(pt0)(iPt1)
                        _triangle(iT1a).AdjacentTriangle(pt0, pt1) = iT1b
                        _triangle(iT1b).AdjacentTriangle(pt0, pt1) = iT1a
                    End If
                Next e012 'for each arc in a triangle
            Next iT1a 'for each triangle
            ' Trims _edge to the number of unique edges found.
            ReDim Preserve _edge(indexE - 1)
        End If 'any points and triangles
    End Sub 'ComputeConnectivityAndEdges

    Private Function PointInTriangle(ByVal point As Point, ByVal t As Integer) As Boolean
        Return PointInTriangle(point.X, point.Y, _triangle(t).p0, _triangle(t).p1, _triangle(t).p2)
    End Function  'PointInTriangle

    Private Function PointInTriangle(ByVal pt As PointM, ByVal t As Integer) As Boolean
        Return PointInTriangle(pt.X, pt.Y, _triangle(t).p0, _triangle(t).p1, _triangle(t).p2)
    End Function  'PointInTriangle

    Private Function PointInTriangle(ByVal pt As PointM, ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer) As Boolean
        Return PointInTriangle(pt.X, pt.Y, p0, p1, p2)
    End Function  'PointInTriangle

    ''' <summary>
    ''' Barycentric test: u and v are the weights of the edges p0-&gt;p1 and p0-&gt;p2 that reach
    ''' the point from p0. The tests are strict, so a point on an edge or vertex gives False. A
    ''' triangle whose points are collinear also gives False, because the zero denominator makes u
    ''' and v infinite or NaN and the comparisons fail. Example: for triangle (0,0), (1,0), (0,1),
    ''' point (0.25, 0.25) gives u = v = 0.25 with sum 0.5, so True; point (0.5, 0.5) gives a sum of
    ''' exactly 1 and False.
    ''' </summary>
    Private Function PointInTriangle(ByVal ptx As Double, ByVal pty As Double, _
                ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer) As Boolean
        Dim u0 As Double = _pt(p1).X - _pt(p0).X
        Dim v0 As Double = _pt(p1).Y - _pt(p0).Y
        Dim u1 As Double = _pt(p2).X - _pt(p0).X
        Dim v1 As Double = _pt(p2).Y - _pt(p0).Y
        Dim u2 As Double = ptx - _pt(p0).X
        Dim v2 As Double = pty - _pt(p0).Y
        Dim dot00 As Double = (u0 * u0) + (v0 * v0)
        Dim dot01 As Double = (u0 * u1) + (v0 * v1)
        Dim dot02 As Double = (u0 * u2) + (v0 * v2)
        Dim dot11 As Double = (u1 * u1) + (v1 * v1)
        Dim dot12 As Double = (u1 * u2) + (v1 * v2)
        Dim invDenom As Double = 1.0 / ((dot00 * dot11) - (dot01 * dot01))
        Dim u As Double = ((dot11 * dot02) - (dot01 * dot12)) * invDenom
        Dim v As Double = ((dot00 * dot12) - (dot01 * dot02)) * invDenom
        If (Not (u > 0.0) OrElse Not (v > 0.0) OrElse Not ((u + v) < 1.0)) Then
            Return False
        Else
            Return True
        End If
    End Function 'PointInTriangle

    Public Function TriangleCount() As Integer
        Return _triangle.Count
    End Function

    ''' <summary>
    ''' The centroid in plan: the mean of the three vertices' X and Y.
    ''' </summary>
    Public Function TriangleCenter(ByVal t As Integer) As Point
        Dim x As Double = (_pt(_triangle(t).p0).X _
                + _pt(_triangle(t).p1).X _
                + _pt(_triangle(t).p2).X) / 3.0
        Dim y As Double = (_pt(_triangle(t).p0).Y _
                + _pt(_triangle(t).p1).Y _
                + _pt(_triangle(t).p2).Y) / 3.0
        Return New Point(x, y)
    End Function

    ''' <summary>
    ''' Bounds of triangle t's vertices. TriangleExtent combines the four X and Y bounds.
    ''' </summary>
    Public Function TriangleMaxX(ByVal t As Integer) As Double
        Return Utility.Math.Max3(_pt(_triangle(t).p0).X, _pt(_triangle(t).p1).X, _pt(_triangle(t).p2).X)
    End Function

    Public Function TriangleMinX(ByVal t As Integer) As Double
        Return Utility.Math.Min3(_pt(_triangle(t).p0).X, _pt(_triangle(t).p1).X, _pt(_triangle(t).p2).X)
    End Function

    Public Function TriangleMaxY(ByVal t As Integer) As Double
        Return Utility.Math.Max3(_pt(_triangle(t).p0).Y, _pt(_triangle(t).p1).Y, _pt(_triangle(t).p2).Y)
    End Function

    Public Function TriangleMinY(ByVal t As Integer) As Double
        Return Utility.Math.Min3(_pt(_triangle(t).p0).Y, _pt(_triangle(t).p1).Y, _pt(_triangle(t).p2).Y)
    End Function

    Public Function TriangleMaxZ(ByVal t As Integer) As Double
        Return Utility.Math.Max3(_pointM(_triangle(t).p0).Z, _pointM(_triangle(t).p1).Z, _pointM(_triangle(t).p2).Z)
    End Function

    Public Function TriangleMinZ(ByVal t As Integer) As Double
        Return Utility.Math.Min3(_pointM(_triangle(t).p0).Z, _pointM(_triangle(t).p1).Z, _pointM(_triangle(t).p2).Z)
    End Function

    Public Function TriangleMidZ(ByVal t As Integer) As Double
        Return Utility.Math.Mid3(_pointM(_triangle(t).p0).Z, _pointM(_triangle(t).p1).Z, _pointM(_triangle(t).p2).Z)
    End Function

    Public Sub TriangleMinMidMaxZ(ByVal t As Integer, ByRef min As Double, ByRef mid As Double, ByRef max As Double)
        Dim pt_min, pt_mid, pt_max As Integer
        _triangle(t).MinMidMaxV(_pointM(_triangle(t).p0).Z, _pointM(_triangle(t).p1).Z, _pointM(_triangle(t).p2).Z, pt_min, pt_mid, pt_max)
        min = _pointM(pt_min).Z
        mid = _pointM(pt_mid).Z
        max = _pointM(pt_max).Z
    End Sub

    Public Sub TriangleMinMidMaxM(ByVal t As Integer, ByRef min As Double, ByRef mid As Double, ByRef max As Double)
        Dim pt_min, pt_mid, pt_max As Integer
        _triangle(t).MinMidMaxV(_pointM(_triangle(t).p0).M, _pointM(_triangle(t).p1).M, _pointM(_triangle(t).p2).M, pt_min, pt_mid, pt_max)
        min = _pointM(pt_min).M
        mid = _pointM(pt_mid).M
        max = _pointM(pt_max).M
    End Sub


    Public Function TrianglePlane(ByVal t As Integer) As PlaneM
        Return _triangle(t).PlaneCoeffients(Me)
    End Function

    Public Function TriangleEdgeSegment(ByVal t As Integer, ByVal e012 As Integer) As Segment
        Dim p0 As Integer = _triangle(t).EdgePoint0(e012)
        Dim p1 As Integer = _triangle(t).EdgePoint1(e012)
        Dim s As New Segment
        s.Assign(_pt(p0), _pt(p1))
        Return s
    End Function 'TriangleEdgeSegment

    Public Sub TriangleXYs(ByVal t As Integer, _
            ByRef x0 As Double, ByRef y0 As Double, _
            ByRef x1 As Double, ByRef y1 As Double, _
            ByRef x2 As Double, ByRef y2 As Double)
        x0 = _pt(_triangle(t).p0).X
        y0 = _pt(_triangle(t).p0).Y
        x1 = _pt(_triangle(t).p1).X
        y1 = _pt(_triangle(t).p1).Y
        x2 = _pt(_triangle(t).p2).X
        y2 = _pt(_triangle(t).p2).Y
    End Sub

    ''' <summary>
    ''' Plan area of triangle t; Z plays no part.
    ''' </summary>
    Public Function TriangleArea(ByVal t As Integer) As Double
        Dim iP0 As Integer = _triangle(t).p0
        Dim iP1 As Integer = _triangle(t).p1
        Dim iP2 As Integer = _triangle(t).p2
        Return TriangleArea(_pt(iP0).X, _pt(iP0).Y, _pt(iP1).X, _pt(iP1).Y, _pt(iP2).X, _pt(iP2).Y)
    End Function

    ''' <summary>
    ''' Trapezoid (shoelace) sum around the ring a-&gt;b-&gt;c-&gt;a. Subtracting twice MinY from
    ''' each pair of Ys shifts every trapezoid by the same amount, which cancels around a closed
    ''' ring, so the area does not depend on MinY. Example with MinY = 0: (0,0), (2,0), (0,2) give 0
    ''' - 4 + 0 = -4, and |-4 x 0.5| = 2. Abs makes the result independent of vertex order.
    ''' </summary>
    Private Function TriangleArea(ByVal ax As Double, ByVal ay As Double, ByVal bx As Double, ByVal by As Double, _
        ByVal cx As Double, ByVal cy As Double) As Double
        Dim area As Double = 0
        Dim twiceMinY As Double = (MinY * 2.0)
        area += ((by + ay) - twiceMinY) * (bx - ax)
        area += ((cy + by) - twiceMinY) * (cx - bx)
        area += ((ay + cy) - twiceMinY) * (ax - cx)
        Return Math.Abs(area * 0.5)
    End Function

    ''' <summary>
    ''' ptsCount is reset to 0. Each edge for which ParametricFractions accepts its end Zs with
    ''' rangeHi and rangeLo adds two points, at fractions f1 and f2 along it, so pts must have room
    ''' for six. The points are then taken as a ring in the order found. Its area uses the same
    ''' shifted trapezoid sum as TriangleArea, closing from the last point back to the first.
    ''' </summary>
    Public Function TriangleContourArea(ByVal t As Integer, ByVal rangeHi As Double, ByVal rangeLo As Double, ByRef ptsCount As Integer, ByVal pts() As PointM) As Double
        'returns the area of the contour polygon
        'sets number of points (ptsCount) and returns those vertices (pts)
        ptsCount = 0
        For e012 As Integer = 0 To 2
            Dim p0 As Integer = _triangle(t).EdgePoint0(e012)
            Dim p1 As Integer = _triangle(t).EdgePoint1(e012)
            Dim f1, f2 As Double
            If (Utility.Math.ParametricFractions(_pointM(p0).Z, _pointM(p1).Z, rangeHi, rangeLo, f1, f2) = True) Then
                Dim s As Segment
                s.A.X = _pt(p0).X
                s.A.Y = _pt(p0).Y
                s.B.X = _pt(p1).X
                s.B.Y = _pt(p1).Y
                pts(ptsCount) = s.PtAtFraction(f1)
                ptsCount += 1
                pts(ptsCount) = s.PtAtFraction(f2)
                ptsCount += 1
            End If
        Next e012
        Dim area As Double = 0
        Dim i0 As Integer
        Dim twiceMinY As Double = (MinY * 2.0)
        For i1 As Integer = 0 To ptsCount - 1
            If (i1 = 0) Then
                i0 = ptsCount - 1
            Else
                i0 = i1 - 1
            End If
            Dim dx As Double = pts(i1).X - pts(i0).X
            ' A step with no change in X adds nothing to the trapezoid sum, so skipping it leaves
            ' the area unchanged.
            If (dx <> 0) Then
                area += ((pts(i1).Y + pts(i0).Y - twiceMinY) * dx)
            End If
        Next i1
        Return Math.Abs(area * 0.5)
    End Function

    Public Function Triangle(ByVal t As Integer) As TinHelpers.TriangleStruct
        Return _triangle(t)
    End Function

    ''' <summary>
    ''' Ratio of the longest edge to the height of the opposite vertex above it. An equilateral
    ''' triangle gives 2/sqrt(3), about 1.155, and thinner triangles give larger values.
    ''' </summary>
    Public Function TriangleAspectRatio(ByVal t As Integer) As Double
        Return TriangleAspectRatio(_triangle(t).p0, _triangle(t).p1, _triangle(t).p2)
    End Function
    Public Function TriangleAspectRatio(ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer) As Double
        Dim p01 As Double = _pt(p0).DistanceTo(_pt(p1))
        Dim p12 As Double = _pt(p1).DistanceTo(_pt(p2))
        Dim p20 As Double = _pt(p2).DistanceTo(_pt(p0))
        Dim longEdge As Double
        Dim apex As Integer
        Dim s As Segment
        ' The comparisons are strict. When no edge is strictly longer than both others, edge p2-p0
        ' with apex p1 is used.
        If ((p01 > p12) AndAlso (p01 > p20)) Then
            apex = p2
            s.Assign(_pt(p0), _pt(p1))
            longEdge = p01
        ElseIf ((p12 > p01) AndAlso (p12 > p20)) Then
            apex = p0
            s.Assign(_pt(p1), _pt(p2))
            longEdge = p12
        Else
            apex = p1
            s.Assign(_pt(p2), _pt(p0))
            longEdge = p20
        End If 'choose longest edge and its opposite apex
        Dim height As Double = s.DistanceToPoint(_pt(apex).X, _pt(apex).Y)
        ' Zero height means the three points are collinear, and Double.MaxValue is returned
        ' instead of dividing by zero.
        If (height = 0) Then
            Return Double.MaxValue
        Else
            Return longEdge / height
        End If
    End Function 'TriangleAspectRatio

    Public Function EdgeCount() As Integer
        Return _edge.Count
    End Function

    ''' <summary>
    ''' Edge e of the unique edge list, where e runs from 0 to EdgeCount - 1.
    ''' </summary>
    Public Function EdgePoint0(ByVal e As Integer) As Integer
        Return _edge(e).p0
    End Function

    Public Function EdgePoint1(ByVal e As Integer) As Integer
        Return _edge(e).p1
    End Function

    ''' <summary>
    ''' Sum of the triangles' plan areas, computed on the first read and cached in _area.
    ''' </summary>
    Public ReadOnly Property Area() As Double
        Get
            If (Double.IsNaN(_area) = True) Then
                'accumulate area of triangulation
                _area = 0
                For t As Integer = 0 To _triangle.Count - 1
                    _area += TriangleArea(t)
                Next
            End If
            Return _area
        End Get
    End Property

    Public Function Transform(ByVal transformer As Transform) As Feature
        Return Nothing
    End Function 'Transform()

    ''' <summary>
    ''' Selects the first triangle, in triangle order, whose interior strictly contains the point,
    ''' so a point on an edge selects nothing. Returns True when the selected flag or the selected
    ''' triangle changed, so a repeated click on the same triangle returns False.
    ''' </summary>
    Public Overloads Function SpatialSelect(ByVal point As Point, ByVal nearDistance As Double) As Boolean
        Dim priorSelected As Boolean = _selected
        _selected = False
        Dim priorSelectedTriangle As Integer = _selectedTriangle
        'test each triangle for containing the point
        For t As Integer = 0 To _triangle.Count - 1
            If (PointInTriangle(point, t) = True) Then
                _selectedTriangle = t
                _selected = True
                Exit For
            End If 'in current triangle
        Next t 'for each triangle
        ' When no triangle is found, _selectedTriangle keeps its old value, so a change from
        ' selected to unselected is detected through _selected.
        If ((priorSelected = _selected) And (priorSelectedTriangle = _selectedTriangle)) Then
            Return False
        Else
            Return True
        End If
    End Function 'SpatialSelect(Point)

    Public Overloads Overrides Function SpatialSelect(ByVal extent As Extent) As Boolean
        Return MyBase.SpatialSelect(extent)
    End Function 'SpatialSelect(Extent)

    Public Overrides Function ToString() As String
        Return "TIN" & PointLabel(HasZ, HasM)
    End Function 'ToString

    ''' <summary>
    ''' Four attribute columns: the area as Double, then the point, edge and triangle counts as
    ''' Integer.
    ''' </summary>
    Public Function ColumnCount() As Integer
        Return 4
    End Function 'ColumnCount

    Public Function ColumnName(ByVal index As Integer) As String
        ' Any index other than 0, 1 or 2 maps to the triangle column.
        Select Case index
            Case 0
                Return sArea
            Case 1
                Return sPoints
            Case 2
                Return sEdges
            Case Else
                Return sTriangles
        End Select
    End Function 'ColumnName

    Public Function ColumnType(ByVal index As Integer) As System.Type
        ' Only column 0 (area) is Double; every other index reports Integer.
        Select Case index
            Case 0
                Return GetType(Double)
            Case Else
                Return GetType(Integer)
        End Select
    End Function 'ColumnType

    ' Older feature-table code: the row it fills (Feature.DataRow) no longer exists; TinFeatureLayer's
    ' ResetFeatureAttributes writes these values now. Kept out of the build.
#If False Then
    Public Overrides Sub ColumnSetValues()
        DataRow(sArea) = Area
        DataRow(sPoints) = Count
        DataRow(sEdges) = _edge.Count
        DataRow(sTriangles) = _triangle.Count
    End Sub 'ColumnSetValues
#End If

    Public Overrides ReadOnly Property UsesPointSymbol() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property UsesPen() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A TIN without Z is filled flat with the brush; with Z it is coloured through the surface
    ''' fill instead, so exactly one of these two properties is True.
    ''' </summary>
    Public Overrides ReadOnly Property UsesBrush() As Boolean
        Get
            Return Not HasZ
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSurfaceFill() As Boolean
        Get
            Return (HasZ())
        End Get
    End Property

    ' Older drawing code: it draws through the old map window (Plot.ExtentUsed, GetPixelPointX, FeaturesBitmap,
    ' SelectedPen) and the old Layer display options (TriangleEdges, TrianglePoints, TriangleNumbers, Bitmap),
    ' which this version does not have, and nothing calls it. Kept out of the build.
#If False Then
    Public Overrides Function PlotFeature(ByVal plot As Plot, ByVal layer As Layer, ByVal g As Graphics) As Boolean
        Dim plottedAnything As Boolean
        Dim triangleZeroBased As Integer = 0
        If (layer.TriangleOneBased) Then
            triangleZeroBased = 1
        End If

        'plot triangles and collect elevation function
        If (HasZ() = True) Then
            Dim sFill As SurfaceFill = layer.SurfaceFill
            Dim triFill As New TriangleFillStruct(plot.FeaturesBitmap.Height, plot.FeaturesBitmap.Width, plot.ExtentUsed)
            If (plot.ExtentUsed.Contains(Me) = True) Then
                For iT As Integer = 0 To _triangle.Count - 1
                    If (PlotTriangle(iT, plot, layer, g, triFill) = True) Then
                        plottedAnything = True
                    End If
                Next 'triangle
            ElseIf (plot.ExtentUsed.Overlaps(Me) = True) Then
                For iT As Integer = 0 To _triangle.Count - 1
                    If Not (plot.ExtentUsed.MaxX < TriangleMinX(iT)) AndAlso _
                            Not (plot.ExtentUsed.MinX > TriangleMaxX(iT)) AndAlso _
                            Not (plot.ExtentUsed.MinY > TriangleMaxY(iT)) AndAlso _
                            Not (plot.ExtentUsed.MaxY < TriangleMinY(iT)) Then
                        If (PlotTriangle(iT, plot, layer, g, triFill) = True) Then
                            plottedAnything = True
                        End If
                    End If 'triangle intersects plot extent
                Next 'triangle
            End If 'contains vs intersects plot extent
        Else 'no Z
            Dim nc As Integer
            Dim cx(8), cy(8) As Double
            For iT As Integer = 0 To _triangle.Count - 1
                If (ClipTriangle(iT, plot.ExtentUsed, nc, cx, cy) = True) Then
                    Dim pp() As System.Drawing.Point = plot.CreatePixelPoints(nc, cx, cy, False)
                    g.FillPolygon(layer.Brush, pp)
                End If
            Next
        End If 'has Z

        'plot edges
        If (layer.TriangleEdges = True) Then
            If (plot.ExtentUsed.Contains(Me) = True) Then
                For i As Integer = 0 To _edge.Count - 1
                    Dim ux As Integer = plot.GetPixelPointX(_pt(_edge(i).p0).X)
                    Dim uy As Integer = plot.GetPixelPointY(_pt(_edge(i).p0).Y)
                    Dim vx As Integer = plot.GetPixelPointX(_pt(_edge(i).p1).X)
                    Dim vy As Integer = plot.GetPixelPointY(_pt(_edge(i).p1).Y)
                    g.DrawLine(layer.Pen, ux, uy, vx, vy)
                Next 'draw edges
            ElseIf (plot.ExtentUsed.Overlaps(Me) = True) Then
                Dim s As Segment
                For i As Integer = 0 To _edge.Count - 1
                    s.Assign(_pt(_edge(i).p0), _pt(_edge(i).p1))
                    If (s.ClipToExtent(plot.ExtentUsed) = True) Then
                        Dim ux As Integer = plot.GetPixelPointX(s.A.X)
                        Dim uy As Integer = plot.GetPixelPointY(s.A.Y)
                        Dim vx As Integer = plot.GetPixelPointX(s.B.X)
                        Dim vy As Integer = plot.GetPixelPointY(s.B.Y)
                        g.DrawLine(layer.Pen, ux, uy, vx, vy)
                    End If
                Next 'draw edges
            End If 'contains vs overlaps
        End If

        'plot triangle vertices and annotation
        If (layer.TrianglePoints = True) Then
            MyBase.PlotFeature(plot, layer, g)
        End If
        If (layer.TriangleNumbers = True) Then
            For t As Integer = 0 To _triangle.Count - 1
                Dim c As Point = TriangleCenter(t)
                Dim px As System.Drawing.Point = plot.CreatePixelPoint(c)
                DrawStringTransluscentBackGround(g, plot.SelectedFont, Brushes.Cyan, (t + triangleZeroBased).ToString, px.X, px.Y)
            Next
        End If
        If (layer.TrianglePointNumbers = True) Then
            For i As Integer = 0 To _pt.Count - 1
                Dim px As System.Drawing.Point = plot.CreatePixelPoint(_pt(i).X, _pt(i).Y)
                DrawStringTransluscentBackGround(g, plot.SelectedFont, _
                    Brushes.Violet, (i + triangleZeroBased).ToString, px.X, px.Y)
            Next
        End If

        Return plottedAnything
    End Function 'PlotFeature

    Public Overrides Function PlotSelectedFeature(ByVal plot As Plot, ByVal layer As Layer, ByVal g As Graphics) As Boolean
        Dim plotted As Boolean = False
        'outline triangle
        For t As Integer = 0 To _triangle.Count - 1
            For e012 As Integer = 0 To 2
                If ((_triangle(t).AdjacentTriangleExists(e012) = False) Or (t = _selectedTriangle)) Then
                    Dim p0 As Integer = _triangle(t).EdgePoint0(e012)
                    Dim p1 As Integer = _triangle(t).EdgePoint1(e012)
                    Dim s As New Segment
                    s.Assign(_pt(p0), _pt(p1))
                    If (s.ClipToExtent(plot.ExtentUsed) = True) Then
                        Dim ux As Integer = plot.GetPixelPointX(s.A.X)
                        Dim uy As Integer = plot.GetPixelPointY(s.A.Y)
                        Dim vx As Integer = plot.GetPixelPointX(s.B.X)
                        Dim vy As Integer = plot.GetPixelPointY(s.B.Y)
                        g.DrawLine(plot.SelectedPen, ux, uy, vx, vy)
                        plotted = True
                    End If '/* outline not completely outside extent */ 
                End If '/* edge not completely exterior or irregularly shaped triangle */
            Next e012
        Next t
        Return plotted
    End Function 'PlotSelectedFeature()
#End If

    ''' <summary>
    ''' Scanline helper that fills one triangle at a time on a raster grid whose row 0 is at the top
    ''' of the extent. Call order: BeginLines, then Line for each of the triangle's three edges.
    ''' Then read rows LineMinRow to LineMaxRow and, for each row where LineContainsCols holds,
    ''' columns LineMinCol to LineMaxCol. One instance can be reused for the next triangle, because
    ''' BeginLines resets only the rows the previous triangle touched.
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)> _
    Public Structure TriangleFillStruct
        ''' <summary>
        ''' Per-row span of touched columns (_startCol, _endCol) and the range of touched rows.
        ''' Columns may lie outside the raster; recorded rows never do.
        ''' </summary>
        Private _maxRow, _maxCol As Integer
        Private _startCol() As Integer
        Private _endCol() As Integer
        Private _MinX As Double
        Private _MaxY As Double
        Private _cellsizeX As Double
        Private _cellsizeY As Double
        Private _lineMaxRow, _lineMinRow As Integer

        ''' <summary>
        ''' Cell size is the extent's width over the column count and its height over the row count.
        ''' The touched-row range starts as the whole raster, so the first BeginLines clears every
        ''' row.
        ''' </summary>
        Public Sub New(ByVal rasterRows As Integer, ByVal rasterCols As Integer, ByVal rasterExtent As Extent)
            _maxRow = rasterRows - 1
            _maxCol = rasterCols - 1
            ReDim _startCol(_maxRow)
            ReDim _endCol(_maxRow)
            _MinX = rasterExtent.MinX
            _MaxY = rasterExtent.MaxY
            _cellsizeX = rasterExtent.DeltaX / rasterCols
            _cellsizeY = rasterExtent.DeltaY() / rasterRows
            _lineMinRow = 0
            _lineMaxRow = _maxRow
        End Sub

        ''' <summary>
        ''' Clears the spans of the rows the last triangle touched, then makes the row range empty
        ''' (min above max) until Line records a row. If nothing was touched, the next call's loop
        ''' runs from Int32.MaxValue to Int32.MinValue and does nothing, since no span was set.
        ''' </summary>
        Public Sub BeginLines()
            For ir As Integer = _lineMinRow To _lineMaxRow
                _startCol(ir) = System.Int32.MaxValue
                _endCol(ir) = System.Int32.MinValue
            Next ir 'for each row
            _lineMinRow = System.Int32.MaxValue
            _lineMaxRow = System.Int32.MinValue
        End Sub 'BeginLines()

        ReadOnly Property LineMinRow() As Integer
            Get
                Return _lineMinRow
            End Get
        End Property

        ReadOnly Property LineMaxRow() As Integer
            Get
                Return _lineMaxRow
            End Get
        End Property

        ''' <summary>
        ''' An untouched row has _startCol = Int32.MaxValue and so reports no columns. A span lying
        ''' wholly left or right of the raster also reports none.
        ''' </summary>
        Default ReadOnly Property LineContainsCols(ByVal row As Integer) As Boolean
            Get
                Return Not ((_startCol(row) > _maxCol) OrElse (_endCol(row) < 0))
            End Get
        End Property

        ''' <summary>
        ''' Spans are clamped to 0.._maxCol here, because edges may run off either side of the
        ''' raster.
        ''' </summary>
        ReadOnly Property LineMinCol(ByVal row As Integer) As Integer
            Get
                If (_startCol(row) < 0) Then
                    Return 0
                Else
                    Return _startCol(row)
                End If
            End Get
        End Property

        ReadOnly Property LineMaxCol(ByVal row As Integer) As Integer
            Get
                If (_endCol(row) > _maxCol) Then
                    Return _maxCol
                Else
                    Return _endCol(row)
                End If
            End Get
        End Property

        ''' <summary>
        ''' Int rounds down, so positions left of MinX give negative columns. With MinX = 0 and
        ''' 10-unit cells, x = -5 gives -1 and x = 25 gives 2.
        ''' </summary>
        Public Function GetCol(ByVal x As Double) As Integer
            Return CInt(Int((x - _MinX) / _cellsizeX))
        End Function

        ''' <summary>
        ''' Rows count down from the top. With MaxY = 100 and 10-unit cells, y = 95 gives row 0 and
        ''' y = 85 gives row 1.
        ''' </summary>
        Public Function GetRow(ByVal y As Double) As Integer
            Return CInt(Int((_MaxY - y) / _cellsizeY))
        End Function

        ''' <summary>
        ''' Cell bounds in map units; these reverse GetCol and GetRow.
        ''' </summary>
        Public Function CellMaxX(ByVal c As Integer) As Double
            Return _MinX + _cellsizeX * (c + 1)
        End Function

        Public Function CellMinX(ByVal c As Integer) As Double
            Return _MinX + _cellsizeX * c
        End Function

        Public Function CellMaxY(ByVal r As Integer) As Double
            Return _MaxY - _cellsizeY * r
        End Function

        Public Function CellMinY(ByVal r As Integer) As Double
            Return _MaxY - _cellsizeY * (r + 1)
        End Function

        Public Function CellCenterX(ByVal c As Integer) As Double
            Return CellMinX(c) + _cellsizeX * 0.5
        End Function

        Public Function CellCenterY(ByVal r As Integer) As Double
            Return CellMinY(r) + _cellsizeY * 0.5
        End Function

        ''' <summary>
        ''' Records every cell the segment from (ax, ay) to (bx, by) passes through. In the diagonal
        ''' case, r holds a column and c holds a row. Each step compares r1, the segment parameter
        ''' where it reaches the next horizontal cell boundary, with r2, where it reaches the next
        ''' vertical one, and moves into whichever row or column is reached first. Once the end row
        ''' or end column is reached, only the other kind of step is taken.
        ''' </summary>
        Public Sub Line(ByVal ax As Double, ByVal ay As Double, ByVal bx As Double, ByVal by As Double)
            'ay, ax, by, bx are image coordinates
            Dim Ar As Integer = GetRow(ay)
            Dim Ac As Integer = GetCol(ax)
            Dim Br As Integer = GetRow(by)
            Dim Bc As Integer = GetCol(bx)
            Dim dc As Integer = Bc - Ac
            Dim dr As Integer = Br - Ar
            Dim dx As Double = bx - ax
            Dim dy As Double = by - ay
            ' A segment within one cell, a vertical run (same column) and a horizontal run (same
            ' row) are handled directly. A horizontal run needs only its two end columns, because
            ' each row keeps a min/max span.
            If (dc = 0) And (dr = 0) Then
                SetRowColLimits(Ac, Ar)
            ElseIf (dc = 0) Then
                SetRowLimits(Ac, Ar)
                SetRowLimits(Ac, Br)
                ' Math.Sign gives the step direction, so the loop also runs when the end row is
                ' above the start row.
                Dim er As Integer = Math.Sign(dr)
                For r As Integer = Ar To Br Step er
                    SetColLimits(Ac, r)
                Next 'for each row in cell
            ElseIf (dr = 0) Then
                SetRowColLimits(Ac, Ar)
                SetColLimits(Bc, Ar)
            Else
                Dim r1 As Double 'traversal parameter of the current y and x
                Dim r2 As Double 'traversal parameter of the next y and x
                Dim r, c As Integer 'current column and row index in the traversal
                '----positive direction 
                r = Ac
                c = Ar
                SetRowColLimits(r, c)
                ' Example with 1-unit cells, MinX = 0 and MaxY = 10: from (0.5, 9.5) to (2.5, 8.5)
                ' starts in column 0, row 0 and ends in column 2, row 1. First r1 = 0.5 > r2 =
                ' 0.25, so the column advances; then r1 = 0.5 < r2 = 0.75, so the row advances;
                ' then the column advances to 2. Cells (col 0, row 0), (1, 0), (1, 1) and (2, 1)
                ' are recorded.
                If (dc > 0) Then
                    If (dr > 0) Then
                        Do While ((r = Bc) = False Or (c = Br) = False)
                            r1 = (CellMinY(c) - ay) / dy
                            r2 = (CellMaxX(r) - ax) / dx
                            If (((r1 < r2) And (c < Br)) Or (r = Bc)) Then
                                c += 1
                            Else
                                r += 1
                            End If
                            SetRowColLimits(r, c)
                        Loop 'traverse
                    ElseIf (dr < 0) Then
                        Do While ((r = Bc) = False Or (c = Br) = False)
                            r1 = (CellMaxY(c) - ay) / dy
                            r2 = (CellMaxX(r) - ax) / dx
                            If (((r1 < r2) And (c > Br)) Or (r = Bc)) Then
                                c -= 1
                            Else
                                r += 1
                            End If
                            SetRowColLimits(r, c)
                        Loop 'traverse
                    End If 'horizontal vs vertical vs diagonal
                ElseIf (dc < 0) Then
                    If (dr > 0) Then
                        Do While ((r = Bc) = False Or (c = Br) = False)
                            r1 = (CellMinY(c) - ay) / dy
                            r2 = (CellMinX(r) - ax) / dx
                            If (((r1 < r2) And (c < Br)) Or (r = Bc)) Then
                                c += 1
                            Else
                                r -= 1
                            End If
                            SetRowColLimits(r, c)
                        Loop 'traverse
                    ElseIf (dr < 0) Then
                        Do While ((r = Bc) = False Or (c = Br) = False)
                            r1 = (CellMaxY(c) - ay) / dy
                            r2 = (CellMinX(r) - ax) / dx
                            If (((r1 < r2) And (c > Br)) Or (r = Bc)) Then
                                c -= 1
                            Else
                                r -= 1
                            End If
                            SetRowColLimits(r, c)
                        Loop 'traverse
                    End If 'horizontal vs vertical vs diagonal
                End If 'dx = 0 vs dx > 0 vs dx < 0
            End If 'trivial and vertical vs horizontal vs diagonal
        End Sub 'Line

        ''' <summary>
        ''' Rows outside the raster are ignored. Columns are kept unclamped, so a span that runs off
        ''' a side still reaches that side after LineMinCol and LineMaxCol clamp it.
        ''' </summary>
        Private Sub SetRowColLimits(ByVal col As Integer, ByVal row As Integer)
            If ((row >= 0) AndAlso (row <= _maxRow)) Then
                If (_startCol(row) > col) Then
                    _startCol(row) = col
                End If
                If (_endCol(row) < col) Then
                    _endCol(row) = col
                End If
                If (row < _lineMinRow) Then
                    _lineMinRow = row
                End If
                If (row > _lineMaxRow) Then
                    _lineMaxRow = row
                End If
            End If 'within bitmap
        End Sub 'SetRowColLimits

        ''' <summary>
        ''' SetColLimits widens a row's column span without touching the row range, and SetRowLimits
        ''' does the reverse. The vertical case in Line uses them so that the row range is widened
        ''' only at the two ends.
        ''' </summary>
        Private Sub SetColLimits(ByVal col As Integer, ByVal row As Integer)
            If ((row >= 0) AndAlso (row <= _maxRow)) Then
                If (_startCol(row) > col) Then
                    _startCol(row) = col
                End If
                If (_endCol(row) < col) Then
                    _endCol(row) = col
                End If
            End If 'within bitmap
        End Sub 'SetColLimits

        Private Sub SetRowLimits(ByVal col As Integer, ByVal row As Integer)
            If ((row >= 0) AndAlso (row <= _maxRow)) Then
                If (row < _lineMinRow) Then
                    _lineMinRow = row
                End If
                If (row > _lineMaxRow) Then
                    _lineMaxRow = row
                End If
            End If 'within bitmap
        End Sub 'SetRowLimits
    End Structure 'TriangleFillStruct

    ''' <summary>
    ''' Colours the cells covered by triangle t with the surface colour of the plane value at each
    ''' cell centre. Cells on a shared edge fall in both triangles' spans, so the triangle drawn
    ''' later sets them.
    ''' </summary>
    ' Older drawing code (draws into the old Layer.Bitmap with Layer.TriangleM); called only from the
    ' PlotFeature above. Kept out of the build.
#If False Then
    Public Function PlotTriangle(ByVal t As Integer, ByVal plot As Plot, ByVal layer As Layer, ByVal g As Graphics, ByRef triFill As TriangleFillStruct) As Boolean
        'fill triangle
        Dim plotted As Boolean = False
        triFill.BeginLines()
        For e012 As Integer = 0 To 2
            Dim p0 As Integer = _triangle(t).EdgePoint0(e012)
            Dim p1 As Integer = _triangle(t).EdgePoint1(e012)
            triFill.Line(_pt(p0).X, _pt(p0).Y, _pt(p1).X, _pt(p1).Y)
        Next
        If (triFill.LineMinRow <= triFill.LineMaxRow) Then
            Dim p As Plane = _triangle(t).PlaneCoeffients(Me)
            If (Double.IsNaN(p.A) = False) Then
                Dim bmp As Bitmap = layer.Bitmap
                For r As Integer = triFill.LineMinRow To triFill.LineMaxRow
                    If (triFill.LineContainsCols(r)) Then
                        Dim cy As Double = triFill.CellCenterY(r)
                        For c As Integer = triFill.LineMinCol(r) To triFill.LineMaxCol(r)
                            Dim cx As Double = triFill.CellCenterX(c)
                            Dim v As Double
                            If (layer.TriangleM = True) Then
                                v = p.M(cx, cy)
                            Else 'use z data
                                v = p.Z(cx, cy)
                            End If
                            bmp.SetPixel(c, r, layer.SurfaceFill.GetColor(v))
                            plotted = True
                        Next c 'col
                    End If 'some columns
                Next r 'row
            End If 'have a surface fill
        End If 'some lines
        Return plotted
    End Function 'PlotTriangle
#End If

    ''' <summary>
    ''' Clips triangle t to extent and writes the clipped outline into cx and cy, nc points in all.
    ''' Each directed edge is clipped by a parameter running from 0 at its start to 1 at its end.
    ''' xMin and yMin are the boundaries the edge meets first in its direction of travel; the larger
    ''' of their parameters is where it enters the extent, and the smaller exit parameter is where
    ''' it leaves. An edge adds at most three points (a corner, an entry point, and an exit point or
    ''' its end vertex), so cx and cy need room for nine. Returns True when any point was added.
    ''' </summary>
    Private Function ClipTriangle(ByVal t As Integer, ByVal extent As Extent, ByRef nc As Integer, ByRef cx() As Double, ByRef cy() As Double) As Boolean
        'yields the vertices of the triangle clipped to the extent
        Dim cMinX As Double = extent.MinX
        Dim cMaxX As Double = extent.MaxX
        Dim cMinY As Double = extent.MinY
        Dim cMaxY As Double = extent.MaxY
        nc = 0
        'process each triangle edge
        For p0p1 As Integer = 0 To 2
            Dim lx0, ly0, lx1, ly1, dx, dy, yMin, yMax, xMin, xMax As Double
            If (p0p1 = 0) Then
                'p0-p1
                lx0 = _pt(_triangle(t).p0).X
                ly0 = _pt(_triangle(t).p0).Y
                lx1 = _pt(_triangle(t).p1).X
                ly1 = _pt(_triangle(t).p1).Y
            ElseIf (p0p1 = 1) Then
                'p1-p2
                lx0 = _pt(_triangle(t).p1).X
                ly0 = _pt(_triangle(t).p1).Y
                lx1 = _pt(_triangle(t).p2).X
                ly1 = _pt(_triangle(t).p2).Y
            Else
                'p2-p0
                lx0 = _pt(_triangle(t).p2).X
                ly0 = _pt(_triangle(t).p2).Y
                lx1 = _pt(_triangle(t).p0).X
                ly1 = _pt(_triangle(t).p0).Y
            End If
            dx = lx1 - lx0
            dy = ly1 - ly0
            ' For an edge moving in -x the first boundary met is cMaxX, so the pair is swapped. A
            ' vertical edge uses cMinX first only when it lies right of the extent.
            If ((dx > 0) OrElse ((dx = 0) AndAlso (lx0 > cMaxX))) Then
                xMin = cMinX
                xMax = cMaxX
            Else
                xMin = cMaxX
                xMax = cMinX
            End If
            If ((dy > 0) Or (((dy = 0) AndAlso (ly0 > cMaxY)))) Then
                yMin = cMinY
                yMax = cMaxY
            Else
                yMin = cMaxY
                yMax = cMinY
            End If
            Dim tx1, tx2 As Double
            If (dx <> 0) Then
                tx1 = (xMin - lx0) / dx
            Else
                ' An edge parallel to a boundary never crosses it, so its entry parameter is set
                ' to the lowest value and the other boundary decides.
                tx1 = Double.MinValue
            End If
            Dim ty1, ty2 As Double
            If (dy <> 0) Then
                ty1 = (yMin - ly0) / dy
            Else
                ty1 = Double.MinValue
            End If
            If (tx1 < ty1) Then
                tx2 = tx1
                ty2 = ty1
            Else
                tx2 = ty1
                ty2 = tx1
            End If
            ' The edge contributes only when its first boundary crossing is not past its end. A
            ' crossing after its start adds the corner where the two entry boundaries meet.
            If (tx2 <= 1) Then
                If (tx2 > 0) Then
                    ClipPolygonAdd(xMin, yMin, nc, cx, cy)
                End If
                If (ty2 <= 1) Then
                    Dim t1X, t1Y As Double
                    If (dx <> 0) Then
                        t1X = (xMax - lx0) / dx
                    Else
                        ' A vertical edge inside the x range never leaves through an x side
                        ' (MaxValue). Outside that range, the MinValue exit marks the edge as
                        ' missing the extent.
                        If ((cMinX <= lx0) AndAlso (lx0 <= cMaxX)) Then
                            t1X = Double.MaxValue
                        Else
                            t1X = Double.MinValue
                        End If
                    End If
                    If (dy <> 0) Then
                        t1Y = (yMax - ly0) / dy
                    Else
                        If ((cMinY <= ly0) AndAlso (ly0 <= cMaxY)) Then
                            t1Y = Double.MaxValue
                        Else
                            t1Y = Double.MinValue
                        End If
                    End If
                    Dim t1 As Double
                    If (t1X < t1Y) Then
                        t1 = t1X
                    Else
                        t1 = t1Y
                    End If
                    If ((ty2 > 0) OrElse (t1 > 0)) Then
                        ' ty2 <= t1 means the stretch between entering and leaving is not empty.
                        ' Its entry point is added if it enters after its start, then its exit
                        ' point, or its end vertex when it is still inside at parameter 1.
                        ' Otherwise the edge passes outside a corner, and that corner is added.
                        If (ty2 <= t1) Then
                            If (ty2 > 0) Then
                                If (tx1 > ty1) Then
                                    ClipPolygonAdd(xMin, ly0 + (tx1 * dy), nc, cx, cy)
                                Else
                                    ClipPolygonAdd(lx0 + (ty1 * dx), yMin, nc, cx, cy)
                                End If
                            End If
                            If (t1 < 1) Then
                                If (t1X < t1Y) Then
                                    ClipPolygonAdd(xMax, ly0 + (t1X * dy), nc, cx, cy)
                                Else
                                    ClipPolygonAdd(lx0 + (t1Y * dx), yMax, nc, cx, cy)
                                End If
                            Else
                                ClipPolygonAdd(lx1, ly1, nc, cx, cy)
                            End If
                        Else
                            If (tx1 > ty1) Then
                                ClipPolygonAdd(xMin, yMax, nc, cx, cy)
                            Else
                                ClipPolygonAdd(xMax, yMin, nc, cx, cy)
                            End If
                        End If 'non-overlapping
                    End If 'segment crosses extent
                End If 'last point is outside extent
            End If 'first point is outside extent
        Next

        Return (nc > 0)
    End Function 'ClipTriangle

    ''' <summary>
    ''' Appends one vertex with no bounds check, so the caller's arrays must hold every point
    ''' ClipTriangle can add.
    ''' </summary>
    Private Sub ClipPolygonAdd(ByVal x As Double, ByVal y As Double, ByRef nc As Integer, ByRef cx() As Double, ByRef cy() As Double)
        cx(nc) = x
        cy(nc) = y
        nc += 1
    End Sub 'ClipPolygonAdd

    ''' <summary>
    ''' New TIN whose Z is this TIN's M and whose M is this TIN's Z.
    ''' </summary>
    Public Function SwapZM() As TIN
        Return New TIN(_pt, _m, _z, _triangle)
    End Function

    ''' <summary>
    ''' Copies Z, fills its NaN entries with SolveLaplaceValues, and returns a new TIN with the
    ''' solved Z and the original M. Returns Nothing only when the solver crashed. This TIN's points
    ''' are not changed.
    ''' </summary>
    Public Function SolveLaplaceZ() As TIN
        Dim v(Count - 1) As Double
        Array.Copy(_z, v, Count)
        If (SolveLaplaceValues(v) = True) Then
            Return New TIN(_pt, v, _m, _triangle)
        Else
            Return Nothing
        End If
    End Function 'SolveLaplaceZ

    Public Function SolveLaplaceM() As TIN
        Dim v(Count - 1) As Double
        Array.Copy(_m, v, Count)
        If (SolveLaplaceValues(v) = True) Then
            Return New TIN(_pt, _z, v, _triangle)
        Else
            Return Nothing
        End If
    End Function 'SolveLaplaceM

    ''' <summary>
    ''' Z is solved first. AndAlso skips the M solve when the Z solve fails, and Nothing is then
    ''' returned.
    ''' </summary>
    Public Function SolveLaplaceZM() As TIN
        Dim V1(Count - 1) As Double
        Array.Copy(_z, V1, Count)
        Dim v2(Count - 1) As Double
        Array.Copy(_m, v2, Count)
        If (SolveLaplaceValues(V1) = True) AndAlso _
                (SolveLaplaceValues(v2) = True) _
                    Then
            Return New TIN(_pt, V1, v2, _triangle)
        Else
            Return Nothing
        End If
    End Function 'SolveLaplaceZM

    ''' <summary>
    ''' New TIN with v as Z and the points' own M.
    ''' </summary>
    Private Function SolveLaplace(ByVal v() As Double) As TIN
        If (SolveLaplaceValues(v) = True) Then
            Return New TIN(_pt, v, _triangle)
        Else
            Return Nothing
        End If
    End Function 'SolveLaplace


    ''' <summary>
    ''' Result of the last SolveLaplaceValues run on this TIN.
    ''' </summary>
    Public ReadOnly Property LaplaceConvergence() As SparseSolver.enumConvergenceResult
        Get
            Return _laplaceConvergence
        End Get
    End Property

    ''' <summary>
    ''' Solves for the NaN entries of v, in place, so that each unknown is the weighted average of
    ''' its neighbours, using linear-element weights taken from the triangles; entries that are not
    ''' NaN stay fixed. Returns False only when the solver reports Crashed. Any other outcome
    ''' returns True, with the NaN entries filled from the solver's result and clamped to the range
    ''' of the known values.
    ''' </summary>
    Public Function SolveLaplaceValues(ByVal v() As Double) As Boolean
        'find v so that laplace (v) = 0, with v[i] given for some points
        'create adjacency vectors
        Dim priorClock As Integer = Environment.TickCount
        ' ptAdj(i) lists the points that share a triangle with point i. ptAdjWeight(i) holds, at
        ' the same positions, the summed coupling weight to each of them.
        Dim ptAdj(_pt.Count - 1) As List(Of Integer)
        Dim ptAdjWeight(_pt.Count - 1) As List(Of Double)
        For iPt0 As Integer = 0 To _pt.Count - 1
            ptAdj(iPt0) = New List(Of Integer)
            ptAdjWeight(iPt0) = New List(Of Double)
        Next iPt0
        'iterate triangles
        For t As Integer = 0 To _triangle.Count - 1
            Dim x1 As Double = _pt(_triangle(t).Point(0)).X
            Dim y1 As Double = _pt(_triangle(t).Point(0)).Y
            Dim x2 As Double = _pt(_triangle(t).Point(1)).X
            Dim y2 As Double = _pt(_triangle(t).Point(1)).Y
            Dim x3 As Double = _pt(_triangle(t).Point(2)).X
            Dim y3 As Double = _pt(_triangle(t).Point(2)).Y
            ' For corner k, (y2y3(k), x3x2(k)) is the gradient of that corner's linear hat
            ' function scaled by twice the area, with the second component's sign flipped for all
            ' three corners, which cancels in the products. Their dot product over the area is the
            ' element stiffness term times one factor shared by every triangle, which does not
            ' change the solution.
            Dim y2y3(2) As Double
            Dim x3x2(2) As Double
            y2y3(0) = y2 - y3
            y2y3(1) = y3 - y1
            y2y3(2) = y1 - y2
            x3x2(0) = x2 - x3
            x3x2(1) = x3 - x1
            x3x2(2) = x1 - x2
            ' area here is half the triangle's area. Zero-area triangles are skipped to avoid
            ' dividing by zero and add no coupling.
            Dim area As Double = TriangleArea(t) * 0.5
            If (area = 0) Then
                Continue For 't
            End If
            For p1 As Integer = 0 To 2
                Dim iPt1 As Integer = _triangle(t).Point(p1)
                For p2 As Integer = 0 To 2
                    If (p1 <> p2) Then
                        Dim iPt2 As Integer = _triangle(t).Point(p2)
                        Dim iPtAdj As Integer = ptAdj(iPt1).IndexOf(iPt2)
                        If (iPtAdj = -1) Then
                            iPtAdj = ptAdj(iPt1).Count
                            ptAdj(iPt1).Add(iPt2)
                            ptAdjWeight(iPt1).Add(0)
                        End If
                        ' Example: for triangle (0,0), (1,0), (0,1), area is 0.25. The weights are
                        ' -4 between corners 0 and 1, -4 between 0 and 2, and 0 between 1 and 2,
                        ' the pair opposite the right angle. Weights from every triangle on the
                        ' same edge add up.
                        ptAdjWeight(iPt1)(iPtAdj) = ptAdjWeight(iPt1)(iPtAdj) _
                            + (((y2y3(p1) * y2y3(p2)) + (x3x2(p1) * x3x2(p2))) / area)
                    End If
                Next p2
            Next p1
        Next t 'each triangle in TIN 't'

        'determine fixed vs. variable, initialize variables
        'size the matrix arrays
        Dim ptAdjCount As Integer = 0
        For iPt1 As Integer = 0 To _pt.Count - 1
            ptAdjCount += ptAdj(iPt1).Count
        Next iPt1
        ' Sparse row storage: Value(0..n1-1) holds the diagonal and Value(n1) is left at 0. Row
        ' i's off-diagonal entries sit at positions Index(i) to Index(i+1) - 1 of Value, with
        ' their column in Index at the same position. Both arrays hold n1 + 1 plus the number of
        ' off-diagonal entries.
        Dim n1 As Integer = _pt.Count
        Dim v1(n1 - 1) As Double
        Dim Index(n1 + ptAdjCount) As Integer
        Dim Value(n1 + ptAdjCount) As Double
        Dim x0(n1 - 1) As Double

        'establish locations of diagonal terms
        Index(0) = n1 + 1
        Dim indexValue As Integer = n1 + 1
        For iPt1 As Integer = 0 To _pt.Count - 1 'for each row
            Dim Sum As Double = 0
            For a As Integer = 0 To ptAdj(iPt1).Count - 1
                'establish locations of off-diagonal terms for Index()
                Value(indexValue) = ptAdjWeight(iPt1)(a)
                Sum += Value(indexValue)
                Index(indexValue) = ptAdj(iPt1)(a)
                indexValue += 1
            Next a
            ' The diagonal is minus the sum of the row's off-diagonals, so each row sums to zero
            ' and a constant field satisfies it. For corner 0 of the example triangle alone, the
            ' diagonal would be 8.
            Value(iPt1) = -Sum
            'establish locations of entire rows of Index()
            Index(iPt1 + 1) = indexValue
        Next iPt1 '/* for each row */
        'determine minimum and maximum values
        'determine initial guess
        'determine fixed conditions
        Dim vMin As Double = Double.MaxValue
        ' vMin and vMax come from the known values only, since comparisons with NaN are False.
        Dim vMax As Double = Double.MinValue
        For iPt1 As Integer = 0 To _pt.Count - 1
            If (v(iPt1) < vMin) Then vMin = v(iPt1)
            If (v(iPt1) > vMax) Then vMax = v(iPt1)
        Next iPt1
        ' Unknowns start at the midpoint of the known range.
        Dim z As Double = (vMax + vMin) * 0.5
        Dim n2 As Integer = 0
        For iPt1 As Integer = 0 To _pt.Count - 1
            ' A point in no non-degenerate triangle gets diagonal 1 and right side 0 instead of an
            ' all-zero row. If its value was NaN, it is later set to the solver's result clamped
            ' to the known range.
            If (ptAdj(iPt1).Count = 0) Then
                'point is not connected to any triangle
                v1(iPt1) = 0
                x0(iPt1) = 0
                Value(iPt1) = 1
            ElseIf (Double.IsNaN(v(iPt1)) = True) Then
                v1(iPt1) = 0
                x0(iPt1) = z
            Else
                ' A known value becomes the row x = v: diagonal 1, off-diagonals cleared, right
                ' side v, and a starting guess that is already exact. Rows for unknowns keep right
                ' side 0.
                v1(iPt1) = v(iPt1)
                x0(iPt1) = v(iPt1)
                Value(iPt1) = 1
                For adj As Integer = Index(iPt1) To Index(iPt1 + 1) - 1
                    Value(adj) = 0
                Next
                n2 = n2 + 1
            End If
        Next iPt1 '/* for each row */
        ' n2 counts only connected points with known values, so any unknown or unconnected point
        ' sends the system to the solver.
        If (n2 = _pt.Count) Then
            'all rows have fixed variables
            _laplaceConvergence = SparseSolver.enumConvergenceResult.NoUnknowns
        Else
            'solve for unknown variables
            Dim tol As Double = (vMax - vMin) * 0.000001
            If (tol = 0) Then
                tol = 0.000001
            End If
            Dim solver As New SparseSolver
            solver.SetSparseMatrix(n1, Index, Value)
            ' The solution is read back from x0. Only entries that were NaN in v are overwritten,
            ' and they are clamped to vMin..vMax.
            _laplaceConvergence = solver.SolveMatrix(v1, tol, x0, 0)
            For iPt1 As Integer = 0 To _pt.Count - 1
                If (Double.IsNaN(v(iPt1))) Then
                    If (x0(iPt1) < vMin) Then
                        v(iPt1) = vMin
                    ElseIf (x0(iPt1) > vMax) Then
                        v(iPt1) = vMax
                    Else
                        v(iPt1) = x0(iPt1)
                    End If
                End If
            Next iPt1 '/* for each row */
            ' In debug mode, the elapsed milliseconds and the solver's iteration count are posted
            ' as a status message.
            If (SharedData.DebugMode = True) Then
                Dim laplaceTime As Integer = Environment.TickCount - priorClock
                SharedData.RasMapper.StatusMessageAdd("Time to compute = " & laplaceTime.ToString & _
                        "  iteration count=" & solver.Iterations.ToString, False)
            End If
        End If

        ' Any convergence result other than Crashed counts as success, including the case where
        ' there were no unknowns.
        If (_laplaceConvergence = SparseSolver.enumConvergenceResult.Crashed) Then
            Return False
        Else
            Return True
        End If
    End Function 'SolveLaplaceValues

#Region "Triangle access, sampling and statistics"
    ''' <summary>
    ''' The triangles themselves (not a copy).
    ''' </summary>
    Public ReadOnly Property Triangles As TinHelpers.TriangleStruct()
        Get
            ' Changes made through this array reach the TIN directly. Call ComputeEdges afterwards
            ' if vertex indices change, because adjacency and edges are not updated on their own.
            Return _triangle
        End Get
    End Property

    Public Sub TrianglePoints(ByVal t As Integer, ByRef p0 As Integer, ByRef p1 As Integer, ByRef p2 As Integer)
        p0 = _triangle(t).p0
        p1 = _triangle(t).p1
        p2 = _triangle(t).p2
    End Sub

    ''' <summary>
    ''' The vertices of triangle t, with their Z and M.
    ''' </summary>
    Public Sub TrianglePointMs(ByVal t As Integer, ByRef p0 As PointM, ByRef p1 As PointM, ByRef p2 As PointM)
        p0 = _pointM(_triangle(t).p0)
        p1 = _pointM(_triangle(t).p1)
        p2 = _pointM(_triangle(t).p2)
    End Sub

    ''' <summary>
    ''' The arguments go in the order this Extent constructor takes them here: max X, min X, max Y,
    ''' min Y.
    ''' </summary>
    Public Function TriangleExtent(ByVal t As Integer) As Extent
        Return New Extent(TriangleMaxX(t), TriangleMinX(t), TriangleMaxY(t), TriangleMinY(t))
    End Function

    Public Function TriangleCentroid(ByVal t As Integer) As PointM
        Return DevelopmentTin.TriangleCentroid(_pointM(_triangle(t).p0), _pointM(_triangle(t).p1), _pointM(_triangle(t).p2))
    End Function

    Public Function TriangleShape(ByVal t As Integer) As TriangleShape
        Return New TriangleShape(_pointM(_triangle(t).p0), _pointM(_triangle(t).p1), _pointM(_triangle(t).p2))
    End Function

    ''' <summary>
    ''' Edge e of the TIN's edge list (see EdgeCount), from its first point to its second.
    ''' </summary>
    Public Function Edge(ByVal e As Integer) As SegmentM
        Return New SegmentM(_pointM(_edge(e).p0), _pointM(_edge(e).p1))
    End Function

    ''' <summary>
    ''' Edge e012 of triangle t: 0 runs p0-p1, 1 runs p1-p2 and 2 runs p2-p0.
    ''' </summary>
    Public Function Edge(ByVal t As Integer, ByVal e012 As Integer) As SegmentM
        Return New SegmentM(_pointM(_triangle(t).EdgePoint0(e012)), _pointM(_triangle(t).EdgePoint1(e012)))
    End Function

    ''' <summary>
    ''' Rebuilds the triangle adjacency and the edge list from the triangles' points.
    ''' </summary>
    Public Sub ComputeEdges()
        ComputeConnectivityAndEdges()
    End Sub

    ''' <summary>
    ''' Points come from CopyPoints and triangles from a clone of the array, and the constructor
    ''' rebuilds adjacency and edges, so the copy shares no triangle array with this TIN.
    ''' </summary>
    Public Function Copy() As TIN
        Return New TIN(CopyPoints(), CType(_triangle.Clone(), TinHelpers.TriangleStruct()))
    End Function

    ''' <summary>
    ''' Replaces the Z of every point, in point order.
    ''' </summary>
    Public Sub SetZ(ByVal z As IList(Of Single))
        ' z needs at least one entry per point. Only Z changes, so the plan-based cached Area and
        ' the triangle index stay valid. PointDataChanged is called once, after all points are
        ' updated.
        For i As Integer = 0 To _pointM.Count - 1
            Dim p As PointM = _pointM(i)
            p.Z = z(i)
            _pointM(i) = p
        Next
        PointDataChanged()
    End Sub

    ''' <summary>
    ''' Built on first use by EnsureTriangleSpatialIndex and not replaced afterwards, so it reflects
    ''' the triangles' X and Y at that time.
    ''' </summary>
    Private _triangleSpatialIndex As SpatialIndex(Of Integer)
    Private ReadOnly _triangleSpatialIndexLock As New Object

    ''' <summary>
    ''' Builds, once, the index of the triangles by their extents.
    ''' </summary>
    Public Sub EnsureTriangleSpatialIndex()
        ' The lock makes concurrent first calls build the index only once. The second argument is
        ' the triangle count divided by 32, kept within 1..4096: 10,000 triangles give 312 and 20
        ' triangles give 1.
        SyncLock _triangleSpatialIndexLock
            If _triangleSpatialIndex IsNot Nothing Then Return
            Dim index As New SpatialIndex(Of Integer)(Me, System.Math.Max(1, System.Math.Min(4096, TriangleCount() \ 32)))
            For t As Integer = 0 To TriangleCount() - 1
                index.Add(TriangleExtent(t), t)
            Next
            _triangleSpatialIndex = index
        End SyncLock
    End Sub

    ''' <summary>
    ''' Nothing until EnsureTriangleSpatialIndex has run.
    ''' </summary>
    Public Function GetTriangleSpatialIndex() As SpatialIndex(Of Integer)
        Return _triangleSpatialIndex
    End Function

    ''' <summary>
    ''' The first triangle containing pt (edges included), or -1.
    ''' </summary>
    Private Function FindTriangle(ByVal pt As PointM) As Integer
        EnsureTriangleSpatialIndex()
        ' The index narrows the candidates by extent and TriangleShape.Contains makes the final
        ' test. Where triangles share an edge, the first match in the index's order wins.
        For Each t As Integer In _triangleSpatialIndex.GetElements(pt)
            If TriangleShape(t).Contains(pt) Then Return t
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Z interpolated on the triangle holding the point, or NaN outside the TIN.
    ''' </summary>
    Public Function GetZofPointM(ByVal pt As PointM) As Double
        ' NaN both when no triangle holds the point and when ComputeZ reports failure.
        Dim t As Integer = FindTriangle(pt)
        Dim z As Double = Double.NaN
        If t < 0 OrElse Not TriangleShape(t).ComputeZ(pt, z) Then Return Double.NaN
        Return z
    End Function

    ''' <summary>
    ''' Sets values(i) to the TIN's Z at each point that lies on a triangle; other entries are left
    ''' as they are.
    ''' </summary>
    Public Sub ComputePointElevations(ByVal points As IPoints, ByVal values() As Single)
        ' values needs one entry per point of points. Entries for points off the TIN are left
        ' unchanged.
        For i As Integer = 0 To points.PointMCount - 1
            Dim z As Double = GetZofPointM(points.PointM(i))
            If Not Double.IsNaN(z) Then values(i) = CSng(z)
        Next
    End Sub

    ''' <summary>
    ''' As ComputePointElevations, but only for the entries that hold no data (-9999 or NaN).
    ''' </summary>
    Public Sub ComputePointElevationsIfNoData(ByVal points As IPoints, ByVal values() As Single)
        For i As Integer = 0 To points.PointMCount - 1
            ' Entries that already hold data are skipped, so only NoData or NaN entries are
            ' filled.
            If values(i) <> InterpolatedLayer.NoData AndAlso Not Single.IsNaN(values(i)) Then Continue For
            Dim z As Double = GetZofPointM(points.PointM(i))
            If Not Double.IsNaN(z) Then values(i) = CSng(z)
        Next
    End Sub

    ''' <summary>
    ''' Writes the TIN's Z into the raster's cells under each triangle. Returns True when any cell
    ''' was written.
    ''' </summary>
    Public Function Rasterize(ByVal raster As RasterM, ByVal values As Single()) As Boolean
        ' Returns at once when the raster's extent misses the TIN.
        If Not raster.Overlaps(Me) Then Return False
        Dim anyHits As Boolean = False
        Dim rt As New RasterizeTriangle(raster)
        For t As Integer = 0 To TriangleCount() - 1
            Dim p0, p1, p2 As PointM
            TrianglePointMs(t, p0, p1, p2)
            ' The callback gets a cell index n and its Z. Where triangles share cells, the later
            ' triangle's value is the one kept.
            rt.ComputeCellsZ(p0, p1, p2, Sub(n, z)
                                             values(n) = z
                                             anyHits = True
                                         End Sub)
        Next
        Return anyHits
    End Function

    ''' <summary>
    ''' The TIN's profile under polylines(i) is added to profiles(i) (a new profile where that is
    ''' Nothing): the Z where the line's vertices lie on triangles and where it crosses triangle
    ''' edges, by station along the line. Lines that miss the TIN keep what they had.
    ''' </summary>
    Public Sub ComputeProfiles(ByVal polylines As IList(Of Polyline), ByVal profiles() As Profile, Optional ByVal tolerance As Double = 0)
        ' ComputeProfile reads _triangleSpatialIndex directly, so the index is built here first.
        EnsureTriangleSpatialIndex()
        For i As Integer = 0 To polylines.Count - 1
            profiles(i) = ComputeProfile(polylines(i), tolerance, profiles(i))
        Next
    End Sub

    ''' <summary>
    ''' ComputeProfiles over the lines in parallel.
    ''' </summary>
    Public Sub ComputeProfilesParallel(ByVal polylines As IList(Of Polyline), ByVal profiles() As Profile, Optional ByVal tolerance As Double = 0)
        EnsureTriangleSpatialIndex()
        ' The index is built before the parallel loop so that no task builds it, and each task
        ' writes only its own profiles(i).
        System.Threading.Tasks.Parallel.For(0, polylines.Count, Sub(i) profiles(i) = ComputeProfile(polylines(i), tolerance, profiles(i)))
    End Sub

    Private Function ComputeProfile(ByVal pline As Polyline, ByVal tolerance As Double, ByVal existing As Profile) As Profile
        ' A missing line, or one whose bounding box misses the TIN, returns the existing profile
        ' unchanged.
        If pline Is Nothing OrElse Not pline.MBROverlaps(CType(Me, Feature)) Then Return existing
        ' When existing is given, points are added to it; otherwise they go to a new profile.
        Dim prof As Profile = If(existing, New Profile)
        Dim station As Double = 0
        ' station is the distance along the polyline to the start of segment s. So a crossing 3
        ' units into the second segment of a line whose first segment is 10 long gets station 13.
        For s As Integer = 0 To pline.SegmentCount - 1
            Dim seg As SegmentM = pline.Segment(s)
            For Each t As Integer In _triangleSpatialIndex.GetElements(seg)
                Dim tri As TriangleShape = TriangleShape(t)
                Dim z As Double
                ' Segment ends are added once for each candidate triangle that holds them, so the
                ' same station can appear several times before the final sort and CloneDedupe.
                If tri.ComputeZ(seg.A, z) Then prof.Add(station, z)
                If tri.ComputeZ(seg.B, z) Then prof.Add(station + seg.Length, z)
                For e As Integer = 0 To 2
                    Dim triEdge As SegmentM = Edge(t, e)
                    Dim x, y, t1, t2 As Double
                    If seg.Intersects(triEdge, x, y, t1, t2, tolerance) Then
                        ' Z at a crossing comes from the triangle edge, with t2 used as the
                        ' fraction along triEdge: t2 = 0.25 on an edge from Z 100 to Z 104 gives
                        ' 101.
                        prof.Add(station + seg.A.DistanceTo(x, y), triEdge.A.Z + t2 * (triEdge.B.Z - triEdge.A.Z))
                    End If
                Next
            Next
            station += seg.Length
        Next
        ' With no hits, the existing profile (which may be Nothing) is returned as it was.
        If prof.Count = 0 Then Return existing
        prof.SortByStation()
        Return prof.CloneDedupe()
    End Function

    ''' <summary>
    ''' The part of triangle t where V lies between minV and maxV, as a ring in pm (pm is cleared;
    ''' empty when no part of the triangle is in range).
    ''' </summary>
    Public Sub TriangleContour(ByVal t As Integer, ByVal minV As Double, ByVal maxV As Double, ByVal V As Func(Of PointM, Double), ByVal pm As PointMs)
        ' Each edge for which ParametricFractions accepts its end values with maxV and minV adds
        ' the point at f1 and, unless f2 equals f1, the point at f2. The bounds are passed high
        ' first, in the same order TriangleContourArea uses.
        pm.Clear()
        For e012 As Integer = 0 To 2
            Dim a As PointM = _pointM(_triangle(t).EdgePoint0(e012))
            Dim b As PointM = _pointM(_triangle(t).EdgePoint1(e012))
            Dim f1, f2 As Double
            If Utility.Math.ParametricFractions(V(a), V(b), maxV, minV, f1, f2) Then
                Dim s As New SegmentM(a, b)
                pm.Add(s.PointAtFraction(f1))
                If f2 <> f1 Then pm.Add(s.PointAtFraction(f2))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Area-weighted statistics of Z (or M) over the triangles; Nothing when the points hold no Z
    ''' (M).
    ''' </summary>
    Public ReadOnly Property SurfaceStatisticsZ As SurfaceStatistics
        Get
            Return ComputeSurfaceStatistics(Function(p) p.Z, MinZ, MaxZ)
        End Get
    End Property

    Public ReadOnly Property SurfaceStatisticsM As SurfaceStatistics
        Get
            Return ComputeSurfaceStatistics(Function(p) p.M, MinM, MaxM)
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the min or max is NaN. Triangles with a NaN value at any vertex are
    ''' skipped. Every other triangle adds its plan area and its three vertex values to a histogram
    ''' spanning minV..maxV.
    ''' </summary>
    Private Function ComputeSurfaceStatistics(ByVal v As Func(Of PointM, Double), ByVal minV As Double, ByVal maxV As Double) As SurfaceStatistics
        If Double.IsNaN(minV) OrElse Double.IsNaN(maxV) Then Return Nothing
        Dim h As New Histogram(minV, maxV)
        For t As Integer = 0 To TriangleCount() - 1
            Dim v0 As Double = v(_pointM(_triangle(t).p0))
            Dim v1 As Double = v(_pointM(_triangle(t).p1))
            Dim v2 As Double = v(_pointM(_triangle(t).p2))
            If Double.IsNaN(v0) OrElse Double.IsNaN(v1) OrElse Double.IsNaN(v2) Then Continue For
            h.AddTriangle(TriangleArea(t), v0, v1, v2)
        Next
        Return h.ComputeSurfaceStatistics()
    End Function
#End Region

End Class 'TIN
