' Spatial bin index over integer identifiers that answers rectangle queries, reporting each
' identifier once even when it sits in several bins. Items go in through the inherited Add: one at
' a time, from a point collection by position, or from a polygon's segments by segment number. A
' query turns the rectangle into a row/column block of the inherited raster and walks those bins.
' A per-thread bit array, sized to the known maximum value, records which identifiers were already
' emitted, so every stored identifier must be at least 0 and below that maximum.
Imports System.Collections.Generic

<System.Runtime.InteropServices.ComVisible(False)>
Public Class DistinctSpatialIndex
    Inherits SpatialIndex(Of Integer)


    Private _knownMaxValue As Integer = -1
    Private _isComplete As Boolean = False
    ''' <summary>
    ''' One bit array per thread, created on that thread's first query and reused after that, so
    ''' queries running on different threads never share marks.
    ''' </summary>
    Private _bitmasks As Threading.ThreadLocal(Of BitArray)


    Public Sub New(ext As IExtent, knownMaxValue As Integer, Optional binCount As Integer = 4096)
        MyBase.New(ext, binCount)
        _knownMaxValue = knownMaxValue
        _bitmasks = New System.Threading.ThreadLocal(Of BitArray)(Function() New BitArray(_knownMaxValue))
        'ie: The bitmask is allocated once (this is now thread safe), and to reset it just set all bit to false 
    End Sub

    Public Shared Function DefaultSpatialIndex() As DistinctSpatialIndex
        'Generally need just a dummy index so it is easy to test if it is not populated.
        Return New DistinctSpatialIndex(New Extent(1, 0, 1, 0), 1, 4096)
    End Function


    Public Sub AddRange(points As IPoints)
        For i As Integer = 0 To points.PointMCount - 1
            Add(points.PointM(i), i)
        Next
    End Sub

    ''' <summary>
    ''' Identifiers stay the point's position in the collection even when earlier points are
    ''' skipped; if only points 0 and 2 fall inside, the stored values are 0 and 2.
    ''' </summary>
    Public Sub AddRangeInBounds(points As IPoints)
        For i As Integer = 0 To points.PointMCount - 1
            If _raster.Contains(points.PointM(i)) Then Add(points.PointM(i), i)
        Next
    End Sub


    Public Function GetDistinctElements(ext As Extent) As List(Of Integer)
        Return GetDistinctElements(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY)
    End Function

    Public Function GetDistinctElements(minX As Double, maxX As Double, minY As Double, maxY As Double) As List(Of Integer)
        Dim segmentSubList As New List(Of Integer)
        ' A rectangle outside the extent gives an empty list, not Nothing.
        If Not _raster.Overlaps(minX, maxX, minY, maxY) Then Return segmentSubList

        Dim range As RowColRangeM = _raster.RowColRange(minX, maxX, minY, maxY, True)
        AddRange(range, segmentSubList)
        Return segmentSubList
    End Function

    Private Sub AddRange(range As RowColRangeM, segmentList As List(Of Integer))
        Dim bitmask As BitArray = _bitmasks.Value
        ' Clearing is needed because the array outlives the call, and marks left by the previous
        ' query would silently drop identifiers from this one.
        bitmask.SetAll(False)

        For Row As Integer = range.MinRow To range.MaxRow
            For Col As Integer = range.MinCol To range.MaxCol
                Dim cellIndex As Integer = _raster.CellIndex(Row, Col)
                Dim binSegments As List(Of Integer) = Bins(cellIndex)
                For i As Integer = 0 To binSegments.Count - 1
                    Dim segmentIndex As Integer = binSegments(i)
                    ' Results come in row-major bin order, each identifier at its first
                    ' occurrence; an identifier at or above the known maximum makes the bit array
                    ' indexer throw.
                    If bitmask(segmentIndex) Then Continue For
                    bitmask(segmentIndex) = True
                    segmentList.Add(segmentIndex)
                Next
            Next
        Next
    End Sub


    ''' <summary>
    ''' The polygon serves as its own extent and its segment count as the maximum, so segment
    ''' numbers 0 to SegmentCount-1 all fit the bitmask.
    ''' </summary>
    Public Shared Function CreateSegmentIndex(poly As Polygon) As DistinctSpatialIndex
        Dim segmentIndex As DistinctSpatialIndex = New DistinctSpatialIndex(poly, poly.SegmentCount)
        For i As Integer = 0 To poly.SegmentCount - 1
            segmentIndex.Add(poly.Segment(i), i)
        Next
        Return segmentIndex
    End Function


End Class
