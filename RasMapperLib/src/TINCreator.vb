''' <summary>
''' Creates a 2D TIN with ear clipping
''' </summary>
Public Class TINCreator

    ''' <summary>
    ''' Triangles collect in instance fields that Clear resets, so an instance must run one
    ''' triangulation at a time.
    ''' </summary>
    Private _pts As New List(Of PointM)
    Private _triangles As New List(Of TinHelpers.TriangleStruct)

    ''' <summary>
    ''' Empties triangulation
    ''' </summary>
    Private Sub Clear()
        _triangles.Clear()
        _pts.Clear()
    End Sub

    ''' <summary>
    ''' Adds a triangle from 3 points.
    ''' </summary>
    Private Function AddTriangle(ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer) As Integer
        Dim t As New TinHelpers.TriangleStruct
        t.AssignPoints(p0, p1, p2)
        _triangles.Add(t)

        Return _triangles.Count - 1
    End Function

    ''' <summary>
    ''' Calculates the TIN using the ear clipping technique
    ''' </summary>
    ''' <param name="pts">Points of a polygon</param>
    Public Function EarClipPolygonTIN(ByVal pts As PointMs, Optional filterTolerance As Double = 0.1) As Tin

        If pts.Count < 3 Then
            Return Nothing
        End If

        ' A repeated closing vertex is removed from the caller's list in place.
        If pts.First.EqualXY(pts.Last) Then
            pts.RemoveAt(pts.Count - 1)
        End If

        If pts.Count < 3 Then
            Return Nothing
        End If

        Clear()

        'Create linked list of points in the polygon
        Dim ll As New LinkedList(Of Integer)
        For p As Integer = 0 To pts.Count - 1
            ll.AddLast(p)
        Next

        'Loop applying the ear test to clip ears
        Dim llp, lln As LinkedListNode(Of Integer)
        Dim llp_start As LinkedListNode(Of Integer) = ll.First
        Dim lln_searcher As LinkedListNode(Of Integer)
        Dim closed As Boolean
        Dim removed0 As Integer = -1

        ' Each clipped ear removes one vertex, so an n-vertex ring yields n - 2 triangles; for
        ' example, a square gives two.
        Do While ll.Count <> 3

            ' A lap ends when the walk is back at the first node. If the vertex count has not
            ' changed since the previous lap, no ear was clipped, and the method returns Nothing.
            If llp_start Is ll.First Then
                'Fault detection
                If removed0 = ll.Count Then
                    Return Nothing
                End If
                removed0 = ll.Count
            End If

            llp = LLPrevious(llp_start, ll)
            lln = LLNext(llp_start, ll)

            'Check if ear is a (c)ounter(c)lock(w)ise triangle (this code assumes x right, y up)
            If Not pts.CLeftOfAB(llp.Value, llp_start.Value, lln.Value) Then

                'Its a clockwise triangle, check if any of the other points in the polygon are inside the ear
                lln_searcher = LLNext(lln, ll)
                closed = False
                ' Every remaining vertex other than the three corners is tested, and any one
                ' inside rejects this ear.
                Do While lln_searcher IsNot llp AndAlso Not closed
                    closed = pts.PointInTriangle(pts(lln_searcher.Value), llp.Value, llp_start.Value, lln.Value)
                    lln_searcher = LLNext(lln_searcher, ll)
                Loop

                If Not closed Then
                    ' Listing previous, next, then current swaps two corners of the walked order,
                    ' which reverses the triangle's winding.
                    AddTriangle(llp.Value, lln.Value, llp_start.Value)
                    ll.Remove(llp_start)
                End If
            Else
                'Else its a counter clockwise triangle
            End If

            ' The walk moves on whether or not the corner was clipped, because lln is still in the
            ' list either way.
            llp_start = lln
        Loop

        If ll.Count = 3 Then
            ' This uses the same previous-next-middle order as AddTriangle, so all triangles are
            ' wound alike.
            AddTriangle(ll.First.Value, ll.Last.Value, ll.First.Next.Value)
            Return New TIN(pts, _triangles.ToArray)
        Else
            Throw New Exception("Could not create Cell TIN.")
        End If
    End Function

    ''' <summary>
    ''' Wrapping at the ends makes the list act as a closed ring.
    ''' </summary>
    Private Function LLPrevious(ByVal lln As LinkedListNode(Of Integer), ByVal ll As LinkedList(Of Integer)) As LinkedListNode(Of Integer)
        If lln.Previous Is Nothing Then
            Return ll.Last
        Else
            Return lln.Previous
        End If
    End Function
    Private Function LLNext(ByVal lln As LinkedListNode(Of Integer), ByVal ll As LinkedList(Of Integer)) As LinkedListNode(Of Integer)
        If lln.Next Is Nothing Then
            Return ll.First
        Else
            Return lln.Next
        End If
    End Function

    ''' <summary>
    ''' This is the cross product of AB and AC, and a positive value puts C left of AB with y up.
    ''' For example, a (0,0), b (1,0), c (0,1) gives 1, so True; collinear points give 0, so False.
    ''' </summary>
    Private Function CLeftOfAB(ByVal a As Integer, ByVal b As Integer, ByVal c As Integer) As Boolean 'Assumes x right, y up
        Dim abx As Double = _pts(b).X - _pts(a).X
        Dim aby As Double = _pts(b).Y - _pts(a).Y
        Dim acx As Double = _pts(c).X - _pts(a).X
        Dim acy As Double = _pts(c).Y - _pts(a).Y
        Return (abx * acy - aby * acx > 0)
    End Function
End Class
