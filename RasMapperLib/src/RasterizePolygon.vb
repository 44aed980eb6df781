' Fills the raster cells whose centers fall inside a polygon, or inside an area bounded by a list
' of segments, by scanline: each non-horizontal edge records the x where it crosses each row's
' center line, and each row's sorted crossings are then paired into filled spans. The per-row
' lists in _rowData persist between calls, are cleared only for the rows a shape covers, and are
' sized to the raster's row count by the constructor and ResetRaster. The polygon overload settles
' vertices lying exactly on a row center by nudging them, while the segment-list overloads use an
' end rule. Filled cells reach the callback as row-major indices.
Imports RasMapperLib.Mesh

Public Class RasterizePolygon
    Dim _raster As RasterM
    ''' <summary>
    ''' One list of crossing x values per raster row; ComputeCells clears, fills and sorts these
    ''' shared lists in place, so one instance cannot serve two ComputeCells calls at the same time.
    ''' </summary>
    Dim _rowData() As List(Of Double)

    Public Sub New(raster As RasterM)
        _raster = raster
        SetupArrays(raster.Rows)
    End Sub

    Private Sub SetupArrays(rows As Integer)

        ' ReDim to rows - 1 gives one slot for each row index 0 to rows - 1, each with its own
        ' empty list; zero rows give an empty array.
        ReDim _rowData(rows - 1)
        For ir As Integer = 0 To rows - 1
            _rowData(ir) = New List(Of Double)
        Next
    End Sub

    Public Sub ResetRaster(raster As RasterM)
        ' The lists are rebuilt only when the row count changes; with the same count the old lists
        ' are kept, which is enough because ComputeCells clears every row it scans before use.
        If raster.Rows <> _raster.Rows Then
            SetupArrays(raster.Rows)
        End If
        _raster = raster
    End Sub

    Public Sub ComputeCells(polygon As Polygon, fillCellAction As Action(Of Integer))
        ' Since the loop runs from startRow up to endRow, Row must number rows from the top, so
        ' startRow comes from the lower of the polygon and raster tops and endRow from the higher
        ' of their bottoms; the clamps keep both inside the array.
        Dim startRow As Integer = _raster.Row(Math.Min(polygon.MaxY, _raster.MaxY))
        Dim endRow As Integer = _raster.Row(Math.Max(polygon.MinY, _raster.MinY))
        If startRow < 0 Then startRow = 0
        If endRow >= _raster.Rows Then endRow = _raster.Rows - 1
        For ir As Integer = startRow To endRow
            _rowData(ir).Clear()
        Next

        ' A hundred-thousandth of a cell, e.g. 0.0001 for a cell size of 10, used to move a vertex
        ' lying exactly on a row center just below that line.
        Dim perturb As Double = _raster.CellSize * 0.00001
        For partIdx As Integer = 0 To polygon.PartsCount - 1
            For ideg As Integer = 0 To polygon.PartSegmentCount(partIdx) - 1
                Dim sg As SegmentM = polygon.PartSegment(partIdx, ideg)
                Dim dy As Double = sg.DeltaY
                ' Horizontal edges are skipped: they cross no row center at a single x, and dy is
                ' the divisor for dxPerDy.
                If dy <> 0 Then
                    'apply the rule to determine what happens to the polygons on
                    'the segments that bound the line
                    Dim leftY, leftX, rightY, rightX As Double
                    Dim rightOffset, leftOffset As Integer
                    ' Left becomes the lower end and right the upper end, with dy made positive;
                    ' leftOffset and rightOffset are those ends' point indices in the polygon, the
                    ' edge's first point being ideg plus the part's start index.
                    If dy > 0 Then
                        leftY = sg.A.Y
                        leftX = sg.A.X
                        rightY = sg.B.Y
                        rightX = sg.B.X
                        leftOffset = ideg + polygon.PartStartIndex(partIdx)
                        rightOffset = polygon.GetNextPointOnPart(partIdx, leftOffset)
                    Else
                        leftY = sg.B.Y
                        leftX = sg.B.X
                        rightY = sg.A.Y
                        rightX = sg.A.X
                        dy = -dy
                        rightOffset = ideg + polygon.PartStartIndex(partIdx)
                        leftOffset = polygon.GetNextPointOnPart(partIdx, rightOffset)
                    End If

                    Dim row0, row1 As Integer
                    ' When RowsInRange returns False the edge adds nothing; otherwise, as the
                    ' tests below use them, row0 is the row whose center is checked against the
                    ' upper end and row1 the one checked against the lower end.
                    If _raster.RowsInRange(leftY, rightY, row0, row1) Then
                        ' The x change per unit of y: for an edge from (0,0) to (4,2), dxPerDy =
                        ' 2, and a row center at y = 1.5 gives intX = 0 + 1.5 * 2 = 3.
                        Dim dxPerDy As Double = (rightX - leftX) / dy
                        Dim cellCenter As Double = _raster.CellCenterY(row0)

                        ' After the nudge a vertex on a center counts only for the edge it is the
                        ' lower end of, so a vertex the boundary passes through gives one
                        ' crossing, a local bottom two and a local top none, which keeps the pairs
                        ' right.
                        If rightY = cellCenter Then
                            'give this segment a small offset on downward side
                            rightY -= perturb
                        End If

                        If leftY = cellCenter Then
                            leftY -= perturb
                        End If

                        ' Still equal only when subtracting perturb did not change the value. The
                        ' vertex x is then stored once when IsVertexVerticallyBetweenNeighbors is
                        ' True, the Contains check letting both edges at that vertex share it, and
                        ' one stored copy is removed otherwise.
                        If rightY = cellCenter Then
                            'we know all of include points have higher y values
                            'add intersection with portion of polygon outside raster extent


                            If rightX < _raster.MaxX Then
                                ' vertex is overriding vertex is intersection pt
                                If polygon.IsVertexVerticallyBetweenNeighbors(partIdx, rightOffset) = True Then
                                    If Not _rowData(row0).Contains(rightX) Then
                                        _rowData(row0).Add(rightX)
                                    End If
                                Else
                                    _rowData(row0).Remove(rightX)
                                End If
                            End If
                        ElseIf leftY = cellCenter Then
                            'vertex contains vertex
                            If leftX < _raster.MaxX Then
                                If polygon.IsVertexVerticallyBetweenNeighbors(partIdx, leftOffset) = True Then
                                    If Not _rowData(row0).Contains(leftX) Then
                                        _rowData(row0).Add(leftX)
                                    End If
                                Else
                                    _rowData(row0).Remove(leftX)
                                End If
                            End If
                        ElseIf rightY > cellCenter AndAlso leftY < cellCenter Then
                            'need an intersection point
                            Dim intX As Double = leftX + (cellCenter - leftY) * dxPerDy
                            ' A crossing at or past MaxX is not stored; the fill stage closes the
                            ' resulting odd row at MaxX instead.
                            If intX < _raster.MaxX Then
                                _rowData(row0).Add(intX)
                            End If
                        End If

                        ' Edges spanning several rows also cross row1's center near the lower end
                        ' and the centers of all rows between row0 and row1, which lie inside the
                        ' edge's y range and need no end test.
                        If row1 > row0 Then
                            'we also know that the segment only crosses
                            'give it a small offset on downward side
                            cellCenter = _raster.CellCenterY(row1)
                            ' Only the lower end can touch row1's center, so only leftY is nudged;
                            ' once just below the center, the crossing test below stores it at
                            ' about leftX.
                            If leftY = cellCenter Then
                                leftY -= perturb
                            End If
                            'ready to add points to lists
                            If leftY = cellCenter Then
                                'vertex contains vertex
                                If leftX < _raster.MaxX Then
                                    If polygon.IsVertexVerticallyBetweenNeighbors(partIdx, leftOffset) = True Then
                                        If Not _rowData(row1).Contains(leftX) Then
                                            _rowData(row1).Add(leftX)
                                        End If
                                    Else
                                        _rowData(row1).Remove(leftX)
                                    End If
                                End If
                            ElseIf leftY < cellCenter Then
                                'need an intersection point
                                Dim intX As Double = leftX + (cellCenter - leftY) * dxPerDy
                                If intX < _raster.MaxX Then
                                    _rowData(row1).Add(intX)
                                End If
                            End If

                            For ir As Integer = row0 + 1 To row1 - 1
                                Dim intX As Double = leftX + (_raster.CellCenterY(ir) - leftY) * dxPerDy
                                If intX < _raster.MaxX Then
                                    _rowData(ir).Add(intX)
                                End If
                            Next
                        End If
                    End If
                End If
            Next
        Next

        ' Fill stage, run only after every edge of every part has added its crossings, since a
        ' row's pairs are valid only once all its crossings are in.
        For ir As Integer = startRow To endRow
            If _rowData(ir).Count Then
                _rowData(ir).Sort()
                ' Count Mod 2 taken as a Boolean: an odd count gets MaxX added so the last span
                ' runs to the raster's right edge.
                If _rowData(ir).Count Mod 2 Then _rowData(ir).Add(_raster.MaxX)
                Dim rowIndex As Integer = ir * _raster.Cols
                ' Sorted crossings pair as in and out: 1.2, 3.8, 6.1, 9.4 give spans 1.2 to 3.8
                ' and 6.1 to 9.4.
                For ix As Integer = 0 To _rowData(ir).Count - 2 Step 2
                    Dim x0 As Double = _rowData(ir)(ix)
                    Dim x1 As Double = _rowData(ir)(ix + 1)

                    Dim col0, col1 As Integer
                    ' A span ending at or left of MinX is off the raster and skipped; one starting
                    ' left of MinX begins at column 0.
                    If x1 > _raster.MinX Then
                        If x0 < _raster.MinX Then
                            col0 = 0
                        Else
                            ' Only cells whose centers lie in the span are filled: x0 = 2.3 in a
                            ' column centered at 2.5 keeps that column, x0 = 2.7 starts at the
                            ' next one, and col1 is pulled back the same way when x1 is left of
                            ' its center.
                            col0 = _raster.Col(x0)
                            If x0 > _raster.CellCenterX(col0) Then col0 += 1
                        End If

                        ' x1 at or past MaxX, including an added MaxX, runs the span to the last
                        ' column.
                        If x1 >= _raster.MaxX Then
                            col1 = _raster.Cols - 1
                        Else
                            col1 = _raster.Col(x1)
                            If x1 < _raster.CellCenterX(col1) Then col1 -= 1
                        End If

                        ' A span between two neighboring centers, e.g. 2.6 to 3.4 with centers at
                        ' 2.5 and 3.5, gives col0 = 3 and col1 = 2, so nothing is filled.
                        For icol As Integer = col0 To col1
                            fillCellAction.Invoke(rowIndex + icol)
                        Next
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same scanline and fill stage as the polygon overload, for a list of segments with no
    ''' neighbor data; a vertex on a row center is settled by the end rule below, not by nudging,
    ''' and the fill still pairs sorted crossings, so the segments should enclose areas.
    ''' </summary>
    Public Sub ComputeCells(segments As List(Of SegmentM), fillCellAction As Action(Of Integer))
        ' maximumZ and minimumZ collect the highest and lowest Y over all segments, seeded with
        ' the opposite extremes so the first segment sets both.
        Dim maximumZ As Double = Double.MinValue
        Dim minimumZ As Double = Double.MaxValue


        For Each sg As SegmentM In segments
            maximumZ = Math.Max(maximumZ, sg.MaxY)
            minimumZ = Math.Min(minimumZ, sg.MinY)
        Next

        Dim startRow As Integer = _raster.Row(Math.Min(maximumZ, _raster.MaxY))
        Dim endRow As Integer = _raster.Row(Math.Max(minimumZ, _raster.MinY))

        If startRow < 0 Then startRow = 0
        If endRow >= _raster.Rows Then endRow = _raster.Rows - 1

        For ir As Integer = startRow To endRow
            Me._rowData(ir).Clear()
        Next
        For idg As Integer = 0 To segments.Count - 1
            Dim sg As SegmentM = segments(idg)
            Dim dy As Double = sg.DeltaY



            ' Left gets the lower end and right the upper end with dy made positive; a horizontal
            ' segment also passes here and is dropped by the dy test below.
            Dim leftY As Double
            Dim leftX As Double
            Dim rightY As Double
            Dim rightX As Double
            'apply the rule to determine what happens to the polygons on
            'the segments that bound the line
            If dy > 0 Then
                leftY = sg.A.Y
                leftX = sg.A.X
                rightY = sg.B.Y
                rightX = sg.B.X
            Else
                leftY = sg.B.Y
                leftX = sg.B.X
                rightY = sg.A.Y
                rightX = sg.A.X
                dy = -dy
            End If

            If dy <> 0 Then
                Dim row0 As Integer
                Dim row1 As Integer
                If _raster.RowsInRange(leftY, rightY, row0, row1) Then
                    Dim dxPerDy As Double = (rightX - leftX) / dy
                    Dim cellCenter As Double = _raster.CellCenterY(row0)

                    ' With no nudge, an edge crosses a center that its upper end lies on but not one
                    ' that its lower end lies on. A vertex on a center thus gives one crossing where
                    ' the boundary passes through it, and two or none at a local top or bottom.
                    If rightY = cellCenter Then
                        'we know all of include points have higher y values
                        'add intersection with portion of polygon outside raster extent


                        If rightX < _raster.MaxX Then
                            ' vertex is overriding vertex is intersection pt
                            _rowData(row0).Add(rightX)
                        End If
                    ElseIf rightY > cellCenter AndAlso leftY < cellCenter Then
                        'need an intersection point
                        Dim intX As Double = leftX + (cellCenter - leftY) * dxPerDy
                        If intX < _raster.MaxX Then
                            _rowData(row0).Add(intX)
                        End If
                    End If

                    ' Rows below row0 follow the same end rule: row1's center counts only when the
                    ' lower end is strictly below it, and rows between row0 and row1 always get a
                    ' crossing.
                    If row1 > row0 Then
                        'we also know that the segment only crosses
                        cellCenter = _raster.CellCenterY(row1)

                        'ready to add points to lists
                        If leftY < cellCenter Then
                            'need an intersection point
                            Dim intX As Double = leftX + (cellCenter - leftY) * dxPerDy
                            If intX < _raster.MaxX Then
                                _rowData(row1).Add(intX)
                            End If
                        End If

                        For ir As Integer = row0 + 1 To row1 - 1
                            Dim intX As Double = leftX + (_raster.CellCenterY(ir) - leftY) * dxPerDy
                            If intX < _raster.MaxX Then
                                _rowData(ir).Add(intX)
                            End If
                        Next
                    End If
                End If
            End If
        Next

        ' Same fill stage as the polygon overload: sort, close odd rows at MaxX, pair crossings
        ' and fill cells whose centers lie in each span.
        For ir As Integer = startRow To endRow
            If _rowData(ir).Count Then
                _rowData(ir).Sort()

                If _rowData(ir).Count Mod 2 Then _rowData(ir).Add(_raster.MaxX)
                Dim rowIndex As Integer = ir * _raster.Cols
                For ix As Integer = 0 To _rowData(ir).Count - 2 Step 2
                    Dim x0 As Double = _rowData(ir)(ix)
                    Dim x1 As Double = _rowData(ir)(ix + 1)

                    Dim col0, col1 As Integer
                    If x1 > _raster.MinX Then
                        If x0 < _raster.MinX Then
                            col0 = 0
                        Else
                            col0 = _raster.Col(x0)
                            If x0 > _raster.CellCenterX(col0) Then col0 += 1
                        End If

                        If x1 >= _raster.MaxX Then
                            col1 = _raster.Cols - 1
                        Else
                            col1 = _raster.Col(x1)
                            If x1 < _raster.CellCenterX(col1) Then col1 -= 1
                        End If

                        For icol As Integer = col0 To col1
                            fillCellAction.Invoke(rowIndex + icol)
                        Next
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same steps and end rule as the SegmentM overload, applied to Segment2Double.
    ''' </summary>
    Public Sub ComputeCells(segments As List(Of Segment2Double), fillCellAction As Action(Of Integer))
        Dim maximumZ As Double = Double.MinValue
        Dim minimumZ As Double = Double.MaxValue


        For isg As Integer = 0 To segments.Count - 1
            Dim sg As Segment2Double = segments(isg)
            maximumZ = Math.Max(maximumZ, sg.MaxY)
            minimumZ = Math.Min(minimumZ, sg.MinY)
        Next

        Dim startRow As Integer = _raster.Row(Math.Min(maximumZ, _raster.MaxY))
        Dim endRow As Integer = _raster.Row(Math.Max(minimumZ, _raster.MinY))

        If startRow < 0 Then startRow = 0
        If endRow >= _raster.Rows Then endRow = _raster.Rows - 1


        For ir As Integer = startRow To endRow
            Me._rowData(ir).Clear()
        Next
        For idg As Integer = 0 To segments.Count - 1
            Dim sg As Segment2Double = segments(idg)
            Dim dy As Double = sg.DeltaY


            Dim leftY As Double
            Dim leftX As Double
            Dim rightY As Double
            Dim rightX As Double
            'apply the rule to determine what happens to the polygons on
            'the segments that bound the line
            If dy > 0 Then
                leftY = sg.A.Y
                leftX = sg.A.X
                rightY = sg.B.Y
                rightX = sg.B.X
            Else
                leftY = sg.B.Y
                leftX = sg.B.X
                rightY = sg.A.Y
                rightX = sg.A.X
                dy = -dy
            End If

            If dy <> 0 Then
                Dim row0 As Integer
                Dim row1 As Integer
                If _raster.RowsInRange(leftY, rightY, row0, row1) Then
                    Dim dxPerDy As Double = (rightX - leftX) / dy
                    Dim cellCenter As Double = _raster.CellCenterY(row0)

                    If rightY = cellCenter Then
                        'we know all of include points have higher y values
                        'add intersection with portion of polygon outside raster extent


                        If rightX < _raster.MaxX Then
                            ' vertex is overriding vertex is intersection pt

                            _rowData(row0).Add(rightX)
                        End If
                    ElseIf rightY > cellCenter AndAlso leftY < cellCenter Then
                        'need an intersection point
                        Dim intX As Double = leftX + (cellCenter - leftY) * dxPerDy
                        If intX < _raster.MaxX Then
                            _rowData(row0).Add(intX)
                        End If
                    End If

                    If row1 > row0 Then
                        'we also know that the segment only crosses
                        cellCenter = _raster.CellCenterY(row1)

                        'ready to add points to lists
                        If leftY < cellCenter Then
                            'need an intersection point
                            Dim intX As Double = leftX + (cellCenter - leftY) * dxPerDy
                            If intX < _raster.MaxX Then
                                _rowData(row1).Add(intX)
                            End If
                        End If

                        For ir As Integer = row0 + 1 To row1 - 1
                            Dim intX As Double = leftX + (_raster.CellCenterY(ir) - leftY) * dxPerDy
                            If intX < _raster.MaxX Then
                                _rowData(ir).Add(intX)
                            End If
                        Next
                    End If
                End If
            End If
        Next

        For ir As Integer = startRow To endRow
            If _rowData(ir).Count Then
                _rowData(ir).Sort()

                If _rowData(ir).Count Mod 2 Then _rowData(ir).Add(_raster.MaxX)
                Dim rowIndex As Integer = ir * _raster.Cols
                For ix As Integer = 0 To _rowData(ir).Count - 2 Step 2
                    Dim x0 As Double = _rowData(ir)(ix)
                    Dim x1 As Double = _rowData(ir)(ix + 1)

                    Dim col0, col1 As Integer
                    If x1 > _raster.MinX Then
                        If x0 < _raster.MinX Then
                            col0 = 0
                        Else
                            col0 = _raster.Col(x0)
                            If x0 > _raster.CellCenterX(col0) Then col0 += 1
                        End If

                        If x1 >= _raster.MaxX Then
                            col1 = _raster.Cols - 1
                        Else
                            col1 = _raster.Col(x1)
                            If x1 < _raster.CellCenterX(col1) Then col1 -= 1
                        End If

                        For icol As Integer = col0 To col1
                            fillCellAction.Invoke(rowIndex + icol)
                        Next

                    End If

                Next
            End If

        Next
    End Sub

End Class
