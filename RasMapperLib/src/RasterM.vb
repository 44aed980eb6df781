''' <summary>
''' A raster grid of square cells: Rows by Cols cells of CellSize, hung from the upper-left corner
''' (Left, Top). Rows count down from the top and columns across from the left; cell indexes are
''' row-major (row * Cols + col). The map window, spatial-index bins and terrain tiles all use it
''' to turn map coordinates into rows, columns and pixels.
''' </summary>
Public Class RasterM
    Implements IExtent

    Private _rows As Integer
    Private _cols As Integer
    Private _cellSize As Double
    Private _left As Double
    Private _top As Double

#Region "Constructors"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Rows by cols cells over the extent; the cell size is taken from the width.
    ''' </summary>
    Public Sub New(rows As Integer, cols As Integer, extent As IExtent)
        Assign(rows, cols, extent)
    End Sub

    Public Sub New(rows As Integer, cols As Integer, maxX As Double, minX As Double, maxY As Double, minY As Double)
        Assign(rows, cols, maxX, minX, maxY, minY)
    End Sub

    Public Sub New(upperLeft As PointM, rows As Integer, cols As Integer, cellSize As Double)
        _left = upperLeft.X
        _top = upperLeft.Y
        _rows = rows
        _cols = cols
        _cellSize = cellSize
    End Sub

    Public Sub New(raster As RasterM)
        Assign(raster)
    End Sub

    ''' <summary>
    ''' The grid of a GDAL raster file: its pixels over its native extent.
    ''' </summary>
    Public Sub New(gdr As Geospatial.GDALAssist.GDALRaster)
        Me.New(gdr.PixelsTall, gdr.PixelsWide, New Extent(gdr.GetFullNativeExtents))
    End Sub

    Public Sub Assign(rows As Integer, cols As Integer, extent As IExtent)
        Assign(rows, cols, extent.MaxX, extent.MinX, extent.MaxY, extent.MinY)
    End Sub

    Public Sub Assign(rows As Integer, cols As Integer, maxX As Double, minX As Double, maxY As Double, minY As Double)
        _rows = rows
        _cols = cols
        _left = minX
        _top = maxY
        _cellSize = (maxX - minX) / cols
    End Sub

    Public Sub Assign(raster As RasterM)
        _rows = raster._rows
        _cols = raster._cols
        _cellSize = raster._cellSize
        _left = raster._left
        _top = raster._top
    End Sub

    Public Function Copy() As RasterM
        Return New RasterM(Me)
    End Function

    ''' <summary>
    ''' A grid of square cells covering the extent with at most maxCellCount cells.
    ''' </summary>
    Public Shared Function ComputeRasterM(maxCellCount As Integer, extent As IExtent) As RasterM
        Return ComputeRasterM(maxCellCount, extent.MaxX, extent.MinX, extent.MaxY, extent.MinY)
    End Function

    Public Shared Function ComputeRasterM(maxCellCount As Integer, maxX As Double, minX As Double, maxY As Double, minY As Double) As RasterM
        If maxCellCount < 1 Then maxCellCount = 1
        Dim w As Double = maxX - minX
        Dim h As Double = maxY - minY
        Dim cs As Double
        If w > 0 AndAlso h > 0 Then
            cs = System.Math.Sqrt(w * h / maxCellCount)
        Else
            cs = System.Math.Max(w, h) / maxCellCount
        End If
        If Not cs > 0 Then cs = 1.0
        Dim cols As Integer = System.Math.Max(1, CInt(System.Math.Ceiling(w / cs)))
        Dim rows As Integer = System.Math.Max(1, CInt(System.Math.Ceiling(h / cs)))
        ' Rounding up can pass the limit; grow the cells until the grid fits.
        While CLng(rows) * cols > maxCellCount
            cs *= 1.01
            cols = System.Math.Max(1, CInt(System.Math.Ceiling(w / cs)))
            rows = System.Math.Max(1, CInt(System.Math.Ceiling(h / cs)))
        End While
        Return New RasterM(New PointM(minX, maxY), rows, cols, cs)
    End Function

    ''' <summary>
    ''' A copy grown by whole cells on each side; the cell size stays.
    ''' </summary>
    Public Function ExtendRaster(colsLeft As Integer, colsRight As Integer, rowsUp As Integer, rowsDown As Integer) As RasterM
        Return New RasterM(New PointM(_left - colsLeft * _cellSize, _top + rowsUp * _cellSize),
                           _rows + rowsUp + rowsDown, _cols + colsLeft + colsRight, _cellSize)
    End Function

    ''' <summary>
    ''' Fills tileRaster with the grid of one cell of this raster split into tileSize by tileSize
    ''' cells (this raster being a grid of tiles).
    ''' </summary>
    Public Sub SetCellTileRasterM(cellIndex As Integer, tileSize As Integer, tileRaster As RasterM)
        SetCellTileRasterM(cellIndex \ _cols, cellIndex Mod _cols, tileSize, tileRaster)
    End Sub

    Public Sub SetCellTileRasterM(row As Integer, col As Integer, tileSize As Integer, tileRaster As RasterM)
        tileRaster._rows = tileSize
        tileRaster._cols = tileSize
        tileRaster._cellSize = _cellSize / tileSize
        tileRaster._left = CellMinX(col)
        tileRaster._top = CellMaxY(row)
    End Sub

    Public Function GetCellRasterM(cellIndex As Integer, tileSize As Integer) As RasterM
        Dim tile As New RasterM
        SetCellTileRasterM(cellIndex, tileSize, tile)
        Return tile
    End Function
#End Region

#Region "Grid and extent"
    Public ReadOnly Property Rows As Integer
        Get
            Return _rows
        End Get
    End Property

    Public ReadOnly Property Cols As Integer
        Get
            Return _cols
        End Get
    End Property

    Public ReadOnly Property CellSize As Double
        Get
            Return _cellSize
        End Get
    End Property

    Public ReadOnly Property CellArea As Double
        Get
            Return _cellSize * _cellSize
        End Get
    End Property

    Public ReadOnly Property CellCount As Integer
        Get
            Return _rows * _cols
        End Get
    End Property

    Public Function CellMaxIndex() As Integer
        Return CellCount - 1
    End Function

    ''' <summary>Pixel width (the column count).</summary>
    Public ReadOnly Property Width As Integer
        Get
            Return _cols
        End Get
    End Property

    ''' <summary>Pixel height (the row count).</summary>
    Public ReadOnly Property Height As Integer
        Get
            Return _rows
        End Get
    End Property

    Public ReadOnly Property Left As Double
        Get
            Return _left
        End Get
    End Property

    Public ReadOnly Property Top As Double
        Get
            Return _top
        End Get
    End Property

    Public ReadOnly Property Right As Double
        Get
            ' A grid over an infinite extent (infinite cells) reaches to infinity.
            If Double.IsInfinity(_cellSize) Then Return Double.PositiveInfinity
            Return _left + _cols * _cellSize
        End Get
    End Property

    Public ReadOnly Property Bottom As Double
        Get
            If Double.IsInfinity(_cellSize) Then Return Double.NegativeInfinity
            Return _top - _rows * _cellSize
        End Get
    End Property

    Public ReadOnly Property MinX As Double Implements IExtent.MinX
        Get
            Return Left
        End Get
    End Property

    Public ReadOnly Property MaxX As Double Implements IExtent.MaxX
        Get
            Return Right
        End Get
    End Property

    Public ReadOnly Property MinY As Double Implements IExtent.MinY
        Get
            Return Bottom
        End Get
    End Property

    Public ReadOnly Property MaxY As Double Implements IExtent.MaxY
        Get
            Return Top
        End Get
    End Property

    Public ReadOnly Property MaxMinXYDefined As Boolean Implements IExtent.MaxMinXYDefined
        Get
            Return Not (Double.IsNaN(_left) OrElse Double.IsNaN(_top) OrElse Double.IsNaN(_cellSize))
        End Get
    End Property

    Public Function ComputeExtent() As Extent
        Return New Extent(MaxX, MinX, MaxY, MinY)
    End Function

    ''' <summary>
    ''' The same grid: rows, columns, cell size and corner.
    ''' </summary>
    Public Function EqualRasterM(raster As RasterM) As Boolean
        If raster Is Nothing Then Return False
        Return _rows = raster._rows AndAlso _cols = raster._cols AndAlso _cellSize = raster._cellSize AndAlso
               _left = raster._left AndAlso _top = raster._top
    End Function

    Public Function Convert() As Geospatial.Rasters.RasterDefinition
        Return New Geospatial.Rasters.RasterDefinition(New Geospatial.Vectors.Point(_left, _top), _cellSize, _rows, _cols)
    End Function

    ''' <summary>Edges count as inside.</summary>
    Public Function Contains(x As Double, y As Double) As Boolean
        Return x >= MinX AndAlso x <= MaxX AndAlso y >= MinY AndAlso y <= MaxY
    End Function

    Public Function Contains(pt As PointM) As Boolean
        Return Contains(pt.X, pt.Y)
    End Function

    Public Function Contains(pt As Point2Double) As Boolean
        Return Contains(pt.X, pt.Y)
    End Function

    ''' <summary>The whole extent lies inside the raster.</summary>
    Public Function Contains(ext As IExtent) As Boolean
        If ext Is Nothing Then Return False
        Return ext.MinX >= MinX AndAlso ext.MaxX <= MaxX AndAlso ext.MinY >= MinY AndAlso ext.MaxY <= MaxY
    End Function

    Public Function Overlaps(minX As Double, maxX As Double, minY As Double, maxY As Double) As Boolean
        Return Not (maxX < Me.MinX OrElse minX > Me.MaxX OrElse maxY < Me.MinY OrElse minY > Me.MaxY)
    End Function

    Public Function Overlaps(ext As IExtent) As Boolean
        If ext Is Nothing Then Return False
        Return Overlaps(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY)
    End Function

    Public Function Overlaps(pt As PointM) As Boolean
        Return Contains(pt.X, pt.Y)
    End Function

    ''' <summary>Row and column both inside the grid.</summary>
    Public Function IsCellActive(row As Integer, col As Integer) As Boolean
        Return row >= 0 AndAlso row < _rows AndAlso col >= 0 AndAlso col < _cols
    End Function

    ''' <summary>raster(row, col): whether the cell lies inside the grid (as IsCellActive).</summary>
    Default Public ReadOnly Property Item(row As Integer, col As Integer) As Boolean
        Get
            Return IsCellActive(row, col)
        End Get
    End Property
#End Region

#Region "Rows, columns and cells"
    ''' <summary>
    ''' Column holding x (may fall outside 0..Cols-1). A point on the right edge counts as in the
    ''' last column, as Contains counts edges as inside.
    ''' </summary>
    Public Function Col(x As Double) As Integer
        If Double.IsInfinity(_cellSize) Then Return 0
        Dim c As Integer = CInt(System.Math.Floor((x - _left) / _cellSize))
        If c = _cols AndAlso _cols > 0 AndAlso x <= Right Then c -= 1
        Return c
    End Function

    ''' <summary>
    ''' Row holding y (may fall outside 0..Rows-1). A point on the bottom edge counts as in the last
    ''' row.
    ''' </summary>
    Public Function Row(y As Double) As Integer
        If Double.IsInfinity(_cellSize) Then Return 0
        Dim r As Integer = CInt(System.Math.Floor((_top - y) / _cellSize))
        If r = _rows AndAlso _rows > 0 AndAlso y >= Bottom Then r -= 1
        Return r
    End Function

    ''' <summary>Fractional column: 0 at the left edge, 0.5 at the centre of column 0.</summary>
    Public Function ColD(x As Double) As Double
        Return (x - _left) / _cellSize
    End Function

    Public Function RowD(y As Double) As Double
        Return (_top - y) / _cellSize
    End Function

    ''' <summary>
    ''' The column holding x and how far x lies across it from its left edge (0 to 1).
    ''' </summary>
    Public Sub ColAndFraction(x As Double, ByRef col As Integer, ByRef fraction As Single)
        Dim d As Double = ColD(x)
        col = CInt(System.Math.Floor(d))
        fraction = CSng(d - col)
    End Sub

    ''' <summary>
    ''' The row holding y and how far y lies down it from its top edge (0 to 1).
    ''' </summary>
    Public Sub RowAndFraction(y As Double, ByRef row As Integer, ByRef fraction As Single)
        Dim d As Double = RowD(y)
        row = CInt(System.Math.Floor(d))
        fraction = CSng(d - row)
    End Sub

    Public Function RowCol(pt As PointM) As RowColM
        Return New RowColM(Row(pt.Y), Col(pt.X))
    End Function

    Public Function CellIndex(row As Integer, col As Integer) As Integer
        Return row * _cols + col
    End Function

    Public Function CellIndex(x As Double, y As Double) As Integer
        Return CellIndex(Row(y), Col(x))
    End Function

    Public Function CellIndex(pt As PointM) As Integer
        Return CellIndex(pt.X, pt.Y)
    End Function

    Public Function CellIndex(pt As Point) As Integer
        Return CellIndex(pt.X, pt.Y)
    End Function

    Public Function CellIndex(pt As Point2Double) As Integer
        Return CellIndex(pt.X, pt.Y)
    End Function

    ''' <summary>Row and column of a row-major cell index.</summary>
    Public Sub Cell2DIndex(cellIndex As Integer, ByRef row As Integer, ByRef col As Integer)
        row = cellIndex \ _cols
        col = cellIndex Mod _cols
    End Sub

    Public Function CellCenterX(col As Integer) As Double
        Return _left + (col + 0.5) * _cellSize
    End Function

    Public Function CellCenterY(row As Integer) As Double
        Return _top - (row + 0.5) * _cellSize
    End Function

    Public Function CellMinX(col As Integer) As Double
        Return _left + col * _cellSize
    End Function

    Public Function CellMaxX(col As Integer) As Double
        Return _left + (col + 1) * _cellSize
    End Function

    Public Function CellMaxY(row As Integer) As Double
        Return _top - row * _cellSize
    End Function

    Public Function CellMinY(row As Integer) As Double
        Return _top - (row + 1) * _cellSize
    End Function

    Public Function CellCenter(row As Integer, col As Integer) As PointM
        Return New PointM(CellCenterX(col), CellCenterY(row))
    End Function

    Public Function CellCenter(cellIndex As Integer) As PointM
        Return CellCenter(cellIndex \ _cols, cellIndex Mod _cols)
    End Function

    ''' <summary>Map point at the centre of a pixel.</summary>
    Public Function CellCenter(pixel As System.Drawing.Point) As PointM
        Return CellCenter(pixel.Y, pixel.X)
    End Function

    Public Function CellExtent(row As Integer, col As Integer) As Extent
        Return New Extent(CellMaxX(col), CellMinX(col), CellMaxY(row), CellMinY(row))
    End Function

    Public Function CellExtent(cellIndex As Integer) As Extent
        Return CellExtent(cellIndex \ _cols, cellIndex Mod _cols)
    End Function

    ''' <summary>
    ''' Rows and columns of the cells the extent touches. With clip the range is cut to the grid;
    ''' without it the range may run past the edges.
    ''' </summary>
    Public Function RowColRange(minX As Double, maxX As Double, minY As Double, maxY As Double, Optional clip As Boolean = True) As RowColRangeM
        Dim rng As RowColRangeM
        rng.MinCol = Col(minX)
        rng.MaxCol = Col(maxX)
        rng.MinRow = Row(maxY)
        rng.MaxRow = Row(minY)
        If clip Then
            rng.MinCol = System.Math.Max(0, rng.MinCol)
            rng.MinRow = System.Math.Max(0, rng.MinRow)
            rng.MaxCol = System.Math.Min(_cols - 1, rng.MaxCol)
            rng.MaxRow = System.Math.Min(_rows - 1, rng.MaxRow)
        End If
        Return rng
    End Function

    Public Function RowColRange(ext As IExtent, Optional clip As Boolean = True) As RowColRangeM
        Return RowColRange(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY, clip)
    End Function

    ''' <summary>The cells within distance of the point.</summary>
    Public Function RowColRange(pt As PointM, distance As Double, Optional clip As Boolean = True) As RowColRangeM
        Return RowColRange(pt.X - distance, pt.X + distance, pt.Y - distance, pt.Y + distance, clip)
    End Function

    ''' <summary>
    ''' Rows between two y values (either order), cut to the grid: row0 holds the upper value and
    ''' row1 the lower one. False when the span misses the grid.
    ''' </summary>
    Public Function RowsInRange(y1 As Double, y2 As Double, ByRef row0 As Integer, ByRef row1 As Integer) As Boolean
        Dim upper As Double = System.Math.Max(y1, y2)
        Dim lower As Double = System.Math.Min(y1, y2)
        If upper < MinY OrElse lower > MaxY Then Return False
        row0 = System.Math.Max(0, Row(upper))
        row1 = System.Math.Min(_rows - 1, Row(lower))
        Return row0 <= row1
    End Function
#End Region

#Region "Pixels"
    Public Function CreatePixelPoint(x As Double, y As Double) As System.Drawing.Point
        Return New System.Drawing.Point(Col(x), Row(y))
    End Function

    Public Function CreatePixelPoint(pt As PointM) As System.Drawing.Point
        Return CreatePixelPoint(pt.X, pt.Y)
    End Function

    Public Function CreatePixelPoint(pt As Point) As System.Drawing.Point
        Return CreatePixelPoint(pt.X, pt.Y)
    End Function

    Public Function CreatePixelPoint(pt As Point2Double) As System.Drawing.Point
        Return CreatePixelPoint(pt.X, pt.Y)
    End Function

    Public Function PixelPoint(pt As PointM) As System.Drawing.Point
        Return CreatePixelPoint(pt.X, pt.Y)
    End Function

    ''' <summary>
    ''' Pixels of the points; with removeRepeats a pixel equal to the one before it is left out.
    ''' </summary>
    Public Function CreatePixelPoints(count As Integer, xs() As Double, ys() As Double, Optional removeRepeats As Boolean = True) As System.Drawing.Point()
        Dim pts As New List(Of System.Drawing.Point)(count)
        For i As Integer = 0 To count - 1
            AddPixel(pts, CreatePixelPoint(xs(i), ys(i)), removeRepeats)
        Next
        Return pts.ToArray
    End Function

    Public Function CreatePixelPoints(points As IPoints, Optional removeRepeats As Boolean = True) As System.Drawing.Point()
        Return CreatePixelPoints(points, Nothing, 0, points.PointMCount - 1, removeRepeats)
    End Function

    Public Function CreatePixelPoints(points As IPoints, transform As Transform, Optional removeRepeats As Boolean = True) As System.Drawing.Point()
        Return CreatePixelPoints(points, transform, 0, points.PointMCount - 1, removeRepeats)
    End Function

    Public Function CreatePixelPoints(points As IPoints, startIndex As Integer, endIndex As Integer, Optional removeRepeats As Boolean = True) As System.Drawing.Point()
        Return CreatePixelPoints(points, Nothing, startIndex, endIndex, removeRepeats)
    End Function

    ''' <summary>
    ''' Pixels of points startIndex..endIndex, each moved by the transform first when one is given.
    ''' </summary>
    Public Function CreatePixelPoints(points As IPoints, transform As Transform, startIndex As Integer, endIndex As Integer, Optional removeRepeats As Boolean = True) As System.Drawing.Point()
        Dim pts As New List(Of System.Drawing.Point)(System.Math.Max(0, endIndex - startIndex + 1))
        For i As Integer = startIndex To endIndex
            Dim pm As PointM = points.PointM(i)
            If transform IsNot Nothing Then transform.TransformPointM(pm)
            AddPixel(pts, CreatePixelPoint(pm.X, pm.Y), removeRepeats)
        Next
        Return pts.ToArray
    End Function

    Private Shared Sub AddPixel(pts As List(Of System.Drawing.Point), px As System.Drawing.Point, removeRepeats As Boolean)
        If removeRepeats AndAlso pts.Count > 0 AndAlso pts(pts.Count - 1) = px Then Return
        pts.Add(px)
    End Sub

    ''' <summary>
    ''' True when the pixel rectangle lies wholly inside the grid; rect is set to it either way.
    ''' </summary>
    Public Function RectangleInRange(x As Integer, y As Integer, w As Integer, h As Integer, ByRef rect As System.Drawing.Rectangle) As Boolean
        rect = New System.Drawing.Rectangle(x, y, w, h)
        Return x >= 0 AndAlso y >= 0 AndAlso x + w <= _cols AndAlso y + h <= _rows
    End Function

    ''' <summary>Makes the array hold one value per cell (a new array when the size differs).</summary>
    Public Sub EnsureArraySize(Of T)(ByRef values As T())
        If values Is Nothing OrElse values.Length <> CellCount Then values = New T(CellCount - 1) {}
    End Sub

    Public Sub EnsureBufferSize(Of T)(ByRef values As T())
        EnsureArraySize(values)
    End Sub

    ''' <summary>Makes the bitmap Cols by Rows pixels (a new 32-bit ARGB bitmap when it differs).</summary>
    Public Sub EnsureBitmapSize(ByRef bmp As System.Drawing.Bitmap)
        If bmp IsNot Nothing AndAlso bmp.Width = _cols AndAlso bmp.Height = _rows Then Return
        If bmp IsNot Nothing Then bmp.Dispose()
        bmp = New System.Drawing.Bitmap(_cols, _rows, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
    End Sub

    ''' <summary>
    ''' Draws the cell edges of this grid into the ARGB buffer of the screen raster.
    ''' </summary>
    Public Sub PlotCellGridlines(screen As RasterM, colors As Integer(), argb As Integer)
        If Not screen.Overlaps(Me) Then Return
        Dim minX As Double = System.Math.Max(Me.MinX, screen.MinX)
        Dim maxX As Double = System.Math.Min(Me.MaxX, screen.MaxX)
        Dim minY As Double = System.Math.Max(Me.MinY, screen.MinY)
        Dim maxY As Double = System.Math.Min(Me.MaxY, screen.MaxY)
        Dim r0 As Integer = System.Math.Max(0, screen.Row(maxY))
        Dim r1 As Integer = System.Math.Min(screen.Rows - 1, screen.Row(minY))
        Dim c0 As Integer = System.Math.Max(0, screen.Col(minX))
        Dim c1 As Integer = System.Math.Min(screen.Cols - 1, screen.Col(maxX))
        For c As Integer = 0 To _cols
            Dim x As Double = CellMinX(c)
            If x < minX OrElse x > maxX Then Continue For
            Dim pc As Integer = screen.Col(x)
            If pc < 0 OrElse pc >= screen.Cols Then Continue For
            For pr As Integer = r0 To r1
                colors(screen.CellIndex(pr, pc)) = argb
            Next
        Next
        For r As Integer = 0 To _rows
            Dim y As Double = CellMaxY(r)
            If y < minY OrElse y > maxY Then Continue For
            Dim pr As Integer = screen.Row(y)
            If pr < 0 OrElse pr >= screen.Rows Then Continue For
            For pc As Integer = c0 To c1
                colors(screen.CellIndex(pr, pc)) = argb
            Next
        Next
    End Sub
#End Region

#Region "Files"
    ''' <summary>
    ''' Writes the world file beside an image (a.png -> a.pgw): cell size, rotations, and the centre
    ''' of the upper-left pixel.
    ''' </summary>
    Public Sub WriteWorldFile(imageFilename As String)
        Dim ext As String = System.IO.Path.GetExtension(imageFilename)
        Dim worldExt As String = ".wld"
        If ext.Length >= 3 Then worldExt = "." & ext.Substring(1, 1) & ext.Substring(ext.Length - 1, 1) & "w"
        Dim inv = System.Globalization.CultureInfo.InvariantCulture
        Dim lines As String() = {_cellSize.ToString("R", inv), "0", "0", (-_cellSize).ToString("R", inv),
                                 CellCenterX(0).ToString("R", inv), CellCenterY(0).ToString("R", inv)}
        System.IO.File.WriteAllLines(System.IO.Path.ChangeExtension(imageFilename, worldExt), lines)
    End Sub

    ''' <summary>
    ''' Writes the .hdr of a raw 4-byte float grid (ESRI .flt layout, rows from the top).
    ''' </summary>
    Public Sub WriteFloatHeaderfile(filename As String, noData As Single)
        Dim inv = System.Globalization.CultureInfo.InvariantCulture
        Dim lines As String() = {"ncols " & _cols, "nrows " & _rows,
                                 "xllcorner " & MinX.ToString("R", inv), "yllcorner " & MinY.ToString("R", inv),
                                 "cellsize " & _cellSize.ToString("R", inv), "NODATA_value " & noData.ToString("R", inv),
                                 "byteorder " & If(BitConverter.IsLittleEndian, "LSBFIRST", "MSBFIRST")}
        System.IO.File.WriteAllLines(System.IO.Path.ChangeExtension(filename, ".hdr"), lines)
    End Sub

    ''' <summary>
    ''' Writes the .hdr of a raw 4-byte signed integer BIL grid (one band, rows from the top).
    ''' </summary>
    Public Sub WriteIntegerHeaderfile(filename As String, noData As Integer)
        Dim inv = System.Globalization.CultureInfo.InvariantCulture
        Dim lines As String() = {"BYTEORDER " & If(BitConverter.IsLittleEndian, "I", "M"), "LAYOUT BIL",
                                 "NROWS " & _rows, "NCOLS " & _cols, "NBANDS 1", "NBITS 32", "PIXELTYPE SIGNEDINT",
                                 "ULXMAP " & CellCenterX(0).ToString("R", inv), "ULYMAP " & CellCenterY(0).ToString("R", inv),
                                 "XDIM " & _cellSize.ToString("R", inv), "YDIM " & _cellSize.ToString("R", inv),
                                 "NODATA " & noData}
        System.IO.File.WriteAllLines(System.IO.Path.ChangeExtension(filename, ".hdr"), lines)
    End Sub
#End Region

    Public Overrides Function ToString() As String
        Return String.Format("RasterM {0} x {1}, cell {2}", _rows, _cols, _cellSize)
    End Function
End Class
