''' <summary>
''' Presents caller-supplied X and Y arrays as point and segment collections, building a new PointM
''' on each request instead of storing points. VirtualPointMs uses an explicit count that may be
''' smaller than the arrays. VirtualSegmentMs treats each consecutive pair of array entries as one
''' segment and takes its count from the array length.
''' </summary>
Public Class VirtualPointMs
    Implements IPoints

    Private _count As Integer
    Private _x() As Double
    Private _y() As Double
    ''' <summary>
    ''' count must not exceed either array's length, or point access past the arrays throws.
    ''' </summary>
    Public Sub New(count As Integer, x() As Double, y() As Double)
        _count = count
        _x = x
        _y = y
    End Sub

    Public Function FirstPointM() As PointM Implements IPoints.FirstPointM

        Return New PointM(_x(0), _y(0))
    End Function

    Public Function LastPointM() As PointM Implements IPoints.LastPointM
        ' A count of 0 makes the index -1 and throws.
        Dim index = _count - 1
        Return New PointM(_x(index), _y(index))
    End Function

    Public Function PointM(index As Integer) As PointM Implements IPoints.PointM

        Return New PointM(_x(index), _y(index))
    End Function

    Public Function ComputeExtent() As Extent

        Dim minX As Double = Double.MaxValue
        Dim maxX As Double = Double.MinValue
        Dim minY As Double = Double.MaxValue
        Dim maxY As Double = Double.MinValue
        ' With a count of 0 the loop is skipped and the extent keeps the MaxValue/MinValue start
        ' values, so its minimum exceeds its maximum.
        For index As Integer = 0 To _count - 1
            Dim pt = Me.PointM(index)
            If pt.X < minX Then minX = pt.X
            If pt.X > maxX Then maxX = pt.X
            If pt.Y < minY Then minY = pt.Y
            If pt.Y > maxY Then maxY = pt.Y
        Next
        Return New Extent(maxX, minX, maxY, minY)
    End Function

    Public Function PointMCount() As Integer Implements IPoints.PointMCount
        Return _count
    End Function
    Public ReadOnly Property Count As Integer
        Get
            Return _count
        End Get
    End Property
End Class
Public Class VirtualSegmentMs
    Implements ISegments

    Private _count As Integer
    Private _x() As Double
    Private _y() As Double

    Public Sub New(x() As Double, y() As Double)
        _x = x
        _y = y
    End Sub

    Public Function Segment(index As Integer) As SegmentM Implements ISegments.Segment
        Dim pt1 = New PointM(_x(index), _y(index))
        ' Reads entry index + 1, so valid indexes run from 0 to SegmentCount - 1.
        Dim pt2 = New PointM(_x(index + 1), _y(index + 1))
        Return New SegmentM(pt1, pt2, index)
    End Function

    Public Function SegmentCount() As Integer Implements ISegments.SegmentCount
        ' N points give N - 1 segments; for example, 4 entries give 3, and an empty array gives
        ' -1.
        Return _x.Count - 1
    End Function

End Class
