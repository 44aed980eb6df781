Imports System.IO
Public Structure RowColM
    Public Row As Integer
    Public Col As Integer
    Public Sub New(r As Integer, c As Integer)
        Row = r
        Col = c
    End Sub
    Public Sub Assign(r As Integer, c As Integer)
        Row = r
        Col = c
    End Sub

    Public Function Equal(rc As RowColM) As Boolean
        If Row = rc.Row AndAlso Col = rc.Col Then
            Return True
        Else
            Return False
        End If
    End Function
End Structure

<System.Runtime.InteropServices.ComVisible(False)>
Public Class RowColMs
    Inherits List(Of RowColM)

    Public Sub New()
    End Sub
    Public Overloads Sub Add(r As Integer, c As Integer)
        Dim RowColM As New RowColM
        RowColM.Assign(r, c)
        MyBase.Add(RowColM)
    End Sub
    '' <summary>
    ''     If the last element does not match the one that we want to add then add it.  That is because 
    ''     we don't want to add a bunch of identical elements.
    ''     Note: This this CODE is just a performance tweak, the code works fine without it.
    '' </summary>
    '' <param name="MRowCol"></param>
    '' <remarks></remarks>
    Public Shadows Sub AddNew(MRowCol As RowColM)
        ' Only a repeat of the most recent element is skipped. Repeats further back are still
        ' added.
        If Count = 0 Then
            MyBase.Add(MRowCol)
        Else
            If Not Last.Equal(MRowCol) Then MyBase.Add(MRowCol)
        End If
    End Sub
    Public Overloads Sub AddRange(RowColMs As RowColMs)

        '' Increase the capacity if necessary
        If Capacity < Me.Count + RowColMs.Count Then Capacity = Me.Count + RowColMs.Count

        For Each RowColM In RowColMs
            MyBase.Add(RowColM)
        Next

    End Sub

    Public Overloads Sub AddRange(ParamArray RowColMsParamArray() As RowColMs)
        '' This overload created to allow paramaters to be added
        '' Example:
        ''     Dim Rowcols1 as RowColMs
        ''     Dim Rowcols2 as RowColMs
        ''     Dim Rowcols3 as RowColMs
        ''     Rowcols1.AddRange(RowColMs2, RowColMs3)

        For Each RowColMs_ In RowColMsParamArray
            AddRange(RowColMs_)
        Next

    End Sub


End Class

''' <summary>
''' With MinCol 2 and MaxCol 5, Width is 4.
''' </summary>
Public Structure RowColRangeM
    '' These range values are inclusive on both ends.

    Public MinRow As Integer
    Public MaxRow As Integer
    Public MinCol As Integer
    Public MaxCol As Integer

    Public Function InRange(r As Integer, c As Integer) As Boolean
        If r < MinRow OrElse r > MaxRow OrElse c < MinCol OrElse c > MaxCol Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Function Width() As Integer
        Return (MaxCol - MinCol) + 1
    End Function
    Public Function Height() As Integer
        Return (MaxRow - MinRow) + 1
    End Function

    Public Function ComputeRectangle() As System.Drawing.Rectangle
        ' Columns map to X and rows map to Y.
        Return New System.Drawing.Rectangle(MinCol, MinRow, (MaxCol - MinCol) + 1, (MaxRow - MinRow) + 1)
    End Function

End Structure


<System.Runtime.InteropServices.ComVisible(False)>
Public Structure RowColValueM

    Public Row As Integer
    Public Col As Integer
    Public Value As Single
    Public Sub Assign(r As Integer, c As Integer, v As Single)
        Row = r
        Col = c
        Value = v

    End Sub


End Structure


<System.Runtime.InteropServices.ComVisible(False)>
Public Class SpatialIndex(Of T)

#Region "Properties & Constructors"
    Protected _raster As RasterM
    Protected _bins() As List(Of T)
    Private _rasterizeSegment As RasterizeSegment
    Public MaxResizedBinCount As Integer
    Private _rasterizePolygon As RasterizePolygon
    Public ReadOnly Property Raster As RasterM
        Get
            Return _raster
        End Get
    End Property
    Public ReadOnly Property Extent As IExtent
        Get
            Return _raster
        End Get
    End Property
    Public ReadOnly Property Bins() As List(Of T)()
        Get
            Return _bins
        End Get
    End Property


    Default Public ReadOnly Property Bin(r As Integer, c As Integer) As List(Of T)
        Get
            Return _bins(_raster.CellIndex(r, c))
        End Get
    End Property
    Public Shared Function DefaultSpatialIndex(Of T)() As SpatialIndex(Of T)
        Return New SpatialIndex(Of T)(New Extent(1, 0, 1, 0), 1)
    End Function
    Public Sub New(ByVal extent As IExtent, Optional maxBinCount As Integer = 4096)
        Initialize(RasterM.ComputeRasterM(maxBinCount, extent))
    End Sub
    Public Sub New(ByVal binRaster As RasterM)
        Initialize(binRaster)
    End Sub

    ''' <summary>
    ''' The raster is copied, so later changes to the caller's raster do not move the bins. The
    ''' growth limit is fixed here at twice the starting cell count.
    ''' </summary>
    Private Sub Initialize(ByVal raster As RasterM)
        _raster = raster.Copy
        ReDim _bins(_raster.CellCount - 1)

        For i = 0 To _bins.Count - 1
            _bins(i) = New List(Of T)
        Next i
        _rasterizeSegment = New RasterizeSegment(_raster)
        MaxResizedBinCount = _raster.CellCount * 2
    End Sub

    ''' <summary>
    ''' Resizes the spatialindex assuming a Rectangle is passed in
    ''' </summary>
    ''' <param name="ext">Rectangle that determines the new extent for the expansion of bins</param>
    ''' <returns>True or False depending on whether the resize was successful</returns>
    ''' <remarks></remarks>
    Public Function Resize(ext As Extent) As Boolean
        ' Both corners are needed to cover the whole rectangle. Because of AndAlso, if the first
        ' corner already grew the grid and the second is refused, the first growth stays.
        Return Resize(ext.Left, ext.Top) AndAlso Resize(ext.Right, ext.Bottom)
    End Function
    Public Function Resize(seg As SegmentM) As Boolean
        ' Covering both endpoints also covers the segment, since the grid is a rectangle.
        Return Resize(seg.A.X, seg.A.Y) AndAlso Resize(seg.B.X, seg.B.Y)
    End Function
    Public Function Resize(pline As Polyline) As Boolean
        Return Resize(pline.GetExtent)
    End Function

    ''' <summary>
    ''' Resizes the base raster to ensure that it will contain this spatial index
    ''' This is done by possibly increase the size of the bins
    ''' and then basically copying the new array off of the old one with an offset
    ''' </summary>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <remarks></remarks>
    Public Function Resize(x As Double, y As Double) As Boolean
        '' If the point can be contained in the spatial index with no change, let's just leave it
        If _raster.Contains(x, y) Then Return True

        '' First compute the bin expansion
        Dim tilesLeft As Integer, tilesRight As Integer
        Dim tilesUp As Integer, tilesDown As Integer
        GetBinExpansion(x, y, tilesLeft, tilesRight, tilesUp, tilesDown)

        '' Resize the spatial index
        Return Resize(tilesLeft, tilesRight, tilesUp, tilesDown)

    End Function

    ''' <summary>
    ''' Resize the raster itself, along with all the bins
    ''' </summary>
    ''' <param name="tilesLeft"></param>
    ''' <param name="tilesRight"></param>
    ''' <param name="tilesUp"></param>
    ''' <param name="tilesDown"></param>
    ''' <remarks></remarks>
    Public Function Resize(tilesLeft As Integer, tilesRight As Integer, tilesUp As Integer, tilesDown As Integer) As Boolean
        ' The grid only ever grows. Existing bin lists are moved by reference into the new array,
        ' never copied, so no keys are re-filed. With 10 columns, tilesLeft 3 and tilesRight 0,
        ' the new grid has 13 columns and old column 0 becomes new column 3.
        Dim newCols As Integer = _raster.Cols + tilesLeft + tilesRight
        Dim newRows As Integer = _raster.Rows + tilesUp + tilesDown
        Dim newBinCount As Integer = newCols * newRows

        '' If the raster is too large, we won't allow the resize
        If newBinCount > MaxResizedBinCount Then Return False

        Dim newLeft As Double = _raster.Left
        Dim newTop As Double = _raster.Top
        Dim newLeft2 As Double = newLeft - tilesLeft * _raster.CellSize
        ' Rows are counted down from the top, so rows added above move the top edge up, while rows
        ' added below only add to the row count. Columns added on the left move the left edge in
        ' the same way.
        Dim newTop2 As Double = newTop + tilesUp * _raster.CellSize

        Dim newRaster As New RasterM(New PointM(newLeft2, newTop2), newRows, newCols, _raster.CellSize)

        ' This total is taken in every build, but the check below only fires in debug builds.
        Dim oldElementCount = Bins.Sum(Function(a) a.Count)

        Dim newBins(newBinCount - 1) As List(Of T)

        For row As Integer = 0 To newRows - 1
            For col As Integer = 0 To newCols - 1
                ' Bins are stored row-major. The distance query and WriteRaster rely on this same
                ' layout, so it must match CellIndex(r, c).
                Dim newIndex As Integer = row * newCols + col
                Dim oldRow As Integer = row - tilesUp
                Dim oldCol As Integer = col - tilesLeft
                '' If the old row col couldn't be contained by the original array, that's a new bin
                If oldCol < 0 OrElse oldCol >= _raster.Cols OrElse oldRow < 0 OrElse oldRow >= _raster.Rows Then
                    newBins(newIndex) = New List(Of T)
                    Continue For
                End If
                Dim oldIndex As Integer = oldRow * _raster.Cols + oldCol
                newBins(newIndex) = _bins(oldIndex)
            Next col
        Next row


        '' Now that we've gotten ourselves all straightened out, fix our object up real nice
        _raster = newRaster
        _rasterizeSegment = New RasterizeSegment(_raster)
        _bins = newBins

        '' DEBUG: Confirm that we didn't delete any of our elements.
        Dim newElementCount = Bins.Sum(Function(a) a.Count)
        Debug.Assert(oldElementCount = newElementCount)

        Return True
    End Function

    ''' <summary>
    ''' Reports the bin count a resize would produce, without changing anything. Compare it with
    ''' MaxResizedBinCount before calling Resize.
    ''' </summary>
    Public Function NewBinCount(ByVal addX As Double, ByVal addY As Double) As Integer
        Dim tilesLeft As Integer, tilesRight As Integer
        Dim tilesUp As Integer, tilesDown As Integer
        GetBinExpansion(addX, addY, tilesLeft, tilesRight, tilesUp, tilesDown)
        Dim w As Integer = _raster.Cols + tilesLeft + tilesRight
        Dim h As Integer = _raster.Rows + tilesUp + tilesDown
        Return w * h

    End Function
    ''' <summary>
    ''' A point needs growth in at most one horizontal and one vertical direction. Counts are
    ''' rounded up to whole cells: with cellSize 5 and x 12 units left of Left, tilesLeft is 3.
    ''' Outputs that are not assigned keep the caller's value, so callers pass zeros.
    ''' </summary>
    Private Sub GetBinExpansion(ByVal x As Double, ByVal y As Double, ByRef tilesLeft As Integer, ByRef tilesRight As Integer, ByRef tilesUp As Integer, ByRef tilesDown As Integer)
        Dim cellSize As Double = _raster.CellSize

        '' Horizontal resize needs
        If x < _raster.Left Then
            Dim max As Double = _raster.Left - x
            tilesLeft = Math.Ceiling(max / cellSize)
        ElseIf x > _raster.Right Then
            Dim max As Double = x - _raster.Right
            tilesRight = Math.Ceiling(max / cellSize)
        End If

        '' Vertical resize needs
        If y < _raster.Bottom Then
            Dim max As Double = _raster.Bottom - y
            tilesDown = Math.Ceiling(max / cellSize)
        ElseIf y > _raster.Top Then
            Dim max As Double = y - _raster.Top
            tilesUp = Math.Ceiling(max / cellSize)
        End If

    End Sub
#End Region

#Region "Add Elements to the SpatialIndex"
    ''' <summary>
    ''' If adding the point to the bin will require a resize then the raster will be resized
    ''' </summary>
    ''' <param name="point"></param>
    ''' <param name="key"></param>
    ''' <returns>True if it was added successfully or False if it couldn't add it to the bin</returns>
    ''' <remarks></remarks>
    Public Function TryAddWithResize(point As PointM, key As T) As Boolean

        '' If we can't resize it, then don't
        If Not Resize(point.X, point.Y) Then Return False
        _bins(_raster.CellIndex(point)).Add(key)
        Return True
    End Function
    Public Sub Add(ByVal segment As SegmentM, ByVal key As T)

        '' Get the list of cells for this segment
        _rasterizeSegment.ComputeCells(segment, Sub(ByVal n As Integer) _bins(n).Add(key))


    End Sub
    Public Sub Add(polyline As Polyline, key As T)
        For s = 0 To polyline.SegmentCount - 1
            Add(polyline.Segment(s), key)
        Next
    End Sub
    ''' <summary>
    ''' No bounds check is made here. AddInBounds drops points outside the raster, and
    ''' TryAddWithResize grows the raster to fit them.
    ''' </summary>
    Public Sub Add(point As PointM, key As T)
        _bins(_raster.CellIndex(point)).Add(key)
    End Sub
    Public Sub Add(point As Point, key As T)
        ' Undefined points are skipped rather than filed.
        If point.PointM.IsUndefined Then Return
        _bins(_raster.CellIndex(point)).Add(key)
    End Sub
    Public Sub Add(point As Point2Double, key As T)
        If point.IsUndefined Then Return
        _bins(_raster.CellIndex(point)).Add(key)
    End Sub
    Public Sub Add(x As Double, y As Double, key As T)
        _bins(_raster.CellIndex(x, y)).Add(key)
    End Sub
    Public Sub Add(points As IPoints, key As T)
        For i = 0 To points.PointMCount - 1
            Add(points.PointM(i), key)
        Next
    End Sub
    Public Sub Add(extent As Extent, key As T)
        Dim rowcolRange = _raster.RowColRange(extent, True)
        '' Note: the stopping conditions are inclusive
        For r = rowcolRange.MinRow To rowcolRange.MaxRow
            For c = rowcolRange.MinCol To rowcolRange.MaxCol
                Dim n As Integer = _raster.CellIndex(r, c)
                _bins(n).Add(key)
            Next
        Next
    End Sub
    ''' <summary>
    ''' Polygons are filed by their bounding box. Queries can therefore return a polygon for cells
    ''' its box covers but its area does not.
    ''' </summary>
    Public Sub Add(polygon As Polygon, key As T)
        polygon.ComputeExtent()
        Add(polygon.ComputeExtent, key)
    End Sub
    Public Sub Add(ByVal feature As Feature, ByVal key As T)

        ' Types are tested in this order, so a feature that matches several types is filed by the
        ' first one matched. Any other type throws.
        If TypeOf feature Is Extent Then
            Add(DirectCast(feature, Extent), key)
        ElseIf TypeOf feature Is Point Then
            Add(DirectCast(feature, Point), key)
        ElseIf TypeOf feature Is Polygon Then
            Add(DirectCast(feature, Polygon), key)
        ElseIf TypeOf feature Is Polyline Then
            Add(DirectCast(feature, Polyline), key)
        ElseIf TypeOf feature Is IPoints Then
            Add(DirectCast(feature, IPoints), key)
        Else
            Throw New System.NotImplementedException("This feature is not supported in SpatialIndex.")
        End If
    End Sub
    Public Sub AddInBounds(ByVal pt As PointM, key As T)
        If _raster.Contains(pt) = False Then Return
        Add(pt, key)
    End Sub
#End Region

#Region "Getting Elements from the SpatialIndex Function Calls"
    Public Function GetElements(x As Double, y As Double) As List(Of T)
        ' Inside the raster this returns the bin's own list, not a copy, so changing the result
        ' changes the index.
        If _raster.Contains(x, y) Then
            Dim n As Integer = _raster.CellIndex(x, y)
            Return _bins(n)
        Else
            Return New List(Of T)
        End If
    End Function
    Public Function GetElements(ptm As PointM) As List(Of T)
        Return GetElements(ptm.X, ptm.Y)
    End Function
    Public Function GetElements(segment As SegmentM) As List(Of T)
        Dim segmentList As New List(Of T)
        ' A segment that misses the raster yields an empty list.
        If segment.ClipToExtent(_raster) Then
            _rasterizeSegment.ComputeCells(segment, Sub(ByVal n As Integer)
                                                        If _bins(n) IsNot Nothing Then
                                                            segmentList.AddRange(_bins(n))
                                                        End If
                                                    End Sub)
        End If

        ' A key filed in several crossed bins would otherwise appear once per bin.
        Return segmentList.Distinct.ToList
    End Function

    ''' <summary>
    ''' Returns which bin the item is in 
    ''' Slow so this should only be used during development or debugging.
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Find(item As T) As String
        For i = 0 To Bins.Count - 1
            If (Bins(i).Contains(item)) Then
                Return "Item " & item.ToString & " found in bin " & i.ToString & ", at " & Raster.CellCenter(i).ToCSString & " (cellsize = " & Raster.CellSize.ToString & ")"
            End If
        Next
        Return "Item not found"
    End Function

    Public Function GetElementsWithDupes(segment As SegmentM) As List(Of T)
        Dim segmentList As New List(Of T)
        If segment.ClipToExtent(_raster) Then
            _rasterizeSegment.ComputeCells(segment, Sub(ByVal n As Integer)
                                                        If _bins(n) IsNot Nothing Then
                                                            segmentList.AddRange(_bins(n))
                                                        End If
                                                    End Sub)
        End If

        ' A key appears once for each crossed bin that holds it.
        Return segmentList
    End Function

    ''' <summary>
    ''' Returns a list of elements in the bins rasterized for this polyline.
    ''' </summary>
    ''' <param name="pline"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetElements(pline As Polyline) As List(Of T)
        Dim segmentList As New List(Of T)
        Dim rowCols As New List(Of Integer)


        ' Only Segments(0) is read.
        For Each segment As SegmentM In pline.Segments(0)
            '' Clip the segment to within the bounds of the spatial index
            If segment.ClipToExtent(_raster) Then
                _rasterizeSegment.ComputeCells(segment, Sub(ByVal n As Integer) rowCols.Add(n))
            End If

        Next
        ' Cell indexes are deduplicated first, so each bin is read once where segments share
        ' cells.
        For Each idx As Integer In rowCols.Distinct
            If _bins(idx) IsNot Nothing Then
                segmentList.AddRange(_bins(idx))
            End If
        Next

        Return segmentList.Distinct.ToList
    End Function
    Public Function GetElements(pgon As Polygon) As List(Of T)

        ' This overload exists so that a Polygon argument binds here and fails loudly, instead of
        ' running the polyline query.
        Throw New Exception("Don't call this. It doesn't work. It's here to make sure you don't accidentally call the polyline version.")

    End Function

    ''' <summary>
    ''' Gets all elements within a given distance of the segment
    ''' </summary>
    ''' <param name="segment"></param>
    ''' <param name="distance">Distance from the given point</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetElements(segment As SegmentM, distance As Double) As List(Of T)

        ' A zero, negative or NaN distance throws instead of returning an empty list.
        If Double.IsNaN(distance) OrElse distance <= 0 Then Throw New ArgumentException("distance")

        '' If the segment length is < 4x the cell size, we will simply use a getelements square call
        If segment.Length < _raster.CellSize * 4 Then
            Return GetElements(segment.MinX - distance,
                               segment.MaxX + distance,
                               segment.MinY - distance,
                               segment.MaxY + distance,
                               True)
        End If

        Dim itemList As New List(Of T)

        Dim covered(_raster.Rows - 1, _raster.Cols - 1) As Boolean
        Dim minScanRow As Integer = Integer.MaxValue
        Dim maxScanRow As Integer = Integer.MinValue

        '' Start by figuring out where the four corners of the rectangle are
        Dim distanceVector As PointM = segment.UnitVector.Ratio(distance)
        Dim perpendicularDistanceVector As PointM = segment.PerpendicularUnitVector.Ratio(distance)

        ' The four corners lie distance beyond each end of the segment and distance to each side.
        ' The edges below join them in the order bl, tr, br, tl.
        Dim bl As PointM = segment.A.Translate(-(distanceVector.X) + perpendicularDistanceVector.X, -(distanceVector.Y) + perpendicularDistanceVector.Y)
        Dim tr As PointM = segment.B.Translate(distanceVector.X + perpendicularDistanceVector.X, distanceVector.Y + perpendicularDistanceVector.Y)
        Dim br As PointM = segment.B.Translate(distanceVector.X - perpendicularDistanceVector.X, distanceVector.Y - perpendicularDistanceVector.Y)
        Dim tl As PointM = segment.A.Translate(-(distanceVector.X) - perpendicularDistanceVector.X, -(distanceVector.Y) - perpendicularDistanceVector.Y)

        '' Make rectangle segments
        Dim leftSegment As New SegmentM(bl, tr)
        Dim topSegment As New SegmentM(tr, br)
        Dim rightSegment As New SegmentM(br, tl)
        Dim bottomSegment As New SegmentM(tl, bl)

        '' Rasterize the base segment so we know what row/col range to scan
        _rasterizeSegment.ComputeCells(leftSegment, Sub(row As Integer, col As Integer)
                                                        covered(row, col) = True
                                                        If row < minScanRow Then minScanRow = row
                                                        If row > maxScanRow Then maxScanRow = row
                                                    End Sub)

        _rasterizeSegment.ComputeCells(topSegment, Sub(row As Integer, col As Integer)
                                                       covered(row, col) = True
                                                       If row < minScanRow Then minScanRow = row
                                                       If row > maxScanRow Then maxScanRow = row
                                                   End Sub)

        _rasterizeSegment.ComputeCells(rightSegment, Sub(row As Integer, col As Integer)
                                                         covered(row, col) = True
                                                         If row < minScanRow Then minScanRow = row
                                                         If row > maxScanRow Then maxScanRow = row
                                                     End Sub)

        _rasterizeSegment.ComputeCells(bottomSegment, Sub(row As Integer, col As Integer)
                                                          covered(row, col) = True
                                                          If row < minScanRow Then minScanRow = row
                                                          If row > maxScanRow Then maxScanRow = row
                                                      End Sub)


        ' If no edge cell was rasterized, minScanRow is still Integer.MaxValue and this loop does
        ' not run, so the result is empty.
        For r As Integer = minScanRow To maxScanRow

            Dim firstCoveredCol As Integer = -1
            Dim lastCoveredCol As Integer = -1

            '' Look for the first covered cell by the base segment
            '' when we find it, look to the end of the raster for where the last one ends
            '' and them just make sure that the bins in between are covered also.
            For c As Integer = 0 To _raster.Cols - 1
                If covered(r, c) = True Then
                    If firstCoveredCol = -1 Then
                        firstCoveredCol = c
                    Else
                        lastCoveredCol = c
                    End If
                End If

            Next

            ' The rectangle is convex, so each row's covered cells form one run. Filling between
            ' the first and last edge cells marks the interior. A row with a single edge cell
            ' leaves lastCoveredCol at -1, so nothing is filled.
            If firstCoveredCol = -1 Then Continue For

            For cc As Integer = firstCoveredCol + 1 To lastCoveredCol - 1
                covered(r, cc) = True
            Next

        Next

        '' Now that we have the covered bins set to true
        For r As Integer = minScanRow To maxScanRow
            For c As Integer = 0 To _raster.Cols - 1
                If covered(r, c) = True Then
                    itemList.AddRange(_bins(r * _raster.Cols + c))
                End If
            Next
        Next


        Return itemList.Distinct.ToList
    End Function
    ''' <summary>
    ''' The search area is a square, not a circle, so elements up to distance times the square root
    ''' of 2 away can be returned. Callers must filter by true distance.
    ''' </summary>
    Public Function GetElements(x As Double, y As Double, distance As Double, Optional ensureDistinct As Boolean = True) As List(Of T)
        Return GetElements(x - distance, x + distance, y - distance, y + distance, ensureDistinct)
    End Function
    Public Function GetElements(ptm As PointM, distance As Double, Optional ensureDistinct As Boolean = True) As List(Of T)
        Return GetElements(ptm.X - distance, ptm.X + distance, ptm.Y - distance, ptm.Y + distance, ensureDistinct)
    End Function

    ''' <summary>
    ''' Gets all elements in all bins that contain the given point in the points list
    ''' </summary>
    ''' <param name="pts"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetElementsAtPoints(pts As IPoints, Optional ensureDistinct As Boolean = True) As List(Of T)

        '' Need a list of all the bins that we will pull elements from
        Dim binList As New List(Of Integer)

        '' First, get a list of bins we will pull elements from.
        For i = 0 To pts.PointMCount - 1
            Dim pt As PointM = pts.PointM(i)
            ' Points outside the raster add nothing, and bins shared by several points are read
            ' once.
            If Raster.Contains(pt) Then
                binList.Add(Raster.CellIndex(pt))
            End If
        Next

        '' Now build our list of elements to return
        Dim elementList As New List(Of T)
        For Each binIndex As Integer In binList.Distinct
            elementList.AddRange(_bins(binIndex))
        Next

        '' Return
        If ensureDistinct = True Then
            Return elementList.Distinct.ToList
        Else
            Return elementList
        End If
    End Function


    Public Sub GetBinRange(ext As IExtent, ByRef completelyCoveredBins As List(Of Integer), ByRef partiallyCoveredBins As List(Of Integer))
        completelyCoveredBins = New List(Of Integer)
        partiallyCoveredBins = New List(Of Integer)
        If Not Raster.Overlaps(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY) Then Return

        Dim rowColRange As RowColRangeM = Raster.RowColRange(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY, False)

        '' Optimization: we only want to test partial coverage for edge pgons

        For r = rowColRange.MinRow To rowColRange.MaxRow
            ' The range is not assumed to lie inside the raster, so rows and columns outside it
            ' are skipped here.
            If r < 0 Then Continue For
            If r >= Raster.Rows Then Exit For

            Dim isEdge As Boolean = r = rowColRange.MinRow OrElse r = rowColRange.MaxRow

            For c = rowColRange.MinCol To rowColRange.MaxCol
                If c < 0 Then Continue For
                If c >= Raster.Cols Then Exit For

                ' No geometry is tested here. Every bin on the first or last row or column of the
                ' range counts as partial, and the rest count as complete. For rows 2 to 5 and
                ' columns 3 to 6, only rows 3 to 4 by columns 4 to 5 are complete. A one-row range
                ' is all partial.
                If isEdge OrElse c = rowColRange.MinCol OrElse c = rowColRange.MaxCol Then
                    partiallyCoveredBins.Add(Raster.CellIndex(r, c))
                Else
                    completelyCoveredBins.Add(Raster.CellIndex(r, c))
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Determines the binRange that maps onto the given polygon
    ''' </summary>
    ''' <param name="pgon"></param>
    ''' <param name="completelyCoveredBins">Returns the indexes of bins completely covered by the polygon</param>
    ''' <param name="partiallyCoveredBins">Returns the indexes of bins at all partially covered by the polygon</param>
    ''' <remarks></remarks>
    Public Sub GetBinRange(pgon As Polygon, ByRef completelyCoveredBins As List(Of Integer), ByRef partiallyCoveredBins As List(Of Integer))

        completelyCoveredBins = New List(Of Integer)
        partiallyCoveredBins = New List(Of Integer)
        Dim ext As Extent = pgon.ComputeExtent
        If Not Raster.Overlaps(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY) Then Return

        Dim rowColRange As RowColRangeM = Raster.RowColRange(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY, False)

        Dim r0 As Integer = Math.Max(rowColRange.MinRow, 0)
        Dim r1 As Integer = Math.Min(rowColRange.MaxRow, Raster.Rows - 1)
        Dim c0 As Integer = Math.Max(rowColRange.MinCol, 0)
        Dim c1 As Integer = Math.Min(rowColRange.MaxCol, Raster.Cols - 1)

        For r As Integer = r0 To r1
            For c As Integer = c0 To c1

                Dim ext2 As Extent = Raster.CellExtent(r, c)

                ' Containment is tested first, so a bin is never listed as both complete and
                ' partial.
                If pgon.Contains(ext2) Then
                    completelyCoveredBins.Add(Raster.CellIndex(r, c))
                ElseIf pgon.AreaIntersects(ext2) Then
                    partiallyCoveredBins.Add(Raster.CellIndex(r, c))
                End If

            Next
        Next

    End Sub


    Public Sub GetBinRangeBuffered(pgon As Polygon, buffer As Double, ByRef completelyCoveredBins As List(Of Integer), ByRef partiallyCoveredBins As List(Of Integer))
        completelyCoveredBins = New List(Of Integer)
        partiallyCoveredBins = New List(Of Integer)
        Dim ext As Extent = pgon.ComputeExtent
        ext = ext.Extend(buffer)
        If Not Raster.Overlaps(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY) Then Return

        ' This index is built on the same raster, so its bin numbers are the same as this index's
        ' bin numbers.
        Dim edgeIndex As New SpatialIndex(Of Integer)(Raster)
        For s As Integer = 0 To pgon.SegmentCount - 1
            edgeIndex.Add(pgon.Segment(s), s)
        Next

        Dim interiorTin As DevelopmentTin = PolygonFeatureLayer.ComputeDevelopmentTIN(pgon)

        '' First add the bins that are not covered by the pgon fully
        '' to the partially covered list.
        For j = 0 To edgeIndex.Bins.Count - 1

            ' Any bin crossed by a polygon edge is partial. Every other bin is complete only if
            ' its centre falls in the polygon's triangulation. This loop visits every bin in the
            ' raster, not just those near the polygon.
            If edgeIndex.Bins(j).Count > 0 Then
                partiallyCoveredBins.Add(j)
            Else
                '' If it isn't partially covered, then
                '' test if the center is in the polygon to see if it's completely covered
                Dim pt As PointM = edgeIndex.Raster.CellCenter(j)
                If interiorTin.ContainsPoint(pt) Then
                    completelyCoveredBins.Add(j)
                ElseIf buffer > 0 AndAlso pgon.AreaIntersects(edgeIndex.Raster.CellExtent(j).Extend(buffer)) Then
                    '' Bins within the buffer distance of the polygon are partially covered
                    partiallyCoveredBins.Add(j)
                End If
            End If
        Next


    End Sub

#End Region

#Region "BinRange Methods"

#End Region

    Public Function GetElements(extent As IExtent, Optional ensureDistinct As Boolean = True) As List(Of T)
        Return GetElements(extent.MinX, extent.MaxX, extent.MinY, extent.MaxY, ensureDistinct)
    End Function
    Public Function GetElements(minX As Double, maxX As Double, minY As Double, maxY As Double, Optional ensureDistinct As Boolean = True) As List(Of T)
        Dim segmentList As New List(Of T)

        ' No overlap gives an empty list without scanning.
        If Not _raster.Overlaps(minX, maxX, minY, maxY) Then Return segmentList

        '' Need the minimum row and column for all the indexes
        Dim rcm As RowColRangeM = _raster.RowColRange(minX, maxX, minY, maxY, True)

        AddRange(rcm, segmentList)


        If ensureDistinct = True Then
            Return segmentList.Distinct.ToList
        Else
            Return segmentList
        End If

    End Function
    Private Sub AddRange(range As RowColRangeM, segmentList As List(Of T))
        '' Note: the stopping conditions are inclusive
        For r = range.MinRow To range.MaxRow
            For c = range.MinCol To range.MaxCol
                Dim n As Integer = _raster.CellIndex(r, c)
                segmentList.AddRange(_bins(n))
            Next
        Next
    End Sub

#Region "Move and Delete Nodes  from the SpatialIndex Function Calls"
    Public Sub Delete(pt As PointM, key As T)
        ' Only the first matching key is removed, and only from the bin holding pt. Keys filed by
        ' segment, extent or polygon sit in several bins and are not fully removed here.
        _bins(_raster.CellIndex(pt)).Remove(key)
    End Sub
    Public Function TryMoveWithResize(prevPt As PointM, newPt As PointM, key As T) As Boolean
        ' The key is taken out before the resize, because the resize shifts indexes. When this
        ' returns False, the key is no longer in the index at all.
        _bins(_raster.CellIndex(prevPt)).Remove(key)
        Return TryAddWithResize(newPt, key)
    End Function
#End Region

#Region "Modify Keys method"
    ''' <summary>
    ''' A key filed in several bins is transformed once for each bin that holds it.
    ''' </summary>
    Public Sub ModifyKeys(ByVal modification As Func(Of T, T))
        For Each binList In Bins
            For i = 0 To binList.Count - 1
                binList(i) = modification.Invoke(binList(i))
            Next
        Next
    End Sub
#End Region


#Region "Raster Check"
    '' DEBUG: Break up the spatial index and check for holes in it
    Public Sub WriteRaster(bilFilename As String)
        Using strm As New FileStream(bilFilename, FileMode.Create)
            Dim BinCount As Integer
            Dim RowValues(_raster.Cols - 1) As Integer
            Dim ByteData(_raster.Cols * 4 - 1) As Byte
            For Row = 0 To _raster.Rows - 1
                For Col = 0 To _raster.Cols - 1
                    RowValues(Col) = _bins(BinCount).Count
                    BinCount += 1
                Next
                ' Bin counts are written row by row from the top as 4-byte integers, in the
                ' machine's native byte order. The header written next describes this layout.
                Buffer.BlockCopy(RowValues, 0, ByteData, 0, ByteData.Count)
                strm.Write(ByteData, 0, ByteData.Count)

            Next
        End Using

        _raster.WriteIntegerHeaderfile(bilFilename, 0)

    End Sub
#End Region

End Class
