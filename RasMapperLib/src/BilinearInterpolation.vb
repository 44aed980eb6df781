' Computes bilinear weights that split a value among the four corners of an axis-aligned cell. Y
' grows upward, so the bottom edge is the top Y minus the height. Both constructors cache that
' bottom edge, and both sampling methods measure the vertical fraction from it. Sample weighs one
' point, while MultiSample fills a grid for a block of raster cell centers by stepping fractions
' instead of recomputing each point. Points outside the cell are clamped onto its edges.
Imports RasMapperLib.GISIndexing
Public Class BilinearInterpolation

    Public ReadOnly Property UpperLeft() As Point2D
        Get
            Return _upperLeft
        End Get
    End Property

    Public ReadOnly Property UpperRight() As Point2D
        Get
            Return New Point2D(_upperLeft.X + _width, _upperLeft.Y)
        End Get
    End Property
    Public ReadOnly Property LowerLeft() As Point2D
        Get
            Return New Point2D(_upperLeft.X, _upperLeft.Y - _height)
        End Get
    End Property

    Public ReadOnly Property LowerRight() As Point2D
        Get
            Return New Point2D(_upperLeft.X + _width, _upperLeft.Y - _height)
        End Get
    End Property

    Public ReadOnly Property Left() As Single
        Get
            Return _upperLeft.X
        End Get
    End Property

    Public ReadOnly Property Right() As Single
        Get
            Return _upperLeft.X + _width
        End Get
    End Property

    Public ReadOnly Property Top() As Single
        Get
            Return _upperLeft.Y
        End Get
    End Property

    Public ReadOnly Property Bottom() As Single
        Get
            Return _upperLeft.Y - _height
        End Get
    End Property

    Public ReadOnly Property Width() As Single
        Get
            Return _width
        End Get
    End Property

    Public ReadOnly Property Height() As Single
        Get
            Return _height
        End Get
    End Property
    ''' <summary>
    ''' Corner factors for one point; each is a horizontal fraction times a vertical one, so the
    ''' four add up to 1 apart from rounding.
    ''' </summary>
    Structure Weights
        Public LowerLeft As Single
        Public LowerRight As Single
        Public UpperLeft As Single
        Public UpperRight As Single
    End Structure

    Private _upperLeft As Point2D
    Private _width As Single
    Private _height As Single
    Private _bottom As Single

    ''' <summary>
    ''' Square cell: height is set equal to width, so upper-left (0, 10) with width 4 gives a bottom
    ''' of 6.
    ''' </summary>
    Sub New(upperLeft As Point2D, width As Single)
        _upperLeft = upperLeft
        _width = width
        _height = width
        _bottom = _upperLeft.Y - _height
    End Sub

    ''' <summary>
    ''' Width and height are positive only when lowerRight lies to the right of and below upperLeft,
    ''' which the weight formulas expect.
    ''' </summary>
    Public Sub New(upperLeft As Point2D, lowerRight As Point2D)
        _upperLeft = upperLeft
        _width = lowerRight.X - upperLeft.X
        _height = upperLeft.Y - lowerRight.Y
        _bottom = _upperLeft.Y - _height
    End Sub

    ''' <summary>
    ''' Example: upper-left (0, 10), width 10 and bottom 0 with query (2.5, 7.5) give right 0.25 and
    ''' top 0.75, so LowerLeft 0.1875, LowerRight 0.0625, UpperLeft 0.5625 and UpperRight 0.1875.
    ''' </summary>
    Public Function Sample(query As Point2D) As Weights
        Dim rightWeight As Single = (query.X - _upperLeft.X) / _width
        Dim topWeight As Single = (query.Y - _bottom) / _height
        ' Clamping snaps outside points to the nearest edge, so a point left of the cell puts all
        ' its weight on the two left corners.
        If rightWeight < 0 Then rightWeight = 0
        If rightWeight > 1 Then rightWeight = 1
        If topWeight < 0 Then topWeight = 0
        If topWeight > 1 Then topWeight = 1

        Dim botWeight As Single = 1 - topWeight
        Dim leftWeight As Single = 1 - rightWeight

        Dim results As Weights

        results.LowerLeft = leftWeight * botWeight
        results.LowerRight = rightWeight * botWeight
        results.UpperLeft = leftWeight * topWeight
        results.UpperRight = rightWeight * topWeight

        Return results
    End Function

    ''' <summary>
    ''' Index ranges are inclusive; the result is indexed (row - topIdx, col - leftIdx), and row
    ''' indexes grow downward while Y falls.
    ''' </summary>
    Public Function MultiSample(backgroundRaster As RasterM, leftIdx As Integer, rightIdx As Integer, topIdx As Integer, botIdx As Integer) As Weights(,)
        Dim w(botIdx - topIdx, rightIdx - leftIdx) As Weights
        Dim firstX As Single = CSng(backgroundRaster.CellCenterX(leftIdx))
        Dim firstY As Single = CSng(backgroundRaster.CellCenterY(topIdx))
        Dim firstXWeight As Single = (firstX - _upperLeft.X) / _width
        Dim firstYWeight As Single = (firstY - _bottom) / _height
        ' One column right adds CellSize/width to the right fraction, and one row down subtracts
        ' CellSize/height from the top fraction; cell size 1 over width 10 steps by 0.1.
        Dim rightWeightDelta As Single = CSng(backgroundRaster.CellSize / _width)
        Dim bottomWeightDelta As Single = CSng(-1 * backgroundRaster.CellSize / _height)

        ' Calculates weights for an area defined by corners and common cell size of raster
        For row As Integer = topIdx To botIdx
            For col As Integer = leftIdx To rightIdx
                Dim r As Integer = row - topIdx
                Dim c As Integer = col - leftIdx
                ' Offsets from the first center match Sample only if cell centers are exactly
                ' CellSize apart on both axes.
                Dim rightWeight As Single = firstXWeight + rightWeightDelta * c
                Dim topWeight As Single = firstYWeight + bottomWeightDelta * r

                If rightWeight < 0 Then rightWeight = 0
                If rightWeight > 1 Then rightWeight = 1
                If topWeight < 0 Then topWeight = 0
                If topWeight > 1 Then topWeight = 1

                Dim botWeight As Single = 1 - topWeight
                Dim leftWeight As Single = 1 - rightWeight

                Dim results As New Weights

                results.LowerLeft = leftWeight * botWeight
                results.LowerRight = rightWeight * botWeight
                results.UpperLeft = leftWeight * topWeight
                results.UpperRight = rightWeight * topWeight

                w(r, c) = results
            Next col
        Next row

        Return w
    End Function
End Class
