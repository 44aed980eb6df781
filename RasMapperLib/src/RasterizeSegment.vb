''' <summary>
''' Calls back once for each raster cell a line segment passes through, walking from the cell of end
''' A to the cell of end B. When both ends lie inside the raster they are used as they are;
''' otherwise ClipToExtent must succeed or nothing is reported. One-cell, one-column and one-row
''' cases are handled directly, and others are walked one row or column step at a time.
''' </summary>
Public Class RasterizeSegment
    Dim _raster As RasterM
    Public Sub New(raster As RasterM)
        _raster = raster
    End Sub

    Public Sub ComputeCells(segment As SegmentM, fillCellAction As Action(Of Integer))
        ' Wraps the row-and-column overload, turning each pair into one index with CellIndex.
        ComputeCells(segment, Sub(row As Integer, col As Integer) fillCellAction.Invoke(_raster.CellIndex(row, col)))
    End Sub

    Public Sub ComputeCells(segment As SegmentM, fillCellAction As Action(Of Integer, Integer))
        If (_raster.Contains(segment.A) AndAlso _raster.Contains(segment.B)) OrElse segment.ClipToExtent(_raster) Then
            Dim rowA As Integer = Me._raster.Row(segment.A.Y)
            Dim colA As Integer = Me._raster.Col(segment.A.X)
            Dim rowB As Integer = Me._raster.Row(segment.B.Y)
            Dim colB As Integer = Me._raster.Col(segment.B.X)

            ' An index equal to Rows or Cols, as an end on the far edge can give, is pulled back
            ' to the last one; a negative index is raised to 0.
            If rowA < 0 Then
                rowA = 0
            ElseIf rowA = Me._raster.Rows Then
                rowA = Me._raster.Rows - 1
            End If

            If colA < 0 Then
                colA = 0
            ElseIf colA = Me._raster.Cols Then
                colA = Me._raster.Cols - 1
            End If

            If rowB < 0 Then
                rowB = 0
            ElseIf rowB = Me._raster.Rows Then
                rowB = Me._raster.Rows - 1
            End If

            If colB < 0 Then
                colB = 0
            ElseIf colB = Me._raster.Cols Then
                colB = Me._raster.Cols - 1
            End If

            Dim dCol As Integer = colB - colA
            Dim dRow As Integer = rowB - rowA
            Dim dxSeg As Double = segment.DeltaX
            Dim dySeg As Double = segment.DeltaY
            ' Without diagonal movement no boundary tests are needed; Sign gives the step of +1 or
            ' -1.
            If dCol = 0 And dRow = 0 Then
                fillCellAction(rowA, colA)
                Exit Sub
            End If
            If dCol = 0 Then
                For row As Integer = rowA To rowB Step System.Math.Sign(dRow)
                    ''raster (row, col)
                    fillCellAction(row, colA)
                Next
                Exit Sub
            End If
            If dRow = 0 Then
                For col As Integer = colA To colB Step System.Math.Sign(dCol)
                    ''raster (row, col)
                    fillCellAction(rowA, col)
                Next
                Exit Sub
            End If

            ' Each loop step moves exactly one row or one column, so every reported cell shares a
            ' side with the one before, ending on (rowB, colB).
            Dim intCol As Integer = colA
            Dim intRow As Integer = rowA
            fillCellAction.Invoke(intRow, intCol)
            If dCol > 0 Then
                If dRow > 0 Then
                    Do Until intCol = colB And intRow = rowB
                        ' bRowSegment and bColSegment measure how far along the segment from A, in
                        ' units of DeltaY and DeltaX, the line reaches the current cell's next row
                        ' boundary and next column boundary; the nearer is stepped, e.g. 0.3 for
                        ' the column and 0.6 for the row steps the column. And binds before Or, so
                        ' a tie steps the column, rows stop at rowB, and once intCol reaches colB
                        ' only rows move.
                        Dim bRowSegment As Double = (Me._raster.CellMinY(intRow) - segment.A.Y) / dySeg
                        Dim bColSegment As Double = (Me._raster.CellMaxX(intCol) - segment.A.X) / dxSeg
                        If bRowSegment < bColSegment And intRow < rowB Or intCol = colB Then
                            intRow += 1
                        Else
                            intCol += 1
                        End If
                        fillCellAction(intRow, intCol)
                    Loop
                Else
                    Do Until intCol = colB And intRow = rowB
                        ' Rows decrease here, so the next row boundary is the cell's CellMaxY.
                        Dim bRowSegment As Double = (Me._raster.CellMaxY(intRow) - segment.A.Y) / dySeg
                        Dim bColSegment As Double = (Me._raster.CellMaxX(intCol) - segment.A.X) / dxSeg
                        If bRowSegment < bColSegment And intRow > rowB Or intCol = colB Then
                            intRow -= 1
                        Else
                            intCol += 1
                        End If
                        fillCellAction(intRow, intCol)
                    Loop
                End If
            Else
                If dRow > 0 Then
                    Do Until intCol = colB And intRow = rowB
                        Dim bRowSegment As Double = (Me._raster.CellMinY(intRow) - segment.A.Y) / dySeg
                        ' Columns decrease here, so the next column boundary is the cell's
                        ' CellMinX.
                        Dim bColSegment As Double = (Me._raster.CellMinX(intCol) - segment.A.X) / dxSeg
                        If bRowSegment < bColSegment And intRow < rowB Or intCol = colB Then
                            intRow += 1
                        Else
                            intCol -= 1
                        End If
                        fillCellAction(intRow, intCol)
                    Loop
                Else
                    Do Until intCol = colB And intRow = rowB
                        Dim bRowSegment As Double = (Me._raster.CellMaxY(intRow) - segment.A.Y) / dySeg
                        Dim bColSegment As Double = (Me._raster.CellMinX(intCol) - segment.A.X) / dxSeg
                        If bRowSegment < bColSegment And intRow > rowB Or intCol = colB Then
                            intRow -= 1
                        Else
                            intCol -= 1
                        End If
                        fillCellAction(intRow, intCol)
                    Loop
                End If
            End If
        End If
    End Sub
End Class
