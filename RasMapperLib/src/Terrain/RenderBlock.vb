' Interpolates elevations inside one cell of a tile grid and records the boundary stitch segments
' of that cell. SetTile binds the tile geometry, cell values, perimeter values, mask and stitch
' list. SetRowCol then loads one cell's corners into shared fields, and Interpolate and the Point
' functions read those fields. Their results therefore always reflect the most recent SetRowCol
' call. Inside the cell, Interpolate uses four triangles that meet at the center.
Namespace Terrain
    ''' <summary>
    ''' Provides access to measurements of elevations between contours within a RenderBlock, by interpolation
    ''' </summary>
    Public Class RenderBlock

        Private _tile As RasterM
        ''' <summary>
        ''' Cell values in row-major order, indexed by column plus row times the tile's column
        ''' count.
        ''' </summary>
        Private _tileValues As Single()
        ''' <summary>
        ''' Only row 0 is read; it supplies the values just past the tile's right and bottom edges
        ''' for the last column and last row.
        ''' </summary>
        Private _perimeterValues As Single(,)
        Private _mask As Byte(,)    'Bitwise identification of boundary cells
        Private _stitches As List(Of SegmentM)  ' Outer boundary segments
        ''' <summary>
        ''' Mark the last row and column, whose corners reach into the perimeter values.
        ''' </summary>
        Private _maxRow As Int32
        Private _maxCol As Int32
        ''' <summary>
        ''' The same list that was handed to SetTile, plus any segments SetRowCol has appended.
        ''' </summary>
        Public ReadOnly Property Stitches As List(Of SegmentM)
            Get
                Return _stitches
            End Get
        End Property

        ''' <summary>
        ''' Must be called before SetRowCol; it stores references only, so the caller's arrays and
        ''' stitch list are shared.
        ''' </summary>
        Public Sub SetTile(tile As RasterM,
                           tileValues As Single(),
                           perimeterValues As Single(,),
                           mask As Byte(,),
                           stitches As List(Of SegmentM))
            _tile = tile
            _tileValues = tileValues
            _perimeterValues = perimeterValues
            _mask = mask
            _stitches = stitches
            _maxRow = tile.Rows - 1
            _maxCol = tile.Cols - 1
        End Sub

        ''' <summary>
        ''' Corners of the current cell as PointA to PointD place them: A top-left, B top-right, C
        ''' bottom-right, D bottom-left. _e holds twice the corner mean.
        ''' </summary>
        Private _a As Single
        Private _b As Single
        Private _c As Single
        Private _d As Single
        Private _e As Single

        ''' <summary>
        ''' Retrieves the values at the corners A, B, C, and D of the cell.
        ''' Returns true if the cell has data.
        ''' </summary>
        Public Function SetRowCol(rbRow As Int32, rbCol As Int32) As Boolean
            ' Row-major index; in a 4-column tile, row 2 column 1 gives 9.
            Dim tileidx As Int32 = rbCol + rbRow * _tile.Cols
            Dim mask As Byte = _mask(0, tileidx)
            ' Without bit 0x1 nothing is loaded and the fields keep the previous cell's corners,
            ' so callers must not use Interpolate after a False return.
            If (mask And &H1) Then
                _a = _tileValues(tileidx)
                ' Last-column and last-row cells take missing neighbors from the perimeter: the
                ' right edge by row, the bottom edge at Rows plus column. In a 4x4 tile, cell
                ' (3,3) reads B from index 3, D from 7 and C from 8.
                If rbCol = _maxCol Then
                    If rbRow = _maxRow Then
                        _b = _perimeterValues(0, rbRow)
                        _c = _perimeterValues(0, rbCol + _tile.Rows + 1)
                        _d = _perimeterValues(0, rbCol + _tile.Rows)
                    Else
                        _b = _perimeterValues(0, rbRow)
                        _c = _perimeterValues(0, rbRow + 1)
                        _d = _tileValues(tileidx + _tile.Cols)
                    End If
                Else
                    If rbRow = _maxRow Then
                        _b = _tileValues(tileidx + 1)
                        _c = _perimeterValues(0, rbCol + _tile.Rows + 1)
                        _d = _perimeterValues(0, rbCol + _tile.Rows)
                    Else
                        _b = _tileValues(tileidx + 1)
                        _c = _tileValues(tileidx + _tile.Cols + 1)
                        _d = _tileValues(tileidx + _tile.Cols)
                    End If
                End If
                ' For corners 10, 20, 30, 40 this gives 50, and Interpolate then returns the mean,
                ' 25, at the cell center.
                _e = (_a + _b + _c + _d) * 0.5!

                ' Corners are loaded before stitching because the Point functions read them.
                If _stitches IsNot Nothing Then
                    'Check the mask for stitching.
                    Dim nStitches As Int32 = 0
                    If mask And &H8 Then   '0x8 means stitch D-A side
                        nStitches += 1
                    End If
                    If mask And &H10 Then   '0x10 means stitch A-B side
                        nStitches += 1
                    End If
                    If mask And &H4 Then   '0x4 means stitch B-C side
                        nStitches += 1
                    End If
                    If mask And &H2 Then   '0x2 means stitch C-D side
                        nStitches += 1
                    End If
                    If nStitches > 0 Then
                        Dim stitchpt As Int32 = 0
                        ' The third SegmentM argument is 1 when two or more sides of this cell are
                        ' stitched, otherwise 0.
                        If nStitches > 1 Then stitchpt = 1

                        ' Sides go D-A, A-B, B-C, C-D, so every segment runs clockwise around the
                        ' cell when y increases upward.
                        If mask And &H8 Then   '0x8 means stitch D-A side
                            _stitches.Add(New SegmentM(PointD(rbRow, rbCol), PointA(rbRow, rbCol), stitchpt))
                        End If
                        If mask And &H10 Then   '0x10 means stitch A-B side
                            _stitches.Add(New SegmentM(PointA(rbRow, rbCol), PointB(rbRow, rbCol), stitchpt))
                        End If
                        If mask And &H4 Then   '0x4 means stitch B-C side
                            _stitches.Add(New SegmentM(PointB(rbRow, rbCol), PointC(rbRow, rbCol), stitchpt))
                        End If
                        If mask And &H2 Then   '0x2 means stitch C-D side
                            _stitches.Add(New SegmentM(PointC(rbRow, rbCol), PointD(rbRow, rbCol), stitchpt))
                        End If
                    End If
                End If
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' xfrac runs left to right and yfrac down from the A-B edge; xminusy holds 1 - yfrac.
        ''' Example: corners 10, 20, 30, 40 with xfrac 0.25 and yfrac 0.1 fall in the A-B triangle
        ''' and give 10 + 10*0.25 + 20*0.1 = 14.5.
        ''' </summary>
        Public Function Interpolate(xfrac As Single, yfrac As Single) As Single
            Dim xminusy As Single = 1! - yfrac
            If xfrac > yfrac Then
                If xfrac < xminusy Then
                    Dim delta1 As Single = _b - _a
                    Dim delta2 As Single = _e - (_a + _b)
                    Return _a + delta1 * xfrac + delta2 * yfrac
                Else
                    ' Right triangle, measured from x = 1, so at the right edge it reduces to the
                    ' line from B to C.
                    Dim delta1 As Single = _e - (_b + _c)
                    Dim delta2 As Single = _c - _b
                    Return _b + delta1 * (1! - xfrac) + delta2 * yfrac
                End If
            ElseIf xfrac > xminusy Then
                ' Bottom triangle; at yfrac 1 it reduces to D plus (C - D) times xfrac.
                Dim delta1 As Single = _c - _d
                Dim delta2 As Single = _e - (_c + _d)
                Return _d + delta1 * xfrac + delta2 * xminusy
            Else
                ' Left triangle; at xfrac 0 it reduces to A plus (D - A) times yfrac.
                Dim delta1 As Single = _e - (_d + _a)
                Dim delta2 As Single = _d - _a
                Return _a + delta1 * xfrac + delta2 * yfrac
            End If
        End Function

        ''' <summary>
        ''' Each corner point carries its corner value as Z and the tile cell size as M.
        ''' </summary>
        Public Function PointA(rbrow As Int32, rbcol As Int32) As PointM
            Dim point1 As PointM
            point1.X = _tile.CellMinX(rbcol)
            point1.Y = _tile.CellMaxY(rbrow)
            point1.Z = _a
            point1.M = _tile.CellSize
            Return point1
        End Function
        Public Function PointB(rbrow As Int32, rbcol As Int32) As PointM
            Dim point2 As PointM
            point2.X = _tile.CellMaxX(rbcol)
            point2.Y = _tile.CellMaxY(rbrow)
            point2.Z = _b
            point2.M = _tile.CellSize
            Return point2
        End Function
        Public Function PointC(rbrow As Int32, rbcol As Int32) As PointM
            Dim point3 As PointM
            point3.X = _tile.CellMaxX(rbcol)
            point3.Y = _tile.CellMinY(rbrow)
            point3.Z = _c
            point3.M = _tile.CellSize
            Return point3
        End Function
        Public Function PointD(rbrow As Int32, rbcol As Int32) As PointM
            Dim point4 As PointM
            point4.X = _tile.CellMinX(rbcol)
            point4.Y = _tile.CellMinY(rbrow)
            point4.Z = _d
            point4.M = _tile.CellSize
            Return point4
        End Function
        Public Function PointE(rbrow As Int32, rbcol As Int32) As PointM
            Dim point5 As PointM
            point5.X = _tile.CellCenterX(rbcol)
            point5.Y = _tile.CellCenterY(rbrow)
            ' Halving _e turns it back into the corner mean.
            point5.Z = _e * 0.5
            point5.M = _tile.CellSize
            Return point5
        End Function

    End Class
End Namespace
