Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports RasMapperLib.TinHelpers
Imports System.IO

''' <summary>
''' This is a mutable triangulation made of a point list and triangles with deleted flags and
''' adjacency links (at0 to at2, -1 for none). It can be compacted in place or copied into a
''' separate Tin.
''' </summary>
Public Class DevelopmentTin

  'As this is called a development TIN it must first be modified for abstraction.  Things such as
  'prev and next should be abstracted into Triangulate namespace.
  Private _triangles As List(Of DevelopmentTriangle)

  Private _points As PointMs

  Private _extent As Extent

  ''' <summary>
  ''' Array of all DevelopmentTriangles
  ''' </summary>
  Public ReadOnly Property Triangles As List(Of DevelopmentTriangle)
    Get
      Return _triangles
    End Get
  End Property

  ReadOnly Property Points() As PointMs
    Get
      Return _points
    End Get
  End Property

  ReadOnly Property Extent() As Extent
    ' Get the bounds of this object
    Get
      Return _extent
    End Get
  End Property


  Sub New(triangles As List(Of DevelopmentTriangle), points As PointMs, extent As Extent)
    _triangles = triangles
    _points = points
    _extent = extent
  End Sub

  '''' <summary>
  '''' For testing a development TIN against the tin that triangle actually offers
  '''' </summary>
  Sub New(triangles As List(Of DevelopmentTriangle), points As PointMs)
    ' The extent covers every point in the list, including points that no triangle uses.
    Me.New(triangles, points, points.ComputeExtent)
  End Sub

  ''' <summary>
  '''  Removes triangles marked as deleted from the triangle list.
  '''  Also calls SqueezePoints() to remove points that are not used in the simulation.
  '''  After this method is run, the tin needs to be validated to ensure its integrity.
  ''' </summary>
  Public Sub RemoveDeletedTriangles()
    Dim writeIndex As Integer = 0

    ' The list is compacted in place. writeIndex never exceeds readIndex, so a slot is only
    ' overwritten after its triangle has been read, and triangles not yet visited still sit at
    ' their old indexes.
    For readIndex As Integer = 0 To _triangles.Count - 1
      Dim t As DevelopmentTriangle = _triangles(readIndex)

      If t.IsDeleted Then
        ' A live neighbour's link to readIndex is set to -1, so no surviving triangle keeps a link
        ' to a removed one.
        If t.at0 <> -1 Then
          _triangles(t.at0).ChangeAT(readIndex, -1)
        End If
        If t.at1 <> -1 Then
          _triangles(t.at1).ChangeAT(readIndex, -1)
        End If
        If t.at2 <> -1 Then
          _triangles(t.at2).ChangeAT(readIndex, -1)
        End If
      Else
        ' Neighbours learn the new index before the move. A neighbour that was already processed
        ' has itself moved, but this triangle's link to it was rewritten to its new slot when that
        ' neighbour was visited, so _triangles(t.at0) still finds it.
        If t.at0 <> -1 Then
          _triangles(t.at0).ChangeAT(readIndex, writeIndex)
        End If
        If t.at1 <> -1 Then
          _triangles(t.at1).ChangeAT(readIndex, writeIndex)
        End If
        If t.at2 <> -1 Then
          _triangles(t.at2).ChangeAT(readIndex, writeIndex)
        End If

        _triangles(writeIndex) = t
        writeIndex += 1

      End If

    Next

    ' This counts the trailing slots that now hold stale entries. For flags kept, deleted, kept it
    ' is 1, and the two kept triangles are in slots 0 and 1.
    Dim cnt As Integer = _triangles.Count - writeIndex

    If cnt > 0 Then
      _triangles.RemoveRange(writeIndex, cnt)
    End If

    ' This must run after the list is compacted. Every remaining triangle then marks its vertices
    ' as used, and the point remap below is applied to all of them.
    SqueezePoints()

    ' With no triangles left every point is dropped, and the extent becomes Nothing.
    If _points.Count = 0 Then
      _extent = Nothing
    Else
      _extent = _points.ComputeExtent()
    End If

  End Sub


  Private Sub SqueezePoints()

    Dim pointCount As Integer = 0

    Dim pointUsed() As Boolean = GetUsedPointArray()
    ' This is indexed by old point index and holds the new index, or -1 for a point that no
    ' remaining triangle uses.
    Dim triangleKeepMap() As Integer = GetRemappedPoints(pointUsed, pointCount)

    ' re-add used points
    For j As Integer = 0 To _points.Count - 1
      ' mapj never exceeds j, so one forward pass never overwrites a point that is still to be
      ' read. Example: used flags true, false, true map to 0, -1, 1.
      Dim mapj As Integer = triangleKeepMap(j)
      If mapj <> -1 Then
        _points(mapj) = _points(j)
      End If
    Next

    _points.RemoveRange(pointCount)

    ' re-map all the indexes of the triangles
    For i As Integer = 0 To _triangles.Count - 1
      ' Each remaining triangle marked its own vertices as used, so none of these lookups gives
      ' -1.
      Dim t As DevelopmentTriangle = _triangles(i)
      t.p0 = triangleKeepMap(t.p0)
      t.p1 = triangleKeepMap(t.p1)
      t.p2 = triangleKeepMap(t.p2)
    Next


  End Sub

  Public Function ContainsPoint(point As PointM) As Boolean

    ' The extent test is a quick reject before the triangle walk.
    If Not _extent.Contains(point) Then Return False

    Dim pointTriangle As Integer = FindTriangleContainingPoint(point)
    If pointTriangle = -1 Then Return False

    Return Not _triangles(pointTriangle).IsDeleted()

  End Function

  ''' <summary>
  '''  Used to determine if a point lies within a deleted triangle.  This ensures that when a point lies within a deltri but near another active triangle in a location
  '''  it is not also considered to be part of the deleted triangle.
  ''' </summary>
  ''' <param name="distanceTolerance">Up to what distance can a point lie outside of a deleted triangle before it should be considered as part of the deleted triangle.</param>
  ''' <returns>True if the point lies within a deleted triangle.</returns>
  Public Function ContainsPointBufferedFavorOutOfBounds(point As PointM, distanceTolerance As Double) As Boolean

    ' The extent is not widened here. The in-bounds variant widens it by distanceTolerance.
    If Not _extent.Contains(point) Then Return False

    Dim pointTriangleIdx As Integer = FindTriangleContainingPoint(point)

    If pointTriangleIdx = -1 Then Return False

    Dim pointTriangle As DevelopmentTriangle = _triangles(pointTriangleIdx)

    If pointTriangle.IsDeleted Then Return False

    ' Every deleted triangle that shares a vertex with the containing triangle is checked. A point
    ' within distanceTolerance of any of their edges counts as outside.
    For pointCount As Integer = 0 To 2
      Dim pointIndex As Integer = pointTriangle.AdjacentPointIdx(pointCount)

      ' The list also includes pointTriangleIdx itself, which is active here, so the IsDeleted
      ' test skips it.
      For Each adjacentTriangleIndex As Integer In TrianglesAroundPoint(pointIndex, pointTriangleIdx)
        If _triangles(adjacentTriangleIndex).IsDeleted Then
          For edgeCount As Integer = 0 To 2
            Dim triEdge As SegmentM = Edge(adjacentTriangleIndex, edgeCount)
            If triEdge.DistanceToPoint(point, SegmentM.RelativePosition.Undefined) < distanceTolerance Then Return False
          Next

        End If

      Next

    Next

    Return True


  End Function

  ''' <summary>
  '''   Used to determine if a point lies within a generated triangle.  This ensures that when a point lies within two triangles (one deleted and one generated) that it is only 
  '''   considered part of the generated triangle.
  ''' </summary>
  ''' <param name="distanceTolerance">Up to what distance can a point lie outside of a generated triangle before it can be considered as part of a different generated triangle.</param>
  ''' <returns>True if the point lies within a generated triangle.</returns>
  Public Function ContainsPointBufferedFavorInBounds(point As PointM, distanceTolerance As Double) As Boolean

    ' The extent is widened by distanceTolerance, so a point just outside it is not rejected
    ' before the edge test.
    If Not _extent.Extend(distanceTolerance).Contains(point) Then Return False

    Dim pointTriangleIdx As Integer = FindTriangleContainingPoint(point)

    If pointTriangleIdx = -1 Then Return False

    Dim pointTriangle As DevelopmentTriangle = _triangles(pointTriangleIdx)

    ' An active containing triangle decides the answer. Only a point inside a deleted triangle
    ' goes on to the edge test.
    If Not pointTriangle.IsDeleted Then Return True

    For pointCount As Integer = 0 To 2
      Dim pointIndex As Integer = pointTriangle.AdjacentPointIdx(pointCount)

      ' These are active triangles sharing a vertex with the deleted one. Being within
      ' distanceTolerance of any of their edges counts as inside.
      For Each adjacentTriangleIndex As Integer In TrianglesAroundPoint(pointIndex, pointTriangleIdx)
        If Not _triangles(adjacentTriangleIndex).IsDeleted Then
          For edgeCount As Integer = 0 To 2
            Dim triEdge As SegmentM = Edge(adjacentTriangleIndex, edgeCount)
            If triEdge.DistanceToPoint(point, SegmentM.RelativePosition.Undefined) < distanceTolerance Then Return True
          Next

        End If

      Next

    Next

    Return False

  End Function


  ''' <summary>
  '''   Given a point with a starting triangle, generates a list of tuples that represent each triangle attached to a point in a clockwise motion.  The tuple is a pair of
  '''   <Edge Triangle, Edge Point, Triangle>.  This essentially is a list of edge directed edges that search through the triangle point clockwise around the specified point.
  '''   This method uses TrianglesAroundPoint(), which can be either create a clockwise or counterclockwise list.
  ''' </summary>
  ''' <param name="point">Point to find triangles around.</param>
  ''' <param name="tri">Starting triangle.</param>
  ''' <returns>List of tuples representing a clockwise path around a point.</returns>
  Public Function TriEdgeTri(point As Integer, tri As Integer) As List(Of Tuple(Of Integer, Integer, Integer))

    ' Each tuple holds the triangle across the edge leaving point, the far vertex of that edge,
    ' and the triangle itself.
    Dim aroundTriangles As List(Of Integer) = TrianglesAroundPoint(point, tri)
    Dim result = New List(Of Tuple(Of Integer, Integer, Integer))

    ' all but the last point/tri combinations
    Dim this_p, that_p, this_t As Integer
    Dim thisTRI As DevelopmentTriangle
    For t = 0 To aroundTriangles.Count - 1
      thisTRI = _triangles(aroundTriangles(t))
      this_p = GetCW_EdgePoint(thisTRI, point)
      that_p = GetCW_EdgeTriangle(thisTRI, point)
      this_t = aroundTriangles(t)
      result.Add(New Tuple(Of Integer, Integer, Integer)(that_p, this_p, this_t))
    Next

    ' the last point/tri combination
    thisTRI = _triangles(aroundTriangles.Last)
    this_p = GetCCW_EdgePoint(thisTRI, point)
    ' In a closed ring the last triangle's trailing edge is the first triangle's leading edge, so
    ' its vertex matches the first tuple and nothing is added. Otherwise the fan's trailing edge
    ' gets its own tuple.
    If this_p = result(0).Item2 Then Return result
    ' In this closing tuple Item1 is the last triangle and Item3 is its neighbour across the
    ' trailing edge.
    that_p = aroundTriangles.Last
    this_t = GetCCW_EdgeTriangle(thisTRI, point)
    result.Add(New Tuple(Of Integer, Integer, Integer)(that_p, this_p, this_t))

    Return result

  End Function


  ''' <summary>
  ''' Given a point and a starting triangle will generate a clockwise list of triangles around that point.
  ''' </summary>
  ''' <param name="point">Point to find triangles around.</param>
  ''' <param name="startingTriangle">Starting triangle around the point.</param>
  ''' <returns></returns>
  Public Function TrianglesAroundPoint(point As Integer, startingTriangle As Integer) As List(Of Integer)

    ' point must be a vertex of startingTriangle, otherwise GetCCW_EdgeTriangle throws
    ' ArgumentException. The list always holds at least startingTriangle.
    Dim triangleList As New List(Of Integer)
    Dim nextTriangleIndex As Integer = startingTriangle
    Dim t As DevelopmentTriangle

    Do
      triangleList.Add(nextTriangleIndex)
      t = _triangles(nextTriangleIndex)
      nextTriangleIndex = GetCCW_EdgeTriangle(t, point)

    Loop While nextTriangleIndex <> startingTriangle AndAlso nextTriangleIndex <> -1

    If nextTriangleIndex = startingTriangle Then
      'This implies all the triangles around the point could be found.
      Return triangleList
    End If

    ' could not get all triangles around point.  Something is wrong with the TIN.  Must look ahead as well as behind
    nextTriangleIndex = startingTriangle
    ' The start is removed because the backward walk below re-inserts it as its first step. The
    ' finished list runs from the far end of the backward walk, through the start, to the end of
    ' the forward walk, all in the same turning direction as the first loop.
    triangleList.RemoveAt(0)

    Do
      triangleList.Insert(0, nextTriangleIndex)
      t = _triangles(nextTriangleIndex)
      nextTriangleIndex = GetCW_EdgeTriangle(t, point)

    Loop While nextTriangleIndex <> -1

    Return triangleList

  End Function


  ''' <summary>
  '''  Given a point and a starting triangle will generate a list of points around that point in a clockwise manner.
  ''' </summary>
  ''' <param name="point">Index of the point to look around.</param>
  ''' <param name="startingTriangle">Triangle that contains the point.</param>
  ''' <returns></returns>
  Public Function PointsAroundPoint(point As Integer, startingTriangle As Integer) As List(Of Integer)

    Dim triangleList As List(Of Integer) = TrianglesAroundPoint(point, startingTriangle)
    Dim result As New List(Of Integer)

    For i As Integer = 0 To triangleList.Count - 1
      Dim thisTriangleIndex As Integer = triangleList(i)
      Dim thisTriPoint As Integer = GetCW_EdgePoint(_triangles(thisTriangleIndex), point)
      result.Add(thisTriPoint)
    Next
    ' There is one vertex per triangle plus the trailing vertex of the last triangle. With
    ' consistent adjacency a closed ring repeats the first vertex at the end, while an open fan
    ' has one more point than triangles.
    Dim lastTriangleIndex As Integer = triangleList.Last
    Dim lastTriPoint As Integer = GetCCW_EdgePoint(_triangles(lastTriangleIndex), point)
    result.Add(lastTriPoint)

    Return result

  End Function

  ''' <summary>
  ''' Return the point in tri that the edge starts at when searching through triangles in a clockwise manner
  ''' </summary>
  ''' <param name="tri">
  ''' triangle
  ''' </param>
  ''' <param name="point">
  ''' point inside tri
  ''' </param>
  ''' <returns>
  '''  </returns>
  ''' <remarks>
  ''' </remarks>
  Private Function GetCW_EdgePoint(tri As DevelopmentTriangle, point As Integer) As Integer

    'Start at one vertex on the triangle and look for the other two edgePts
    If point = tri.p0 Then Return tri.p1
    If point = tri.p1 Then Return tri.p2
    If point = tri.p2 Then Return tri.p0

    Throw New ArgumentException("Point " & point.ToString & " does not belong to the triangle.")
  End Function

  ''' <summary>
  ''' Return the point in tri that the edge ends at when searching through triangles in a clockwise manner
  ''' </summary>
  ''' <param name="tri">
  ''' triangle
  ''' </param>
  ''' <param name="point">
  ''' point inside tri
  ''' </param>
  ''' <returns>
  '''  </returns>
  ''' <remarks>
  ''' </remarks>
  Private Function GetCCW_EdgePoint(tri As DevelopmentTriangle, point As Integer) As Integer
    'Start at one vertex on the triangle and look for the other two edgePts
    If point = tri.p0 Then Return tri.p2
    If point = tri.p1 Then Return tri.p0
    If point = tri.p2 Then Return tri.p1

    Throw New ArgumentException("Point " & point.ToString & " does not belong to the triangle.")

  End Function


  ''' <summary>
  ''' This pairs with GetCCW_EdgePoint. From p0 the trailing edge is p2 to p0, which is edge 2, so
  ''' the neighbour is at2. It relies on atK lying across edge K as Edge numbers them, and
  ''' GetCW_EdgeTriangle uses the same pairing.
  ''' </summary>
  Private Function GetCCW_EdgeTriangle(tri As DevelopmentTriangle, point As Integer) As Integer
    If point = tri.p0 Then Return tri.at2
    If point = tri.p1 Then Return tri.at0
    If point = tri.p2 Then Return tri.at1

    Throw New ArgumentException("Point " & point.ToString & " does not belong to the triangle.")
  End Function


  Private Function GetCW_EdgeTriangle(tri As DevelopmentTriangle, point As Integer) As Integer
    If point = tri.p0 Then Return tri.at0
    If point = tri.p1 Then Return tri.at1
    If point = tri.p2 Then Return tri.at2

    Throw New ArgumentException("Point " & point.ToString & " does not belong to the triangle.")

  End Function

  ''' <summary>
  ''' Fill the supplied triangles list with the indexes of the triangles containing the specified point
  ''' </summary>
  ''' <param name="p">
  ''' point index for which we want the list of triangles
  ''' </param>
  ''' <param name="point2TriangleMap">
  ''' maps each point to a slope triangle
  ''' </param>
  ''' <param name="triangles">
  ''' Collection to which triangles is added
  ''' </param>
  ''' <param name="pIsExternal">
  ''' </param>
  ''' <remarks>
  ''' Function fills the triangles collection with indexes of the triangles containing
  ''' the specified point. It moves across the triangles clockwise. When the apex point is
  ''' not on the convex hull, it finds the first triangle on the hull clockwise from the apex point
  ''' and then moves one edge at a time in a clockwise sweep, adding triangles until it reaches the last
  ''' triangle with the apex
  ''' </remarks>
  Public Sub PointTriangles(p As Integer, point2TriangleMap() As Integer, triangles As List(Of Integer), ByRef pIsExternal As Boolean)
    triangles.Clear()
    ' -1 means no triangle has p as a vertex. The list then stays empty and p is reported as
    ' external.
    Dim m_startPoint As Integer = point2TriangleMap(p)
    Dim pnt As Integer
    If m_startPoint > -1 Then
      triangles.Add(m_startPoint)
      pnt = m_startPoint
      ' The start is added once and not re-added. The loop stops when it returns to the start or
      ' reaches -1.
      Do
        pnt = TriangleAdjacentToEdgeBeforePoint(pnt, p)
        If pnt <> m_startPoint And pnt <> -1 Then triangles.Add(pnt)
      Loop While pnt <> m_startPoint And pnt <> -1


      If pnt = -1 Then
        ' We reached the edge of the triangulation before making a full loop back to
        ' the start point, this means p is on an edge of the convex hull, we need
        ' to sweep the loop in the opposite direction from the start point until we
        ' reach the edge of the triangulation, to make sure that we have all the
        ' triangles containing p
        pnt = m_startPoint
        pIsExternal = True
        Do
          ' Inserting at the front keeps one sweep order: triangles found here end up before the
          ' start, the farthest first.
          pnt = TriangleAdjacentToEdgeAfterPoint(pnt, p)
          If pnt <> -1 Then triangles.Insert(0, pnt)
        Loop While pnt <> -1
      Else
        pIsExternal = False
      End If
    Else
      pIsExternal = True
    End If
  End Sub

  ''' <summary>
  ''' Makes a map that allows lookup of the slope triangles that contain a point
  ''' </summary>
  ''' <returns>
  ''' array of which the index is point index and the value is a point to a triangle
  ''' </returns>
  ''' <remarks>
  ''' In Delaunay triangulation each point usually has many slope triangles containing it.
  ''' The array created by this function points to one of these triangles. The constructor
  ''' finds a pointer to one of the slope triangles surrounding each point
  ''' </remarks>
  Public Function CreatePoint2TriangleMap() As Integer()

    ' A point that no triangle uses keeps -1, and PointTriangles treats it as external.
    Dim point2TriangleMap(Points.Count - 1) As Integer

    ' Initialize
    For j As Integer = 0 To Points.Count - 1
      point2TriangleMap(j) = -1
    Next

    ' Later triangles overwrite earlier ones, so each point maps to the highest-index triangle
    ' that uses it. Deleted triangles are not skipped. Example: if triangles 3 and 7 share a
    ' vertex, the map holds 7.
    For i As Integer = 0 To Triangles.Count - 1
      point2TriangleMap(Triangles(i).p0) = i
      point2TriangleMap(Triangles(i).p1) = i
      point2TriangleMap(Triangles(i).p2) = i
    Next

    Return point2TriangleMap

  End Function


  Public Sub TriangleAdjacentIndexes(t As Integer, ByRef at0 As Integer, ByRef at1 As Integer, ByRef at2 As Integer)
    at0 = Triangles(t).at0
    at1 = Triangles(t).at1
    at2 = Triangles(t).at2
  End Sub

  ''' <summary>
  ''' Find the index of the triangle adjacent to the anti-clockwise edge of the triangle indexed by t
  ''' starting from the specified point p
  ''' </summary>
  ''' <param name="t">
  ''' The index of the triangle we are moving across
  ''' </param>
  ''' <param name="p">
  ''' The starting point for the edge we are moving across
  ''' </param>
  ''' <returns>
  ''' Index of the new triangle
  ''' </returns>
  ''' <remarks>
  ''' </remarks>
  Public Function TriangleAdjacentToEdgeBeforePoint(t As Integer, p As Integer) As Integer
    ' p is not checked. Any p that is neither p0 nor p1 is handled as p2, and the three functions
    ' below do the same.
    If Triangles(t).p0 = p Then
      Return Triangles(t).at2
    ElseIf Triangles(t).p1 = p Then
      Return Triangles(t).at0
    Else
      Return Triangles(t).at1
    End If
  End Function

    ''' <summary>
    ''' Find the index of the triangle adjacent to the clockwise edge of the triangle indexed by t
    ''' starting from the specified point p
    ''' </summary>
    ''' <param name="t">
    ''' The index of the triangle we are moving across
    ''' </param>
    ''' <param name="p">
    ''' The starting point for the edge we are moving across
    ''' </param>
    ''' <returns>
    ''' Index of the new triangle
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Function TriangleAdjacentToEdgeAfterPoint(t As Integer, p As Integer) As Integer
    If Triangles(t).p0 = p Then
      Return Triangles(t).at0
    ElseIf Triangles(t).p1 = p Then
      Return Triangles(t).at1
    Else
      Return Triangles(t).at2
    End If
  End Function


    ''' <summary>
    ''' Find the index of the point in a triangle that is reached when moving
    ''' anti-clockwise from a given point index
    ''' </summary>
    ''' <param name="t">
    ''' Triangle index
    ''' </param>
    ''' <param name="p">
    ''' Point index
    ''' </param>
    ''' <returns>
    ''' Index of the point in triangle t that is reached by moving anti-clockwise from
    ''' point p
    ''' </returns>
    ''' <remarks>
    ''' </remarks>
    Public Function TrianglePointBeforePoint(t As Integer, p As Integer) As Integer
    If Triangles(t).p0 = p Then
      Return Triangles(t).p2
    ElseIf Triangles(t).p1 = p Then
      Return Triangles(t).p0
    Else
      Return Triangles(t).p1
    End If
  End Function

  Public Function TrianglePointAfterPoint(t As Integer, p As Integer) As Integer
    If Triangles(t).p0 = p Then
      Return Triangles(t).p1
    ElseIf Triangles(t).p1 = p Then
      Return Triangles(t).p2
    Else
      Return Triangles(t).p0
    End If
  End Function

  ''' <summary>
  ''' Find the index of the triangle enclosing the specified point. If a specific triangle index is supplied
  ''' as a parameter then the search will begin from that triangle
  ''' </summary>
  ''' <param name="point">
  ''' The point to search for
  ''' </param>
  ''' <returns>
  ''' Index of the containing triangle
  ''' </returns>
  Public Function FindTriangleContainingPoint(point As PointM) As Integer
    'A number of search strategies are possible. This one begins at the last found triangle.
    'If that does not contain the point we look to the adjacent triangle that has the largest
    'negative value if cross product with the point is determined with each of the 3 sides
    'of the current triangle. Strangely under some circumstances steps taken with this
    'algorithm enter a loop. I haven't figured out a good way to avoid this. At the moment
    'we keep track of the triangle index values and if we enter a loop we just abort, deciding
    'that the point is outside the triangulation area. Has passed tests nearly 100%, but could
    'be faster by trying another tactic if we enter the loop. Also I have had "Index was outside the bounds of the array"
    'errors about three times in millions of tests using a database that gives many failures, suggesting an extreme
    'case would cause failure.

    'Search from the last found triangle. Hint: make an initial guess from the grid
    Static searchIndex As Integer = 0

    'Validate the fastGrid. Can get invalidated when we delete a point
    If searchIndex < 0 Then
      searchIndex = 0
    End If
    ' A Static local in an instance method lives per instance across calls, so each search starts
    ' from the triangle found last time. The list may have shrunk since then, hence the clamp back
    ' to 0.
    If searchIndex > _triangles.Count - 1 Then
      searchIndex = 0
    End If

    ' tNum counts steps, and the walk stops after as many steps as there are triangles. At least
    ' one triangle is required because the first pass indexes _triangles(searchIndex).
    Dim tNum As Integer = 0
    Dim tNumLast As Integer = -1
    Dim tNumLast2 As Integer = -1
    Static cross(2) As Double
    Dim newT As Integer


    Dim pointIndex As Integer

    Do
      With _triangles(searchIndex)
        ' CrossProduct is positive when the point lies left of the directed edge. With the
        ' counter-clockwise vertex order this test assumes, all three values are >= 0 inside the
        ' triangle or on its boundary.
        cross(0) = CrossProduct(_points(.p0), _points(.p1), point)
        cross(1) = CrossProduct(_points(.p1), _points(.p2), point)
        cross(2) = CrossProduct(_points(.p2), _points(.p0), point)

        ' The most negative value marks the edge the point is farthest outside of, and the walk
        ' crosses that edge next.
        pointIndex = Utility.Math.Min3Index(cross(0), cross(1), cross(2))

        If cross(pointIndex) >= 0.0 Then
          'point is within this triangle or on this triangles boundary
          'This is the preferred pointIndex
          Return searchIndex
        End If

        ' Deleted triangles are crossed like any other, so the index returned may be a deleted
        ' triangle. Callers test IsDeleted.
        newT = .AdjacentTriangleIdx(pointIndex)

        If newT <> -1 AndAlso tNumLast = newT Then
          'We are in a loop
          'This is a bail out point and means the point may or may not be inside of the tin.
          'This situation occurs when the point is outside of the extent
          Return searchIndex
        End If

        tNumLast = searchIndex
        searchIndex = newT
        tNum += 1
      End With

      ' -1 means the walk stepped across an edge with no neighbour.
      If (searchIndex = -1 Or tNum = _triangles.Count) Then
        'Uh oh! If program gets here we have a problem (hopefully impossible?)
        'Traversed the entire list and did not find the the point
        'This will happen if the Tin is not valid or if the point lies outside the tin's boundary
        Return -1
      End If


    Loop While (True)

  End Function


  ''' <summary>
  '''  Given an element and a side of the element returns that side.  The sides are based
  '''  on the points of the element.  For example, if these points were used to create 
  '''  an element Side 0 corresponds with allPtsOrig(t,0) and allPtsOrig(t,1).
  ''' </summary>
  ''' <param name="t">Index of the element to find the side.</param>
  ''' <param name="e012">Side of the element.</param>
  ''' <returns>Side of the element in the form of a SegmentM.</returns>
  Public Function Edge(t As Integer, e012 As Integer) As SegmentM

    Dim pt0 As PointM
    Dim pt1 As PointM
    Dim pt2 As PointM

    TrianglePointMs(t, pt0, pt1, pt2)

    Dim edgePts As SegmentM = Nothing

    ' Any e012 other than 0 or 1 gives edge 2, from p2 to p0.
    If e012 = 0 Then
      edgePts.A = pt0
      edgePts.B = pt1
    ElseIf e012 = 1 Then
      edgePts.A = pt1
      edgePts.B = pt2
    Else
      edgePts.A = pt2
      edgePts.B = pt0
    End If

    Return edgePts

  End Function


  Public Sub MarkDeleted(delTris As List(Of Integer))

    For Each tdx In delTris
      _triangles(tdx).MarkDeleted()
    Next

    ' The list is compacted at once. Any triangle or point index held elsewhere, including a
    ' point2TriangleMap, may no longer match afterwards.
    RemoveDeletedTriangles()

  End Sub

  ''' <summary>
  ''' Make all indexes consistent with the triangles they point to. This is useful when an old TIN
  ''' has some triangles removed so that the indexes of the other triangles change...they need
  ''' to be updated.
  ''' </summary>
  ''' <remarks>
  '''  This function ensures that the data structure is consistent after RemoveDeletedTriangles(), which
  '''  changes the index numbers of all triangles having a valid index higher than that of deleted triangles.
  ''' </remarks>
  Public Sub Validate()
    For i As Integer = 0 To _triangles.Count - 1
      With _triangles(i)
        ' Index to opposite triangles must point back to this triangle to guarantee that the triangulation
        ' is still consistent through the deletions
        If .at0 <> -1 Then _triangles(.at0).ChangeAT(i, i)
        If .at1 <> -1 Then _triangles(.at1).ChangeAT(i, i)
        If .at2 <> -1 Then _triangles(.at2).ChangeAT(i, i)
      End With
    Next

  End Sub

  ''' <summary>
  ''' Find the coordinates of the center of gravity of the specified triangle
  ''' </summary>
  ''' <param name="t">
  ''' The index of the triangle whose centre is required
  ''' </param>
  ''' <returns>
  ''' The coordinates of the triangle's center of gravity
  ''' </returns>
  Public Function TriangleCentroid(t As Integer) As PointM
    Dim p0, p1, p2 As PointM
    TrianglePointMs(t, p0, p1, p2)
    Return TriangleCentroid(p0, p1, p2)
  End Function

  ''' <summary>
  ''' Find the coordinates of the center of gravity of the triangle specified by its vertices
  ''' </summary>
  ''' <param name="pt0">
  ''' vertex0
  ''' </param>
  ''' <param name="pt1">
  ''' vertex1
  ''' </param>
  ''' <param name="pt2">
  ''' vertex0
  ''' </param>
  ''' <returns>
  ''' center of gravity of the triangle
  ''' </returns>
  Public Shared Function TriangleCentroid(pt0 As PointM, pt1 As PointM, pt2 As PointM) As PointM
    ' Makes lines from the triangle vertices to the midpoint of the opposite sides and returns
    ' the point where they cross
    Dim m1 As New SegmentM(pt0, pt1.MidPoint(pt2))
    ' The centroid is where two medians cross. Example: for (0,0), (3,0), (0,3) the median from
    ' (0,0) to (1.5,1.5) and the one from (3,0) to (0,1.5) cross at (1,1).
    Dim m2 As New SegmentM(pt1, pt0.MidPoint(pt2))
    Dim cgrav As PointM
    m1.Intersects(m2, cgrav.X, cgrav.Y, 0.01)

    Return cgrav
  End Function

  ''' <summary>
  ''' Find the coordinates of the center of the circumcircle for the specified triangle
  ''' </summary>
  ''' <param name="t">
  ''' The index of the triangle whose circumcircle parameters are required
  ''' </param>
  ''' <returns>
  ''' The coordinates of the circumcircle center
  ''' </returns>
  Public Function TriangleCircumcircle(t As Integer) As PointM
    Dim c As CircleM = _triangles(t).CircumCircleCompute(_points)
    Return New PointM(c.X, c.Y)
  End Function

  ''' <summary>
  '''  Creates a new Tin that does not include deleted triangles.
  '''  The tin returned from this method should be either saved by triangle,
  '''  or exit to file for quick viewing.
  ''' </summary>
  ''' <returns>Clean Tin.</returns>
  Public Function MakeCleanTin() As Tin

    Dim triangleCount As Integer = 0
    ' Both maps are built from the deleted flags without changing this TIN. Example: flags kept,
    ' deleted, kept, kept give the map 0, -1, 1, 2 and triangleCount 3.
    Dim triangleKeepMap() As Integer = MakeTriangleKeepMap(triangleCount)

    Dim pointUsed() As Boolean = GetUsedPointArray()
    Dim pointCount As Integer = 0
    Dim pointKeepMap() As Integer = GetRemappedPoints(pointUsed, pointCount)

    'Make the array triangles to copy the good triangles
    Dim pointsArray As PointMs = GetFinalPoints(pointCount, pointUsed)
    Dim finalTriangles() As TriangleStruct = GetFinalTriangles(triangleCount, pointKeepMap, triangleKeepMap)

    Return New Tin(pointsArray, finalTriangles)
  End Function

  ''' <summary>
  ''' Create a TIN with the original triangles restored (should equal the original mesh)
  ''' </summary>
  ''' <returns>A TIN with original triangles</returns>
  ''' <remarks>
  ''' Original points are kept in allPts, original triangles in allPtsOrig
  ''' </remarks>
  Public Function MakeTinWithDeletedTris() As Tin

    ' Make the array triangles
    Dim tinTriangles(_triangles.Count - 1) As TriangleStruct

    For ti As Integer = 0 To _triangles.Count - 1
      Dim devTri As DevelopmentTriangle = _triangles(ti)

      Dim newTri As New TriangleStruct
      newTri.p0 = devTri.p0
      newTri.p1 = devTri.p1
      newTri.p2 = devTri.p2
      newTri.at0 = devTri.at0
      newTri.at1 = devTri.at1
      newTri.at2 = devTri.at2
      newTri.EdgeType = devTri.GetFlags()

      tinTriangles(ti) = newTri

    Next

    ' All triangles are included, deleted or not, and indexes are left unchanged, so the adjacency
    ' needs no remapping.
    Return New Tin(_points, tinTriangles)

  End Function

  ''' <summary>
  '''  Exports the triangles in the development tin as features to a polygon feature layer.
  ''' </summary>
  ''' <param name="pfl">Polygon feature layer to add the shapes.</param>
  Public Sub ExportToPolygonFeatureLayer(pfl As PolygonFeatureLayer)

    Dim statusCol As String = "Status"
    pfl.AddAttributeColumn(statusCol, GetType(String), Nothing, DataColumnViewState.FreeRange)

    For ti As Integer = 0 To _triangles.Count - 1
      Dim dt As DevelopmentTriangle = _triangles(ti)
      Dim pts As New PointMs(3)
      pts.Add(_points(dt.p0))
      pts.Add(_points(dt.p1))
      pts.Add(_points(dt.p2))
      pfl.AddFeature(New Polygon(pts))
      If dt.IsDeleted() Then
        ' FeatureCount - 1 is the feature added just above.
        pfl.FeatureRow(pfl.FeatureCount - 1)(statusCol) = "Deleted"
      Else
        pfl.FeatureRow(pfl.FeatureCount - 1)(statusCol) = ""
      End If

    Next

  End Sub

  Public Sub TrianglePointMs(t As Integer, ByRef p0 As PointM, ByRef p1 As PointM, ByRef p2 As PointM)
    p0 = _points(Triangles(t).p0)
    p1 = _points(Triangles(t).p1)
    p2 = _points(Triangles(t).p2)
  End Sub


  ''' <summary>
  ''' Rasterized the Tins values onto a Raster object.
  ''' </summary>
  ''' <param name="raster">Raster object to have the values written to.</param>
  ''' <param name="values">Values to be written to the raster object.</param>
  ''' <returns>False if the raster has never been written to.</returns>
  ''' <remarks>
  ''' Should be made more efficient by ensuring that only cells within the triangles extent are
  ''' included
  ''' </remarks>
  '''  <remarks>
  '''  Also, should be triangle extents not the element extents
  '''  </remarks>
  Public Function Rasterize(raster As RasterM, values As Single()) As Boolean

    Dim anyHits As Boolean = False

    Dim rt As New RasterizeTriangle(raster)

    ' With no overlap nothing is written, and values keeps its contents.
    If Not raster.Overlaps(_extent) Then
      Return False
    End If

    ' Every triangle is written, deleted ones included. Where triangles cover the same cell, the
    ' higher index writes last.
    For t As Integer = 0 To Triangles.Count - 1
      Dim p0 As PointM
      Dim p1 As PointM
      Dim p2 As PointM
      TrianglePointMs(t, p0, p1, p2)
      rt.ComputeCellsZ(p0, p1, p2, Sub(n, z)
                                     values(n) = z
                                     anyHits = True
                                   End Sub)
    Next

    Return anyHits

  End Function

  Public Function Rasterize(raster As RasterM, mask() As Boolean) As Boolean

    Dim anyHits As Boolean = False

    Dim rt As New RasterizeTriangle(raster)

    If Not raster.Overlaps(_extent) Then
      Return False
    End If

    ' Cells are only ever set to True, so cells that are already True stay True.
    For t As Integer = 0 To Triangles.Count - 1

      Dim p0 As PointM
      Dim p1 As PointM
      Dim p2 As PointM
      TrianglePointMs(t, p0, p1, p2)
      rt.ComputeCells(p0, p1, p2, Sub(n)
                                    mask(n) = True
                                    anyHits = True
                                  End Sub)
    Next

    Return anyHits

  End Function


  ''' <summary>
  '''  Makes a map such that the index to an array corresponds to what triangle index needs to remain after removing deleted triangles.
  '''  Should be run prior to changing triangle indexes after a delete.
  ''' </summary>
  ''' <param name="triangleCount"></param>
  ''' <returns></returns>
  Private Function MakeTriangleKeepMap(ByRef triangleCount As Integer) As Integer()
    Dim triangleKeepMap(_triangles.Count - 1) As Integer
    triangleCount = 0
    For i As Integer = 0 To _triangles.Count - 1
      Dim t As DevelopmentTriangle = _triangles(i)
      If t.IsDeleted = False Then
        triangleKeepMap(i) = triangleCount
        triangleCount += 1
      Else
        triangleKeepMap(i) = -1
      End If
    Next
    Return triangleKeepMap
  End Function

  ''' <summary>
  ''' Determines which points are being used by a non-deleted triangle.
  ''' </summary>
  ''' <returns>Boolean array; True if the index corresponds to a point that is being used.</returns>
  Private Function GetUsedPointArray() As Boolean()

    Dim pointUsed(_points.Count - 1) As Boolean

    For i As Integer = 0 To _triangles.Count - 1
      Dim t As DevelopmentTriangle = _triangles(i)
      If Not t.IsDeleted Then
        pointUsed(t.p0) = True
        pointUsed(t.p1) = True
        pointUsed(t.p2) = True
      End If
    Next

    Return pointUsed

  End Function

  ''' <summary>
  ''' Creates a map to index the new point location in the point array after deleted
  '''  points are removed from the array.
  ''' </summary>
  ''' <param name="pointsUsed">Array of used points.</param>
  ''' <param name="pointCount">Number of used points.</param>
  ''' <returns>Int array; each element in the array corresponds to the index old point location
  ''' and the value at that index corresponds to the new location in the point array.</returns>
  Private Function GetRemappedPoints(pointsUsed() As Boolean, ByRef pointCount As Integer) As Integer()

    Dim pointKeepMap(_points.Count - 1) As Integer
    pointCount = 0
    For i As Integer = 0 To _points.Count - 1
      If pointsUsed(i) Then
        pointKeepMap(i) = pointCount
        pointCount += 1
      Else
        pointKeepMap(i) = -1
      End If
    Next

    Return pointKeepMap

  End Function

  ''' <summary>
  ''' After a triangle is marked as deleted, a substantial number of points may have been unused.
  ''' This squeezes out the used points into a new triangle.
  ''' </summary>
  ''' <param name="pointCount">Number of used points.</param>
  ''' <param name="pointsUsed">Array of used points.</param>
  ''' <returns>PointMs reflecting used points.</returns>
  Private Function GetFinalPoints(pointCount As Integer, pointsUsed() As Boolean) As PointMs

    Dim pointsArray As New PointMs()
    pointsArray.Capacity = pointCount
    ' Points are walked in index order, the same order GetRemappedPoints numbered them, so
    ' pointKeepMap values match positions in this list.
    For i As Integer = 0 To _points.Count - 1
      If pointsUsed(i) Then
        pointsArray.Add(_points(i))
      End If
    Next

    Return pointsArray
  End Function

  ''' <summary>
  ''' Removes unused triangles.  The Tin class will not allow a triangle with invalid
  ''' adjacency indexes to be added.  Therefore, this method not only removes deleted triangles but
  ''' makes sure that there are no triangles with index -1.
  ''' </summary>
  ''' <param name="triangleCount">Number of used triangles.</param>
  ''' <param name="pointKeepMap">Map used to find point locations after deleted
  ''' points are removed.</param>
  ''' <param name="triangleKeepMap">Map used to find triangle locations after deleted
  ''' triangles are removed.</param>
  ''' <returns>Array of TriangleStruct that contains only non-deleted
  ''' triangles.</returns>
  Private Function GetFinalTriangles(triangleCount As Integer, pointKeepMap() As Integer, triangleKeepMap() As Integer) As TriangleStruct()

    ' When every triangle is deleted, triangleCount is 0 and the array is empty.
    Dim finalTriangles(triangleCount - 1) As TriangleStruct
    For i As Integer = 0 To _triangles.Count - 1
      Dim t As DevelopmentTriangle = _triangles(i)

      If Not t.IsDeleted Then
        Dim newTri As TriangleStruct
        ' Map each point to the correct new point
        newTri.p0 = pointKeepMap(t.p0)
        newTri.p1 = pointKeepMap(t.p1)
        newTri.p2 = pointKeepMap(t.p2)

        ' Need to make the triangle series non-zero
        If t.at0 = -1 Then
          newTri.at0 = -1
        Else
          ' A neighbour that is deleted maps to -1, so a link into a removed triangle becomes -1,
          ' meaning no neighbour.
          newTri.at0 = triangleKeepMap(t.at0)
        End If
        If t.at1 = -1 Then
          newTri.at1 = -1
        Else
          newTri.at1 = triangleKeepMap(t.at1)
        End If
        If t.at2 = -1 Then
          newTri.at2 = -1
        Else
          newTri.at2 = triangleKeepMap(t.at2)
        End If

        newTri.EdgeType = t.GetFlags()

        ' triangleKeepMap(i) is never -1 here because this triangle is kept. Kept triangles fill
        ' slots 0 to triangleCount - 1 in their original order.
        finalTriangles(triangleKeepMap(i)) = newTri
      End If

    Next

    Return finalTriangles

  End Function


  ''' <summary>
  ''' Given 3 points, calculates the cross product
  ''' </summary>
  ''' <param name="a">
  ''' </param>
  ''' <param name="b">
  ''' </param>
  ''' <param name="c">
  ''' </param>
  ''' <returns>
  '''  </returns>
  ''' <remarks>
  ''' </remarks>
  Protected Function CrossProduct(a As PointM, b As PointM, c As PointM) As Double
    ' This is twice the signed area of a, b, c. Example: a (0,0), b (1,0), c (0,1) gives 1*1 - 0*0
    ' = 1, which is positive because c lies left of a->b.
    Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
  End Function

  ''' <summary>
  ''' Exports a bitmap to display triangulation for visual inspection
  ''' </summary>
  ''' <param name="heightWidth">
  ''' The output image will have this dimensions on its longest axis
  ''' </param>
  ''' <param name="filename">
  ''' The name of the file to save the bitmap in
  ''' </param>
  ''' <remarks>
  ''' </remarks>
  Public Sub DebugExportBitmap(filename As String, _offsetRestore As PointM, Optional heightWidth As Integer = 8000)

    ' Any existing file at filename is removed first.
    If IO.File.Exists(filename) Then IO.File.Delete(filename)

    Dim xmin, xmax, ymin, ymax As Double
    Me._points.MaxMinXY(xmax, xmin, ymax, ymin)
    Dim e As New Extent(xmin, xmax, ymin, ymax)
    e = e.Ratio(1.05)
    Dim height As Integer = heightWidth
    Dim width As Integer = heightWidth
    Dim aspect As Double
    ' The longer axis gets heightWidth pixels, and the other axis is scaled to keep the aspect.
    ' Example: a padded extent of 2000 by 1000 with heightWidth 8000 gives an 8000 by 4000 image.
    If e.DeltaX > e.DeltaY Then
      aspect = e.DeltaY / e.DeltaX
      height = width * aspect
    Else
      aspect = e.DeltaX / e.DeltaY
      width = height * aspect
    End If

    Dim bm As New Bitmap(width, height)
    'create a graphics variable from the bitmap using FromImage
    Dim g As Graphics = Graphics.FromImage(bm)
    Dim font As New Font("Verdana", 10, FontStyle.Regular)
    Try
    Dim raster As New RasterM(height, width, e.MaxX, e.MinX, e.MaxY, e.MinY)

    'Write the world file for future reference
    Dim worldFilename As String = Utilities.Path.CreateWorldFilename(filename)

    ' The world file lines are the x cell size, two rotation terms, and the negated y cell size
    ' because rows run downward. Then comes the centre of the upper-left pixel, hence the
    ' half-cell shifts. _offsetRestore is added only here, and the drawing uses the points as
    ' stored.
    Dim worldLines() As String = {raster.CellSize.ToString, "0", "0", "-" & raster.CellSize.ToString,
                                    Format$(raster.MinX + _offsetRestore.X + (raster.CellSize * 0.5)),
                                    Format$(raster.MaxY + _offsetRestore.Y - (raster.CellSize * 0.5))}

    IO.File.WriteAllLines(worldFilename, worldLines)

    For idx As Integer = 0 To _triangles.Count - 1
      Dim tri As DevelopmentTriangle = _triangles(idx)
      Dim pt0X As Integer = raster.Col(_points(tri.p0).X)
      Dim pt0Y As Integer = raster.Row(_points(tri.p0).Y)
      Dim pt1X As Integer = raster.Col(_points(tri.p1).X)
      Dim pt1Y As Integer = raster.Row(_points(tri.p1).Y)
      Dim pt2X As Integer = raster.Col(_points(tri.p2).X)
      Dim pt2Y As Integer = raster.Row(_points(tri.p2).Y)

      ' Labels sit at the mean of the three pixel positions, which is the triangle's centroid in
      ' image space.
      DebugExportDrawText(g, font, (pt0X + pt1X + pt2X) / 3, (pt0Y + pt1Y + pt2Y) / 3, idx.ToString)

      'Draw triangle edges
      g.DrawLine(DebugExportEdgePen(tri.IsEdge0Breakline, tri.IsEdge0Perimeter), pt0X, pt0Y, pt1X, pt1Y)
      g.DrawLine(DebugExportEdgePen(tri.IsEdge1Breakline, tri.IsEdge1Perimeter), pt1X, pt1Y, pt2X, pt2Y)
      g.DrawLine(DebugExportEdgePen(tri.IsEdge2Breakline, tri.IsEdge2Perimeter), pt2X, pt2Y, pt0X, pt0Y)

    Next

    'Draw the points
    For i As Integer = 0 To _points.Count - 1
      Dim pt As PointM = _points(i)
      Dim pX As Integer = raster.Col(pt.X)
      Dim pY As Integer = raster.Row(pt.Y)

      DebugExportDrawText(g, font, pX, pY, i.ToString)
      ' This draws a 5 by 5 dot centred on the vertex pixel.
      g.FillEllipse(Brushes.Red, pX - 2, pY - 2, 5, 5)

    Next

    'Save the bit map
    g.Dispose()
    bm.Save(filename)
    Finally
      font.Dispose()
      g.Dispose()
      bm.Dispose()
    End Try
    bm = Nothing

  End Sub

  Private Function DebugExportEdgePen(breakline As Boolean, perimeter As Boolean) As Pen

    ' Breakline is tested first, so an edge that is both a breakline and a perimeter is drawn
    ' blue.
    If breakline Then
      Return Pens.Blue
    ElseIf perimeter Then
      Return Pens.Red
    Else
      Return Pens.Gray
    End If

  End Function

  Private Sub DebugExportDrawText(g As Graphics, font As Font, xp As Integer, yp As Integer, text As String)
    Dim s As SizeF = g.MeasureString(text, font)
    g.DrawString(text, font, Brushes.Black, CSng(xp - s.Width * 0.5), CSng(yp - s.Height * 0.5))
  End Sub

  Public Function DebugExportTrisAsPolygonLayer(name As String) As PolygonFeatureLayer

    Dim pfl As New PolygonFeatureLayer(name)
    pfl.IsDebugLayer = True

    pfl.AddAttributeColumn("Deleted", GetType(Boolean), Nothing, DataColumnViewState.FreeRange)
    pfl.AddAttributeColumn("p0", GetType(Integer), Nothing, DataColumnViewState.FreeRange)
    pfl.AddAttributeColumn("p1", GetType(Integer), Nothing, DataColumnViewState.FreeRange)
    pfl.AddAttributeColumn("p2", GetType(Integer), Nothing, DataColumnViewState.FreeRange)
    pfl.AddAttributeColumn("at0", GetType(Integer), Nothing, DataColumnViewState.FreeRange)
    pfl.AddAttributeColumn("at1", GetType(Integer), Nothing, DataColumnViewState.FreeRange)
    pfl.AddAttributeColumn("at2", GetType(Integer), Nothing, DataColumnViewState.FreeRange)
    pfl.AddAttributeColumn("Edge 0", GetType(String), Nothing, DataColumnViewState.FreeRange)
    pfl.AddAttributeColumn("Edge 1", GetType(String), Nothing, DataColumnViewState.FreeRange)
    pfl.AddAttributeColumn("Edge 2", GetType(String), Nothing, DataColumnViewState.FreeRange)
    For index As Integer = 0 To Triangles.Count - 1
      Dim this_Triangle As DevelopmentTriangle = Triangles(index)
      Dim p0 As PointM
      Dim p1 As PointM
      Dim p2 As PointM
      TrianglePointMs(index, p0, p1, p2)

      Dim tri As New Polygon(New PointMs({p0, p1, p2}))

      ' The polygon is reversed when Area is negative, so every exported polygon has the same
      ' winding whatever the stored vertex order.
      If tri.Area < 0 Then tri = tri.Reverse()

      Dim row = pfl.AddFeature(tri)

      row("Deleted") = this_Triangle.IsDeleted
      row("p0") = this_Triangle.p0
      row("p1") = this_Triangle.p1
      row("p2") = this_Triangle.p2
      row("at0") = this_Triangle.at0
      row("at1") = this_Triangle.at1
      row("at2") = this_Triangle.at2

      Dim h As String = ""
      ' Breakline takes precedence over Perimeter, as in DebugExportEdgePen.
      If this_Triangle.IsEdge0Breakline Then
        h = "Breakline"
      ElseIf this_Triangle.IsEdge0Perimeter Then
        h = "Perimeter"
      Else
        h = "No Boundary"
      End If
      row("Edge 0") = h

      Dim i As String = ""
      If this_Triangle.IsEdge1Breakline Then
        i = "Breakline"
      ElseIf this_Triangle.IsEdge1Perimeter Then
        i = "Perimeter"
      Else
        i = "No Boundary"
      End If
      row("Edge 1") = i

      Dim j As String = ""
      If this_Triangle.IsEdge2Breakline Then
        j = "Breakline"
      ElseIf this_Triangle.IsEdge2Perimeter Then
        j = "Perimeter"
      Else
        j = "No Boundary"
      End If
      row("Edge 2") = j

    Next

    Return pfl

  End Function

  Public Function DebugExportEdges(name As String) As PolylineFeatureLayer

    Dim pfl As New PolylineFeatureLayer(name)
    pfl.IsDebugLayer = True

    pfl.AddAttributeColumn("Edge Type", GetType(String), Nothing, DataColumnViewState.FreeRange)
    For index As Integer = 0 To Triangles.Count - 1
      Dim this_Triangle As DevelopmentTriangle = Triangles(index)
      Dim p0 As PointM
      Dim p1 As PointM
      Dim p2 As PointM
      TrianglePointMs(index, p0, p1, p2)

      ' Each triangle writes all three of its edges, so an edge shared by two triangles appears
      ' twice, once with each triangle's label.
      Dim edgeLine0 As New Polyline(New PointMs({p0, p1}))
      Dim row = pfl.AddFeature(edgeLine0)
      Dim h As String = ""
      If this_Triangle.IsEdge0Breakline Then
        h = "Breakline"
      ElseIf this_Triangle.IsEdge0Perimeter Then
        h = "Perimeter"
      Else
        h = "No Boundary"
      End If
      row("Edge Type") = h

      Dim edgeLine1 As New Polyline(New PointMs({p1, p2}))
      Dim row1 = pfl.AddFeature(edgeLine1)
      Dim i As String = ""
      If this_Triangle.IsEdge1Breakline Then
        i = "Breakline"
      ElseIf this_Triangle.IsEdge1Perimeter Then
        i = "Perimeter"
      Else
        i = "No Boundary"
      End If
      row1("Edge Type") = i

      Dim edgeLine2 As New Polyline(New PointMs({p2, p0}))
      Dim row2 = pfl.AddFeature(edgeLine2)
      Dim j As String = ""
      If this_Triangle.IsEdge2Breakline Then
        j = "Breakline"
      ElseIf this_Triangle.IsEdge2Perimeter Then
        j = "Perimeter"
      Else
        j = "No Boundary"
      End If
      row2("Edge Type") = j

    Next

    Return pfl

  End Function

  Public Sub DebugExportShapefile(filename As String)

    Dim pfl As PolygonFeatureLayer = DebugExportTrisAsPolygonLayer("empty")
    ShapefileStorage.WriteShapefile(pfl, filename, "")

  End Sub


End Class
