' Reads, writes and contours a raster kept as a raw binary file of 4-byte floats stored row after
' row, with row 0 at the top. A text header sits beside it under the same name with an hdr
' extension. Loading parses the header, then opens the data file just long enough to scan every
' row for its data span and the whole-grid statistics, closes it and builds the extent. Later
' reads and writes need the caller to reopen the file through OpenFileReadOnly or
' OpenFileReadWrite. Every write drops the per-row table, and ContourBand rebuilds it when it
' finds it empty. ContourBand walks the rows through a three-row cache, splits each cell into
' eight triangles around its center, and stitches the in-range pieces into rings with
' ContourBandMergePolygons.
Imports System.IO
Imports System.Xml

''' <summary>
''' Header values are public fields that callers may set directly before WriteHeader or
''' WriteAllBlankRows; the byte layout of the data file is Rows blocks of Cols four-byte floats.
''' </summary>
Public Class SourceGrid : Implements ISource    ' Grid Source
  ''' <summary>
  ''' Path of the binary data file; the header path is always derived from it by swapping the
  ''' extension for hdr.
  ''' </summary>
  Public Filename As String         ' Actually includes path
  Public Exists As Boolean          ' True if a source file exists
  Public Cols As Int32              ' Grid columns
  Public Rows As Int32              ' Grid rows
  Public XllCorner As Double        ' X Origin
  Public YllCorner As Double        ' Y Origin
  Public CellSize As Double         ' Cell Size
  ''' <summary>
  ''' Cells equal to this value are skipped by the statistics, by the per-row data spans and by the
  ''' neighbour averaging used for contouring.
  ''' </summary>
  Public NoDataValue As Single      ' Value used for no data
  ''' <summary>
  ''' Set by ComputeGridRowParameters; when no cell holds data it keeps the Single.MaxValue
  ''' sentinel, and MaxValue keeps Single.MinValue.
  ''' </summary>
  Public MinValue As Single         ' Minimum Value found
  Public MaxValue As Single         ' Maximum Value found
  Public MeanValue As Single
  Public StandardDeviationValue As Single
  ''' <summary>
  ''' Count of cells not equal to NoDataValue found by the last ComputeGridRowParameters pass.
  ''' </summary>
  Public DataCount As Int32         ' Number of data values
  Public HalfCellSize As Double     ' Speeds up computation

  ''' <summary>
  ''' Built by CreateExtent from the header and the value range; GetCol and GetRow measure from its
  ''' MinX and MaxY.
  ''' </summary>
  Protected _extent As Extent       ' Grid extent

  Private _fs As FileStream                 ' Points to file to read streams from
  ''' <summary>
  ''' One entry per row, filled by ComputeGridRowParameters and set to Nothing by every write method
  ''' so stale spans and ranges are not reused after the data changes.
  ''' </summary>
  Private _param() As RowParameters         ' Stores info about the row, (start, end, etc)
  ''' <summary>
  ''' Sized to Cols * 4 bytes, so its length doubles as the row stride in every file offset computed
  ''' by the read and write methods.
  ''' </summary>
  Private _rowBytes() As Byte               ' Temporary row bytes
  Private _cellBytes() As Byte = New Byte(3) {}  ' Used when reading/writing individual values
  ''' <summary>
  ''' Shared scratch row that ComputeGridRowParameters and WriteAllBlankRows size to Cols values.
  ''' </summary>
  Public rowValue() As Single           ' Temp values


  Public Sub New()
  End Sub

  ''' <summary>
  ''' Loads at once; if the file is absent Exists is False and the header fields keep their
  ''' defaults.
  ''' </summary>
  Public Sub New(ByVal fltfilename As String)
    Filename = fltfilename
    LoadFile()
  End Sub

  Public Sub New(ByVal sourceElement As XmlElement)
    XMLLoad(sourceElement)
    LoadFile()
  End Sub

  ''' <summary>
  ''' The order matters: the header gives Cols and Rows for sizing buffers, the scan sets MinValue
  ''' and MaxValue, and CreateExtent reads those values. The file is closed again afterwards, so _fs
  ''' is Nothing once loading ends.
  ''' </summary>
  Private Sub LoadFile()
    If File.Exists(Filename) Then
      ReadHeader()
      OpenFileReadOnly()
      ComputeGridRowParameters(True)
      CloseFile()
      CreateExtent()
      Exists = True
    Else
      Exists = False
    End If
  End Sub

  ''' <summary>
  ''' A missing header is skipped silently, leaving Cols, Rows and the other header fields at
  ''' whatever values they already held.
  ''' </summary>
  Private Sub ReadHeader()
    Dim hdrfilename As String = Path.ChangeExtension(Filename, "hdr")
    If File.Exists(hdrfilename) Then
      Dim curline As String
      Using sr As New StreamReader(hdrfilename)
      Do
        curline = sr.ReadLine()
        If curline Is Nothing Then
          ' Do nothing
        ElseIf curline.Contains("ncols") Then
          ' Each value is taken after the first 14 characters, which is the width WriteHeader pads
          ' every key to. For example "ncols" plus nine spaces fills 14 characters, so the number
          ' starts at the fifteenth. Lines whose keys match none of these tests, such as
          ' byteorder, are ignored.
          Cols = Integer.Parse(Right(curline, curline.Length - 14))
        ElseIf curline.Contains("nrows") Then
          Rows = Integer.Parse(Right(curline, curline.Length - 14))
        ElseIf curline.Contains("xllcorner") Then
          XllCorner = Double.Parse(Right(curline, curline.Length - 14))
        ElseIf curline.Contains("yllcorner") Then
          YllCorner = Double.Parse(Right(curline, curline.Length - 14))
        ElseIf curline.Contains("cellsize") Then
          CellSize = Double.Parse(Right(curline, curline.Length - 14))
        ElseIf curline.Contains("NODATA_value") Then
          NoDataValue = Single.Parse(Right(curline, curline.Length - 14))
        End If
      Loop Until curline Is Nothing
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Writes the six keys, each padded to 14 characters, so that ReadHeader can cut at a fixed
  ''' width.
  ''' </summary>
  Private Sub WriteHeader(ByVal fltFilename As String)
    Dim hdrfilename As String = Path.ChangeExtension(fltFilename, "hdr")
    Dim sw As New StreamWriter(hdrfilename)
    sw.WriteLine("ncols         " & Format(Cols))
    sw.WriteLine("nrows         " & Format(Rows))
    sw.WriteLine("xllcorner     " & Format(XllCorner))
    sw.WriteLine("yllcorner     " & Format(YllCorner))
    sw.WriteLine("cellsize      " & Format(CellSize))
    sw.WriteLine("NODATA_value  " & Format(NoDataValue))
    sw.WriteLine("byteorder     LSBFIRST")
    sw.Close()
  End Sub

  Public Sub CreateExtent()
    ' The upper-right corner is the origin plus Cols and Rows times CellSize; for example origin
    ' (100, 200), 4 columns, 3 rows and cell size 10 give 140 and 230. MaxValue and MinValue are
    ' passed as the extent's value range.
    _extent = New Extent(XllCorner + Cols * CellSize, XllCorner, YllCorner + Rows * CellSize, YllCorner, MaxValue, MinValue)
  End Sub

  Public Sub OpenFileReadOnly()
    ' Must be called before any ReadRow, ReadCell or ContourBand call, because loading leaves the
    ' stream closed.
    _fs = New FileStream(Filename, FileMode.Open, FileAccess.Read)
  End Sub

  Public Sub OpenFileReadWrite()
    ' OpenOrCreate lets a new grid be made: set the header fields, open, then call
    ' WriteAllBlankRows.
    _fs = New FileStream(Filename, FileMode.OpenOrCreate, FileAccess.ReadWrite)
  End Sub

  ''' <summary>
  ''' Fails if no stream is open, since _fs is used without a check.
  ''' </summary>
  Public Sub CloseFile()
    _fs.Close()
    _fs = Nothing
  End Sub

  ' Read a row of values from _fs, given row
  Public Sub ReadRow(ByVal row As Integer, ByVal rowValue() As Single, Optional ByVal startcol As Int32 = -1, Optional ByVal endcol As Int32 = -1)
    ' Fills rowValue for columns startcol through endcol, where -1 means the first or the last
    ' column. A row's bytes start at row * Cols * 4, and CLng keeps that product from overflowing
    ' Int32 on large grids. Columns outside the requested range are left untouched in rowValue.
    Dim c, index, curcol, curindex As Int32

    If startcol = -1 Then startcol = 0
    If endcol = -1 Then endcol = Cols - 1

    ' When there is no row table, or the row is not marked Processed, its data span is unknown, so
    ' the whole row is read.
    If _param Is Nothing OrElse Not _param(row).Processed Then
      ' We haven't computed the start, end, values yet
      ' so read the entire row
      _fs.Position = CLng(row) * _rowBytes.Count
      ' Reads all Cols * 4 bytes from the row start set just above, regardless of startcol and
      ' endcol, and copies the raw bytes straight into the Single array.
      _fs.Read(_rowBytes, 0, _rowBytes.Count)
      Buffer.BlockCopy(_rowBytes, 0, rowValue, 0, _rowBytes.Count)
    ElseIf _param(row).Count = 0 OrElse startcol > _param(row).EndCol OrElse endcol < _param(row).StartCol Then
      ' Row is completly dataless, so set rowValue to NODATA
      For c = startcol To endcol
        ' Either the row has no data at all or the requested columns miss its data span entirely,
        ' so no file read is needed.
        rowValue(c) = NoDataValue
      Next
    Else
      ' Columns before the row's first data cell are known to be NoDataValue, so they are filled
      ' in memory and the file read is narrowed to start at the data span.
      If startcol < _param(row).StartCol Then
        ' Set rowValue to dataless until we hit the start
        For curcol = startcol To _param(row).StartCol - 1
          rowValue(curcol) = NoDataValue
        Next
        startcol = _param(row).StartCol
      End If
      If endcol > _param(row).EndCol Then
        ' Set rowValue to dataless after the end
        For curcol = _param(row).EndCol + 1 To endcol
          rowValue(curcol) = NoDataValue
        Next
        endcol = _param(row).EndCol
      End If

      ' Byte offset and byte length of the narrowed span; for startcol 10 and endcol 19 this gives
      ' offset 40 and length 40.
      curindex = startcol * 4
      index = (endcol - startcol + 1) * 4

      _fs.Position = CLng(row) * _rowBytes.Count + curindex
      _fs.Read(_rowBytes, curindex, index)
      ' Bytes are read into and copied from the same offset they have in the file, so rowValue(c)
      ' still lines up with column c.
      Buffer.BlockCopy(_rowBytes, curindex, rowValue, curindex, index)

    End If
  End Sub

  ''' <summary>
  ''' Reads one float at byte offset row * Cols * 4 + col * 4; for example, Cols 100, row 2 and col
  ''' 5 give 820.
  ''' </summary>
  Public Function ReadCell(ByVal row As Int32, ByVal col As Int32) As Single
    _fs.Position = CLng(row) * _rowBytes.Count + col * 4
    _fs.Read(_cellBytes, 0, 4)
    ReadCell = BitConverter.ToSingle(_cellBytes, 0)
  End Function

  ''' <summary>
  ''' rowValue must hold at least Cols values, because exactly one full row of bytes is copied and
  ''' written.
  ''' </summary>
  Public Sub WriteRow(ByVal row As Int32, ByVal rowValue() As Single)
    Buffer.BlockCopy(rowValue, 0, _rowBytes, 0, _rowBytes.Count)
    _fs.Position = CLng(row) * _rowBytes.Count
    _fs.Write(_rowBytes, 0, _rowBytes.Count)
    ' Any write invalidates the cached row spans and ranges, so the next ContourBand call rescans
    ' the grid.
    If Not (_param Is Nothing) Then _param = Nothing
  End Sub

  ''' <summary>
  ''' Writes only columns startcol through endcol, using the same byte offset within the buffer as
  ''' within the file row.
  ''' </summary>
  Public Sub WriteRow(ByVal row As Int32, ByVal rowValue() As Single, ByVal startcol As Int32, ByVal endcol As Int32)
    Dim startindex, count As Int32
    startindex = startcol * 4
    count = (endcol - startcol + 1) * 4
    Buffer.BlockCopy(rowValue, startindex, _rowBytes, startindex, count)
    _fs.Position = CLng(row) * _rowBytes.Count + startindex
    _fs.Write(_rowBytes, startindex, count)
    If Not (_param Is Nothing) Then _param = Nothing
  End Sub


  ''' <summary>
  ''' valueBytes must hold at least 4 bytes; they are written as given, with no conversion from
  ''' Single.
  ''' </summary>
  Public Sub WriteCell(ByVal row As Int32, ByVal col As Int32, ByVal valueBytes() As Byte)
    _fs.Position = CLng(row) * _rowBytes.Count + col * 4
    _fs.Write(valueBytes, 0, 4)
    If Not (_param Is Nothing) Then _param = Nothing
  End Sub

  ' Set all the values to NoDataValue
  Public Sub WriteAllBlankRows()
    Dim c, r As Int32
    ReDim _rowBytes(Cols * 4 - 1)
    ReDim rowValue(Cols - 1)
    For c = 0 To Cols - 1
      rowValue(c) = NoDataValue
    Next
    Buffer.BlockCopy(rowValue, 0, _rowBytes, 0, _rowBytes.Count)
    For r = 0 To Rows - 1
      _fs.Write(_rowBytes, 0, _rowBytes.Count)
    Next
  End Sub

  ''' <summary>
  ''' Copies the data file and its header, overwriting any existing files at the new name.
  ''' </summary>
  Public Sub Copy(ByVal newfilename As String)
    File.Copy(Filename, newfilename, True)
    File.Copy(Path.ChangeExtension(Filename, "hdr"), Path.ChangeExtension(newfilename, "hdr"), True)
  End Sub

  ''' <summary>
  ''' Scans every row once. It records each row's count of data cells, first and last data column,
  ''' and minimum and maximum. It also builds the grid-wide minimum, maximum, mean and standard
  ''' deviation in one pass with Welford's running update. The stream must be open.
  ''' </summary>
  Public Sub ComputeGridRowParameters(ByVal ShowProgress As Boolean)
    Dim r, c As Int32
    Dim val As Single
    Dim AllCount As Int32 = 0
    Dim AllMean As Double = 0
    Dim AllOldMean As Double
    Dim AllOldS As Double = 0

    Dim startTicks As Int32 = Environment.TickCount

    If SharedData.DebugMode Then SharedData.RasMapper.Plot.StatusMessageAdd("Reading grid: " & Path.GetFileName(Filename) & " ...", False)

    ' Buffers are resized only when the grid size no longer matches them, so repeated calls reuse
    ' the same arrays.
    If _rowBytes Is Nothing OrElse _rowBytes.Count <> Cols * 4 Then ReDim _rowBytes(Cols * 4 - 1)
    If rowValue Is Nothing OrElse rowValue.Count <> Cols Then ReDim rowValue(Cols - 1)
    If _param Is Nothing OrElse _param.Count <> Rows Then ReDim _param(Rows - 1)

    ' Mean: m_n = m_{n-1} + (x_n - m_{n-1})/n
    ' S: S_n = S_{n-1} + (x_n - m_{n-1})(x_n - m_n)
    ' Stdev: sqrt(S_n/(n-1))

    MaxValue = Single.MinValue
    ' Sentinel values, so that the first data value always replaces them.
    MinValue = Single.MaxValue

    For r = 0 To Rows - 1
      ' Clearing Processed before ReadRow forces a full-row read, because the span this loop is
      ' about to compute is not known yet.
      _param(r).Processed = False
      _param(r).Count = 0
      _param(r).StartCol = Int32.MaxValue
      _param(r).EndCol = Int32.MinValue
      _param(r).MaxValue = Single.MinValue
      _param(r).MinValue = Single.MaxValue
      ' Both optional columns are omitted, so the defaults of -1 select the whole row.
      ReadRow(r, rowValue, , )

      For c = 0 To Cols - 1
        val = rowValue(c)
        If val <> NoDataValue Then
          _param(r).Count += 1
          ' StartCol still holds its sentinel only until the first data cell, so it records the
          ' first data column, while EndCol is overwritten by each later one.
          If _param(r).StartCol = Int32.MaxValue Then _param(r).StartCol = c
          _param(r).EndCol = c
          If val > _param(r).MaxValue Then _param(r).MaxValue = val
          If val < _param(r).MinValue Then _param(r).MinValue = val

          AllCount += 1
          ' Worked example with data 2, 4, 6: the mean becomes 2; then 3 with S = (4-2)(4-3) = 2;
          ' then 4 with S = 2 + (6-3)(6-4) = 8. The standard deviation is then sqrt(8 / 2) = 2.
          If AllCount = 1 Then
            AllMean = val
          Else
            AllOldMean = AllMean
            AllMean += (val - AllMean) / AllCount
            AllOldS += (val - AllOldMean) * (val - AllMean)
          End If

        End If
      Next
      ' A row with no data keeps its sentinels, so it cannot change the grid range.
      If _param(r).MaxValue > MaxValue Then MaxValue = _param(r).MaxValue
      If _param(r).MinValue < MinValue Then MinValue = _param(r).MinValue

      If ShowProgress Then
        ' Progress is reported every 100 rows as a fraction of Rows.
        If (r Mod 100) = 0 Then SharedData.RasMapper.Plot.ProgressUpdate(CSng(r / Rows))
      End If
    Next
    If ShowProgress Then SharedData.RasMapper.Plot.ProgressUpdate(1)

    MeanValue = AllMean
    ' Uses the sample form, dividing S by the count minus one.
    StandardDeviationValue = Math.Sqrt(AllOldS / (AllCount - 1))
    DataCount = AllCount

    If SharedData.DebugMode Then
      Dim ms As Int32 = Environment.TickCount
      SharedData.RasMapper.Plot.StatusMessageAdd("Reading grid: " & Path.GetFileName(Filename) & " " & utilForm.MillisecondsToString(ms - startTicks), True)
    End If

  End Sub

  ''' <summary>
  ''' Valid only while _param is filled, which is after a scan and before any write.
  ''' </summary>
  Public Function RowCount(ByVal row As Int32) As Int32
    RowCount = _param(row).Count
  End Function

  Public Function StartCol(ByVal row As Int32) As Int32
    StartCol = _param(row).StartCol
  End Function

  Public Function EndCol(ByVal row As Int32) As Int32
    EndCol = _param(row).EndCol
  End Function

  ''' <summary>
  ''' Floors the distance from the left edge in cells. For example, MinX 1000, cell size 10 and x
  ''' 1025 give column 2, while x 999 gives -1, outside the grid.
  ''' </summary>
  Public Function GetCol(ByVal x As Double) As Int32
    GetCol = CInt(Int((x - _extent.MinX) / CellSize))
  End Function

  ''' <summary>
  ''' Rows count downward from the top edge; for example, MaxY 500, cell size 10 and y 471 give row
  ''' 2.
  ''' </summary>
  Public Function GetRow(ByVal y As Double) As Int32
    GetRow = CInt(Int((_extent.MaxY - y) / CellSize))
  End Function

  ''' <summary>
  ''' True only for column indexes 0 to Cols-1 and row indexes 0 to Rows-1.
  ''' </summary>
  Public Function InRange(ByVal c As Int32, ByVal r As Int32) As Boolean
    If c < 0 Then Return False
    If c >= Cols Then Return False
    If r < 0 Then Return False
    If r >= Rows Then Return False
    Return True
  End Function

  Public Structure Range
    Public startCol As Int32
    Public endCol As Int32
    Public startRow As Int32
    Public endRow As Int32
    ''' <summary>
    ''' All four bounds are inclusive.
    ''' </summary>
    Public Function InRange(ByVal c As Int32, ByVal r As Int32) As Boolean
      If c < startCol Then Return False
      If c > endCol Then Return False
      If r < startRow Then Return False
      If r > endRow Then Return False
      Return True
    End Function
  End Structure

  ' If LimitToGridRange=True, it returns a range such that in range of startCol >= 1, endCol <= Cols-1, startRow >= 1, etc.
  '  This is useful for assuring that the range is inside the grid, but in doing so, you will no longer be able
  '  to accurately tell if something's extent is outside the range.
  ' If LimitToGridRange=False, the returned range is centered on the extent and can exist completely outside the grid.
  Public Function RowColExtents(ByVal extent As Feature, ByVal limitToGridRange As Boolean) As Range
    ' The top of the feature, MaxY, gives the first row because row numbers grow downward. With
    ' limitToGridRange the result is clamped to 0 through Cols-1 and 0 through Rows-1; otherwise
    ' it may hold negative indexes or indexes past the grid.
    RowColExtents.startCol = GetCol(extent.MinX)
    RowColExtents.endCol = GetCol(extent.MaxX)
    RowColExtents.startRow = GetRow(extent.MaxY)
    RowColExtents.endRow = GetRow(extent.MinY)
    If limitToGridRange Then
      If RowColExtents.startCol < 0 Then RowColExtents.startCol = 0
      If RowColExtents.endCol > Cols - 1 Then RowColExtents.endCol = Cols - 1
      If RowColExtents.startRow < 0 Then RowColExtents.startRow = 0
      If RowColExtents.endRow > Rows - 1 Then RowColExtents.endRow = Rows - 1
    End If
  End Function

  Public Function CellMaxX(ByVal c As Int32) As Double
    CellMaxX = XllCorner + CellSize * (c + 1)
  End Function

  Public Function CellMinX(ByVal c As Int32) As Double
    CellMinX = XllCorner + CellSize * c
  End Function

  Public Function CellMaxY(ByVal r As Int32) As Double
    ' Row 0 is the top row. For example, with Rows 10, YllCorner 0 and cell size 2, row 0 spans y
    ' = 18 to 20 and row 9 spans 0 to 2.
    CellMaxY = YllCorner + CellSize * (Rows - r)
  End Function

  Public Function CellMinY(ByVal r As Int32) As Double
    CellMinY = YllCorner + CellSize * (Rows - r - 1)
  End Function

  Public Function CellCenterX(ByVal c As Int32) As Double
    CellCenterX = CellMinX(c) + CellSize * 0.5
  End Function

  Public Function CellCenterY(ByVal r As Int32) As Double
    CellCenterY = CellMinY(r) + CellSize * 0.5
  End Function

  Public Function CellCenter(ByVal c As Int32, ByVal r As Int32) As Point
    CellCenter = New Point(CellCenterX(c), CellCenterY(r))
  End Function

  ''' <summary>
  ''' Returns Cols + 1 vertical boundaries from left to right, the last being CellMinX(Cols), the
  ''' right edge.
  ''' </summary>
  Public Function GridLinesX() As Double()
    Dim gridline() As Double
    Dim c As Integer
    ReDim gridline(Cols)
    For c = 0 To Cols
      gridline(c) = CellMinX(c)
    Next
    Return gridline
  End Function

  ''' <summary>
  ''' Returns Rows + 1 horizontal boundaries from top to bottom, ending at YllCorner.
  ''' </summary>
  Public Function GridLinesY() As Double()
    Dim gridline() As Double
    Dim r As Integer
    ReDim gridline(Rows)
    For r = 0 To Rows
      gridline(r) = CellMaxY(r)
    Next
    Return gridline
  End Function

  Public Function GridCentersX() As Double()
    Dim gridline() As Double
    Dim c As Integer
    ReDim gridline(Cols - 1)
    For c = 0 To Cols - 1
      gridline(c) = CellCenterX(c)
    Next
    Return gridline
  End Function

  Public Function GridCentersY() As Double()
    Dim gridline() As Double
    Dim r As Integer
    ReDim gridline(Rows - 1)
    For r = 0 To Rows - 1
      gridline(r) = CellCenterY(r)
    Next
    Return gridline
  End Function


  ''' <summary>
  ''' Adds to layer one polygon feature covering all parts of the grid whose values fall between
  ''' rangelo and rangeHi. The stream must be open, because the rows are read through
  ''' FindRowOrReadRow.
  ''' </summary>
  Public Function ContourBand(ByVal layer As Layer, ByVal rangeHi As Double, ByVal rangelo As Double) As Int32

    Dim ContourLevel As Int32 = 0

    ' Rows are skipped using the per-row ranges, so they are rebuilt if a write has cleared them.
    If _param Is Nothing Then ComputeGridRowParameters(False)

    ' Returns at once when the grid's value range cannot meet the requested band.
    If Not utilMath.RangeOverlaps(MinValue, MaxValue, rangelo, rangeHi) Then Return ContourLevel

    ' b and c denote the beginning and ending range of the fraction of the front / back edge of the cell that is contained
    ' within the contour range.
    Dim b(), c() As Single
    Dim v0() As Single
    Dim v1() As Single
    Dim v2() As Single
    Dim row As Int32
    Dim rr As Int32 = 0
    Dim SharedEdgesBin As New Stack(Of LinkedListNode(Of ContourEdge))
    Dim LLNBin As New Stack(Of LinkedListNode(Of ContourEdge))
    Dim BottomEdges() As LinkedListNode(Of ContourEdge)
    Dim EdgeInRange() As Boolean
    Dim TopRightEdges(,) As LinkedListNode(Of ContourEdge)
    Dim LLBin As New Stack(Of LinkedList(Of ContourEdge))
    Dim polygonsLL As New List(Of LinkedList(Of ContourEdge))
    Dim edgeList As LinkedList(Of ContourEdge)
    Dim ll As LinkedListNode(Of ContourEdge)
    Dim em As ContourEdge
    Dim ii As Int32
    Dim pnts() As PointM
    Dim poly As Polygon
    Dim RowRead() As RowReadStruct
    ' The nine samples of a cell: 0 bottom-left corner, 1 left midpoint, 2 top-left corner, 3 top
    ' midpoint, 4 top-right corner, 5 right midpoint, 6 bottom-right corner, 7 bottom midpoint, 8
    ' the cell value at the center.
    Dim values(8) As Single
    Dim r As Int32
    Dim cc As Int32
    Dim avg As Single
    Dim ri0 As Int32
    Dim ri1 As Int32
    Dim ri2 As Int32
    Dim hasData As Boolean
    Dim maxv As Single
    Dim minv As Single
    Dim iv As Int32
    Dim edgeIsHigher As Boolean
    Dim vl As Single
    Dim vh As Single
    Dim edgeIndex As Int32
    Dim bvi As LinkedListNode(Of ContourEdge)
    Dim nextNode As LinkedListNode(Of ContourEdge)
    Dim edgeL As LinkedList(Of ContourEdge)
    Dim edgeNode As LinkedListNode(Of ContourEdge)
    ' The 16 segments, given as their start and end sample indexes. Segments 0 to 7 run around the
    ' cell perimeter from sample i to the next sample; segments 8 to 15 are spokes from perimeter
    ' sample i to the center.
    Dim ConCoOccurencePairs(15, 1) As Int32
    Dim ic As Int32
    Dim j As Int32

    ConCoOccurencePairs(0, 0) = 0 : ConCoOccurencePairs(0, 1) = 1
    ConCoOccurencePairs(1, 0) = 1 : ConCoOccurencePairs(1, 1) = 2
    ConCoOccurencePairs(2, 0) = 2 : ConCoOccurencePairs(2, 1) = 3
    ConCoOccurencePairs(3, 0) = 3 : ConCoOccurencePairs(3, 1) = 4
    ConCoOccurencePairs(4, 0) = 4 : ConCoOccurencePairs(4, 1) = 5
    ConCoOccurencePairs(5, 0) = 5 : ConCoOccurencePairs(5, 1) = 6
    ConCoOccurencePairs(6, 0) = 6 : ConCoOccurencePairs(6, 1) = 7
    ConCoOccurencePairs(7, 0) = 7 : ConCoOccurencePairs(7, 1) = 0
    ConCoOccurencePairs(8, 0) = 0 : ConCoOccurencePairs(8, 1) = 8
    ConCoOccurencePairs(9, 0) = 1 : ConCoOccurencePairs(9, 1) = 8
    ConCoOccurencePairs(10, 0) = 2 : ConCoOccurencePairs(10, 1) = 8
    ConCoOccurencePairs(11, 0) = 3 : ConCoOccurencePairs(11, 1) = 8
    ConCoOccurencePairs(12, 0) = 4 : ConCoOccurencePairs(12, 1) = 8
    ConCoOccurencePairs(13, 0) = 5 : ConCoOccurencePairs(13, 1) = 8
    ConCoOccurencePairs(14, 0) = 6 : ConCoOccurencePairs(14, 1) = 8
    ConCoOccurencePairs(15, 0) = 7 : ConCoOccurencePairs(15, 1) = 8

    ' Triangle ic is bounded by perimeter segment ic, the spoke from the next perimeter sample,
    ' and the spoke from sample ic. For example, triangle 0 uses segments 0, 9 and 8, walked as
    ' sample 0 to 1, 1 to center, and center back to 0.
    Dim edgesConnected(7, 2) As Int32
    edgesConnected(0, 0) = 0 : edgesConnected(0, 1) = 9 : edgesConnected(0, 2) = 8
    edgesConnected(1, 0) = 1 : edgesConnected(1, 1) = 10 : edgesConnected(1, 2) = 9
    edgesConnected(2, 0) = 2 : edgesConnected(2, 1) = 11 : edgesConnected(2, 2) = 10
    edgesConnected(3, 0) = 3 : edgesConnected(3, 1) = 12 : edgesConnected(3, 2) = 11
    edgesConnected(4, 0) = 4 : edgesConnected(4, 1) = 13 : edgesConnected(4, 2) = 12
    edgesConnected(5, 0) = 5 : edgesConnected(5, 1) = 14 : edgesConnected(5, 2) = 13
    edgesConnected(6, 0) = 6 : edgesConnected(6, 1) = 15 : edgesConnected(6, 2) = 14
    edgesConnected(7, 0) = 7 : edgesConnected(7, 1) = 8 : edgesConnected(7, 2) = 15

    ' Per column, holds the list nodes of the previous row's bottom segments 7 and 6. These cover
    ' the same ground as this row's top segments 2 and 3, so the rings can be joined across rows.
    ReDim TopRightEdges(Cols, 1)
    ' Indexed by segment number, this holds the node of the current cell's ring that lies on each
    ' segment. A second node on the same segment means two rings touch there and must be merged.
    ReDim BottomEdges(15)
    ReDim EdgeInRange(15)
    ReDim b(15) ' These are for when the contour is in between the values.
    ReDim c(15)

    ' Create an array to read our grid values into
    ReDim RowRead(2)
    ' A three-slot cache of decoded rows, all starting with row -1, so the row above, the current
    ' row and the row below are each read from the file only once.
    For rr = 0 To 2
      RowRead(rr).row = -1
      ReDim RowRead(rr).Values(Cols - 1)
    Next
    '
    For row = 0 To Rows - 1
      ' The first and last rows use themselves in place of the missing neighbour row, so edge
      ' samples average with their own values.
      If row = 0 Then
        r = 0
      Else
        r = row - 1
      End If
      If row = Rows - 1 Then
        ri2 = Rows - 1
      Else
        ri2 = row + 1
      End If
      ' A row is contoured only if it has data and the band meets the combined range of the three
      ' rows that feed its samples.
      minv = utilMath.Min3(_param(r).MinValue, _param(row).MinValue, _param(ri2).MinValue)
      maxv = utilMath.Max3(_param(r).MaxValue, _param(row).MaxValue, _param(ri2).MaxValue)
      If _param(row).Count > 0 AndAlso utilMath.RangeOverlaps(minv, maxv, rangelo, rangeHi) Then
        ' No cell to the left of the first column passes shared segments along.
        BottomEdges(0) = Nothing
        BottomEdges(1) = Nothing


        ' ri2 first held the row number below; from here it holds that row's cache slot instead.
        ri0 = FindRowOrReadRow(Me, r, RowRead)
        ri1 = FindRowOrReadRow(Me, row, RowRead)
        ri2 = FindRowOrReadRow(Me, ri2, RowRead)

        v0 = RowRead(ri0).Values
        v1 = RowRead(ri1).Values
        v2 = RowRead(ri2).Values

        For cc = _param(row).StartCol To _param(row).EndCol
          ' Midpoints average two neighbouring cells and corners average four; NoDataValue inputs
          ' are left out of the averages.
          values(3) = AverageS(v0(cc), v1(cc))
          values(8) = v1(cc)
          values(7) = AverageS(v1(cc), v2(cc))
          ' In the first and last columns the missing side takes the center-column values, so
          ' those sides are flat.
          If cc = 0 Then
            values(2) = values(3)
            values(1) = values(8)
            values(0) = values(7)
          Else
            values(2) = AverageS(v0(cc - 1), v0(cc), v1(cc - 1), v1(cc))
            values(1) = AverageS(v1(cc - 1), v1(cc))
            values(0) = AverageS(v1(cc - 1), v1(cc), v2(cc - 1), v2(cc))
          End If
          If cc = Cols - 1 Then
            values(4) = values(3)
            values(5) = values(8)
            values(6) = values(7)
          Else
            values(4) = AverageS(v0(cc), v0(cc + 1), v1(cc), v1(cc + 1))
            values(5) = AverageS(v1(cc), v1(cc + 1))
            values(6) = AverageS(v1(cc), v1(cc + 1), v2(cc), v2(cc + 1))
          End If

          ' Range and data presence over all nine samples decide between a whole-cell fill, a
          ' partial split, or skipping the cell.
          maxv = Single.MinValue
          minv = Single.MaxValue
          hasData = False
          For iv = 0 To 8
            If values(iv) <> NoDataValue Then
              If values(iv) > maxv Then maxv = values(iv)
              If values(iv) < minv Then minv = values(iv)
              hasData = True
            End If
          Next
          ' Hand over the ring nodes left on the upper neighbour's bottom segments.
          BottomEdges(2) = TopRightEdges(cc, 0)
          BottomEdges(3) = TopRightEdges(cc, 1)
          If hasData Then
            ' Corner samples may hold data from neighbours, but a cell whose own value is
            ' NoDataValue is never filled.
            If values(8) = NoDataValue Then
              ' This cell doesn't exist so just continue with the next one'
              GoTo ContinueNextCell
            End If
            ' Every sample lies in the band, so the whole cell perimeter becomes one ring of eight
            ' full segments.
            If utilMath.RangeContains(minv, maxv, rangelo, rangeHi) Then
              ' All points in the cell are inside the range of interest.                
              If LLBin.Count <> 0 Then
                edgeList = LLBin.Pop
              Else
                edgeList = New LinkedList(Of ContourEdge)
                polygonsLL.Add(edgeList)
              End If
              For ii = 0 To 7
                em.Assign(row, cc, ii, 0, ii, 1)
                If LLNBin.Count <> 0 Then
                  ll = LLNBin.Pop
                  ll.Value = em
                Else
                  ll = New LinkedListNode(Of ContourEdge)(em)
                End If
                edgeList.AddLast(ll)
                ' A segment already claimed by the left or upper neighbour is queued as a pair,
                ' and the merge removes both copies and joins the two rings.
                If Not BottomEdges(ii) Is Nothing Then
                  SharedEdgesBin.Push(BottomEdges(ii))
                  SharedEdgesBin.Push(ll)
                End If
                BottomEdges(ii) = ll
              Next
              ' Merging right away keeps each ring closed before the next cell adds to it.
              ContourBandMergePolygons(SharedEdgesBin, polygonsLL, LLBin, LLNBin)
            ElseIf utilMath.RangeOverlaps(minv, maxv, rangelo, rangeHi) Then
              ' Only part of the cell is within the range.  So, take the subcells and compute
              ' the locations of the edges if they overlap.
              For ic = 0 To 15
                ' For each segment, find its low and high sample values and whether the value
                ' rises from the start sample to the end sample.
                If values(ConCoOccurencePairs(ic, 0)) <= values(ConCoOccurencePairs(ic, 1)) Then
                  edgeIsHigher = True
                  vl = values(ConCoOccurencePairs(ic, 0))
                  vh = values(ConCoOccurencePairs(ic, 1))
                Else
                  edgeIsHigher = False
                  vl = values(ConCoOccurencePairs(ic, 1))
                  vh = values(ConCoOccurencePairs(ic, 0))
                End If
                ' The segment lies wholly outside the band, wholly inside it, or crosses a band
                ' limit.
                If vh < rangelo OrElse vl > rangeHi Then
                  EdgeInRange(ic) = False
                ElseIf vl >= rangelo And vh <= rangeHi Then
                  EdgeInRange(ic) = True
                  b(ic) = 0
                  c(ic) = 1
                Else
                  EdgeInRange(ic) = True
                  ' This is actual interpolation, figuring out how much each edge intersects
                  ' the contour range.
                  avg = vh - vl
                  If edgeIsHigher Then
                    If rangelo <= vl Then b(ic) = 0 Else b(ic) = (rangelo - vl) / avg
                    If rangeHi >= vh Then
                      c(ic) = 1
                    Else
                      c(ic) = (rangeHi - vl) / avg
                      ' An end fraction of exactly 1 is pulled just below 1, so the loop below
                      ' still treats the piece as stopping short and adds its closing link.
                      If c(ic) = 1 Then c(ic) = utilMath.OneLessEpsilon ' This is the case when the value is within machine precision of the rangeHi.
                    End If
                  Else
                    ' Here the value falls along the segment. For example, going from 20 to 10
                    ' with a band of 12 to 15 gives b = (20-15)/10 = 0.5 and c = (20-12)/10 = 0.8.
                    If rangeHi >= vh Then b(ic) = 0 Else b(ic) = (vh - rangeHi) / avg
                    If rangelo <= vl Then
                      c(ic) = 1
                    Else
                      c(ic) = (vh - rangelo) / avg
                      If c(ic) = 1 Then c(ic) = utilMath.OneLessEpsilon ' This is the case when the value is within machine precision of the rangeHi.
                    End If
                  End If

                End If
              Next
              ' Each triangle touching the band gets its own ring, made from the in-range parts of
              ' its three segments in walking order.
              For ic = 0 To 7
                ' Add the edges of the subcell that intersect the contour range.
                If EdgeInRange(edgesConnected(ic, 0)) _
                OrElse EdgeInRange(edgesConnected(ic, 1)) _
                OrElse EdgeInRange(edgesConnected(ic, 2)) Then

                  If LLBin.Count <> 0 Then
                    edgeL = LLBin.Pop
                  Else
                    edgeL = New LinkedList(Of ContourEdge)
                    polygonsLL.Add(edgeL)
                  End If

                  For j = 0 To 2
                    edgeIndex = edgesConnected(ic, j)

                    If EdgeInRange(edgeIndex) Then
                      ' The third segment, the spoke back from the center, is walked against its
                      ' stored direction, so its start and end fractions are swapped.
                      If j = 2 Then
                        em.Assign(row, cc, edgeIndex, c(edgeIndex), edgeIndex, b(edgeIndex))
                      Else
                        em.Assign(row, cc, edgeIndex, b(edgeIndex), edgeIndex, c(edgeIndex))
                      End If
                      If LLNBin.Count <> 0 Then
                        edgeNode = LLNBin.Pop
                        edgeNode.Value = em
                      Else
                        edgeNode = New LinkedListNode(Of ContourEdge)(em)
                      End If
                      edgeL.AddLast(edgeNode)
                      ' The first triangle to use a segment records its node; the next one queues
                      ' the pair, so spokes shared by neighbouring triangles and perimeter
                      ' segments shared with neighbour cells merge.
                      If BottomEdges(edgeIndex) Is Nothing Then
                        BottomEdges(edgeIndex) = edgeNode
                      Else
                        SharedEdgesBin.Push(BottomEdges(edgeIndex))
                        SharedEdgesBin.Push(edgeNode)
                      End If
                    End If
                  Next

                  ' Wherever a piece ends before its segment's end, a link is inserted from that
                  ' point to the start of the next piece (wrapping to the first), closing the ring
                  ' along the band boundary. The extra step skips the inserted node. Repeated
                  ' points are dropped later by ContourAddNewPt.
                  bvi = edgeL.First
                  While Not bvi Is Nothing
                    nextNode = bvi.Next
                    If nextNode Is Nothing Then nextNode = edgeL.First
                    If bvi.Value.b.fraction < 1 Then
                      em.Assign(row, cc, bvi.Value.b.edge, bvi.Value.b.fraction, nextNode.Value.a.edge, nextNode.Value.a.fraction)
                      edgeL.AddAfter(bvi, em)
                      bvi = bvi.Next
                    End If
                    bvi = bvi.Next
                  End While

                  ContourBandMergePolygons(SharedEdgesBin, polygonsLL, LLBin, LLNBin)
                End If
              Next
            End If
          End If

ContinueNextCell:
          ' Pass this cell's bottom segments to the cell below, and its right segments 5 and 4 on
          ' to the next cell as its left segments 0 and 1.
          TopRightEdges(cc, 0) = BottomEdges(7)
          TopRightEdges(cc, 1) = BottomEdges(6)
          BottomEdges(0) = BottomEdges(5)
          BottomEdges(1) = BottomEdges(4)
          ' Everything else is cleared, so no node from this cell is mistaken for a neighbour's
          ' segment.
          For ii = 4 To 15
            BottomEdges(ii) = Nothing
          Next
        Next ' For cc = _param(row).StartCol To _param(row).EndCol
        ' Columns outside this row's data span pass nothing down to the next row.
        For cc = 0 To _param(row).StartCol - 1
          TopRightEdges(cc, 0) = Nothing
          TopRightEdges(cc, 1) = Nothing
        Next

        For cc = _param(row).EndCol + 1 To Cols - 1
          TopRightEdges(cc, 0) = Nothing
          TopRightEdges(cc, 1) = Nothing
        Next
      Else
        ' A skipped row leaves nothing for the row below to join.
        For cc = 0 To Cols - 1
          TopRightEdges(cc, 0) = Nothing
          TopRightEdges(cc, 1) = Nothing
        Next
      End If
    Next ' For row = 0 To Rows - 1

    ' Once the linked lists are all built, put them all into polygons.
    Dim polygonPtCount As Int32
    Dim polys As New List(Of Polygon)
    ReDim pnts(0)
    ' Each ring is turned into points by taking both ends of every edge in order; a list emptied
    ' by merging adds nothing.
    For Each edgeList In polygonsLL
      polygonPtCount = 0
      ' The point buffer only grows, and twice the edge count is the most points a ring can give.
      If (edgeList.Count * 2) > pnts.Count Then ReDim pnts(edgeList.Count * 2 - 1)
      For Each em In edgeList
        ContourAddNewPt(em.a.CreatePt(Me), polygonPtCount, pnts)
        ContourAddNewPt(em.b.CreatePt(Me), polygonPtCount, pnts)
      Next
      ' Rings with fewer than three distinct consecutive points cannot form an area and are
      ' dropped.
      If polygonPtCount > 2 Then
        poly = New Polygon(0, polygonPtCount, pnts)
        polys.Add(poly)
      End If
    Next

    ' All rings go into a single multi-part feature row.
    If polys.Count Then layer.AddFeatureRow(New Polygons(polys))

    ' ContourLevel is never changed, so every path returns 0.
    Return ContourLevel
  End Function


  ''' <summary>
  ''' Takes node pairs from SharedEdgesBin and removes both nodes of each pair. If they sit in two
  ''' rings, the rings are joined into one; if they sit in the same ring, the ring is split in two,
  ''' unless the pair are neighbours, in which case both are simply dropped.
  ''' </summary>
  Private Sub ContourBandMergePolygons(ByVal SharedEdgesBin As Stack(Of LinkedListNode(Of ContourEdge)), _
                                       ByVal polygonsLL As List(Of LinkedList(Of ContourEdge)), _
                                       ByVal LLBin As Stack(Of LinkedList(Of ContourEdge)), _
                                       ByVal LLNBin As Stack(Of LinkedListNode(Of ContourEdge)))
    While SharedEdgesBin.Count
      ' Done with the edges
      Dim node As LinkedListNode(Of ContourEdge)
      Dim node2 As LinkedListNode(Of ContourEdge)
      Dim list1 As LinkedList(Of ContourEdge)
      Dim list2 As LinkedList(Of ContourEdge)
      Dim nextNode As LinkedListNode(Of ContourEdge)
      Dim bvi As LinkedListNode(Of ContourEdge)
      Dim b As LinkedListNode(Of ContourEdge)


      ' Pairs are pushed older then newer, so the newer node pops first.
      node = SharedEdgesBin.Pop
      node2 = SharedEdgesBin.Pop
      list1 = node.List
      list2 = node2.List
      ' Two rings are joined by moving the smaller ring's nodes into the larger one. The nodes
      ' after the shared node are moved first, then those before it, all inserted just ahead of
      ' its partner, so the joined ring follows both rings' order and bridges where the shared
      ' segment was.
      If list1 IsNot list2 Then
        ' node and node2 are on different lists
        If list1.Count < list2.Count Then
          ' We move the linkedlist entries of node into node2
          ' we move them "before node2"
          nextNode = node.Next
          While Not nextNode Is Nothing
            b = nextNode
            nextNode = nextNode.Next
            list1.Remove(b)
            list2.AddBefore(node2, b)
          End While
          bvi = list1.First
          While bvi IsNot node
            b = bvi
            bvi = bvi.Next
            list1.Remove(b)
            list2.AddBefore(node2, b)
          End While

        Else
          ' We move the edges of node2 into node
          nextNode = node2.Next
          While Not nextNode Is Nothing
            b = nextNode
            nextNode = nextNode.Next
            list2.Remove(b)
            list1.AddBefore(node, b)
          End While
          bvi = list2.First
          While bvi IsNot node2
            b = bvi
            bvi = bvi.Next
            list2.Remove(b)
            list1.AddBefore(node, b)
          End While
        End If
        ' The shared segment itself disappears from the joined ring; both nodes and any emptied
        ' list are kept for reuse.
        list1.Remove(node)
        list2.Remove(node2)
        LLNBin.Push(node)
        LLNBin.Push(node2)
        If list1.Count = 0 Then LLBin.Push(list1)
        If list2.Count = 0 Then LLBin.Push(list2)

      Else
        ' We're working with the same list.
        Dim NextNext As LinkedListNode(Of ContourEdge) = node.Next
        ' Neighbours are found cyclically, because rings wrap from Last back to First.
        If NextNext Is Nothing Then NextNext = list1.First
        Dim PrevNode As LinkedListNode(Of ContourEdge) = node.Previous
        If PrevNode Is Nothing Then PrevNode = list1.Last
        ' Adjacent copies of the same segment cancel out with no split.
        If (NextNext Is node2) OrElse (PrevNode Is node2) Then
          ' The shared edges are next to each other, so we can just remove them.
          list1.Remove(node)
          list2.Remove(node2)
          LLNBin.Push(node)
          LLNBin.Push(node2)
          If list1.Count = 0 Then LLBin.Push(list1)

        Else
          Dim list3 As LinkedList(Of ContourEdge)
          If LLBin.Count <> 0 Then
            list3 = LLBin.Pop
          Else
            list3 = New LinkedList(Of ContourEdge)
            polygonsLL.Add(list3)
          End If
          ' Move edges between node and node2 into list3
          Dim count1 As Int32 = list1.Count \ 2
          ' Counts steps from after node toward node2, stopping past half the ring, so the shorter
          ' arc between the two nodes is moved into the new list.
          Dim count2 As Int32 = 0
          Dim i As LinkedListNode(Of ContourEdge) = NextNext
          While Not (i Is node2 Or count2 > count1)
            count2 += 1
            i = i.Next
            If i Is Nothing Then i = list1.First
          End While
          ' The arc of nodes strictly between node and node2, on whichever side is shorter,
          ' becomes the new ring; what remains stays in list1 as the other ring.
          If count2 < count1 Then
            ' Move from node to node2
            Dim ni As LinkedListNode(Of ContourEdge) = NextNext
            While ni IsNot node2
              NextNext = ni.Next
              If NextNext Is Nothing Then NextNext = list1.First
              list1.Remove(ni)
              list3.AddLast(ni)
              ni = NextNext
            End While
          Else
            ' Move from node2 to node
            Dim ni As LinkedListNode(Of ContourEdge)
            Dim nextNode2 As LinkedListNode(Of ContourEdge) = node2.Next
            If nextNode2 Is Nothing Then nextNode2 = list2.First
            ni = nextNode2
            While ni IsNot node
              nextNode2 = ni.Next
              If nextNode2 Is Nothing Then nextNode2 = list2.First
              list2.Remove(ni)
              list3.AddLast(ni)
              ni = nextNode2
            End While
          End If

          ' Both shared nodes are removed from whichever ring now holds them.
          node.List.Remove(node)
          node2.List.Remove(node2)
          LLNBin.Push(node)
          LLNBin.Push(node2)
        End If

      End If
    End While
  End Sub

  ''' <summary>
  ''' Appends newpt unless it matches the last point in X and Y, so touching edge ends do not repeat
  ''' vertices. pt must have room for one more point.
  ''' </summary>
  Private Sub ContourAddNewPt(ByVal newpt As PointM, ByRef count As Int32, ByVal pt() As PointM)
    If count = 0 Then
      pt(0) = newpt
      count += 1
    ElseIf pt(count - 1).EqualXY(newpt) Then
    Else
      pt(count) = newpt
      count += 1
    End If
  End Sub


  ''' <summary>
  ''' Returns the cache slot that holds row, reading it if needed into the slot with the lowest row
  ''' number. Rows are asked for in increasing order, so that slot is the one no longer needed;
  ''' unused slots hold -1 and fill first.
  ''' </summary>
  Private Function FindRowOrReadRow(ByVal gs As SourceGrid, ByVal row As Int32, ByVal RowRead() As RowReadStruct) As Int32

    If RowRead(0).row = row Then Return 0
    If RowRead(1).row = row Then Return 1
    If RowRead(2).row = row Then Return 2

    ' Ties keep the lower slot number.
    Dim lowrr As Int32 = 0
    If RowRead(1).row < RowRead(lowrr).row Then lowrr = 1
    If RowRead(2).row < RowRead(lowrr).row Then lowrr = 2
    gs.ReadRow(row, RowRead(lowrr).Values)
    RowRead(lowrr).row = row

    Return lowrr
  End Function

  ''' <summary>
  ''' Mean of the values that are not NoDataValue; for example 2 and 4 give 3, and 4 with
  ''' NoDataValue gives 4. Equal inputs return at once, which also returns NoDataValue when both are
  ''' missing.
  ''' </summary>
  Private Function AverageS(ByVal v1 As Single, ByVal v2 As Single) As Single
    If v1 = v2 Then Return v1
    If v1 = NoDataValue Then Return v2
    If v2 = NoDataValue Then Return v1
    Return (v1 + v2) * 0.5
  End Function

  ''' <summary>
  ''' Returns NoDataValue only when all three inputs are missing.
  ''' </summary>
  Private Function AverageS(ByVal v1 As Single, ByVal v2 As Single, ByVal v3 As Single) As Single
    If v1 = v2 AndAlso v2 = v3 Then Return v1
    Dim avg As Single = 0
    Dim count As Int32 = 0
    If v1 <> NoDataValue Then
      avg += v1
      count += 1
    End If
    If v2 <> NoDataValue Then
      avg += v2
      count += 1
    End If
    If v3 <> NoDataValue Then
      avg += v3
      count += 1
    End If
    If count = 0 Then Return NoDataValue
    Return avg / count
  End Function

  ''' <summary>
  ''' For example, 2, 4, NoDataValue and 6 average to 4 over the three valid values.
  ''' </summary>
  Private Function AverageS(ByVal v1 As Single, ByVal v2 As Single, ByVal v3 As Single, ByVal v4 As Single) As Single
    If v1 = v2 AndAlso v2 = v3 AndAlso v3 = v4 Then Return v1
    Dim avg As Single = 0
    Dim count As Int32 = 0
    If v1 <> NoDataValue Then
      avg += v1
      count += 1
    End If
    If v2 <> NoDataValue Then
      avg += v2
      count += 1
    End If
    If v3 <> NoDataValue Then
      avg += v3
      count += 1
    End If
    If v4 <> NoDataValue Then
      avg += v4
      count += 1
    End If
    If count = 0 Then Return NoDataValue
    Return avg / count
  End Function


  ''' <summary>
  ''' A position on one of the 16 cell segments, given as a fraction of half a cell from that
  ''' segment's start sample.
  ''' </summary>
  Private Structure ContourPoint
    Public row As Int32
    Public col As Int32
    Public edge As Int32
    Public fraction As Single

    Public Sub Assign(ByVal r As Int32, ByVal c As Int32, ByVal e As Int32, ByVal frac As Double)
      row = r
      col = c
      edge = e
      fraction = CSng(frac)
    End Sub

    ''' <summary>
    ''' Turns the segment and fraction into map coordinates, with Z and M left as NaN. For example,
    ''' segment 3 at fraction 0.5 lies on the top edge, a quarter cell right of the center.
    ''' </summary>
    Public Function CreatePt(ByVal gs As SourceGrid) As PointM
      Dim newPt As PointM
      Dim halfCell As Double = gs.CellSize * 0.5
      newPt.Z = Double.NaN
      newPt.M = Double.NaN
      Select Case edge
        Case 0
          newPt.X = gs.CellMinX(col)
          newPt.Y = gs.CellMinY(row) + fraction * halfCell
        Case 1
          newPt.X = gs.CellMinX(col)
          newPt.Y = gs.CellCenterY(row) + fraction * halfCell
        Case 2
          newPt.X = gs.CellMinX(col) + fraction * halfCell
          newPt.Y = gs.CellMaxY(row)
        Case 3
          newPt.X = gs.CellCenterX(col) + fraction * halfCell
          newPt.Y = gs.CellMaxY(row)
        Case 4
          newPt.X = gs.CellMaxX(col)
          newPt.Y = gs.CellMaxY(row) - fraction * halfCell
        Case 5
          newPt.X = gs.CellMaxX(col)
          newPt.Y = gs.CellCenterY(row) - fraction * halfCell
        Case 6
          newPt.X = gs.CellMaxX(col) - fraction * halfCell
          newPt.Y = gs.CellMinY(row)
        Case 7
          newPt.X = gs.CellCenterX(col) - fraction * halfCell
          newPt.Y = gs.CellMinY(row)
        ' Segments 8 to 15 run from a perimeter sample toward the center, so both coordinates move
        ' by the fraction of half a cell, diagonally for corner spokes.
        Case 8
          newPt.X = gs.CellMinX(col) + fraction * halfCell
          newPt.Y = gs.CellMinY(row) + fraction * halfCell
        Case 9
          newPt.X = gs.CellMinX(col) + fraction * halfCell
          newPt.Y = gs.CellCenterY(row)
        Case 10
          newPt.X = gs.CellMinX(col) + fraction * halfCell
          newPt.Y = gs.CellMaxY(row) - fraction * halfCell
        Case 11
          newPt.X = gs.CellCenterX(col)
          newPt.Y = gs.CellMaxY(row) - fraction * halfCell
        Case 12
          newPt.X = gs.CellMaxX(col) - fraction * halfCell
          newPt.Y = gs.CellMaxY(row) - fraction * halfCell
        Case 13
          newPt.X = gs.CellMaxX(col) - fraction * halfCell
          newPt.Y = gs.CellCenterY(row)
        Case 14
          newPt.X = gs.CellMaxX(col) - fraction * halfCell
          newPt.Y = gs.CellMinY(row) + fraction * halfCell
        Case 15
          newPt.X = gs.CellCenterX(col)
          newPt.Y = gs.CellMinY(row) + fraction * halfCell
      End Select
      Return newPt
    End Function
  End Structure

  ''' <summary>
  ''' One piece of a ring from point a to point b; both points always belong to the same cell.
  ''' </summary>
  Private Structure ContourEdge
    Public a As ContourPoint
    Public b As ContourPoint

    Public Sub Assign(ByVal r As Int32, ByVal c As Int32, ByVal aedge As Int32, ByVal afraction As Double, ByVal bedge As Int32, ByVal bfraction As Double)
      a.Assign(r, c, aedge, afraction)
      b.Assign(r, c, bedge, bfraction)
    End Sub
  End Structure


#Region "  ISource Implementation "
  ''' <summary>
  ''' Unprocessed rows use sentinels: StartCol Int32.MaxValue, EndCol Int32.MinValue, and inverted
  ''' minimum and maximum values.
  ''' </summary>
  Public Structure RowParameters
    Public Processed As Boolean  ' True if start, end, count are computed
    Public Count As Int32        ' Number of non-no-data values
    Public StartCol As Int32     ' First col with data values
    Public EndCol As Int32       ' Last col with data values
    Public MaxValue As Single    ' Row maximum value
    Public MinValue As Single    ' Row minimum value
  End Structure

  Public Function Name() As String Implements ISource.Name
    Name = "Grid"
  End Function

  Public Function Description() As String Implements ISource.Description
    ' Shows the source type with the file path.
    Description = Name() & " [" & Filename & "]"
  End Function

  ''' <summary>
  ''' Holds Nothing until a file has been loaded.
  ''' </summary>
  Public Function Extent() As Extent Implements ISource.Extent
    Extent = _extent
  End Function

  ''' <summary>
  ''' Reads the Filename attribute and loads the grid at once.
  ''' </summary>
  Public Sub XMLLoad(ByVal sourceElement As XmlElement) Implements ISource.XMLLoad
    Filename = utilXML.StringAttribute(sourceElement, "Filename")
    LoadFile()
  End Sub

  ''' <summary>
  ''' Only the path is stored; the header and data stay in their files.
  ''' </summary>
  Public Sub XMLSave(ByVal sourceElement As XmlElement) Implements ISource.XMLSave
    sourceElement.SetAttribute("Filename", Filename)
  End Sub

  Public Function XMLSaveSource() As Boolean Implements ISource.XMLSaveSource
    Return True
  End Function

  ''' <summary>
  ''' A cached decoded row and its row number, with -1 meaning empty.
  ''' </summary>
  Private Structure RowReadStruct
    Public row As Int32
    Public Values() As Single
  End Structure

  ''' <summary>
  ''' Adds a Grid feature built on this source only when the data file was found at load time.
  ''' </summary>
  Public Function ImportFeatures(ByVal layer As Layer, ByVal sourceID As Int32) As Int32 Implements ISource.ImportFeatures
    If Exists Then
      Dim feat As New Grid(Me)
      layer.AddFeatureRow(feat, sourceID, -1)
    End If
  End Function

#End Region


End Class
