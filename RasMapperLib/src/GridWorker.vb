Imports System.IO

Public Class GridWorker
    Inherits SourceGrid

#Region "Enumerations"
    Public Enum eFillModeBias
        BiasHigher
        BiasLower
    End Enum
#End Region

#Region "Structures"
    Public Structure Cell
        Dim r As Integer
        Dim c As Integer
        Dim v As Single
    End Structure

    Public Structure ColumnValues
        Dim c As Integer
        Dim v As Single

        ''' <summary>
        ''' Both the column and the value must match exactly, with no tolerance.
        ''' </summary>
        Function Equal(ByVal cv As ColumnValues) As Boolean
            If c = cv.c AndAlso v = cv.v Then Return True
            Return False
        End Function

    End Structure

    Public Structure CellType
        Dim IsFixed As Boolean
        Dim FixedValue As Single
        Dim IsUnknown As Integer
        Dim UnknownIndex As Integer
    End Structure

    Public Structure CellStencil
        Dim UL As CellType
        Dim UM As CellType
        Dim UR As CellType
        Dim ML As CellType
        Dim MM As CellType
        Dim MR As CellType
        Dim LL As CellType
        Dim LM As CellType
        Dim LR As CellType
    End Structure
#End Region

#Region "Member Variables"
    Public SegmentCellCount As Integer
    Public SegmentCell(100) As Cell

    Private _nPolygonCell As Integer
    Private _PolygonCell(100) As Cell

    Private _rowData() As List(Of Integer)
    Private _mask As BitArray()

    Private _matrixS(,) As Single
    Private _matrixI(,) As Integer
    Private _unknownValue As Single = Single.MinValue
    Private _xCell() As Cell = Nothing

    Private _x() As Double = Nothing
    Private _b() As Double = Nothing
    Private _ija() As Integer = Nothing
    Private _sa() As Double = Nothing

    Public _FillModeBias As eFillModeBias
    Private _ms As SparseSolver = Nothing

    Private _matrixDevelopmentTime As Integer = 0
    Private _laplaceTime As Integer = 0
    Public errmsg As String
#End Region

#Region "Grid Read,Write,Filter"

    Public Sub StartNewGrid(ByVal newfilename As String, ByVal grid As Grid)
        Filename = newfilename
        ' The header is copied next to the new file, replacing any existing one. Size, origin,
        ' cell size and NoData are then taken from the template before the file is opened and
        ' blanked.
        File.Copy(Path.ChangeExtension(grid.Filename, "hdr"), Path.ChangeExtension(newfilename, "hdr"), True)
        Cols = grid.Cols
        Rows = grid.Rows
        XllCorner = grid.Extent.MinX
        YllCorner = grid.Extent.MinY
        CellSize = grid.CellSize
        NoDataValue = grid.NoDataValue
        _extent = grid.Extent
        OpenFileReadWrite()
        WriteAllBlankRows()
    End Sub

    Public Sub Finish()
        CloseFile()
    End Sub

    ''' <summary>
    ''' Creates and initializes an internal bit array of size Rows X Cols.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub StartMask()
        ' Existing row arrays are kept and reset rather than reallocated. A row shorter than Cols
        ' is replaced.
        If _mask Is Nothing OrElse _mask.Count < Rows Then ReDim Preserve _mask(Rows - 1)
        For r = 0 To Rows - 1
            If _mask(r) Is Nothing OrElse _mask(r).Count < Cols Then
                _mask(r) = New BitArray(Cols)
            Else
                _mask(r).SetAll(False)
            End If
        Next
    End Sub

    Public Sub Subtract(ByVal grid As Grid)
        grid.OpenFile()
        Dim s(Cols - 1) As Single
        For r = 0 To Rows - 1
            grid.ReadRow(r, s)
            ReadRow(r, rowValue, -1, -1)
            For c = 0 To Cols - 1
                ' NoData in either grid gives NoData. For example, 12.5 here minus 10.0 there
                ' stores 2.5. Both grids must have this grid's Rows and Cols.
                If s(c) = NoDataValue Then
                    rowValue(c) = NoDataValue
                ElseIf rowValue(c) <> NoDataValue Then
                    rowValue(c) -= s(c)
                End If
            Next
            WriteRow(r, rowValue)
        Next
        grid.CloseFile()
    End Sub

    Public Sub TrimToGrid(ByVal grid As Grid)
        grid.OpenFile()
        Dim s(Cols - 1) As Single
        For r = 0 To Rows - 1
            grid.ReadRow(r, s)
            ReadRow(r, rowValue, -1, -1)
            For c = 0 To Cols - 1
                ' Only cells that are NoData in the other grid change, and all other values are
                ' kept.
                If s(c) = NoDataValue Then
                    rowValue(c) = NoDataValue
                End If
            Next
            WriteRow(r, rowValue)
        Next
        grid.CloseFile()
    End Sub

    Public Sub Filter(ByVal keepMax As Single, ByVal keepMin As Single)
        Dim Changed As Boolean
        For r = 0 To Rows - 1
            ReadRow(r, rowValue, -1, -1)
            Changed = False
            For c = 0 To Cols - 1
                If rowValue(c) = NoDataValue Then
                Else
                    ' The kept range is inclusive at both ends. A row is rewritten only if a cell
                    ' in it changed.
                    If rowValue(c) > keepMax OrElse rowValue(c) < keepMin Then
                        rowValue(c) = NoDataValue
                        Changed = True
                    End If
                End If
            Next
            If Changed Then WriteRow(r, rowValue)
        Next
    End Sub

    ''' <summary>
    ''' Only clears mask bits, for NoData cells and values outside the inclusive range.
    ''' </summary>
    Public Sub FilterMaskByGrid(ByVal keepMax As Single, ByVal keepMin As Single)
        For r = 0 To Rows - 1
            ReadRow(r, rowValue, -1, -1)
            For c = 0 To Cols - 1
                If rowValue(c) = NoDataValue Then
                    _mask(r)(c) = False
                ElseIf rowValue(c) > keepMax OrElse rowValue(c) < keepMin Then
                    _mask(r)(c) = False
                End If
            Next
        Next
    End Sub

    Public Sub FilterGridByMask()
        Dim Changed As Boolean
        For r = 0 To Rows - 1
            ReadRow(r, rowValue, -1, -1)
            Changed = False
            For c = 0 To Cols - 1
                If rowValue(c) = NoDataValue Then
                Else
                    ' Any data cell whose mask bit is off becomes NoData.
                    If Not _mask(r)(c) Then
                        rowValue(c) = NoDataValue
                        Changed = True
                    End If
                End If
            Next
            If Changed Then WriteRow(r, rowValue)
        Next
    End Sub

    Public Sub FilterGridCellsOutsideMask(ByVal keepMax As Single, ByVal keepMin As Single)
        Dim Changed As Boolean
        For r = 0 To Rows - 1
            ReadRow(r, rowValue, -1, -1)
            Changed = False
            For c = 0 To Cols - 1
                If rowValue(c) = NoDataValue Then
                Else
                    ' Only cells outside the mask whose value lies inside the inclusive range are
                    ' removed. Cells outside the mask and out of range are kept.
                    If Not _mask(r)(c) AndAlso rowValue(c) >= keepMin AndAlso rowValue(c) <= keepMax Then
                        rowValue(c) = NoDataValue
                        Changed = True
                    End If
                End If
            Next
            If Changed Then WriteRow(r, rowValue)
        Next
    End Sub

    ''' <summary>
    ''' Grows the mask to cells 4-connected to cells already set, keeping only cells whose value is
    ''' strictly between keepMin and keepMax and not NoData. Mask bits are only ever turned on here,
    ''' so StartMask plus seed cells must be set first.
    ''' </summary>
    Public Sub SeedFillMaskByGrid(ByVal keepMax As Single, ByVal keepMin As Single)
        ' Given a grid of elevations and a seed point within a large depression, find all cells connected to
        '   the seed point that have elevations between keepMin and keepMax

        ' this only fills the mask false that you already have

        Dim nRows(Rows - 1) As Boolean
        Dim c, save_c As Integer, r As Integer
        Dim Changed As Boolean
        Dim RowChanged As Boolean
        Dim StartRow, EndRow, StepRow As Integer

        For r = 0 To Rows - 1
            nRows(r) = True
        Next

        r = 0
        Do
            Changed = False

            r += 1
            ' Odd passes run top to bottom and even passes bottom to top, so growth spreads in
            ' both vertical directions within few passes. The loop ends after the first pass that
            ' sets no bit.
            If (r Mod 2) Then
                StartRow = 0
                EndRow = Rows - 1
                StepRow = 1
            Else
                StartRow = Rows - 1
                EndRow = 0
                StepRow = -1
            End If
            For row = StartRow To EndRow Step StepRow

                ' Only rows flagged as possibly changed are rescanned. Each row is cleared when
                ' visited and flagged again by a neighbouring row that changed.
                If nRows(row) Then
                    nRows(row) = False

                    RowChanged = False
                    ReadRow(row, rowValue, -1, -1)

                    ' The left-to-right sweep grows from the left neighbour and from the rows
                    ' above and below. Column 0 has no left neighbour, so here it grows only from
                    ' the rows above and below.
                    For c = 0 To Cols - 1
                        If rowValue(c) <> NoDataValue AndAlso rowValue(c) > keepMin And rowValue(c) < keepMax AndAlso Not _mask(row)(c) Then

                            If c > 0 AndAlso _mask(row)(c - 1) Then
                                _mask(row)(c) = True
                                RowChanged = True
                            ElseIf row > 0 AndAlso _mask(row - 1)(c) Then
                                _mask(row)(c) = True
                                RowChanged = True
                            ElseIf row < Rows - 1 AndAlso _mask(row + 1)(c) Then
                                _mask(row)(c) = True
                                RowChanged = True
                            End If
                        End If
                    Next

                    ' The right-to-left sweep lets growth run leftward along the row in the same
                    ' visit. Without it, a run of in-range cells left of a seed would gain one
                    ' cell per pass.
                    For save_c = Cols - 2 To 0 Step -1
                        If Not _mask(row)(save_c) AndAlso _mask(row)(save_c + 1) AndAlso rowValue(save_c) <> NoDataValue AndAlso rowValue(save_c) > keepMin And rowValue(save_c) < keepMax Then
                            _mask(row)(save_c) = True
                            RowChanged = True
                        End If
                    Next

                    ' A changed row can open new paths in the rows next to it, so both are queued
                    ' for the next pass.
                    If RowChanged Then
                        Changed = True
                        If row > 0 Then nRows(row - 1) = True
                        If row < Rows - 1 Then nRows(row + 1) = True
                    End If

                End If
            Next
        Loop Until Changed = False

    End Sub
#End Region

#Region "Draw and Fill"

    ''' <summary>
    ''' Creates a list of columns in each row that are covered by the polygon.  Those columns are all odd if the
    ''' row is outside the polygon and even if the row is inside a polygon or if the row is on the bottom or left
    ''' edge (but not a vertex).  If the polygon contains vertices occuring both above and below a given row, then
    ''' only the left and right edges are in the list.  If the polygon contains vertices occuring only above or
    ''' below a given row, then the left and right edges and the vertex column is added twice (making the count one
    ''' higher making it even making the column considered inside the polygon).
    ''' This routine works because a Y-monotone polygon is not self-crossing.
    ''' </summary>
    ''' <param name="polygon"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PolygonSetup(ByVal polygon As Polygon) As Boolean
        'Create a list of cells that cover the polygon, then for each unique row, 
        'sort the columns and add the cells to the row cell list.

        Dim nRow As Integer
        Dim nCol As Integer
        Dim s As Integer, i As Integer, j As Integer
        Dim i1 As Integer, c1 As Integer, r1 As Integer
        Dim i2 As Integer, c2 As Integer

        ClearRowData()
        _nPolygonCell = 0

        If _extent.Overlaps(polygon) Then
            nRow = GetRow(polygon.MaxY)
            i1 = GetRow(polygon.MinY)
            c2 = GetCol(polygon.MaxX)
            c1 = GetCol(polygon.MinX)

            If _extent.Contains(polygon) Then
            End If


            'use SegmnetCells function to create a list of the cells covered by the polygon
            For s = 0 To polygon.SegmentCount - 1
                SegmentCells(polygon.Segment(s))
                If SegmentCellCount = 1 OrElse SegmentCell(0).r = SegmentCell(SegmentCellCount - 1).r Then
                    'ignore Horizontal segments
                Else
                    ' Starting at 1 drops the first cell of each segment, which is the last cell
                    ' of the previous one. A shared vertex then counts once.
                    For i = 1 To SegmentCellCount - 1
                        AddCell(SegmentCell(i).c, SegmentCell(i).r, _nPolygonCell, _PolygonCell)
                    Next
                End If
            Next

            ' Each recorded cell is paired with the next one, wrapping at the end. Every change of
            ' row adds the entering cell's column to that row's crossing list.
            For j1 = 0 To _nPolygonCell - 1
                i1 = j1
                i2 = j1 + 1
                If i2 > _nPolygonCell - 1 Then i2 = 0
                If _PolygonCell(i1).r = _PolygonCell(i2).r Then
                    'ignore Horizontal segments
                Else
                    r1 = _PolygonCell(i2).r
                    c1 = _PolygonCell(i2).c
                    If r1 >= 0 AndAlso r1 < Rows Then _rowData(r1).Add(c1)

                    ' Walks backward from i1, wrapping to the end, to find the nearest earlier
                    ' cell on a different row. This skips horizontal runs so the true direction
                    ' into i1 is known.
                    i = i1 - 1
                    For j2 = 1 To _nPolygonCell
                        If i < 0 Then i = _nPolygonCell - 1
                        If _PolygonCell(i).r <> _PolygonCell(i1).r Then Exit For
                        i = i - 1
                    Next
                    ' When both neighbours lie on the same side of i1's row, i1 is a local top or
                    ' bottom. Its column is added a second time so the row keeps an even count and
                    ' the span pairs stay aligned.
                    If (Math.Sign(_PolygonCell(i1).r - _PolygonCell(i).r) = Math.Sign(_PolygonCell(i1).r - _PolygonCell(i2).r)) Then
                        r1 = _PolygonCell(i1).r
                        c1 = _PolygonCell(i1).c
                        If r1 >= 0 AndAlso r1 < Rows Then _rowData(r1).Add(c1)
                    End If

                End If
            Next
            ' Sorting turns each row's crossings into start/end pairs. For example, columns 7, 3,
            ' 12, 9 become 3-7 and 9-12.
            For r1 = 0 To Rows - 1
                _rowData(r1).Sort()
            Next
        End If

        ' False when no cell was recorded, including when the polygon misses the grid extent.
        Return _nPolygonCell > 0

    End Function

    ''' <summary>
    ''' Fill each cell in the polygon by reading and using the information
    ''' is rowData().
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Sub PolygonFill(ByVal value As Single)
        Dim rg As Integer, i As Integer, iStart As Integer, iEnd As Integer, c As Integer
        For r = 0 To Rows - 1
            If _rowData(r).Count Then
                ReadRow(r, rowValue, -1, -1)
                ' Entries are taken two at a time as an inclusive column span. This relies on
                ' PolygonSetup leaving an even count in each row.
                For i = 0 To _rowData(r).Count - 1 Step 2
                    iStart = Math.Max(_rowData(r)(i), 0)
                    iEnd = Math.Min(_rowData(r)(i + 1), Cols - 1)
                    For c = iStart To iEnd
                        rowValue(c) = value
                    Next
                Next
                WriteRow(r, rowValue)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fill each cell in the polygon by reading and using the information
    ''' is rowData().
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Public Sub PolygonMaskFill(ByVal value As Boolean)
        Dim rg As Integer, i As Integer, iStart As Integer, iEnd As Integer, c As Integer
        For r = 0 To Rows - 1
            If _rowData(r).Count Then
                For i = 0 To _rowData(r).Count - 1 Step 2
                    iStart = Math.Max(_rowData(r)(i), 0)
                    iEnd = Math.Min(_rowData(r)(i + 1), Cols - 1)
                    For c = iStart To iEnd
                        _mask(r)(c) = value
                    Next
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates a list of columns in each row that the polyline passes through.  That column is added
    ''' in the order of the polyline.
    ''' </summary>
    ''' <param name="polyline"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PolylineSetup(ByVal polyline As Polyline) As Boolean
        Dim s As Integer, i As Integer, r As Integer, c As Integer
        ClearRowData()
        If _extent.Overlaps(polyline) Then
            For s = 0 To polyline.SegmentCount - 1
                SegmentCells(polyline.Segment(s))
                For i = 0 To SegmentCellCount - 1
                    r = SegmentCell(i).r
                    ' Cells outside the grid are dropped, so the lists hold only valid row and
                    ' column indexes.
                    If r >= 0 AndAlso r < Rows Then
                        c = SegmentCell(i).c
                        If c >= 0 AndAlso c < Cols Then
                            If _rowData(r).Count = 0 Then
                                _rowData(r).Add(c)
                            ElseIf _rowData(r).Last <> c Then
                                'make sure no two columns repeat
                                '   this would happen when polyline is traveling along a cell
                                '   or the polyline is going in/out of a cell multiple times in a row (without a segment edge)
                                '   this is ok on polylines because it doesn't matter that a cell is divided (on it's edge) and two values are drawn on the line
                                _rowData(r).Add(c)
                            End If
                        End If
                    End If
                Next
            Next
            ' True whenever the extents overlap, even if no cell landed inside the grid.
            Return True
        End If
        Return False
    End Function

    Public Sub PolylineDraw(ByVal value As Single)
        Dim r As Integer, i As Integer, c As Integer
        For r = 0 To Rows - 1
            If _rowData(r).Count Then
                ReadRow(r, rowValue, -1, -1)
                For Each c In _rowData(r)
                    rowValue(c) = value
                Next
                WriteRow(r, rowValue)
            End If
        Next
    End Sub

    Public Sub PolylineMaskDraw(ByVal value As Boolean)
        Dim r As Integer, i As Integer, c As Integer
        For r = 0 To Rows - 1
            If _rowData(r).Count Then
                For Each c In _rowData(r)
                    _mask(r)(c) = value
                Next
            End If
        Next
    End Sub

    Public Function PolylineDrawLayerSetHigherToUndefined(ByVal layer As Layer, ByVal undefinedValue As Single) As Boolean
        ' Writing polylines on a grid (where the polyline value is larger than the grid value, write the undefined value to the grid)
        ' Initialize a grid with myGridWorker.StartNewGrid()

        Dim count As Integer = 0
        Dim polyline As Polyline
        Dim feature As Feature
        Dim row As DataRow
        Dim s As Integer, i As Integer, r As Integer, c As Integer

        If layer.Extent.Overlaps(_extent) Then

            ' The undefined value is written as its four raw Single bytes in the machine's byte
            ' order.
            Dim BytesVal() As Byte = BitConverter.GetBytes(undefinedValue)

            For Each row In layer.FeatureTable.Rows
                feature = layer.GetFeature(row)
                If _extent.Overlaps(feature) AndAlso TypeOf (feature) Is Polyline Then
                    polyline = CType(feature, Polyline)
                    For s = 0 To polyline.SegmentCount - 1
                        SegmentCells(polyline.Segment(s))
                        For i = 0 To SegmentCellCount - 1
                            r = SegmentCell(i).r
                            If r >= 0 AndAlso r < Rows Then
                                c = SegmentCell(i).c
                                If c >= 0 AndAlso c < Cols Then
                                    Dim val As Single = ReadCell(r, c)
                                    Dim val2 As Single = SegmentCell(i).v
                                    ' Cells without a height hold Single.MinValue, which no grid
                                    ' value is below. Such cells are never overwritten.
                                    If val < val2 Then
                                        WriteCell(r, c, BytesVal)
                                        count += 1
                                    End If
                                End If
                            End If
                        Next
                    Next
                End If
            Next

        End If
        Return count > 0
    End Function

    Public Sub Debug_WriteGridToTextFile(ByVal filename As String, ByVal RangeXmax As Single, ByVal RangeXmin As Single)

        Dim sw As New StreamWriter(filename)
        Dim ca(Cols - 1) As Char

        For r = 0 To Rows - 1
            ReadRow(r, rowValue, -1, -1)
            For c = 0 To Cols - 1
                ' Marks X for values inside the inclusive range. NoData shows as X when it lies
                ' inside that range.
                If rowValue(c) > RangeXmax OrElse rowValue(c) < RangeXmin Then
                    ca(c) = " "c
                Else
                    ca(c) = "X"c
                End If
            Next
            sw.WriteLine(ca)
        Next
        sw.Close()
    End Sub


    Public Sub Debug_WriteMaskToTextFile(ByVal filename As String)

        Dim sw As New StreamWriter(filename)
        Dim ca(Cols - 1) As Char

        For r = 0 To Rows - 1
            For c = 0 To Cols - 1
                If _mask(r)(c) Then
                    ca(c) = "X"c
                Else
                    ca(c) = " "c
                End If
            Next
            sw.WriteLine(ca)
        Next
        sw.Close()
    End Sub

#End Region

#Region "Private Support Routines for Draw and Fill"
    Private Sub ClearRowData()
        Dim r As Integer
        ' ReDim without Preserve discards every old list when the array is too short. Otherwise
        ' the lists are reused and emptied.
        If _rowData Is Nothing OrElse _rowData.Count < Rows Then ReDim _rowData(Rows - 1)
        For r = 0 To Rows - 1
            If _rowData(r) Is Nothing Then
                _rowData(r) = New List(Of Integer)
            ElseIf _rowData(r).Count Then
                _rowData(r).Clear()
            End If
        Next
    End Sub

#Region "Legacy Polygon Fill Code"

    Private Sub FillPolygonLaplace(ByVal grid As Grid, ByVal polygon As Polygon)

    End Sub

#End Region

#End Region

#Region "Matrix Setup and Retrieval"

    Private Function GetCellType(ByVal c As Integer, ByVal r As Integer) As CellType
        Dim ct As CellType
        ct.IsFixed = False
        ct.IsUnknown = 0
        ' Cells outside the grid and NoData cells are neither fixed nor unknown. IsUnknown is -1,
        ' the integer form of True, for unknown cells.
        If c >= 0 AndAlso c <= Cols - 1 AndAlso r >= 0 AndAlso r <= Rows - 1 Then
            If _matrixS(c, r) = _unknownValue Then
                ct.IsUnknown = -1
                ct.UnknownIndex = _matrixI(c, r)
            ElseIf _matrixS(c, r) <> NoDataValue Then
                ct.IsFixed = True
                ct.FixedValue = _matrixS(c, r)
            End If
        End If
        Return ct
    End Function

    ''' <summary>
    ''' U and L rows are r - 1 and r + 1, and L, M, R columns are c - 1, c, c + 1. Neighbours off
    ''' the grid come back as neither fixed nor unknown.
    ''' </summary>
    Private Function GetCellStencil(ByVal c As Integer, ByVal r As Integer) As CellStencil
        Dim cs As CellStencil
        cs.UL = GetCellType(c - 1, r - 1)
        cs.UM = GetCellType(c, r - 1)
        cs.UR = GetCellType(c + 1, r - 1)
        cs.ML = GetCellType(c - 1, r)
        cs.MM = GetCellType(c, r)
        cs.MR = GetCellType(c + 1, r)
        cs.LL = GetCellType(c - 1, r + 1)
        cs.LM = GetCellType(c, r + 1)
        cs.LR = GetCellType(c + 1, r + 1)
        Return cs
    End Function

    Public Property FillModeBias() As eFillModeBias
        Get
            Return _FillModeBias
        End Get
        Set(ByVal mode As eFillModeBias)
            _FillModeBias = mode
        End Set
    End Property

    Public ReadOnly Property ComputationTimes() As List(Of String)
        Get
            Dim st As New List(Of String)
            st.Add("Matrix Setup Time = " & utilForm.MillisecondsToString(_matrixDevelopmentTime))
            st.Add("Matrix Solver Time = " & utilForm.MillisecondsToString(_laplaceTime.ToString))
            Return st
        End Get
    End Property
#End Region

#Region "Segment Cells, Add Cells to Workspace Indexes"

    ''' <summary>
    ''' Lists the cells the segment passes through, from A's cell to B's cell. Each step moves one
    ''' row or one column, so the count is |dc| + |dr| + 1. For example, dc = 3 and dr = 2 give 6
    ''' cells.
    ''' </summary>
    Public Sub SegmentCells(ByVal segment As Segment, Optional ByVal clearPrevious As Boolean = True, Optional ByVal computeZ As Boolean = True)
        If clearPrevious Then SegmentCellCount = 0
        Dim c1 As Integer
        Dim r1 As Integer
        Dim i As Integer
        Dim c2 As Integer
        Dim r2 As Integer
        r1 = GetRow(segment.A.Y)
        c2 = GetCol(segment.A.X)
        r2 = GetRow(segment.B.Y)
        c1 = GetCol(segment.B.X)
        ' c2 and r1 belong to point A, and c1 and r2 to point B, so dc and dr are measured from A
        ' to B.
        Dim dc As Integer = c1 - c2  'delta column number
        Dim dr As Integer = r2 - r1  'delta row numer
        Dim deltaX As Double = segment.DeltaX
        Dim deltaY As Double = segment.DeltaY
        Dim i2 As Integer
        Dim i1 As Integer

        Dim c As Integer, r As Integer
        Dim costX As Double
        Dim costY As Double


        If dc = 0 And dr = 0 Then
            'from point to point and in the same cell
            AddCell(c2, r1, SegmentCellCount, SegmentCell)
        ElseIf dc = 0 Then
            For r = r1 To r2 Step Math.Sign(dr)
                AddCell(c2, r, SegmentCellCount, SegmentCell)
            Next
        ElseIf dr = 0 Then
            For c = c2 To c1 Step Math.Sign(dc)
                AddCell(c, r1, SegmentCellCount, SegmentCell)
            Next
        Else
            c = c2
            r = r1
            AddCell(c, r, SegmentCellCount, SegmentCell)
            'Setup for going from lower left to upper right
            Dim side As Integer
            If dc > 0 Then
                If dr > 0 Then
                    'Setup for going from lowerleft to upper right
                    Do
                        ' costY and costX are the fractions of the segment at which it reaches the
                        ' next row and the next column boundary. The smaller one is crossed first,
                        ' which picks whether to step a row or a column.
                        costY = (CellMinY(r) - segment.A.Y) / deltaY
                        costX = (CellMaxX(c) - segment.A.X) / deltaX

                        ' The r < r2 test stops the walk from overshooting B's row. Once c reaches
                        ' c1, only rows may advance.
                        If (costY < costX And r < r2) Or c = c1 Then
                            'if crosses higher on y line than x line, increase r
                            r += 1
                        Else
                            c += 1
                        End If
                        AddCell(c, r, SegmentCellCount, SegmentCell)
                    Loop Until c = c1 And r = r2
                ElseIf dr < 0 Then
                    'going from upper left to lower right
                    Do
                        costY = (CellMaxY(r) - segment.A.Y) / deltaY
                        costX = (CellMaxX(c) - segment.A.X) / deltaX

                        If (costY < costX And r > r2) Or c = c1 Then
                            'if crosses the y line before the x line, decrease r
                            r -= 1
                        Else
                            c += 1
                        End If
                        AddCell(c, r, SegmentCellCount, SegmentCell)
                    Loop Until c = c1 And r = r2
                End If
            ElseIf dr > 0 Then
                'Setup for going from lower right to upper left
                Do
                    costY = (CellMinY(r) - segment.A.Y) / deltaY
                    costX = (CellMinX(c) - segment.A.X) / deltaX

                    If (costY < costX And r < r2) Or c = c1 Then
                        'if crosses higher on y line than x line, increase r
                        r += 1
                    Else
                        c -= 1
                    End If
                    AddCell(c, r, SegmentCellCount, SegmentCell)
                Loop Until c = c1 And r = r2
            Else
                'Setup for going from uppper right to lower left
                Do
                    costY = (CellMaxY(r) - segment.A.Y) / deltaY
                    costX = (CellMinX(c) - segment.A.X) / deltaX

                    If (costY < costX And r > r2) Or c = c1 Then
                        'if crosses the y line before the x line, decrease r
                        r -= 1
                    Else
                        c -= 1
                    End If
                    AddCell(c, r, SegmentCellCount, SegmentCell)
                Loop Until c = c1 And r = r2
            End If
        End If

        ' Cells keep _unknownValue (Single.MinValue) unless a height is assigned here. Heights
        ' between unequal end Zs are taken at each cell centre.
        If computeZ Then
            If segment.HasZ Then
                If segment.A.Z = segment.B.Z Then
                    For i = 0 To SegmentCellCount - 1
                        SegmentCell(i).v = segment.A.Z
                    Next
                Else
                    For i = 0 To SegmentCellCount - 1
                        SegmentCell(i).v = segment.Z(CellCenter(SegmentCell(i).c, SegmentCell(i).r), True)
                    Next
                End If
            ElseIf segment.A.HasZ Then
                SegmentCell(0).v = segment.A.Z
            ElseIf segment.B.HasZ Then
                SegmentCell(SegmentCellCount - 1).v = segment.B.Z
            End If
        End If

    End Sub


    Private Sub AddCell(ByVal c As Integer, ByVal r As Integer, ByRef ncell As Integer, ByRef cell() As Cell)
        ' The buffer grows by 101 slots whenever it is full, so callers may keep adding past the
        ' initial 101 entries.
        If ncell = cell.Count Then ReDim Preserve cell(cell.Count + 100)
        cell(ncell).c = c
        cell(ncell).r = r
        cell(ncell).v = _unknownValue
        ncell += 1
    End Sub

    Private Sub AddCell(ByVal cell As Cell, ByRef ncells As Integer, ByRef cells() As Cell)
        ' This overload grows the array by one slot at a time.
        If ncells = cells.Count Then ReDim Preserve cells(cells.Count)
        cells(ncells) = cell
        ncells += 1
    End Sub
#End Region

End Class
