Imports System.Runtime.InteropServices

''' <summary>
''' Ordered list of Point2D with optional axis names and units. Query and InterpolateY assume the
''' points are sorted by ascending X. The class is its own IComparer, so BinarySearch can be passed
''' Me to compare by X only.
''' </summary>
<ComVisible(False)>
Public Class Point2DCollection
    Inherits List(Of Point2D)
    Implements IComparer(Of Point2D)

    Public XName As String
    Public XUnits As String
    Public YName As String
    Public YUnits As String

    Public Sub New()
        MyBase.New()
    End Sub
    Public Sub New(ByVal capacity As Integer)
        MyBase.New(capacity)
    End Sub
    ''' <summary>
    ''' Nothing or an empty list gives an empty collection. Otherwise the capacity is sized exactly
    ''' to the input before copying.
    ''' </summary>
    Public Sub New(ByVal pts As IList(Of Point2D))
        MyBase.New()
        If pts Is Nothing OrElse pts.Count = 0 Then Return
        Capacity = pts.Count
        MyBase.AddRange(pts)
    End Sub
    Public Sub New(ByVal values As Single(,), ByVal xcol As Integer, ByVal ycol As Integer)
        MyBase.New()
        AddRange(values, xcol, ycol)
    End Sub
    Public Sub New(ByVal XName As String, ByVal XUnits As String, ByVal YName As String, ByVal YUnits As String, Optional ByVal spaceAndCommaDelimetedData As String = "")
        MyBase.New()
        Me.XName = XName
        Me.XUnits = XUnits
        Me.YName = YName
        Me.YUnits = YUnits
        AddRange(spaceAndCommaDelimetedData)
    End Sub
    Public Sub AssignNamesUnits(ByVal XName As String, ByVal XUnits As String, ByVal YName As String, ByVal YUnits As String)
        Me.XName = XName
        Me.XUnits = XUnits
        Me.YName = YName
        Me.YUnits = YUnits
    End Sub

    ''' <summary>
    ''' Needs at least two points, or the indexer throws. It returns Count - 1 segments between
    ''' consecutive points. For example, 4 points give 2 segments from the loop plus the final one,
    ''' 3 in all.
    ''' </summary>
    Public Function GetSegmentList() As List(Of SegmentM)
        Dim lst As New List(Of SegmentM)
        Dim ptA As New PointM()
        Dim ptB As New PointM()
        For n As Integer = 0 To Count - 3
            ptA.X = Me(n).X
            ptA.Y = Me(n).Y
            ptB.X = Me(n + 1).X
            ptB.Y = Me(n + 1).Y
            lst.Add(New SegmentM(ptA, ptB))
        Next
        ptA.X = Me(Count - 2).X
        ptA.Y = Me(Count - 2).Y
        ptB.X = Me(Count - 1).X
        ptB.Y = Me(Count - 1).Y
        lst.Add(New SegmentM(ptA, ptB))
        Return lst
    End Function

    Public Overloads Sub Add(ByVal x As Single, ByVal y As Single)
        MyBase.Add(New Point2D(x, y))
    End Sub
    Public Overloads Sub Add(ByVal x As Double, ByVal y As Double)
        MyBase.Add(New Point2D(CSng(x), CSng(y)))
    End Sub
    ''' <summary>
    ''' Only the last point is checked, so a repeat of an earlier point is still appended. This
    ''' removes consecutive duplicates only.
    ''' </summary>
    Public Sub AddNew(ByVal x As Single, ByVal y As Single)
        If Count = 0 Then
            MyBase.Add(New Point2D(x, y))
        ElseIf Not Last().Equal(x, y) Then
            MyBase.Add(New Point2D(x, y))
        End If
    End Sub
    Public Sub AddNew(ByVal pt As Point2D)
        If Count = 0 Then
            MyBase.Add(pt)
        ElseIf Not Last().Equal(pt) Then
            MyBase.Add(pt)
        End If
    End Sub
    Public Sub AddNewSegment(ByVal ptA As Point2D, ByVal ptB As Point2D)
        AddNew(ptA)
        AddNew(ptB)
    End Sub
    ''' <summary>
    ''' Points are separated by single spaces, and each token goes to the Point2D string
    ''' constructor. Repeated spaces yield empty tokens, which are passed on as well. The argument
    ''' must not be Nothing, because Length is read first.
    ''' </summary>
    Public Overloads Sub AddRange(ByVal spaceAndCommaDelimetedData As String)
        If spaceAndCommaDelimetedData.Length = 0 Then Return
        Dim splitSpaces() As String = spaceAndCommaDelimetedData.Trim().Split(" ")
        For Each singleData As String In splitSpaces
            Dim pt As New Point2D(singleData)
            MyBase.Add(pt)
        Next
    End Sub
    ''' <summary>
    ''' Reads x(offset) through x(offset + count - 1) and the same range of y. A count of zero or
    ''' less adds nothing.
    ''' </summary>
    Public Overloads Sub AddRange(ByVal x() As Single, ByVal y() As Single, ByVal offset As Integer, ByVal count As Integer)
        Dim index As Integer = offset
        For i As Integer = 1 To count
            MyBase.Add(New Point2D(x(index), y(index)))
            index += 1
        Next
    End Sub
    ''' <summary>
    ''' Each row i of values becomes the point (values(i, xcol), values(i, ycol)).
    ''' </summary>
    Public Overloads Sub AddRange(ByVal values As Single(,), ByVal xcol As Integer, ByVal ycol As Integer)
        If values Is Nothing Then Return
        If values.Rank <> 2 Then Return
        ' Capacity is set to Count plus the row count, so it never falls below the current Count.
        Me.Capacity = Count + values.GetUpperBound(0) + 1
        For i As Integer = 0 To values.GetUpperBound(0)
            Add(values(i, xcol), values(i, ycol))
        Next
    End Sub
    ''' <summary>
    ''' Removes everything from the given index to the end. An index equal to Count removes nothing.
    ''' </summary>
    Public Overloads Sub RemoveRange(ByVal indexToStartRemoving As Integer)
        MyBase.RemoveRange(indexToStartRemoving, Count - indexToStartRemoving)
    End Sub
    ''' <summary>
    ''' Copies the axis names and units. Points are added with Add, so duplicates are kept as they
    ''' are.
    ''' </summary>
    Public Function CloneP2DCollection() As Point2DCollection
        Dim newP2D As New Point2DCollection(XName, XUnits, YName, YUnits)
        newP2D.Capacity = Count
        For Each pt As Point2D In Me
            newP2D.Add(pt)
        Next
        Return newP2D
    End Function
    Public Overloads Sub AssignX(ByVal index As Integer, ByVal x As Single)
        Dim pt As Point2D = Me(index)
        pt.X = x
        Me(index) = pt
    End Sub
    Public Overloads Sub AssignY(ByVal index As Integer, ByVal y As Single)
        Dim pt As Point2D = Me(index)
        pt.Y = y
        Me(index) = pt
    End Sub
    Public Overloads Sub AssignXY(ByVal index As Integer, ByVal x As Single, ByVal y As Single)
        Dim pt As Point2D = Me(index)
        pt.X = x
        pt.Y = y
        Me(index) = pt
    End Sub
    Public Overloads Sub AddToX(ByVal index As Integer, ByVal x As Single)
        Dim pt As Point2D = Me(index)
        pt.X += x
        Me(index) = pt
    End Sub
    Public Overloads Sub AddToY(ByVal index As Integer, ByVal y As Single)
        Dim pt As Point2D = Me(index)
        pt.Y += y
        Me(index) = pt
    End Sub
    Public Sub Translate(ByVal dX As Single, ByVal dY As Single)
        For i As Integer = 0 To Count - 1
            Dim pt As Point2D = Me(i)
            pt.X += dX
            pt.Y += dY
            Me(i) = pt
        Next
    End Sub
    Public Sub RatioX(ByVal ratio As Single)
        For i As Integer = 0 To Count - 1
            Dim pt As Point2D = Me(i)
            pt.X *= ratio
            Me(i) = pt
        Next
    End Sub
    Public Sub RatioY(ByVal ratio As Single)
        For i As Integer = 0 To Count - 1
            Dim pt As Point2D = Me(i)
            pt.Y *= ratio
            Me(i) = pt
        Next
    End Sub

    Public Sub GetXYVals(ByRef xVals() As Single, ByRef yVals() As Single)
        ReDim xVals(Me.Count - 1)
        ReDim yVals(Me.Count - 1)
        For i As Integer = 0 To Me.Count - 1
            xVals(i) = Me(i).X
            yVals(i) = Me(i).Y
        Next
    End Sub

    ''' <summary>
    ''' Clears the collection and fills it with points at X = 0. With minY 0, maxY 10 and count 6,
    ''' the interval is 2, giving Y = 0, 2, 4, 6, 8, 10. When minY equals maxY, a single point is
    ''' produced.
    ''' </summary>
    Public Sub CreateEvenIntervalY(ByVal minY As Single, ByVal maxY As Single, ByVal count As Integer, ByVal tol As Single)
        Dim y As Single = minY
        Dim interval As Single = (maxY - minY) / (count - 1)
        Clear()
        If interval = 0 Then
            Add(0.0, y)
        ElseIf interval < tol Then
            Add(0.0, y)
            Do
                y += tol
                Add(0.0, y)
            Loop Until y > maxY
        Else
            For i As Integer = 0 To count - 1
                Add(0.0, y)
                y += interval
            Next
        End If
    End Sub
    Public Function ExportToCSV() As String
        Return ExportToCSV("", "")
    End Function
    ''' <summary>
    ''' Points are joined by single spaces with no trailing space, which is the layout
    ''' AddRange(String) splits on.
    ''' </summary>
    Public Function ExportToCSV(ByVal xFormat As String, ByVal yFormat As String) As String
        Dim sb As New System.Text.StringBuilder()
        For i As Integer = 0 To Count - 1
            sb.Append(Me(i).ConvertToCSV(xFormat, yFormat))
            If i < Count - 1 Then
                sb.Append(" ")
            End If
        Next
        Return sb.ToString()
    End Function
    ''' <summary>
    ''' Row 0 receives X and row 1 receives Y, in columns offset through offset + Count - 1. The
    ''' array is not resized, so it must already be large enough.
    ''' </summary>
    Public Sub ExportToArray(ByVal offset As Integer, ByVal xy(,) As Single)
        Dim index As Integer = offset
        For i As Integer = 0 To Count - 1
            Dim pt As Point2D = Me(i)
            xy(0, index) = pt.X
            xy(1, index) = pt.Y
            index += 1
        Next
    End Sub

    Public Sub ExportToArrays(ByRef x() As Single, ByRef y() As Single)
        ' A caller array of exactly Count elements is reused. Any other length is replaced, and
        ' ByRef makes the replacement visible to the caller.
        If x Is Nothing OrElse x.Count <> Count Then x = New Single(Count - 1) {}
        If y Is Nothing OrElse y.Count <> Count Then y = New Single(Count - 1) {}
        For i As Integer = 0 To Count - 1
            Dim pt As Point2D = Me(i)
            x(i) = pt.X
            y(i) = pt.Y
        Next
    End Sub
    Public Sub ExportToArrays(ByVal offset As Integer, ByRef x() As Single, ByRef y() As Single)
        ' A too-short array is replaced by a new zero-filled one, so values the caller placed
        ' before offset are lost. Larger arrays are kept, and entries past offset + Count stay
        ' untouched.
        If x Is Nothing OrElse x.Count < Count + offset Then x = New Single(offset + Count - 1) {}
        If y Is Nothing OrElse y.Count < Count + offset Then y = New Single(offset + Count - 1) {}
        For i As Integer = 0 To Count - 1
            Dim pt As Point2D = Me(i)
            x(offset + i) = pt.X
            y(offset + i) = pt.Y
        Next
    End Sub

    ''' <summary>
    ''' Undefined points are skipped. NaN is returned when no defined point exists.
    ''' </summary>
    Public Function MaxX() As Single
        Dim maxVal As Single = Single.MinValue
        For Each pt As Point2D In Me
            If pt.IsUndefined = False AndAlso pt.X > maxVal Then maxVal = pt.X
        Next
        If maxVal > Single.MinValue Then Return maxVal
        Return Single.NaN
    End Function
    Public Function MinX() As Single
        Dim minVal As Single = Single.MaxValue
        For Each pt As Point2D In Me
            If pt.IsUndefined = False AndAlso pt.X < minVal Then minVal = pt.X
        Next
        If minVal < Single.MaxValue Then Return minVal
        Return Single.NaN
    End Function
    Public Function MaxY() As Single
        Dim maxVal As Single = Single.MinValue
        For Each pt As Point2D In Me
            If pt.IsUndefined = False AndAlso pt.Y > maxVal Then maxVal = pt.Y
        Next
        If maxVal > Single.MinValue Then Return maxVal
        Return Single.NaN
    End Function
    Public Function MinY() As Single
        Dim minVal As Single = Single.MaxValue
        For Each pt As Point2D In Me
            If pt.IsUndefined = False AndAlso pt.Y < minVal Then minVal = pt.Y
        Next
        If minVal < Single.MaxValue Then Return minVal
        Return Single.NaN
    End Function

    ''' <summary>
    ''' Slope of a point, using the previous point
    ''' </summary>
    Public Function Slope(ByVal index As Integer) As Single
        ' Requires index >= 1. Equal X values give an infinite or NaN Single result rather than an
        ' exception.
        Return (Me(index).Y - Me(index - 1).Y) / (Me(index).X - Me(index - 1).X)
    End Function

    ''' <summary>
    ''' dX / dY
    ''' </summary>
    Public Function InverseSlope(ByVal index As Integer) As Single
        Return (Me(index).X - Me(index - 1).X) / (Me(index).Y - Me(index - 1).Y)
    End Function

    ''' <summary>
    ''' List.Sort is not stable, so points with equal X may change their relative order.
    ''' </summary>
    Public Sub SortX()
        Sort(Addressof Point2D.CompareX)
    End Sub
    Public Sub SortY()
        Sort(Addressof Point2D.CompareY)
    End Sub

    ''' <summary>
    ''' Querys an (X,Y) point collection for a Y value given an X value.
    ''' </summary>
    Public Function Query(ByVal xVal As Single) As Single
        Dim falseBool As Boolean = False
        ' The same variable receives both flags, and the result is discarded.
        Return Query(xVal, falseBool, falseBool)
    End Function

    ''' <summary>
    ''' Querys an (X,Y) point collection for a Y value given an X value.
    ''' </summary>
    Public Function Query(ByVal xVal As Single, ByRef beforeStart As Boolean, ByRef exceededFinal As Boolean) As Single
        ' Scans for the first point whose X exceeds xVal, so X must be ascending. Below the first
        ' X, the first Y is returned; at or beyond the last X, the last Y is returned.
        exceededFinal = False
        beforeStart = False
        For i As Integer = 0 To Count - 1
            Dim p2 As Point2D = Me(i)
            ' An xVal equal to a point's X is not less than it. The scan moves on and interpolates
            ' from that point, which returns its Y exactly.
            If xVal < p2.X Then
                If i = 0 Then
                    beforeStart = True
                    Return p2.Y
                End If
                Dim p1 As Point2D = Me(i - 1)
                ' With X ascending, p1.X <= xVal < p2.X here, so the divisor is never zero. For
                ' (0,0) and (10,5) at xVal 4, the slope is 0.5 and the result is 2.
                Dim segmentSlope As Single = (p2.Y - p1.Y) / (p2.X - p1.X)
                Dim temp As Single = (xVal - p1.X)
                Return p1.Y + (segmentSlope * temp)
            End If
        Next
        ' Also reached when xVal equals the last X. Last throws on an empty collection.
        exceededFinal = True
        Return Me.Last.Y
    End Function

    Public Function QueryWithLinearExtrapolation(ByVal xInput As Single, ByVal extrapolationFactor As Single) As Single
        'Get the results that don't use extrapolation
        Dim exceedsFinal As Boolean
        Dim beforeStart As Boolean
        Dim val As Single = Query(xInput, beforeStart, exceedsFinal)

        If beforeStart = True Then
            Throw New NotImplementedException()
        ElseIf exceedsFinal = True Then
            ' Adds the distance past the last X times the factor. With a last point of (10,5),
            ' factor 0.2 and input 15, the result is 5 + 5 * 0.2 = 6.
            Dim p2X As Single = Me.Last.X
            Dim distanceBetween As Single = xInput - p2X
            val += distanceBetween * extrapolationFactor
        End If

        Return val
    End Function

    ''' <summary>
    ''' After swapping, X is usually no longer ascending, so sort again before calling Query or
    ''' InterpolateY.
    ''' </summary>
    Public Sub InvertXY()
        For i As Integer = 0 To Count - 1
            Dim p As Point2D = Me(i)
            Me(i) = New Point2D(p.Y, p.X)
        Next
    End Sub

    ''' <summary>
    ''' Filters out unnecessary points using the Douglas Peucker Algorithm
    ''' </summary>
    Public Function Filter(ByVal filterTol As Single, Optional ByVal indexBuffer As List(Of Integer) = Nothing) As Point2DCollection
        ' A supplied buffer is cleared and reused, and is left holding the kept indexes. The
        ' result has no axis names or units.
        Dim indexes As List(Of Integer)
        If indexBuffer Is Nothing Then indexes = New List(Of Integer) Else indexes = indexBuffer
        FilterKeepList(filterTol, indexes)
        Dim newP2DCol As New Point2DCollection()
        newP2DCol.Capacity = indexes.Count
        For i As Integer = 0 To indexes.Count - 1
            newP2DCol.Add(Me(indexes(i)))
        Next
        Return newP2DCol
    End Function

    ''' <summary>
    ''' This method only works if the raster extents are integer aligned (e.g. GCS(ish) ).
    ''' </summary>
    Public Function Filter_UPSCALEDOUBLE(ByVal filterTol As Single, Optional ByVal indexBuffer As List(Of Integer) = Nothing) As Point2DCollection
        Dim indexes As List(Of Integer)
        If indexBuffer Is Nothing Then indexes = New List(Of Integer) Else indexes = indexBuffer
        ' Same as Filter, but the distances are computed in Double.
        FilterKeepList_UPSCALEDOUBLE(filterTol, indexes)
        Dim newP2DCol As New Point2DCollection()
        newP2DCol.Capacity = indexes.Count
        For i As Integer = 0 To indexes.Count - 1
            newP2DCol.Add(Me(indexes(i)))
        Next
        Return newP2DCol
    End Function

    ''' <summary>
    ''' Fills an existing list with the indexes of the points to keep.
    ''' </summary>
    Public Sub FilterKeepList(ByVal filterTol As Single, ByVal indexes As List(Of Integer))
        ' The first and last points are always kept. One point yields index 0 only, and an empty
        ' collection yields no indexes.
        indexes.Clear()
        Dim first As Integer = 0
        Dim last As Integer = Count - 1
        If Count > 0 Then indexes.Add(first)
        If Count > 1 Then indexes.Add(last)
        FilterDouglasPeucker(first, last, filterTol, indexes)
        ' The recursion adds indexes depth first, not in position order, and the copy loop relies
        ' on ascending order.
        indexes.Sort()
    End Sub

    ''' <summary>
    ''' This method only works if the raster extents are integer aligned (e.g. GCS(ish) ).
    ''' </summary>
    Public Sub FilterKeepList_UPSCALEDOUBLE(ByVal filterTol As Single, ByVal indexes As List(Of Integer))
        indexes.Clear()
        Dim first As Integer = 0
        Dim last As Integer = Count - 1
        If Count > 0 Then indexes.Add(first)
        If Count > 1 Then indexes.Add(last)
        FilterDouglasPeucker_UPSCALEDOUBLE(first, last, filterTol, indexes)
        indexes.Sort()
    End Sub
    Public Function FilterKeepList(ByVal filterTol As Single) As List(Of Integer)
        Dim indexes As New List(Of Integer)()
        Dim first As Integer = 0
        Dim last As Integer = Count - 1
        If Count > 0 Then indexes.Add(first)
        If Count > 1 Then indexes.Add(last)
        FilterDouglasPeucker(first, last, filterTol, indexes)
        indexes.Sort()
        Return indexes
    End Function

    ''' <summary>
    ''' Recursively scans a range within a set of points to remove insignificant points using the Douglas Peucker Algorithm
    ''' </summary>
    ''' <param name="first">The first index in the set of points to use in determining insignificant points</param>
    ''' <param name="last">The last index in the set of points to use in determining insignificant points</param>
    ''' <param name="Tolerance">The tolerance used in determinging the insignificant points</param>
    ''' <param name="keepIndex">List of Integers to store the index of the significant points as they are found</param>
    Private Sub FilterDouglasPeucker(ByVal first As Integer, ByVal last As Integer, ByVal Tolerance As Single, ByVal keepIndex As List(Of Integer))
        'Recursively scans a range within the point set to identify the most significant points
        'Keep anything that is larger than tolerance distance from the line segment that represents the range
        'Should check for the distance tolerance using the smallest of pixel sizes, to be sure all errors are at least a pixel
        If (last - first) <= 1 Then
            Return
        End If

        'Find the most significant point between the ends
        Dim dmax As Single = 0
        Dim index As Integer = 0
        ' The numerator is twice the area of the triangle (first, i, last), so dividing by the
        ' base gives the distance to the line through the ends. For ends (0,0) and (4,0) with i at
        ' (2,3), the result is 12 / 4 = 3. When the ends coincide, as in a closed ring, the
        ' distance to the shared end point is used instead.
        Dim distanceDenom As Single = (Me(first).DistanceTo(Me(last)))
        For i As Integer = first + 1 To last - 1
            'Calculate the distance of the pixel to the line segment created by the ends
            Dim Distance As Single = Math.Abs(Me(first).X * Me(last).Y + Me(last).X * Me(i).Y + Me(i).X * Me(first).Y - Me(last).X * Me(first).Y - Me(i).X * Me(last).Y - Me(first).X * Me(i).Y) / distanceDenom
            If distanceDenom = 0 Then Distance = Me(first).DistanceTo(Me(i))
            ' dmax starts at 0 and the comparison is strict. Points exactly on the line are never
            ' chosen, and among ties the earliest point wins.
            If Distance > dmax Then
                dmax = Distance
                index = i
            End If
        Next
        'If dmax is larger than the tolerance, then keep the point and recurse on both remaining sets of points
        'If dmax is smaller than tolerance, we should have already decided to keep the end points, 
        'and calling FilterDouglasPeucker on any other point in the range would be meaningless
        If dmax > Tolerance Then
            ' The split index becomes an endpoint of both halves and is added only once. Recursion
            ' depth can grow with the number of points.
            keepIndex.Add(index)
            FilterDouglasPeucker(first, index, Tolerance, keepIndex)
            FilterDouglasPeucker(index, last, Tolerance, keepIndex)
        End If
    End Sub

    ''' <summary>
    ''' This method only works if the raster extents are integer aligned (e.g. GCS(ish) ).
    ''' </summary>
    Private Sub FilterDouglasPeucker_UPSCALEDOUBLE(ByVal first As Integer, ByVal last As Integer, ByVal Tolerance As Single, ByVal keepIndex As List(Of Integer))
        'Recursively scans a range within the point set to identify the most significant points
        'Keep anything that is larger than tolerance distance from the line segment that represents the range
        'Should check for the distance tolerance using the smallest of pixel sizes, to be sure all errors are at least a pixel
        If (last - first) <= 1 Then
            Return
        End If

        'Find the most significant point between the ends
        Dim dmax As Single = 0
        Dim index As Integer = 0
        ' Products of large coordinates keep more precision in Double than in Single.
        Dim XA As Double = Me(first).X
        Dim YA As Double = Me(first).Y
        Dim XB As Double = Me(last).X
        Dim YB As Double = Me(last).Y
        Dim ptA As PointM = New PointM(XA, YA)
        Dim ptB As PointM = New PointM(XB, YB)
        Dim distanceDenom As Double = ptA.DistanceTo(ptB)
        For i As Integer = first + 1 To last - 1
            'Calculate the distance of the pixel to the line segment created by the ends
            Dim XP As Double = Me(i).X
            Dim YP As Double = Me(i).Y
            Dim Distance As Double = Math.Abs(XA * YB + XB * YP + XP * YA - XB * YA - XP * YB - XA * YP) / distanceDenom
            If distanceDenom = 0 Then Distance = ptA.DistanceTo(XP, YP)
            If Distance > dmax Then
                ' dmax is held as a Single, so the next comparison works against the narrowed
                ' value.
                dmax = CSng(Distance)
                index = i
            End If
        Next
        'If dmax is larger than the tolerance, then keep the point and recurse on both remaining sets of points
        'If dmax is smaller than tolerance, we should have already decided to keep the end points, 
        'and calling FilterDouglasPeucker on any other point in the range would be meaningless
        If dmax > Tolerance Then
            keepIndex.Add(index)
            FilterDouglasPeucker_UPSCALEDOUBLE(first, index, Tolerance, keepIndex)
            FilterDouglasPeucker_UPSCALEDOUBLE(index, last, Tolerance, keepIndex)
        End If
    End Sub

    Public Sub DebugPrint()
        For i = 0 To Me.Count - 1
        Next
    End Sub

    Public Function InterpolateY(ByVal x As Double) As Double
        ' Values outside the X range clamp to the end Y values. First and Last throw on an empty
        ' collection.
        If x <= First.X Then Return First.Y
        If x >= Last.X Then Return Last.Y
        Dim pt As New Point2D(CSng(x), 0)
        ' Requires ascending X. The search value is narrowed to Single, so matching happens at
        ' Single precision.
        Dim index As Integer = BinarySearch(pt, Me) 'This uses our COMPARER function IComparer(Of Point2D).Compare
        If index > 0 Then Return Me(index).Y
        ' The complement gives the index of the first point with a larger X. The guards above keep
        ' it between 1 and Count - 1.
        index = Not index
        ' adjust is the weight of the left point. For (0,10) and (10,20) at x 4, adjust is 0.6, so
        ' 10 * 0.6 + 20 * 0.4 = 14.
        Dim adjust As Double = (Me(index).X - x) / (Me(index).X - Me(index - 1).X)
        Return (Me(index - 1).Y * adjust) + (Me(index).Y * (1.0 - adjust))
    End Function

    ''' <summary>
    ''' Returns -1, if this Point2D is less than the other
    ''' Return 0, if this Point 2D is equal to the other
    ''' Returns 1, if this Point2D is greater than the other
    ''' </summary>
    Public Function Compare(ByVal a As Point2D, ByVal b As Point2D) As Integer Implements System.Collections.Generic.IComparer(Of Point2D).Compare
        ' Only X is compared, so points sharing an X count as equal whatever their Y.
        If a.X < b.X Then Return -1
        If a.X = b.X Then Return 0
        Return 1
    End Function

    Public Function AreaUnderCurveNormalized() As Single
        Dim minVal As Single = Me.MinY
        'Do integral from minY to Y

        Throw New NotImplementedException
    End Function

    Public Sub ToImmediateWindow(Optional ByVal headerline As String = "")
        If String.IsNullOrEmpty(headerline) = False Then
        End If
        For i As Integer = 0 To Me.Count - 1
        Next
    End Sub

    Public Overrides Function ToString() As String
        Return "(" & Count.ToString & " Points)"
    End Function

End Class
