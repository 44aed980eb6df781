''' <summary>
''' Finds the block of raster cells whose centers lie inside an axis-aligned extent, clipped to the
''' raster, and either returns its column and row bounds or passes each cell's index to a callback
''' row by row.
''' </summary>
Public Class RasterizeRectangle
    Dim _raster As RasterM

    Public Sub New(raster As RasterM)
        _raster = raster
    End Sub

    Public Sub ComputeCells(ext As Extent, fillCellAction As Action(Of Integer))
        Dim minCol As Integer, maxCol As Integer, minRow As Integer, maxRow As Integer

        ' Nothing is filled when the extent misses the raster; crossed bounds, with left past
        ' right, make the loops run zero times.
        If ComputeCells(ext, minCol, maxCol, minRow, maxRow) Then
            For row As Integer = minRow To maxRow
                For col As Integer = minCol To maxCol
                    fillCellAction.Invoke(_raster.CellIndex(row, col))
                Next
            Next
        End If
    End Sub

    Public Function ComputeCells(fpLocations As List(Of Point2Double), ByRef leftIdx As Integer,
                      ByRef rightIdx As Integer, ByRef topIdx As Integer, ByRef botIdx As Integer) As Boolean

        ' Points 0 and 2 are taken as opposite corners, so at least three points are needed and
        ' the others are ignored.
        Dim minx As Double = Math.Min(fpLocations(0).X, fpLocations(2).X)
        Dim maxy As Double = Math.Max(fpLocations(0).Y, fpLocations(2).Y)

        Dim maxx As Double = Math.Max(fpLocations(0).X, fpLocations(2).X)
        Dim miny As Double = Math.Min(fpLocations(0).Y, fpLocations(2).Y)
        Dim ext As Extent = New Extent(maxx, minx, maxy, miny)
        Return ComputeCells(ext, leftIdx, rightIdx, topIdx, botIdx)
    End Function

    Public Function ComputeCells(ext As Extent, ByRef left As Integer, ByRef right As Integer,
                                 ByRef top As Integer, ByRef bot As Integer) As Boolean
        left = _raster.Col(ext.Left)
        ' Each side moves inward to the first cell center inside the extent; rows grow downward,
        ' so a center above ext.Top moves top down one row.
        If ext.Left > _raster.CellCenterX(left) Then left += 1

        right = _raster.Col(ext.Right)
        If ext.Right < _raster.CellCenterX(right) Then right -= 1

        top = _raster.Row(ext.Top)
        If ext.Top < _raster.CellCenterY(top) Then top += 1

        bot = _raster.Row(ext.Bottom)
        If ext.Bottom > _raster.CellCenterY(bot) Then bot -= 1

        ' False only when the block lies wholly off one side; otherwise the bounds are clamped to
        ' valid indices.
        If left >= _raster.Cols Then Return False
        If right < 0 Then Return False
        If bot < 0 Then Return False
        If top >= _raster.Rows Then Return False

        left = Math.Max(0, left)
        right = Math.Min(_raster.Cols - 1, right)
        top = Math.Max(0, top)
        bot = Math.Min(_raster.Rows - 1, bot)

        Return True
    End Function

End Class
