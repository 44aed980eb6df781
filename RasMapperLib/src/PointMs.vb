''' <summary>
''' Ordered points forming a line. Segment i joins points i and i + 1, so SegmentCount is Count - 1,
''' and -1 when empty. NaN marks a missing Z or M throughout.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class PointMs
    Inherits List(Of PointM)
    Implements IPoints, ISegments, IGraphic

#Region "Constructors"

    ''' <summary>
    ''' Constructor
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Construct from existing nodes
    ''' </summary>
    Public Sub New(ByVal elements As IList(Of PointM))
        MyBase.AddRange(elements)
    End Sub

    ''' <summary>
    ''' Construct from existing nodes
    ''' </summary>
    Public Sub New(ByVal elements As IEnumerable(Of PointM))
        MyBase.AddRange(elements)
    End Sub

    ''' <summary>
    ''' Construct from existing nodes
    ''' </summary>
    Public Sub New(ByVal elements As IPoints)
        Me.AddRange(elements)
    End Sub

    ''' <summary>
    ''' Construct from arrays
    ''' </summary>
    Public Sub New(ByVal x() As Double, ByVal y() As Double)
        ' y must have at least as many entries as x; extra y values are ignored.
        MyBase.New(x.Count)
        For i As Integer = 0 To x.Count - 1
            MyBase.Add(New PointM(x(i), y(i)))
        Next
    End Sub

    ''' <summary>
    ''' Construct from SegmentM
    ''' </summary>
    Public Sub New(ByVal segment As SegmentM)
        MyBase.New(2)
        MyBase.Add(segment.A)
        MyBase.Add(segment.B)
    End Sub

    Public Sub New(ByVal startCount As Integer)
        MyBase.New(startCount)
    End Sub

#End Region
#Region "Public Add Methods"

    ''' <summary>Add a point using x,y values </summary>
    Public Overloads Sub Add(ByVal x As Double, ByVal y As Double)
        Dim pt As New PointM()
        pt.Assign(x, y)
        MyBase.Add(pt)
    End Sub

    ''' <summary>Add a point using x,y,z values </summary>
    Public Overloads Sub Add(ByVal x As Double, ByVal y As Double, ByVal z As Double)
        Dim pt As New PointM()
        pt.Assign(x, y, z)
        MyBase.Add(pt)
    End Sub

    ''' <summary>Add a point using x,y,z,m values </summary>
    Public Overloads Sub Add(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal m As Double)
        Dim pt As New PointM()
        pt.Assign(x, y, z, m)
        MyBase.Add(pt)
    End Sub

    Public Overloads Sub Add(ByVal segment As SegmentM)
        MyBase.Add(segment.A)
        MyBase.Add(segment.B)
    End Sub

    ''' <summary>
    ''' Appends while dropping near-duplicate and near-collinear vertices. A new point within
    ''' colinearTolerance of the last point replaces it. Otherwise, if the last point lies within
    ''' colinearTolerance of the segment from the second-to-last point to the new one, the new point
    ''' replaces it, so a straight run keeps only its ends. Example: (0,0),(1,0) then (2,0.001) with
    ''' tolerance 0.01: (1,0) is about 0.0005 from the new segment, giving (0,0),(2,0.001).
    ''' </summary>
    Public Overloads Sub Add(ByVal point As PointM,
                   ByVal colinearTolerance As Double)
        If MyBase.Count <= 1 Then
            MyBase.Add(point)
            Exit Sub
        End If
        Dim lastPoint As PointM = MyBase.Item(Me.Count - 1)
        If lastPoint.CloseTo(point, colinearTolerance) Then
            Me.Item(Me.Count - 1) = point
            Exit Sub
        End If
        Dim seg As New SegmentM(MyBase.Item(Me.Count - 2), point)
        Dim dist As Double
        Dim pos As SegmentM.RelativePosition = SegmentM.RelativePosition.Undefined
        dist = seg.DistanceToPoint(Me.Last, pos)
        If dist < colinearTolerance Then
            MyBase.Item(Me.Count - 1) = point
            Exit Sub
        End If
        MyBase.Add(point)
    End Sub

    ''' <summary>Add a point to this Pointms unless the last point in this array is identical.</summary>
    Public Sub AddNew(ByVal pointM As PointM)
        If Me.Count = 0 Then
            MyBase.Add(pointM)
            Exit Sub
        End If
        ' Only the immediately preceding point is compared, so a repeat further back is still
        ' added.
        If Not Me.Last.Equal(pointM) Then
            MyBase.Add(pointM)
        End If
    End Sub

    ''' <summary>Add an array of PointMs to this PointMs </summary>
    Public Overloads Sub AddRange(ByVal pointM() As PointM)
        ' Capacity is raised once up front so the adds below do not regrow the backing array.
        If Me.Capacity < Me.Count + pointM.Count Then
            Me.Capacity = Me.Count + pointM.Count
        End If
        For Each pt As PointM In pointM
            MyBase.Add(pt)
        Next
    End Sub

    ''' <summary>Add array of PointMs to this PointMs</summary>
    Public Overloads Sub AddRange(ByVal points As PointMs)
        If Me.Capacity < Me.Count + points.Count Then
            Me.Capacity = Me.Count + points.Count
        End If
        For Each point As PointM In points
            MyBase.Add(point)
        Next
    End Sub

    ''' <summary>Add array of PointMs to this PointMs</summary>
    Public Overloads Sub AddRange(ByVal points As PointMs, ByVal nearTolerance As Double)
        If Me.Capacity < Me.Count + points.Count Then
            Me.Capacity = Me.Count + points.Count
        End If
        For Each point As PointM In points
            If MyBase.Count = 0 Then
                MyBase.Add(point)
            Else
                If Not Me.Last.CloseTo(point, nearTolerance) Then
                    MyBase.Add(point)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Add array of PointMs to this PointMs. If the first or last point has a fraction > 0 then
    ''' this fraction will be used to create a point that is added to this PointMs.
    ''' </summary>
    Public Overloads Sub AddRange(ByVal points As PointMs,
                                  ByVal startPoint As PointOnPolyline,
                                  ByVal endPoint As PointOnPolyline)
        ' Adds the part of points between two positions on it. The start point is always added,
        ' followed by vertices SegmentIndex + 1 through endPoint.SegmentIndex. With an end
        ' Fraction of 0, the end position is vertex endPoint.SegmentIndex, already added, so it is
        ' skipped. Example: start on segment 1, end on segment 3 at 0.25: start, vertices 2 and 3,
        ' end.
        MyBase.Add(startPoint.PointM)
        For i As Integer = startPoint.SegmentIndex + 1 To endPoint.SegmentIndex
            MyBase.Add(points.Item(i))
        Next
        If endPoint.Fraction > 0 Then
            MyBase.Add(endPoint.PointM)
        End If
    End Sub


    ''' <summary>Add an arbitrary number of PointMs to this PointMs</summary>
    Public Overloads Sub AddRange(ByVal ParamArray pointMsParamArray() As PointMs)
        For Each PointMs As PointMs In pointMsParamArray
            AddRange(PointMs)
        Next
    End Sub

    ''' <summary>Assign arrays of X and Y values to this PointMs</summary>
    Public Overloads Sub AddRange(ByVal count As Integer,
                               ByVal x() As Double,
                               ByVal y() As Double)
        Dim pt As New PointM()
        For i As Integer = 0 To count - 1
            pt.Assign(x(i), y(i))
            MyBase.Add(pt)
        Next
    End Sub

    ''' <summary>Assign arrays of X and Y values to this PointMs at and offset into thee arrays represented by startIndex and count. This
    ''' overload is intended to be used by a concatenation routine that places multiple arrays of x's and y's into a single
    ''' large set of x and y arrays.</summary>
    Public Overloads Sub AddRange(ByVal startIndex As Integer,
                                 ByVal count As Integer,
                                 ByVal x() As Double,
                                 ByVal y() As Double)
        Dim pt As New PointM()
        ' Reads indexes startIndex through startIndex + count - 1: startIndex 10 with count 3
        ' reads 10, 11 and 12.
        For i As Integer = startIndex To startIndex + count - 1
            pt.Assign(x(i), y(i))
            MyBase.Add(pt)
        Next
    End Sub

    ''' <summary>Parse a string of comma and/or space delimted data into this PointMs.</summary>
    Public Overloads Sub AddRange(ByVal CommaAndSpaceDelimtedData As String)
        ' Tokens are split on single spaces only. Each is handed to PointM.TryParse, and a token
        ' it rejects is skipped. Capacity is reserved for every token, including rejected ones.
        Dim arr() As String = CommaAndSpaceDelimtedData.Trim.Split(New Char() {" "c})
        If Me.Capacity < Me.Count + arr.Count Then
            Me.Capacity = Me.Count + arr.Count
        End If
        Dim pt As New PointM
        For i As Integer = 0 To arr.Count - 1
            If RasMapperLib.PointM.TryParse(arr(i), pt) Then
                MyBase.Add(pt)
            End If
        Next
    End Sub

    ''' <summary>Parse a string of space delimted numbers coming in dimension-by-dimension and add points into this PointMs.</summary>
    Public Overloads Sub AddRange(ByVal dimension As Integer,
                               ByVal posList As String)
        ' Coordinates come in groups of dimension values: X, Y, then Z and M. A point is added
        ' after each full group. Values past the fourth in a group are skipped, and an incomplete
        ' final group is dropped. The string is not trimmed, so each empty token from a repeated
        ' or edge space still takes a slot. A token that fails to parse leaves 0, as
        ' Double.TryParse does.
        Dim arr() As String = posList.Split(New Char() {" "c})
        Dim d As Integer = 0
        Dim pt As New PointM
        ' Z and M stay NaN, the missing mark, when dimension is below 3 or 4, since only the
        ' parsed fields are overwritten.
        pt.SetToNaN()
        For i As Integer = 0 To arr.Count - 1
            If d = 0 Then
                Double.TryParse(arr(i), pt.X)
            ElseIf d = 1 Then
                Double.TryParse(arr(i), pt.Y)
            ElseIf d = 2 Then
                Double.TryParse(arr(i), pt.Z)
            ElseIf d = 3 Then
                Double.TryParse(arr(i), pt.M)
            End If
            d += 1
            If d = dimension Then
                MyBase.Add(pt)
                d = 0
            End If
        Next
    End Sub

    ''' <summary>Add IPoints (e.g. Segments, Polyline, PointMs or Polygon) to this PointMs</summary>
    Public Overloads Sub AddRange(ByVal points As IPoints)
        If Me.Capacity < Me.Count + points.PointMCount Then
            Me.Capacity = Me.Count + points.PointMCount
        End If
        For i As Integer = 0 To points.PointMCount - 1
            MyBase.Add(points.PointM(i))
        Next
    End Sub

    ''' <summary>Add IPoints (e.g. Segments, Polyline, PointMs or Polygon) to this PointMs. You can control whether the 
    ''' first and last point of the input gets added by using the </summary>
    Public Overloads Sub AddRange(ByVal points As IPoints,
                              ByVal excludeFirst As Boolean,
                              ByVal excludeLast As Boolean)
        Dim first As Integer = 0
        Dim last As Integer = points.PointMCount - 1
        If excludeFirst Then first = 1
        If excludeLast Then last -= 1
        ' cnt counts what remains after exclusions, so a one-point input with either end excluded
        ' adds nothing. Example: 5 points with both ends excluded add indexes 1 to 3.
        Dim cnt As Integer = last - first + 1
        If cnt > 0 Then
            If Me.Capacity < Me.Count + points.PointMCount Then
                Me.Capacity = Me.Count + cnt
            End If
            For i As Integer = first To last
                MyBase.Add(points.PointM(i))
            Next
        End If
    End Sub

    ''' <summary>Add a point to this PointMs unless it is identical to the last point in this PointMs.</summary>
    Public Sub AddRangeNew(ByVal points As IPoints)
        For i As Integer = 0 To points.PointMCount - 1
            Me.AddNew(points.PointM(i))
        Next
    End Sub

    ''' <summary>Add an array of PointMs to this PointMs in reverse order</summary>
    Public Sub AddRangeReverse(ByVal ptMs As PointMs)
        If Me.Capacity < Me.Count + ptMs.Count Then
            Me.Capacity = Me.Count + ptMs.Count
        End If
        For i As Integer = ptMs.Count - 1 To 0 Step -1
            MyBase.Add(ptMs.Item(i))
        Next
    End Sub

    ''' <summary>Add an array of PointMs to this PointMs in reverse order</summary>
    Public Sub AddRangeReverse(ByVal pms As List(Of PointM))
        If Me.Capacity < Me.Count + pms.Count Then
            Me.Capacity = Me.Count + pms.Count
        End If
        For i = pms.Count - 1 To 0 Step -1
            MyBase.Add(pms.Item(i))
        Next
    End Sub

    ''' <summary>
    ''' Add array of PointMs to this PointMs in reverse order. If the first or last point has a fraction > 0 then
    ''' this fraction will be used to create a point that is added to this PointMs.
    ''' </summary>
    Public Sub AddRangeReverse(ByVal points As PointMs,
                               ByVal startPoint As PointOnPolyline,
                               ByVal endPoint As PointOnPolyline)
        ' Walks the same span backwards: end point, vertices endPoint.SegmentIndex down to
        ' startPoint.SegmentIndex + 1, then start point. Both ends are added whatever their
        ' Fraction.
        MyBase.Add(endPoint.PointM)
        For i As Integer = endPoint.SegmentIndex To startPoint.SegmentIndex + 1 Step -1
            MyBase.Add(points.Item(i))
        Next
        MyBase.Add(startPoint.PointM)
    End Sub

    ''' <summary>Add IPoints (e.g. Segments, Polyline, PointMs or Polygon) to this PointMs in reverse order</summary>
    Public Sub AddRangeReverse(ByVal points As IPoints)
        If Me.Capacity < Me.Count + points.PointMCount Then
            Me.Capacity = Me.Count + points.PointMCount
        End If
        For i As Integer = points.PointMCount - 1 To 0 Step -1
            MyBase.Add(points.PointM(i))
        Next
    End Sub

#End Region
#Region "Public Remove Methods"

    ''' <summary>Remove points starting with the indexToStartRemoving-th and removing to the end of this PointMs</summary>
    Public Overloads Sub RemoveRange(ByVal indexToStartRemoving As Integer)
        MyBase.RemoveRange(indexToStartRemoving, Me.Count - indexToStartRemoving)
    End Sub

    ''' <summary>Pass an array of flags indicating which points to remove. True means remove the point. </summary>
    Public Sub RemovePoints(ByVal remove() As Boolean)
        ' One pass compacts kept points toward the front in their original order. count is the
        ' number removed so far, which is also how far each kept point moves. remove needs at
        ' least Count entries. Example: flags False, True, False move point 2 into slot 1, then
        ' one point is cut from the end.
        Dim count As Integer = 0
        For i As Integer = 0 To Me.Count - 1
            If remove(i) Then
                count += 1
            Else
                If i <> count Then
                    MyBase.Item(i - count) = MyBase.Item(i)
                End If
            End If
        Next
        Do While count <> 0
            MyBase.RemoveAt(Me.Count - 1)
            count -= 1
        Loop
    End Sub

#End Region
#Region "Public CopyTo Methods"

    ''' <summary>Copies this PointMs to the target PointMs</summary>
    Public Overloads Sub CopyTo(ByVal target As PointMs)
        ' target is cleared before reading, so passing this list leaves it empty.
        target.Clear()
        If target.Capacity < Me.Count Then
            target.Capacity = Me.Count
        End If
        For i As Integer = 0 To Me.Count - 1
            target.Add(MyBase.Item(i))
        Next
    End Sub

    ''' <summary>Copies this PointMs to the target PointMs</summary>
    Public Overloads Sub CopyTo(ByVal target As IList(Of PointM))
        target.Clear()
        For i As Integer = 0 To Me.Count - 1
            target.Add(MyBase.Item(i))
        Next
    End Sub

    ''' <summary>Copy this PointMs out into arrays of X and Y values. The arrays are set to Nothing if this
    ''' PointMs is empty.</summary>
    Public Overloads Sub CopyTo(ByRef x() As Double,
                               ByRef y() As Double)
        If Me.Count > 0 Then
            ReDim x(Me.Count - 1)
            ReDim y(Me.Count - 1)
            For i As Integer = 0 To Me.Count - 1
                Dim pt As PointM = MyBase.Item(i)
                x(i) = pt.X
                y(i) = pt.Y
            Next
        Else
            x = Nothing
            y = Nothing
        End If
    End Sub

    Private Sub AssignZ(ByVal index As Integer, ByVal z As Double)
        Dim point As PointM = MyBase.Item(index)
        point.Z = z
        MyBase.Item(index) = point
    End Sub

    Private Sub AssignM(ByVal index As Integer, ByVal m As Double)
        Dim point As PointM = MyBase.Item(index)
        point.M = m
        MyBase.Item(index) = point
    End Sub

    Private Sub AssignZM(ByVal index As Integer,
                         ByVal z As Double,
                         ByVal m As Double)
        Dim point As PointM = MyBase.Item(index)
        point.Z = z
        point.M = m
        MyBase.Item(index) = point
    End Sub

#End Region
#Region "Equals"

    Public Overloads Function Equals(ByVal pts As PointMs) As Boolean
        If Me.Count <> pts.Count Then
            Return False
        End If
        For i As Integer = 0 To pts.Count - 1
            If Not Me.PointM(i).Equal(pts.PointM(i)) Then
                Return False
            End If
        Next
        Return True
    End Function

#End Region
#Region "Max Min Stuff"

    ''' <summary>
    ''' The Z range is included only if no point lacks Z, and M only when Z is also complete. With Z
    ''' complete but M missing, a six-value extent is made. At least one point with X and Y set is
    ''' needed, since a -1 index reaches Item and throws.
    ''' </summary>
    Public Function ComputeExtent() As Extent
        Dim indexMaxX As Integer
        Dim indexMinX As Integer
        Dim indexMaxY As Integer
        Dim indexMinY As Integer
        Dim indexMaxZ As Integer
        Dim indexMinZ As Integer
        Dim indexMaxM As Integer
        Dim indexMinM As Integer

        MaxMinIndexes(indexMaxX, indexMinX, indexMaxY, indexMinY,
                      indexMaxZ, indexMinZ, indexMaxM, indexMinM)
        If indexMaxZ >= 0 AndAlso indexMaxM >= 0 Then
            Return New Extent(
                MyBase.Item(indexMaxX).X,
                MyBase.Item(indexMinX).X,
                MyBase.Item(indexMaxY).Y,
                MyBase.Item(indexMinY).Y,
                MyBase.Item(indexMaxZ).Z,
                MyBase.Item(indexMinZ).Z,
                MyBase.Item(indexMaxM).M,
                MyBase.Item(indexMinM).M)
        ElseIf indexMaxZ >= 0 Then
            Return New Extent(
                MyBase.Item(indexMaxX).X,
                MyBase.Item(indexMinX).X,
                MyBase.Item(indexMaxY).Y,
                MyBase.Item(indexMinY).Y,
                MyBase.Item(indexMaxZ).Z,
                MyBase.Item(indexMinZ).Z)
        Else
            Return New Extent(
                MyBase.Item(indexMaxX).X,
                MyBase.Item(indexMinX).X,
                MyBase.Item(indexMaxY).Y,
                MyBase.Item(indexMinY).Y)
        End If
    End Function

    ''' <summary>Get limits of the X and Y coordinates</summary>
    Public Sub MaxMinXY(ByRef maxX As Double,
                        ByRef minX As Double,
                        ByRef maxY As Double,
                        ByRef minY As Double)
        ' An empty list leaves the ByRef values as passed in.
        If Me.Count = 0 Then
            Exit Sub
        End If
        Dim indexMaxX As Integer
        Dim indexMinX As Integer
        Dim indexMaxY As Integer
        Dim indexMinY As Integer
        Dim indexMaxZ As Integer
        Dim indexMinZ As Integer
        Dim indexMaxM As Integer
        Dim indexMinM As Integer
        MaxMinIndexes(indexMaxX, indexMinX, indexMaxY, indexMinY, indexMaxZ, indexMinZ, indexMaxM, indexMinM)
        maxX = Me.Item(indexMaxX).X
        minX = Me.Item(indexMinX).X
        maxY = Me.Item(indexMaxY).Y
        minY = Me.Item(indexMinY).Y
    End Sub

    ''' <summary>Returns the indexes of the points to a PointMs with the max and min for x, y, z, and m</summary>
    Public Overloads Sub MaxMinIndexes(ByRef maxX As Integer,
                                       ByRef minX As Integer,
                                       ByRef maxY As Integer,
                                       ByRef minY As Integer,
                                       ByRef maxZ As Integer,
                                       ByRef minZ As Integer,
                                       ByRef maxM As Integer,
                                       ByRef minM As Integer)
        ' -1 marks a dimension with no result: an empty list, or a NaN in any point.
        maxX = -1 : minX = -1 : maxY = -1 : minY = -1 : maxZ = -1 : minZ = -1 : maxM = -1 : minM = -1
        Dim _maxX As Double = Double.MinValue, minXX As Double = Double.MaxValue
        Dim _maxY As Double = Double.MinValue, minYY As Double = Double.MaxValue
        Dim _maxZ As Double = Double.MinValue, minZZ As Double = Double.MaxValue
        Dim _maxM As Double = Double.MinValue, minMM As Double = Double.MaxValue
        For i As Integer = 0 To Me.Count - 1
            With Me.Item(i)
                MaxMinValue(i, .X, maxX, _maxX, minX, minXX)
                MaxMinValue(i, .Y, maxY, _maxY, minY, minYY)
                MaxMinValue(i, .Z, maxZ, _maxZ, minZ, minZZ)
                MaxMinValue(i, .M, maxM, _maxM, minM, minMM)
            End With
        Next
    End Sub

    ''' <summary>Returns the indexes of the points to a PointMs with the max and min for x, y, z, and m</summary>
    Public Overloads Shared Sub MaxMinIndexes(ByVal vals As IList(Of PointM),
                        ByRef maxX As Integer,
                        ByRef minX As Integer,
                        ByRef maxY As Integer,
                        ByRef minY As Integer,
                        ByRef maxZ As Integer,
                        ByRef minZ As Integer,
                        ByRef maxM As Integer,
                        ByRef minM As Integer)
        maxX = -1 : minX = -1 : maxY = -1 : minY = -1 : maxZ = -1 : minZ = -1 : maxM = -1 : minM = -1
        Dim _maxX As Double = Double.MinValue, minXX As Double = Double.MaxValue
        Dim _maxY As Double = Double.MinValue, minYY As Double = Double.MaxValue
        Dim _maxZ As Double = Double.MinValue, minZZ As Double = Double.MaxValue
        Dim _maxM As Double = Double.MinValue, minMM As Double = Double.MaxValue
        For i As Integer = 0 To vals.Count - 1
            With vals.Item(i)
                MaxMinValue(i, .X, maxX, _maxX, minX, minXX)
                MaxMinValue(i, .Y, maxY, _maxY, minY, minYY)
                MaxMinValue(i, .Z, maxZ, _maxZ, minZ, minZZ)
                MaxMinValue(i, .M, maxM, _maxM, minM, minMM)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Tracks the running max and min of one dimension. A NaN value resets both indexes to -1 and
    ''' both values to NaN. Once maxValue is NaN, later values are ignored, so one missing value
    ''' makes the whole dimension report -1.
    ''' </summary>
    Private Shared Sub MaxMinValue(ByVal i As Integer,
                                   ByVal v As Double,
                                   ByRef maxIndex As Integer,
                                   ByRef maxValue As Double,
                                   ByRef minIndex As Integer,
                                   ByRef minValue As Double)
        If Double.IsNaN(v) Then
            maxIndex = -1 : minIndex = -1
            maxValue = Double.NaN
            minValue = Double.NaN
            Exit Sub
        End If
        If Not Double.IsNaN(maxValue) Then
            If maxIndex = -1 Or v > maxValue Then
                maxIndex = i
                maxValue = v
            End If
            If minIndex = -1 Or v < minValue Then
                minIndex = i
                minValue = v
            End If
        End If
    End Sub

#End Region
#Region "Nearest Neighbor Line-ness"

    ''' <summary>
    ''' Average distance from each point to its nearest other point. Up to 50 points, every pair is
    ''' compared. Beyond that, points are binned with SpatialIndex and neighbours are sought only
    ''' inside the same bin, so a point near a bin edge can get a longer distance than its true one.
    ''' The result is the mean of the bin averages, each bin counted once whatever its size.
    ''' </summary>
    Public Function NearestNeighborRepresentativeAverageDistance() As Double
        Dim repAvgDist As Func(Of IList(Of PointM), Double) =
            Function(ByVal pts As IList(Of PointM)) As Double
                ' One point has no neighbour; NaN lets the caller skip it.
                If pts.Count <= 1 Then
                    Return Double.NaN
                End If
                Dim sum As Double = 0
                Dim cnt As Integer = 0
                For i As Integer = 0 To pts.Count - 1
                    Dim pt As PointM = pts(i)
                    Dim minDist As Double = Double.MaxValue
                    For j As Integer = 0 To pts.Count - 1
                        If i <> j Then
                            Dim pt2 As PointM = pts(j)
                            Dim dist As Double = pt.DistanceTo(pt2)
                            minDist = Math.Min(minDist, dist)
                        End If
                    Next
                    sum += minDist
                    cnt += 1
                Next
                Return sum / cnt
            End Function
        If Me.Count <= 50 Then
            Return repAvgDist.Invoke(Me)
        Else
            Dim ext As Extent = ComputeExtent()
            ' The second argument is Count / 50 capped at 4096: 1,000 points give 20 and 300,000
            ' give 4096.
            Dim si As New SpatialIndex(Of Integer)(ext,
                                                   Math.Min(Me.Count / 50,
                                                            4096))
            For i As Integer = 0 To Me.Count - 1
                si.Add(Me.PointM(i), i)
            Next
            Dim sum As Double = 0
            Dim cnt As Integer = 0
            For i As Integer = 0 To si.Bins.Count - 1
                Dim bin As List(Of Integer) = si.Bins(i)
                Dim dist As Double = repAvgDist(bin.Select(Function(idx) Me.PointM(idx)).ToList())
                If Not Double.IsNaN(dist) Then
                    sum += dist
                    cnt += 1
                End If
            Next
            ' NaN when every bin held one point or none.
            If cnt = 0 Then
                Return Double.NaN
            End If
            Return sum / cnt
        End If
    End Function

    ''' <summary>
    ''' Rounds each nearest-neighbour distance to sigFigs significant digits and returns the value
    ''' seen most often. mapping returns the full value-to-count table. Binning above 50 points
    ''' works as in NearestNeighborRepresentativeAverageDistance.
    ''' </summary>
    Public Function NearestNeighborMostCommonDistance(Optional ByVal sigFigs As Integer = 3,
                                                      Optional ByRef mapping As Dictionary(Of Double, Integer) = Nothing) As Double
        'Round all nearest neighbor distances to sigFigs significant digits
        '  and find the most common value
        If sigFigs <= 0 Then
            Throw New ArgumentException("sigFigs")
        End If
        mapping = New Dictionary(Of Double, Integer)
        Dim counts As Dictionary(Of Double, Integer) = mapping
        Dim increaseMapping As Action(Of IList(Of PointM)) =
            Sub(ByVal pts As IList(Of PointM))
                If pts.Count <= 1 Then
                    Exit Sub
                End If
                For i As Integer = 0 To pts.Count - 1
                    Dim pt As PointM = pts(i)
                    Dim minDist As Double = Double.MaxValue
                    For j As Integer = 0 To pts.Count - 1
                        If i <> j Then
                            Dim pt2 As PointM = pts(j)
                            Dim dist As Double = pt.DistanceTo(pt2)
                            minDist = Math.Min(minDist, dist)
                        End If
                    Next
                    Dim dist1 As Double = RoundToSignificantDigits(minDist, sigFigs)
                    If counts.ContainsKey(dist1) Then
                        counts(dist1) += 1
                    Else
                        counts(dist1) = 1
                    End If
                Next
            End Sub
        If Me.Count <= 50 Then
            increaseMapping.Invoke(Me)
        Else
            Dim ext As Extent = ComputeExtent()
            Dim si As New SpatialIndex(Of Integer)(ext,
                                                   Math.Min(Me.Count / 50,
                                                            4096))
            For i As Integer = 0 To Me.Count - 1
                si.Add(Me.PointM(i), i)
            Next
            For i As Integer = 0 To si.Bins.Count - 1
                Dim bin As List(Of Integer) = si.Bins(i)
                increaseMapping(bin.Select(Function(idx) Me.PointM(idx)).ToList())
            Next
        End If
        ' Ties go to whichever key the dictionary yields first. NaN comes back when no point had a
        ' neighbour.
        Dim maxCount As Integer = 0
        Dim maxKey As Double = Double.NaN
        For Each kvp As KeyValuePair(Of Double, Integer) In counts
            If kvp.Value > maxCount Then
                maxCount = kvp.Value
                maxKey = kvp.Key
            End If
        Next
        Return maxKey
    End Function

    ''' <summary>
    ''' Example: 1234.5 with 3 digits: Log10 is 3.09, scale is 10^4 = 10000, 0.12345 rounds to
    ''' 0.123, and the result is 1230. Math.Round rounds halves to even by default. Zero is returned
    ''' directly because Log10(0) is negative infinity.
    ''' </summary>
    Public Shared Function RoundToSignificantDigits(ByVal d As Double, ByVal digits As Integer) As Double
        If d = 0 Then
            Return 0
        End If
        Dim scale As Double = Math.Pow(10.0,
                                       Math.Floor(Math.Log10(Math.Abs(d))) + 1)
        Return scale * Math.Round(d / scale, digits)
    End Function

#End Region
#Region "Has Methods"

    Public Function HasZ() As Boolean
        For Each Pt As PointM In Me
            If Pt.HasZ Then
                Return True
            End If
        Next
        Return False
    End Function

    Public Function HasM() As Boolean
        For Each Pt As PointM In Me
            If Pt.HasM Then
                Return True
            End If
        Next
        Return False
    End Function

#End Region
#Region "Other Compute Methods"

    ''' <summary>Compute the length of this PointMs</summary>
    Public Function ComputeLength() As Double
        Dim length As Double = 0
        For i As Integer = 1 To Me.Count - 1
            length += MyBase.Item(i).DistanceTo(MyBase.Item(i - 1))
        Next
        Return length
    End Function

    ''' <summary>Compute the area witin this PointMs.</summary>
    Public Function ComputeArea() As Double
        ' Trapezoid sum over every edge of the ring. At i = 0 it includes the closing edge from
        ' the last point to the first, so the ring need not repeat its first point; if it does,
        ' that edge adds 0. The result is signed, with the sign set by the ring's direction. Fewer
        ' than two points give 0.
        Dim area As Double = 0
        Dim Seg As SegmentM
        For i As Integer = 0 To Me.SegmentCount
            If i = 0 Then
                Seg.Assign(MyBase.Item(i), MyBase.Item(Me.Count - 1))
            Else
                Seg.Assign(MyBase.Item(i), MyBase.Item(i - 1))
            End If
            Dim dx As Double = Seg.DeltaX()
            Dim y0 As Double = Seg.A.Y
            Dim y1 As Double = Seg.B.Y
            area += 0.5 * (y0 + y1) * dx
        Next
        Return area
    End Function

#End Region
#Region "PointMs Interface Methods"

    Public Function PointMCount() As Integer Implements IPoints.PointMCount
        Return MyBase.Count
    End Function

    Public Function PointM(ByVal index As Integer) As PointM Implements IPoints.PointM
        Return MyBase.Item(index)
    End Function

    Public Function FirstPointM() As PointM Implements IPoints.FirstPointM
        Return Me.First
    End Function

    Public Function LastPointM() As PointM Implements IPoints.LastPointM
        Return Me.Last
    End Function

#End Region
#Region "Segments Interface Methods"

    ''' <summary>
    ''' index must be between 0 and Count - 2.
    ''' </summary>
    Public Function Segment(ByVal index As Integer) As SegmentM Implements ISegments.Segment
        Dim s As SegmentM
        s.A = MyBase.Item(index)
        s.B = MyBase.Item(index + 1)
        s.Index = index
        Return s
    End Function

    Public Function SegmentCount() As Integer Implements ISegments.SegmentCount
        Return MyBase.Count - 1
    End Function

    Public Function SegmentFirst() As SegmentM
        Dim s As SegmentM
        s.A = MyBase.Item(0)
        s.B = MyBase.Item(1)
        s.Index = 0
        Return s
    End Function

    Public Function SegmentLast() As SegmentM
        Dim s As SegmentM
        ' At least two points are needed.
        Dim lastptx As Integer = MyBase.Count - 1
        s.A = MyBase.Item(lastptx - 1)
        s.B = MyBase.Item(lastptx)
        s.Index = lastptx - 1
        Return s
    End Function

#End Region
#Region "Discretize and/or Add Z-Values"

    ''' <summary>Convert this polyline to a PointMs with a discretization that is evenly spaced up to a given
    ''' maximum spacing. Z values are computed by a proportional allocation of the any Z-values
    ''' that exist on this input polyline. M-values are discarded.</summary>
    Public Function DiscretizeLine(ByVal maxStep As Double,
                                   Optional ByRef lineLength As Double = 0) As PointMs
        ' Returns Nothing for fewer than two points or a zero-length line. maxStep must be
        ' positive. The step is shrunk so the length divides evenly: length 10 with maxStep 3
        ' gives 4 steps of 2.5. nSteps and stepDistance are computed before the zero-length check,
        ' but the NaN they get then is never used.
        If MyBase.Count <= 1 Then
            Return Nothing
        End If
        Dim ptMs As New PointMs
        lineLength = ComputeLength()
        Dim nSteps As Integer = Math.Ceiling(lineLength / maxStep)
        Dim Seg As SegmentM
        Dim stepDistance As Double = lineLength / nSteps
        If lineLength = 0 Then
            Return Nothing
        End If
        ptMs.Add(Me.First)
        Dim cumulativeLength As Double = 0
        Dim nextStep As Double = stepDistance
        For i As Integer = 0 To Me.SegmentCount - 1
            Seg = Me.Segment(i)
            Dim segLength As Double = Seg.Length
            ' A zero-length segment would divide by zero below and adds nothing.
            If segLength = 0.0# Then
                Continue For
            End If
            While nextStep <= cumulativeLength + segLength
                Dim Fraction As Double = (nextStep - cumulativeLength) / segLength
                ptMs.Add(Seg.PointAtFraction(Fraction))
                nextStep += stepDistance
            End While
            cumulativeLength += segLength
        Next
        ' Add last point of input PointMs
        If Me.Last.DistanceTo(ptMs.Last) > stepDistance * 0.01 Then
            ' Added unless the last step already landed within 1% of a step from it, which avoids
            ' a near-duplicate when rounding places the final step on the end.
            ptMs.Add(Me.Last)
        End If
        Return ptMs
    End Function

#End Region
#Region "Z-values and M-values"

    Public Function GetZ() As Double()
        Dim arr(Me.Count - 1) As Double
        For i As Integer = 0 To Me.Count - 1
            arr(i) = Me.Item(i).Z
        Next
        Return arr
    End Function

    ''' <summary>Return an array of M-vales - an array of NaN values if the M values do not exist</summary>
    Public Function GetM() As Double()
        Dim arr(Me.Count - 1) As Double
        For i As Integer = 0 To Me.Count - 1
            arr(i) = Me.Item(i).M
        Next
        Return arr
    End Function

    Public Sub RemoveZM()
        ' NaN is the missing mark that ComputeExtent and Project test for.
        SetZM(Double.NaN, Double.NaN)
    End Sub

    Public Sub SetZ(ByVal z As Double)
        For i As Integer = 0 To Me.Count - 1
            Dim point As PointM = MyBase.Item(i)
            point.Z = z
            MyBase.Item(i) = point
        Next
    End Sub

    Public Sub SetZ(ByVal z() As Double)
        For i As Integer = 0 To Me.Count - 1
            Dim point As PointM = MyBase.Item(i)
            point.Z = z(i)
            MyBase.Item(i) = point
        Next
    End Sub

    Public Sub SetM(ByVal m As Double)
        For i As Integer = 0 To Me.Count - 1
            Dim point As PointM = MyBase.Item(i)
            point.M = m
            MyBase.Item(i) = point
        Next
    End Sub

    Public Sub SetM(ByVal m() As Double)
        For i As Integer = 0 To Me.Count - 1
            Dim point As PointM = MyBase.Item(i)
            point.M = m(i)
            MyBase.Item(i) = point
        Next
    End Sub

    Public Sub SetZM(ByVal z As Double,
                     ByVal m As Double)
        For i As Integer = 0 To Me.Count - 1
            Dim point As PointM = MyBase.Item(i)
            point.Z = z
            point.M = m
            MyBase.Item(i) = point
        Next
    End Sub

    Public Sub SetZM(ByVal z() As Double,
                     ByVal m() As Double)
        For i As Integer = 0 To Me.Count - 1
            Dim point As PointM = MyBase.Item(i)
            point.Z = z(i)
            point.M = m(i)
            MyBase.Item(i) = point
        Next
    End Sub

    Public Sub SwapZM()
        For i As Integer = 0 To Me.Count - 1
            Dim point As PointM = MyBase.Item(i)
            point.SwapZM()
            MyBase.Item(i) = point
        Next
    End Sub

    ''' <summary>
    ''' Z grows in proportion to distance along the line. Example: segment lengths 3 and 1 with
    ''' startZ 0 and endZ 8 give 0, 6, 8. The last point is set to endZ exactly. A zero-length line
    ''' gives NaN for the inner points. At least one point is needed.
    ''' </summary>
    Public Sub SetLinearZ(ByVal startZ As Double,
                          ByVal endZ As Double)
        AssignZ(0, startZ)
        Dim currLength As Double = 0
        Dim totalLength As Double = ComputeLength()
        For i As Integer = 1 To Me.Count - 2
            currLength += MyBase.Item(i).DistanceTo(MyBase.Item(i - 1))
            Dim fraction As Double = currLength / totalLength
            Dim currZ As Double = startZ * (1 - fraction) + endZ * fraction
            AssignZ(i, currZ)
        Next
        AssignZ(Me.Count - 1, endZ)
    End Sub

    ''' <summary>
    ''' Same as SetLinearZ for M. The loop also reaches the last point, which is then set to endM
    ''' exactly.
    ''' </summary>
    Public Sub SetLinearM(ByVal startM As Double,
                          ByVal endM As Double)
        AssignM(0, startM)
        Dim currLength As Double = 0
        Dim totalLength As Double = ComputeLength()
        For i As Integer = 1 To Me.Count - 1
            currLength += MyBase.Item(i).DistanceTo(MyBase.Item(i - 1))
            Dim fraction As Double = currLength / totalLength
            Dim currM As Double = startM * (1 - fraction) + endM * fraction
            AssignM(i, currM)
        Next
        AssignM(Me.Count - 1, endM)
    End Sub

    Public Sub SetLinearZM(ByVal startZ As Double,
                           ByVal endZ As Double,
                           ByVal startM As Double,
                           ByVal endM As Double)
        AssignZM(0, startZ, startM)
        Dim currLength As Double = 0
        Dim totalLength As Double = ComputeLength()
        For i As Integer = 1 To Me.Count - 1
            currLength += MyBase.Item(i).DistanceTo(MyBase.Item(i - 1))
            Dim fraction As Double = currLength / totalLength
            Dim currZ As Double = startZ * (1 - fraction) + endZ * fraction
            Dim currM As Double = startM * (1 - fraction) + endM * fraction
            AssignZM(i, currZ, currM)
        Next
        AssignZM(Me.Count - 1, endZ, endM)
    End Sub

#End Region
#Region "Point Lookup Methods"

    Public Function PointMAtFraction(ByVal fraction As Double) As PointM
        Dim segIndex As Integer
        Dim segFraction As Double
        Return PointOnPolylineAtFraction(fraction, segIndex, segFraction)
    End Function

    Public Function PointAtFraction(ByVal fraction As Double) As PointOnPolyline
        Dim segIndex As Integer
        Dim segFraction As Double
        Dim point As PointM = PointOnPolylineAtFraction(fraction, segIndex, segFraction)
        Return New PointOnPolyline(point, segIndex, segFraction)
    End Function

    ''' <summary>
    ''' fraction is a share of the total length, clamped to the ends. Example: segment lengths 4 and
    ''' 6 with fraction 0.5 give length 5, segment 1, and segFraction (5 - 4) / 6 = 0.167. Because
    ''' the target length is above zero here, a zero-length segment is never chosen, so
    ''' segmentLength is not zero in the division.
    ''' </summary>
    Public Function PointOnPolylineAtFraction(ByVal fraction As Double,
                                                 ByRef segIndex As Integer,
                                                 ByRef segFraction As Double) As PointM
        If fraction <= 0 Then
            segIndex = 0
            segFraction = 0
            Return Me.First
        End If
        If fraction >= 1 Then
            segIndex = Me.SegmentCount - 1
            segFraction = 1
            Return Me.Last
        End If
        fraction = Utility.Math.GetInRange(fraction, 0, 1)
        Dim length As Double = ComputeLength() * fraction
        If length = 0 Then
            segIndex = 0
            segFraction = 0
            Return Me.First
        End If

        Dim cumulativeLength As Double = 0
        Dim LengthBefore As Double
        For i As Integer = 0 To Me.SegmentCount - 1
            LengthBefore = cumulativeLength
            Dim segmentLength As Double = Me.Segment(i).Length
            cumulativeLength += segmentLength
            If cumulativeLength >= length Then
                segIndex = i
                segFraction = (length - LengthBefore) / segmentLength
                Return Me.Segment(i).PointAtFraction(segFraction)
            End If
        Next
        ' Reached only when rounding leaves the summed lengths just short of the target.
        segIndex = Me.SegmentCount - 1
        segFraction = 1
        Return Me.Last
    End Function

    Public Function PointAtDistance(ByVal distance As Double) As PointOnPolyline
        Dim cumulativeLength As Double = 0
        Dim LengthBefore As Double
        For i As Integer = 0 To Me.SegmentCount - 1
            Dim Seg As SegmentM = Me.Segment(i)
            LengthBefore = cumulativeLength
            Dim segmentLength As Double = Seg.Length
            cumulativeLength += segmentLength
            If cumulativeLength >= distance Then
                Dim SegFraction As Double = (distance - LengthBefore) / segmentLength
                Return New PointOnPolyline(Seg.PointAtFraction(SegFraction), i, SegFraction)
            End If
        Next
        ' Distances past the end return the last point with Fraction 1.
        Return New PointOnPolyline(Me.Last, Me.SegmentCount - 1, 1)
    End Function

#End Region
#Region "Triangle-ness"

    ''' <summary>Return true if PointMs routine c is to the left (counter-clockwise) of ab.</summary>
    Public Function CLeftOfAB(ByVal a As Integer,
                              ByVal b As Integer,
                              ByVal c As Integer) As Boolean
        ' Z component of the cross product of ab and ac. Example: a (0,0), b (1,0), c (0,1) give
        ' 1, so True. Collinear points give 0 and return False.
        Dim b_minus_a_x As Double = MyBase.Item(b).X - MyBase.Item(a).X
        Dim b_minus_a_y As Double = MyBase.Item(b).Y - MyBase.Item(a).Y
        Dim c_minus_a_x As Double = MyBase.Item(c).X - MyBase.Item(a).X
        Dim c_minus_a_y As Double = MyBase.Item(c).Y - MyBase.Item(a).Y
        Dim crossProductZ As Double = b_minus_a_x * c_minus_a_y - b_minus_a_y * c_minus_a_x
        Return crossProductZ > 0
    End Function

    ''' <summary>
    ''' Barycentric test in X and Y. The inequalities are strict, so a point on an edge or vertex
    ''' counts as outside. For a degenerate triangle the division gives infinity, U and v become
    ''' infinite or NaN, and the test returns False.
    ''' </summary>
    Public Function PointInTriangle(ByVal pt As PointM,
                                    ByVal p0 As Integer,
                                    ByVal p1 As Integer,
                                    ByVal p2 As Integer) As Boolean
        Dim V0_X As Double = MyBase.Item(p1).X - MyBase.Item(p0).X
        Dim V0_Y As Double = MyBase.Item(p1).Y - MyBase.Item(p0).Y
        Dim V1_X As Double = MyBase.Item(p2).X - MyBase.Item(p0).X
        Dim V1_Y As Double = MyBase.Item(p2).Y - MyBase.Item(p0).Y
        Dim V2_X As Double = pt.X - MyBase.Item(p0).X
        Dim V2_Y As Double = pt.Y - MyBase.Item(p0).Y
        Dim v00Dotv01 As Double = V0_X * V0_X + V0_Y * V0_Y
        Dim v00Dotv11 As Double = V0_X * V1_X + V0_Y * V1_Y
        Dim v00Dotv02 As Double = V0_X * V2_X + V0_Y * V2_Y
        Dim v01Dotv11 As Double = V1_X * V1_X + V1_Y * V1_Y
        Dim v01Dotv02 As Double = V1_X * V2_X + V1_Y * V2_Y
        Dim Denominator As Double = 1.0 / (v00Dotv01 * v01Dotv11 - v00Dotv11 * v00Dotv11)
        Dim U As Double = (v01Dotv11 * v00Dotv02 - v00Dotv11 * v01Dotv02) * Denominator
        Dim v As Double = (v00Dotv01 * v01Dotv02 - v00Dotv11 * v00Dotv02) * Denominator
        Return (U > 0) AndAlso (v > 0) AndAlso (U + v) < 1
    End Function

#End Region
#Region "Average Line Methods"

    Public Function StartingAverageLine(ByVal distanceFromStart As Double) As LineM
        Dim rtn As LineM
        ' Line from the first point to the point distanceFromStart along the line.
        rtn.Assign(Me.First, PointAtDistance(distanceFromStart).PointM)
        Return rtn
    End Function

    Public Function EndingAverageLine(ByVal distanceFromEnd As Double) As LineM
        Dim rtn As LineM
        ' Line from the last point back to the point distanceFromEnd before it, measured along the
        ' line.
        Dim dist As Double = ComputeLength() - distanceFromEnd
        rtn.Assign(Me.Last, PointAtDistance(dist).PointM)
        Return rtn
    End Function

#End Region
#Region "Reverse"

    ''' <summary>Reverse order of points in this PointMs</summary>
    Public Sub Reverse()
        If MyBase.Count <= 1 Then
            Exit Sub
        End If
        ' Swaps from both ends toward the middle: 4 points swap 0 with 3 and 1 with 2. With 5
        ' points the middle one is swapped with itself.
        For i As Integer = 0 To (MyBase.Count - 1) \ 2
            Dim swapij As Integer = MyBase.Count - 1 - i
            Dim temp As PointM = MyBase.Item(i)
            MyBase.Item(i) = MyBase.Item(swapij)
            MyBase.Item(swapij) = temp
        Next
    End Sub

#End Region
#Region "ToString and ToFile Methods"

    Public Overrides Function ToString() As String
        Return ToString("", "")
    End Function

    ''' <summary>Create a string by concatenating the string representations of all the points separated by a space.</summary>
    Public Overloads Function ToString(ByVal xyFormat As String,
                                       ByVal zmFormat As String) As String
        ' Points are joined by single spaces, the separator the string AddRange overload splits
        ' on.
        Dim sb As New System.Text.StringBuilder()
        For i As Integer = 0 To Me.Count - 1
            sb.Append(MyBase.Item(i).ToCSString(xyFormat, zmFormat))
            If i < MyBase.Count - 1 Then
                sb.Append(" ")
            End If
        Next
        Return sb.ToString
    End Function

    Public Overloads Function ToSSString() As String
        Return ToSSString("", "")
    End Function

    Public Overloads Function ToSSString(ByVal xyFormat As String,
                                         ByVal zmFormat As String) As String
        Dim sb As New System.Text.StringBuilder()
        For i As Integer = 0 To Me.Count - 1
            sb.Append(MyBase.Item(i).ToSSString(xyFormat, zmFormat))
            If i < MyBase.Count - 1 Then
                sb.Append(" ")
            End If
        Next
        Return sb.ToString
    End Function

#End Region
#Region "Binary IO"

    ''' <summary>Write the X and Y (but not Z and M) values into a binary file. W calls this routine "WriteToBinaryXY"
    ''' so that I anticipate having a future method to write out Z and M's (and to give my brain practice at fixing compile
    ''' errors by hitting ctrl-shift-M a lot.</summary>
    Public Sub WriteToBinaryXY(ByVal bw As System.IO.BinaryWriter)
        ' Layout: Int32 count, then X and Y as Doubles for each point, so 4 + 16 bytes per point.
        ' Z and M are not stored. ReadFromBinaryXY expects this order.
        bw.Write(Me.Count)
        For Each point As PointM In Me
            bw.Write(point.X)
            bw.Write(point.Y)
        Next
    End Sub

    ''' <summary>Read the X and Y (but not Z and M) values from a binary file. We call this routine "ReadFromBinaryXY"
    ''' so that we anticipate a future method to read Z and M's can use the original routine name. See corresponding
    ''' method "WriteToBinaryXY".</summary>
    ''' <param name="br"></param>
    ''' <remarks>We write out the number of points into the binary file at the start so
    ''' that we can pre-dimension the number of points here with that count.</remarks>
    Public Sub ReadFromBinaryXY(ByVal br As System.IO.BinaryReader)
        ' Replaces the current points. A negative count adds none. A stream that ends early makes
        ' BinaryReader throw partway, leaving the points read so far.
        Dim nPts As Integer = br.ReadInt32
        Me.Clear()
        If nPts > Me.Capacity Then
            Me.Capacity = nPts
        End If
        For i As Integer = 1 To nPts
            Dim x As Double = br.ReadDouble
            Dim y As Double = br.ReadDouble
            Me.Add(x, y)
        Next
    End Sub

#End Region
#Region "To / From Immediate Window"

    ''' <summary>Write to immediate window all the points and connecting segments in this PointMs</summary>
    Public Sub ToImmediateWindow(Optional ByVal headerline As String = "")
        For i As Integer = 0 To Me.Count - 1
        Next i
    End Sub

    ''' <summary>Write to the immediate window how to create an array of points from this PointMs.</summary>
    Public Sub WriteToImmediateWindowAsPointMsCode(ByVal name As String)
        For i As Integer = 0 To Me.Count - 1
        Next
    End Sub

#End Region
#Region "Filter 2-D (X-Y) PointMs"

    ''' <summary>Filter 2-D PointMs using the Douglas-Peucker algorithm. Filtering removes co-linear points
    ''' so that after filtering, all co-linear points are removed (e.g. there does not exist a point
    ''' that is on a line connecting two other points even to machine precision). Filtering is applied to
    ''' X and Y only. Points in the same X-Y location but with different Z or M values get filtered out. For
    ''' this reason, consider using the 3-D (X-Y-Z and maybe M as well) filter when dealing with 2.5-D surfaces
    ''' which will not care about co-linear points which are also co-linear in Z. </summary>
    Public Sub FilterXY(ByVal tolerance As Double)
        FilterXY(tolerance, 0, Me.Count - 1)
    End Sub

    ''' <summary>Filter points in a PointMs to a point that is within some distance tolerance of truly co-linear. Only
    ''' points from index 'first' to index 'last' are considered for this filtering. Nothing is filtered if the
    ''' tolerance is Double.NaN.</summary>
    Public Sub FilterXY(ByVal tolerance As Double,
                        ByVal first As Integer, ByVal last As Integer)
        If Double.IsNaN(tolerance) Then
            Exit Sub
        End If
        If last - first + 1 <= 2 Then
            Exit Sub
        End If
        Dim keepIndex As New List(Of Integer)
        For i As Integer = 0 To first
            keepIndex.Add(i)
        Next
        ' All points up to first and the original last are kept. For a closed ring, last equals
        ' first, and Douglas-Peucker would get a zero-length base line. The loop below pulls last
        ' back to the final point that differs in X and Y from point first. The points after it
        ' are kept as they are.
        ' Pull 'last' to the first non-repeated point
        For i As Integer = last To first Step -1
            If Not MyBase.Item(first).EqualXY(MyBase.Item(i)) Then
                last = i
                Exit For
            End If
        Next
        keepIndex.Add(last)
        FilterDouglasPeucker(first, last, tolerance, keepIndex)
        For i As Integer = last + 1 To Me.Count - 1
            keepIndex.Add(i)
        Next
        ' optimize for some points to be removed
        If keepIndex.Count < Me.Count Then
            ' Sorted indexes are never smaller than their slot, so copying item keepIndex(i) into
            ' slot i only overwrites points already copied or dropped. The tail beyond the kept
            ' count is then removed.
            keepIndex.Sort()
            For i As Integer = 0 To keepIndex.Count - 1
                If i <> keepIndex.Item(i) Then
                    MyBase.Item(i) = MyBase.Item(keepIndex.Item(i))
                End If
            Next
            Me.RemoveRange(keepIndex.Count)
        End If
    End Sub

    Private Sub FilterDouglasPeucker(ByVal first As Integer,
                                     ByVal last As Integer,
                                     ByVal tolerance As Double,
                                     ByVal keepIndex As List(Of Integer))
        If last - first <= 1 Then
            Exit Sub
        End If
        Dim maxDistance As Double = 0
        Dim maxDistanceIdx As Integer = 0
        ' The cross product below is the perpendicular distance times the base length w. One
        ' division by w after the loop gives the true distance. Example: base (0,0)-(4,0) and
        ' point (2,1) give 4, and 4 / 4 = 1.
        Dim xb_minus_xa As Double = MyBase.Item(last).X - MyBase.Item(first).X
        Dim yb_minus_ya As Double = MyBase.Item(last).Y - MyBase.Item(first).Y
        For i = first + 1 To last - 1
            Dim distance As Double = Math.Abs(xb_minus_xa * (MyBase.Item(i).Y - MyBase.Item(first).Y) -
                                              yb_minus_ya * (MyBase.Item(i).X - MyBase.Item(first).X))
            If distance > maxDistance Then
                maxDistance = distance
                maxDistanceIdx = i
            End If
        Next
        Dim w As Double = Math.Sqrt((xb_minus_xa) ^ 2.0 + (yb_minus_ya) ^ 2.0)
        ' When first and last coincide, every cross product is 0 and 0 / 0 is NaN, which fails the
        ' test, so every point between them is dropped. A point is kept only when it is strictly
        ' farther than tolerance.
        If maxDistance / w > tolerance Then
            keepIndex.Add(maxDistanceIdx)
            FilterDouglasPeucker(first, maxDistanceIdx, tolerance, keepIndex)
            FilterDouglasPeucker(maxDistanceIdx, last, tolerance, keepIndex)
        End If
    End Sub

    Public Function Clone() As PointMs
        Dim rtn As New PointMs(Me.Count)
        Me.CopyTo(rtn)
        Return rtn
    End Function

    ''' <summary>
    ''' Searches for a Douglas-Peucker tolerance that leaves exactly targetPointCount points.
    ''' Starting from 1, the tolerance is halved or doubled up to 100 times until one result has too
    ''' many points and another too few. The range is then bisected iterationCount times. Bisection
    ''' assumes that larger tolerances leave fewer points.
    ''' </summary>
    Public Sub FilterXYIterative(ByVal iterationCount As Integer,
                                    ByVal targetPointCount As Integer)
        ' At or below the target already, nothing is filtered.
        If Me.Count <= targetPointCount Then
            Exit Sub
        End If
        Dim copy As PointMs = Me.Clone
        Dim startTol As Double = 1 ' arbitrary
        copy.FilterXY(startTol)
        If copy.PointMCount = targetPointCount Then
            Me.Clear()
            copy.CopyTo(Me)
            Exit Sub
        End If
        Dim tolToKeepCountTooLow As Double
        Dim tolToKeepCountTooHigh As Double
        Dim mostRecentValidFilter As PointMs = Nothing
        Dim bracketed As Boolean = False
        If copy.PointMCount < targetPointCount Then
            tolToKeepCountTooLow = startTol
            mostRecentValidFilter = copy

            Dim tolx As Double = startTol
            For i As Integer = 0 To 99
                tolx = tolx / 2
                Dim copyx As PointMs = Me.Clone
                copyx.FilterXY(tolx)
                If copyx.PointMCount = targetPointCount Then
                    Me.Clear()
                    copyx.CopyTo(Me)
                    Exit Sub
                End If
                If copyx.PointMCount < targetPointCount Then
                    tolToKeepCountTooLow = tolx
                    mostRecentValidFilter = copyx
                Else
                    tolToKeepCountTooHigh = tolx
                    bracketed = True
                    Exit For
                End If
            Next
        Else
            tolToKeepCountTooHigh = startTol
            Dim tolx As Double = startTol
            For i As Integer = 0 To 99
                tolx = tolx * 2
                Dim copyx = Me.Clone
                copyx.FilterXY(tolx)
                If copyx.PointMCount = targetPointCount Then
                    Me.Clear()
                    copyx.CopyTo(Me)
                    Exit Sub
                End If
                If copyx.PointMCount > targetPointCount Then
                    tolToKeepCountTooHigh = tolx
                Else
                    tolToKeepCountTooLow = tolx
                    mostRecentValidFilter = copyx
                    bracketed = True
                    Exit For
                End If
            Next
        End If
        ' Without a bracket the list is left unchanged.
        If Not bracketed Then
            Exit Sub
        End If
        For i As Integer = 0 To iterationCount - 1
            Dim tolx As Double = (tolToKeepCountTooHigh + tolToKeepCountTooLow) / 2
            Dim copyx = Me.Clone
            copyx.FilterXY(tolx)
            If copyx.PointMCount = targetPointCount Then
                Me.Clear()
                copyx.CopyTo(Me)
                Exit Sub
            End If
            If copyx.PointMCount > targetPointCount Then
                tolToKeepCountTooHigh = tolx
            Else
                tolToKeepCountTooLow = tolx
                mostRecentValidFilter = copyx
            End If
        Next
        ' With no exact match, the result kept is the too-few-points result from the smallest
        ' tolerance tried, so the list can end with fewer points than asked.
        Me.Clear()
        mostRecentValidFilter.CopyTo(Me)
    End Sub

#End Region
#Region "Resample and Densify PointMs"

    ''' <summary>resample a PointMs by a specified spacing</summary>
    Public Sub Resample(ByVal approximateSpacing As Double,
                        ByVal resampled As PointMs)
        ' resampled is cleared first, so it must not be this list.
        resampled.Clear()
        If Me.Count = 0 Then
            Exit Sub
        End If
        If Me.Count = 1 Then
            resampled.Add(MyBase.Item(0))
            Exit Sub
        End If
        Dim length As Double = ComputeLength()
        If length = 0 Then
            resampled.Add(MyBase.Item(0))
            Exit Sub
        End If
        ' n intervals of equal length: length 10 with spacing 4 gives n = 3 and a spacing of 3.33.
        ' Loop points stop once resampled holds n, so a final step landing on the end does not
        ' duplicate the last point added below. The result has at most n + 1 points.
        Dim n As Integer = Math.Ceiling(length / approximateSpacing)
        Dim increments As Double = length / n
        Dim Seg As SegmentM
        resampled.Add(Me.First)
        Dim targetLength As Double = increments
        Dim cumulativeLength As Double = 0
        For i As Integer = 0 To Me.SegmentCount - 1
            Seg = Me.Segment(i)
            Dim segLength As Double = Seg.Length
            While targetLength <= cumulativeLength + segLength
                Dim fraction As Double = (targetLength - cumulativeLength) / segLength
                If resampled.Count < n Then
                    resampled.Add(Seg.PointAtFraction(fraction))
                End If
                targetLength += increments
            End While
            cumulativeLength += segLength
        Next
        resampled.Add(Me.Last)
    End Sub

    ''' <summary>Densifies a PointMs by ensuring no segment is longer than the specified spacing.</summary>
    Public Sub Densify(ByVal maxSegmentLength As Double)
        If MyBase.Count <= 0 Then
            Exit Sub
        End If
        ' Each segment contributes what AddDensifyPoints returns, then its end point B; the start
        ' comes from the previous segment. The list is replaced only when points were added.
        Dim temp As New PointMs
        temp.Add(MyBase.Item(0))
        For i As Integer = 0 To Me.SegmentCount - 1
            Dim Seg As SegmentM = Me.Segment(i)
            temp.AddRange(Seg.AddDensifyPoints(maxSegmentLength))
            temp.Add(Seg.B)
        Next
        If temp.Count > MyBase.Count Then
            Me.Clear()
            Me.AddRange(temp)
        End If
    End Sub

#End Region
#Region "Transform (scale, rotate, translate) PointMs"

    ''' <summary>Transform this PointMs using the specified Transformer</summary>
    Public Sub Transform(ByVal transformer As Transform)
        For i As Integer = 0 To Me.Count - 1
            Dim pt As PointM = MyBase.Item(i)
            transformer.TransformPointM(pt)
            MyBase.Item(i) = pt
        Next
    End Sub

    ''' <summary>Translate and rotate this PointMs so that its start and end point are at new locations</summary>
    Public Sub TransformAffine(ByVal newStart As PointM,
                               ByVal newEnd As PointM)
        Dim fromSegment As New SegmentM(Me.First, Me.Last)
        Dim toSegment As New SegmentM(newStart, newEnd)
        Dim transformer As New Affine(fromSegment, toSegment)
        Me.Transform(transformer)
    End Sub

    ''' <summary>Reproject this PointMs in place.</summary>
    ''' <param name="fromProjection">Suggest: The .prj file from a original shape file. (e.g. ReadFile(shapefilename + ".prj")</param>
    ''' <param name="toProjection">Suggest: The projection of the active raster.</param>
    Public Overloads Sub Project(ByVal fromProjection As GDALAssist.Projection,
                                 ByVal toProjection As GDALAssist.Projection)
        If Me.Count = 0 Then
            Exit Sub
        End If
        ' NaN marks a missing Z. It is sent as 0 so the transform has a value, and written back
        ' only for points that had Z, so 2-D points stay 2-D. x, y and z are read back after the
        ' call, which updates them in place.
        Dim x(Me.Count - 1) As Double
        Dim y(Me.Count - 1) As Double
        Dim z(Me.Count - 1) As Double
        For i As Integer = 0 To Me.Count - 1
            Dim pt As PointM = MyBase.Item(i)
            x(i) = pt.X
            y(i) = pt.Y
            If Double.IsNaN(pt.Z) Then
                z(i) = 0
            Else
                z(i) = pt.Z
            End If
        Next
        GDALAssist.Projector.TransformPoints(fromProjection, toProjection, x, y, z)
        For i As Integer = 0 To Me.Count - 1
            Dim pt As PointM = MyBase.Item(i)
            pt.X = x(i)
            pt.Y = y(i)
            If Not Double.IsNaN(pt.Z) Then
                pt.Z = z(i)
            End If
            MyBase.Item(i) = pt
        Next
    End Sub

#End Region
#Region "Nearest Point"

    ''' <summary>Find the nearest point on this PointMs to the specifed point.</summary>
    ''' <param name="PointM">Known point from which to find nearest point.</param>
    Public Function NearestPoint(ByVal PointM As PointM) As PointOnPolyline
        ' Needs at least two points. Segments are compared by distance only. On a tie the earlier
        ' segment wins because the test is strict. The fraction on that segment comes from its own
        ' NearestPoint.
        Dim minDistance As Double = Double.MaxValue
        Dim minSegIdx As Integer
        Dim minFraction As Double
        For i As Integer = 0 To Me.SegmentCount - 1
            Dim SegmentM As SegmentM = Me.Segment(i)
            Dim pos As SegmentM.RelativePosition = SegmentM.RelativePosition.Undefined
            Dim dist As Double = SegmentM.DistanceToPoint(PointM, pos)
            If dist < minDistance Then
                minDistance = dist
                minSegIdx = i
            End If
        Next
        Dim minSeg As SegmentM = Me.Segment(minSegIdx)
        Dim minPt As PointM = minSeg.NearestPoint(PointM, minFraction)
        Return New PointOnPolyline(minPt, minSegIdx, minFraction)
    End Function

#End Region
#Region "Trim"

    ''' <summary>Remove vertices from this PointMs. Remove all vertices prior to the specified point. Stretch the first 
    ''' point in this polyline so that it reflects the new location.</summary>
    ''' <param name="point">PointMs with lead segment removed and beginning point <i>point</i>.</param>
    Public Sub TrimBeginning(ByVal point As PointOnPolyline)
        ' The first vertex moves to point, and vertices 1 through SegmentIndex are removed, so the
        ' line continues with vertex SegmentIndex + 1. Example: SegmentIndex 2 on vertices 0 to 4
        ' gives point, 3, 4. On segment 0 with Fraction 0 the line already starts there and is
        ' left alone.
        If MyBase.Count <= 1 Then
            Exit Sub
        End If
        If point.SegmentIndex = 0 Then
            If point.Fraction > 0 Then
                MyBase.Item(0) = point.PointM
            End If
        Else
            MyBase.Item(0) = point.PointM
            MyBase.RemoveRange(1, point.SegmentIndex)
        End If
    End Sub

    ''' <summary>Remove vertices from this PointMs after the specified point. Stretch the last 
    ''' point in this polyline so that it reflects the new location.</summary>
    ''' <param name="point">PointMs with lead segment removed and ending location of <i>point</i>.</param>
    Public Sub TrimEnd(ByVal point As PointOnPolyline)
        ' On the last segment, the last vertex moves unless Fraction is 1. Otherwise vertices
        ' after SegmentIndex are removed and point is appended: SegmentIndex 1 on vertices 0 to 4
        ' gives 0, 1, point.
        If point.SegmentIndex = Me.SegmentCount - 1 Then
            If point.Fraction < 1 Then
                MyBase.Item(MyBase.Count - 1) = point.PointM
            End If
        Else
            Me.RemoveRange(point.SegmentIndex + 1)
            MyBase.Add(point.PointM)
        End If
    End Sub

    ''' <summary>
    ''' Removes loops. For each segment A, later segments are searched from the end backwards,
    ''' skipping the adjacent one, so the farthest crossing is cut first and a whole loop goes at
    ''' once. The vertex after A becomes the crossing point, and the vertices through the start of
    ''' segment B are removed. The next segment then runs from the crossing to the end of B.
    ''' </summary>
    Public Sub TrimSelfIntersections()
        ' Three points make only two segments, both adjacent, so nothing can cross.
        If MyBase.Count <= 3 Then
            Exit Sub
        End If
        Dim segA As SegmentM
        Dim x As Double
        Dim y As Double
        Dim fA As Double
        Dim fB As Double
        Dim idxB As Integer
        Dim idxA As Integer = 0
        ' SegmentCount is read on each pass because removals shorten the list.
        Do While idxA < Me.SegmentCount - 1
            segA = Me.Segment(idxA)
            For idxB = Me.SegmentCount - 1 To idxA + 2 Step -1
                Dim SegB As SegmentM = Me.Segment(idxB)
                If Not segA.Intersects(SegB, x, y, fA, fB, 0.000001) Then
                    Continue For
                End If
                Dim pt As New PointM
                pt.Assign(x, y)
                Me.Item(idxA + 1) = pt
                ' Example: A = 0 and B = 3 turn vertices 0 to 5 into 0, crossing, 4, 5.
                Dim removeCount As Integer = idxB - (idxA + 1)
                Me.RemoveRange(idxA + 2, removeCount)
                Exit For
            Next
            idxA += 1
        Loop
    End Sub

#End Region
#Region "Intersections and Intersects"

    ''' <summary>Return the intersections between two ISegments
    ''' </summary>
    Public Sub Intersections(ByVal pts As PointMs,
                             ByVal intersections As List(Of PointIntersect))
        ' intersections is cleared first. Every pair of segments is tested, so the cost is the
        ' product of the two segment counts.
        intersections.Clear()
        Dim x As Double
        Dim y As Double
        Dim fractionThis As Double
        Dim fractionThat As Double
        For idxThis As Integer = 0 To Me.SegmentCount - 1
            Dim SegThis As SegmentM = Me.Segment(idxThis)
            For idxThat As Integer = 0 To pts.SegmentCount - 1
                If SegThis.Intersects(pts.Segment(idxThat),
                                      x, y, fractionThis, fractionThat, 0.000001) Then
                    intersections.Add(
                        New PointIntersect(x, y,
                                           idxThis, fractionThis,
                                           idxThat, fractionThat))
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the first crossing in segment order, with the other index 0 since segment is a
    ''' single piece, or Nothing when there is none.
    ''' </summary>
    Public Function Intersects(ByVal segment As SegmentM) As PointIntersect
        Dim px, py, fThis, fThat As Double
        For i As Integer = 0 To Me.SegmentCount - 1
            If Me.Segment(i).Intersects(segment,
                                        px, py, fThis, fThat, 0.000001) Then
                Return New PointIntersect(px, py,
                                          i, fThis, 0, fThat)
            End If
        Next
        Return Nothing
    End Function

#End Region
#Region "Sort"

    ''' <summary>
    ''' Compare the first M-values in the first point of two PointMs.
    ''' </summary>
    Public Shared Function CompareFirstM(a As PointMs, b As PointMs) As Integer
        ' A list that is Nothing, is empty or has no M counts as NaN. With NaN on either side both
        ' tests fail and 1 is returned.
        Dim aM As Double = Double.NaN
        If a IsNot Nothing Then
            If a.Count > 0 Then
                aM = a(0).M
            End If
        End If
        Dim bM As Double = Double.NaN
        If b IsNot Nothing Then
            If b.Count > 0 Then
                bM = b(0).M
            End If
        End If
        If aM = bM Then
            Return 0
        End If
        If aM < bM Then
            Return -1
        End If
        Return 1
    End Function

#End Region
    Public Function PlotGraphic(ByVal raster As RasterM,
                                ByVal g As Drawing.Graphics,
                                symbology As Symbology) As Boolean Implements IGraphic.PlotGraphic
        ' Each point is drawn on its own; no line joins them.
        For Each pt As PointM In Me
            pt.PlotGraphic(raster, g, symbology)
        Next
        Return True
    End Function
End Class
