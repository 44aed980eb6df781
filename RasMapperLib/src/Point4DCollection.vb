Imports Microsoft.VisualBasic
Imports System.Text

''' <summary>
''' Contains a group of Point4D's usually in a space and comma delimited string.
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(False)> Public Class Point4DCollection
    Inherits List(Of Point4D)

#Region " Class Data "

    ''' <summary>
    ''' Name for the type of X data (ie. Distance)
    ''' </summary>
    ''' <remarks></remarks>
    Public XName As String

    ''' <summary>
    ''' Units for the type of X data (ie. Kilometers)
    ''' </summary>
    ''' <remarks></remarks>
    Public XUnits As String

    ''' <summary>
    ''' Name for the type of Y data (ie. Distance)
    ''' </summary>
    ''' <remarks></remarks>
    Public YName As String

    ''' <summary>
    ''' Units for the type of Y data (ie. Kilometers)
    ''' </summary>
    ''' <remarks></remarks>
    Public YUnits As String

    ''' <summary>
    ''' Name for the type of Z data (ie. Elevation)
    ''' </summary>
    ''' <remarks></remarks>
    Public ZName As String

    ''' <summary>
    ''' Units for the type of Z data (ie. Feet)
    ''' </summary>
    ''' <remarks></remarks>
    Public ZUnits As String

    ''' <summary>
    ''' Name for the type of Measure data (ie. Elevation)
    ''' </summary>
    ''' <remarks></remarks>
    Public MName As String

    ''' <summary>
    ''' Units for the type of Measure data (ie. Feet)
    ''' </summary>
    ''' <remarks></remarks>
    Public MUnits As String


#End Region

#Region " Constructors "

    ''' <summary>
    ''' Creates a new, empty Point4DCollection.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Creates a new Point4DCollection based on the passed in Point4DCollection.
    ''' </summary>
    ''' <param name="pts">Point4Ds to copy.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal pts As Point4DCollection)
        MyBase.New()
        ' Only the points are taken. The name and unit fields, M included, stay Nothing,
        ' unlike Copy. A Nothing or empty source gives an empty collection.
        If pts Is Nothing OrElse pts.Count = 0 Then Return
        ' Sizing the list once avoids regrowth while the points are appended.
        Me.Capacity = pts.Count
        ' Point4D is a class, so this collection holds the same point objects as pts. Editing
        ' a point through one collection shows in the other.
        AddRange(pts)
    End Sub

    ''' <summary>
    ''' Creates a new Point4DCollection.
    ''' </summary>
    ''' <param name="XName">Name of the X data.</param>
    ''' <param name="XUnits">Units of the X data.</param>
    ''' <param name="YName">Name of the Y data.</param>
    ''' <param name="Yunits">Units of the Y data.</param>
    ''' <param name="zName">Name of the Z data.</param>
    ''' <param name="zUnits">Units of the Z data.</param>
    ''' <param name="MName">Name of the M data.</param>
    ''' <param name="MUnits">Units of the M data.</param>
    ''' <param name="spaceAndCommaDelimetedData">Optionally adds a string of four delimeted single values to the collection.  
    ''' Numbers within each four must be separted by a comma.
    ''' </param>
    ''' <remarks></remarks>
    Public Sub New(ByVal XName As String, ByVal XUnits As String, ByVal YName As String, ByVal YUnits As String, ByVal ZName As String, ByVal ZUnits As String, ByVal MName As String, ByVal MUnits As String, Optional ByVal spaceAndCommaDelimetedData As String = "")
        MyBase.New()
        Me.XName = XName : Me.XUnits = XUnits : Me.YName = YName : Me.YUnits = YUnits : Me.ZName = ZName : Me.ZUnits = ZUnits : Me.MName = MName : Me.MUnits = MUnits
        ' Passing Nothing for the data throws, because AddRange reads its Length. The default
        ' empty string adds no points.
        AddRange(spaceAndCommaDelimetedData)
    End Sub

#End Region

#Region " Functions "

    ''' <summary>
    '''  Assigns the names and units for the x, y, z and M axies.
    ''' </summary>
    ''' <param name="XName">Name of the X data.</param>
    ''' <param name="XUnits">Units of the X data.</param>
    ''' <param name="YName">Name of the Y data.</param>
    ''' <param name="YUnits">Units of the Y data.</param>
    ''' <param name="ZName">Name of the Z data.</param>
    ''' <param name="ZUnits">Units of the Z data.</param>
    ''' <param name="MName">Name of the M data.</param>
    ''' <param name="MUnits">Units of the M data.</param>
    ''' <remarks></remarks>
    Public Sub AssignNamesUnits(ByVal XName As String, ByVal XUnits As String, ByVal YName As String, ByVal YUnits As String, ByVal ZName As String, ByVal ZUnits As String, ByVal MName As String, ByVal MUnits As String)
        Me.XName = XName : Me.XUnits = XUnits
        Me.YName = YName : Me.YUnits = YUnits
        Me.ZName = ZName : Me.ZUnits = ZUnits
        Me.MName = MName : Me.MUnits = MUnits
    End Sub

    ''' <summary>
    '''  Adds an X, Y, Z and M coordinates to the collection.
    ''' </summary>
    ''' <param name="x">X coordinate.</param>
    ''' <param name="y">Y coordinate.</param>
    ''' <param name="z">Z coordinate.</param>
    ''' <param name="m">M coordinate.</param>
    ''' <remarks>Overriden to accept 4 values.</remarks>
    Public Overloads Sub Add(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal m As Single)
        Add(New Point4D(x, y, z, m))
    End Sub

    ''' <summary>
    '''  Adds points to a line from a string with space delimted points.
    ''' </summary>
    ''' <param name="spaceAndCommaDelimetedData">String to parse.  Format:  "6.1, 42.4, 320.2, 5.0 3.4, 6.2, 100.0, 7.0"</param>
    ''' <remarks></remarks>
    Public Overloads Sub AddRange(ByVal spaceAndCommaDelimetedData As String)
        ' An empty string adds nothing, and Nothing throws here. Only leading and trailing
        ' spaces are trimmed.
        If spaceAndCommaDelimetedData.Length = 0 Then Return
        ' Ordinates within a point must be joined by commas with no spaces, as ExportToCSV
        ' writes them, because a space after a comma starts a new entry. An empty entry from
        ' doubled spaces becomes an all-NaN point.
        Dim s() As String = spaceAndCommaDelimetedData.Trim.Split(New Char() {" "c})
        For Each entry As String In s
            Dim pt As New Point4D(entry)
            Add(pt)
        Next
    End Sub

    ''' <summary>
    ''' Removes a range of points.
    ''' </summary>
    ''' <param name="indexToStartRemoving">Index in the list to start removing at.  This index and everything after is removed.</param>
    ''' <remarks></remarks>
    Public Sub RemoveRange(ByVal indexToStartRemoving As Integer)
        ' Removes from indexToStartRemoving through the end. Passing Count removes nothing,
        ' while a negative index or one past Count throws from List.RemoveRange.
        MyBase.RemoveRange(indexToStartRemoving, Me.Count - indexToStartRemoving)
    End Sub

    ''' <summary>
    '''  Copy of the collection.
    ''' </summary>
    ''' <returns>Returns a full copy of this collection.</returns>
    Public Function Copy() As Point4DCollection
        ' Names and units are carried over. The points are the same Point4D objects, not new
        ' ones, so changing a point in the copy changes it here too.
        Dim p As New Point4DCollection(Me.XName, Me.XUnits, Me.YName, Me.YUnits, Me.ZName, Me.ZUnits, MName, MUnits)
        p.Capacity = Me.Count
        For Each pt As Point4D In Me
            p.Add(pt)
        Next
        Return p
    End Function

    ''' <summary>
    '''  Assigns new X value to the element n.
    ''' </summary>
    ''' <param name="index">Element to assign.</param>
    ''' <param name="x">New x coordinate.</param>
    ''' <remarks></remarks>
    Public Sub AssignX(ByVal index As Integer, ByVal x As Single)
        ' Point4D is a class, so pt is the stored object. Setting X already changes the list
        ' entry, and the write-back stores the same reference.
        Dim pt As Point4D = Me(index)
        pt.X = x
        Me(index) = pt
    End Sub

    ''' <summary>
    '''  Assigns new Y value to the element n.
    ''' </summary>
    ''' <param name="index">Element to assign.</param>
    ''' <param name="y">New y coordinate.</param>
    ''' <remarks></remarks>
    Public Sub AssignY(ByVal index As Integer, ByVal y As Single)
        Dim pt As Point4D = Me(index)
        pt.Y = y
        Me(index) = pt
    End Sub

    ''' <summary>
    ''' Assigns new x & y values to element n.
    ''' </summary>
    ''' <param name="index">Index of the element to assign.</param>
    ''' <param name="x">new x coordinate.</param>
    ''' <param name="y">new y coordinate.</param>
    ''' <remarks></remarks>
    Public Sub AssignXY(ByVal index As Integer, ByVal x As Single, ByVal y As Single)
        Dim pt As Point4D = Me(index)
        pt.X = x
        pt.Y = y
        Me(index) = pt
    End Sub

    ''' <summary>
    '''  Adds to the current x value at element n.
    ''' </summary>
    ''' <param name="index">Element to assign.</param>
    ''' <param name="x">Value to add to the current x value.</param>
    ''' <remarks></remarks>
    Public Sub AddToX(ByVal index As Integer, ByVal x As Single)
        Dim pt As Point4D = Me(index)
        pt.X += x
        Me(index) = pt
    End Sub

    ''' <summary>
    '''  Adds to the current y value at element n.
    ''' </summary>
    ''' <param name="index">Element to add the value to.</param>
    ''' <param name="y">Value to add to the current y value.</param>
    ''' <remarks></remarks>
    Public Sub AddToY(ByVal index As Integer, ByVal y As Single)
        Dim pt As Point4D = Me(index)
        pt.Y += y
        Me(index) = pt
    End Sub

    ''' <summary>
    '''  Translates the x and y ordinate of the Point4D objects by the parameters given.
    ''' </summary>
    ''' <param name="dX">Value to add to x.</param>
    ''' <param name="dY">Value to add to y.</param>
    ''' <remarks></remarks>
    Public Sub Translate(ByVal dX As Single, ByVal dY As Single)
        For i As Integer = 0 To Me.Count - 1
            Dim pt As Point4D = Me(i)
            ' Coordinates are Single, so a shift smaller than the spacing between nearby
            ' Single values is lost. Near 1,000,000 that spacing is 0.0625, so adding 0.01
            ' leaves X unchanged.
            pt.X += dX
            pt.Y += dY
            Me(i) = pt
        Next
    End Sub

    ''' <summary>
    '''  Ratios the x-axis data by the passed parameter (x *= ratio).
    ''' </summary>
    ''' <param name="ratio">Value to ratio by.</param>
    ''' <remarks></remarks>
    Public Sub RatioX(ByVal ratio As Single)
        For i As Integer = 0 To Me.Count - 1
            Dim pt As Point4D = Me(i)
            pt.X *= ratio
            Me(i) = pt
        Next
    End Sub

    ''' <summary>
    '''  Ratios the y-axis data by the passed parameter (y *= ratio).
    ''' </summary>
    ''' <param name="ratio">Value to ratio by.</param>
    ''' <remarks></remarks>
    Public Sub RatioY(ByVal ratio As Single)
        For i As Integer = 0 To Me.Count - 1
            Dim pt As Point4D = Me(i)
            pt.Y *= ratio
            Me(i) = pt
        Next
    End Sub

    ''' <summary>
    '''  Exports the points as a comma separated value string.
    ''' </summary>
    ''' <returns>Space delimted point4ds as a single string.</returns>
    ''' <remarks>This function exports a Singles using the "R" format,
    ''' see:  http://msdn.microsoft.com/en-us/library/0c899ak8.aspx </remarks>
    Public Function ExportToCSV() As String
        Return ExportToCSV("", "")
    End Function

    ''' <summary>
    '''  Exports the points as a comma separated value string.
    ''' </summary>
    ''' <returns>Space delimted point4ds as a single string.</returns>
    ''' <param name="xFormat">Specify "R" to export a Single using the "R" format,
    ''' see:  http://msdn.microsoft.com/en-us/library/0c899ak8.aspx </param>
    ''' <param name="yFormat">Specify "R" to export a Single using the "R" format,
    ''' see:  http://msdn.microsoft.com/en-us/library/0c899ak8.aspx </param>
    ''' <remarks>This function exports Singles using the "R" format,
    ''' see:  http://msdn.microsoft.com/en-us/library/0c899ak8.aspx </remarks>
    Public Function ExportToCSV(ByVal xFormat As String, ByVal yFormat As String) As String
        Dim sb As New StringBuilder
        For i As Integer = 0 To Me.Count - 1
            ' Only the X and Y formats are passed, so Z and M always use the general format.
            ' Output looks like "1,2,3,4 5,6,7,8": commas within a point, one space between
            ' points and nothing after the last, which AddRange splits back apart.
            sb.Append(Me(i).ConvertToCSV(xFormat, yFormat))
            If i < Me.Count - 1 Then
                sb.Append(" ")
            End If
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    '''  Exports the x and y values of the points into an array.
    ''' </summary>
    ''' <param name="offset">Offset to start export at.</param>
    ''' <param name="xy">Array to export to.</param>
    ''' <remarks></remarks>
    Public Sub ExportToArray(ByVal offset As Integer, ByVal xy(,) As Single)
        ' The array is two rows by point columns: row 0 takes X and row 1 takes Y, starting at
        ' column offset. xy needs at least two rows and offset + Count columns; for example,
        ' offset 3 with 2 points fills columns 3 and 4. Z and M are not written.
        Dim c As Integer = offset
        For i As Integer = 0 To Me.Count - 1
            Dim pt As Point4D = Item(i)
            xy(0, c) = pt.X
            xy(1, c) = pt.Y
            c += 1
        Next
    End Sub

    ''' <summary>
    '''  Calculates the maximum x value in the store list.
    ''' </summary>
    ''' <returns>Returns numerics.float.maxvalue if the list is empty.</returns>
    ''' <remarks>Performs a linear search, unsorted.</remarks>
    Public Function MaxX() As Single
        Dim maxVal As Single = Single.MinValue
        For Each pt As Point4D In Me
            ' IsUndefined is true when any ordinate is NaN. So a point missing only M is left
            ' out of the search even though its X is defined.
            If (Not pt.IsUndefined) Then
                If (pt.X > maxVal) Then
                    maxVal = pt.X
                End If
            End If
        Next
        If (maxVal > Single.MinValue) Then
            Return maxVal
        Else
            Return Single.NaN
        End If
    End Function

    ''' <summary>
    '''  Calculates the minimum x value in the store list.
    ''' </summary>
    ''' <returns>NaN if the list is empty.</returns>
    ''' <remarks>Performs a linear search, unsorted.</remarks>
    Public Function MinX() As Single
        Dim minVal As Single = Single.MaxValue
        For Each pt As Point4D In Me
            If (Not pt.IsUndefined) Then
                If (pt.X < minVal) Then
                    minVal = pt.X
                End If
            End If
        Next
        ' An empty list, or one where every point is undefined, leaves minVal at
        ' Single.MaxValue and returns NaN. A defined X equal to Single.MaxValue also returns
        ' NaN.
        If (minVal < Single.MaxValue) Then
            Return minVal
        Else
            Return Single.NaN
        End If
    End Function

    ''' <summary>
    '''  Calculates the maximum y value in the store list.
    ''' </summary>
    ''' <returns>Returns numerics.float.maxvalue if the list is empty</returns>
    ''' <remarks>Performs a linear search, unsorted.</remarks>
    Public Function MaxY() As Single
        Dim maxVal As Single = Single.MinValue
        For Each pt As Point4D In Me
            If (Not pt.IsUndefined) Then
                If (pt.Y > maxVal) Then
                    maxVal = pt.Y
                End If
            End If
        Next
        If (maxVal > Single.MinValue) Then
            Return maxVal
        Else
            Return Single.NaN
        End If
    End Function

    ''' <summary>
    '''  Calculates the minimum y value in the store list.
    ''' </summary>
    ''' <returns>NaN if the list is empty.</returns>
    ''' <remarks>Performs a linear search, unsorted.</remarks>
    Public Function MinY() As Single
        Dim minVal As Single = Single.MaxValue
        For Each pt As Point4D In Me
            If (Not pt.IsUndefined) Then
                If (pt.Y < minVal) Then
                    minVal = pt.Y
                End If
            End If
        Next
        ' As in MinX, an empty or all-undefined list returns NaN.
        If (minVal < Single.MaxValue) Then
            Return minVal
        Else
            Return Single.NaN
        End If
    End Function

    ''' <summary>
    '''  Sorts points (x values are the major sort key since you only need 1 to compare in 1d).
    ''' </summary>
    ''' <remarks>Uses the system.collections.generic lists sort assuming its quicksort is good.</remarks>
    Public Sub SortX()
        ' List.Sort is not stable, so points with equal X may change their relative order.
        ' CompareX returns 1 both ways round for NaN, so NaN X values should be removed before
        ' sorting.
        Sort(AddressOf Point4D.CompareX)
    End Sub

    ''' <summary>
    '''  Sorts points (y values are the major sort key since you only need 1 to compare in 1d).
    ''' </summary>
    ''' <remarks>Uses the system.collections.generic lists sort assuming its quicksort is good.</remarks>
    Public Sub SortY()
        Sort(AddressOf Point4D.CompareY)
    End Sub

    ''' <summary>
    '''  Writes the points to the immediate window using Point4D.ToString.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DebugPrint()
        For i As Integer = 0 To Count - 1
            ' Debug.Print is compiled only into builds with DEBUG defined, so release builds
            ' print nothing.
            Debug.Print(Me(i).ToString)
        Next
    End Sub

#Region " Line Filtering - Douglas-Peucker Algorithim "

    ''' <summary>
    '''  Filters duplicate points that are within a specified tolerance
    '''   and returns the filtered list of points.
    ''' </summary>
    ''' <param name="filterTol">Distance Tolerance.</param>
    ''' <param name="indexBuffer">An optional existing list that will be used as a buffer by this routine.
    ''' Points to keep will be placed in this index list.  Every time the list
    ''' is used it should be cleared (ie. ilData.Clear()).</param>
    ''' <returns>Returns the filtered list.</returns>
    ''' <remarks>Function uses a Douglas Peucker derived algorithim to determine which points
    ''' are were the largest change in slope to determine the 'important points'.
    ''' Should find the important points on non-smooth data.</remarks>
    Public Function FilterXY(ByVal filterTol As Single, Optional ByVal indexBuffer As List(Of Integer) = Nothing) As Point4DCollection
        Dim ilData As List(Of Integer)
        ' A supplied buffer is cleared by FilterXYKeepList, so the caller need not clear it.
        ' On return it holds the kept indexes in ascending order.
        If indexBuffer Is Nothing Then
            ilData = New List(Of Integer)()
        Else
            ilData = indexBuffer
        End If
        FilterXYKeepList(filterTol, ilData)
        ' The result holds only the kept points and has no names or units set.
        Dim retPts As New Point4DCollection()
        retPts.Capacity = ilData.Count
        For i As Integer = 0 To ilData.Count - 1
            retPts.Add(Me(ilData(i)))
        Next
        Return retPts
    End Function

    ''' <summary>
    '''  Filters duplicate points that are within a specified tolerance
    '''   and returns the filtered list of points.
    ''' </summary>
    ''' <param name="filterTol">Distance Tolerance.</param>
    ''' <param name="indexes">A strongly typed list that will be cleared and
    ''' indexes to keep will be added upon return.</param>
    ''' <remarks>Function uses a Douglas Peucker derived algorithim to determine which points
    ''' are were the largest change in slope to determine the 'important points'.
    ''' Should find the important points on non-smooth data.</remarks>
    Public Sub FilterXYKeepList(ByVal filterTol As Single, ByVal indexes As List(Of Integer))
        indexes.Clear()

        Dim first As Integer = 0
        Dim last As Integer = Me.Count - 1
        ' An empty collection leaves last at -1 and a single point leaves last at 0. In both
        ' cases FilterDouglasPeucker returns at once, giving no indexes or just index 0.
        If Me.Count > 0 Then
            indexes.Add(first)
        End If
        If Me.Count > 1 Then
            indexes.Add(last)
        End If
        ' The two ends are always kept, and the recursion only adds interior indexes.
        FilterDouglasPeucker(first, last, filterTol, indexes)

        ' The recursion adds indexes in split order, not position order, so they are sorted
        ' before callers read them as a path.
        indexes.Sort()
    End Sub

    ''' <summary>
    '''  Filters duplicate points that are within a specified tolerance
    '''   and returns the filtered list of points.
    ''' </summary>
    ''' <param name="first">Index to assume for first.</param>
    ''' <param name="last">Index to assume for last.</param>
    ''' <param name="Tolerance">Distance Tolerance.</param>
    ''' <param name="keepIndex">A strongly typed list used for buffering.</param>
    ''' <remarks>Function uses a Douglas Peucker derived algorithim to determine which points
    ''' are were the largest change in slope to determine the 'important points'.
    ''' Should find the important points on non-smooth data.</remarks>
    Private Sub FilterDouglasPeucker(ByVal first As Integer, ByVal last As Integer, ByVal Tolerance As Single, ByVal keepIndex As List(Of Integer))
        ' With no point between first and last there is nothing to test.
        If last - first <= 1 Then Return
        Dim maxDist As Single = 0.0!
        Dim maxIndex As Integer = 0
        ' This is the length of the chord from first to last in the XY plane. If both ends
        ' share XY it is zero: interior points off that spot divide to Infinity and are kept,
        ' while points on it give NaN and never pass the test below.
        Dim denomSqr As Single = Me(first).DistanceToXY(Me(last))
        For index As Integer = first + 1 To last - 1    'First and last are already kept
            ' The numerator is twice the area of the triangle first, last, index. Divided by
            ' the chord length, it is the perpendicular distance of index from the line
            ' through first and last. Example: first (0,0), last (4,0), index (2,3) gives 12 /
            ' 4 = 3. Z and M play no part.
            Dim disti As Single = Math.Abs(Me(first).X * Me(last).Y + Me(last).X * Me(index).Y + Me(index).X * Me(first).Y - Me(last).X * Me(first).Y - Me(index).X * Me(last).Y - Me(first).X * Me(index).Y) / denomSqr
            ' The test is strictly greater, so among equal distances the earliest index wins,
            ' and points on the chord (distance 0) are never chosen.
            If disti > maxDist Then
                maxDist = disti
                maxIndex = index
            End If
        Next
        ' Tolerance is expected to be zero or more. A negative value lets this branch run with
        ' maxIndex still 0, which is not between first and last.
        If maxDist > Tolerance Then
            keepIndex.Add(maxIndex)
            ' maxIndex is the shared end of both halves, so it is treated as an endpoint and
            ' not tested again. Recursion depth can reach about Count on lines where each
            ' split peels off a single point.
            FilterDouglasPeucker(first, maxIndex, Tolerance, keepIndex)
            FilterDouglasPeucker(maxIndex, last, Tolerance, keepIndex)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Sends a collection of Point4D's to the Immediate Window.
    ''' </summary>
    ''' <param name="headerline"> A string to use as the headerline.</param>
    ''' <remarks>Handy tool during testing and production for spreadsheet export or load</remarks>
    Public Sub ToImmediateWindow(Optional ByVal headerline As String = "")

        If Not String.IsNullOrEmpty(headerline) Then
            Debug.Print(headerline)
        End If

        For i As Integer = 0 To Me.Count - 1
            Dim pt As Point4D = Me(i)
            Debug.Print(pt.ToString)
        Next

    End Sub

    Public Overrides Function ToString() As String
        ' Returns a fixed label, not the points. ToImmediateWindow or DebugPrint shows the
        ' contents.
        Return "Profile"
    End Function

#End Region

End Class
