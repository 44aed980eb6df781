Imports H5Assist

''' <summary>
''' Streams a 1D or 2D dataset forward only and keeps one block of rows in memory. Each ReadRow
''' returns the current row and advances; there is no seek or rewind.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class HDFBufferedReader(Of T)
    Implements IDisposable

    Private _hr As H5Reader
    Private _datasetName As String
    Private _bufferRow As Integer
    Private _bufferRows As Integer
    Private _rowsRead As Integer
    Private _rows As Integer
    Private _cols As Integer
    Private _buffer1D As T()
    Private _buffer2D As T(,)

    Public Sub New(ByVal hr As H5Reader, ByVal datasetName As String)
        _hr = hr
        _datasetName = datasetName

        Dim nDims As Integer = hr.GetDatasetNDims(datasetName)
        Dim d As Int64() = hr.GetDatasetDimensions(datasetName)
        ' A 1D dataset is read as a single column into _buffer1D. For any other rank, only the
        ' first two dimensions are used.
        If nDims = 1 Then
            _rows = d(0)
            _cols = 1
        Else
            _rows = d(0)
            _cols = d(1)
        End If
        ' An empty dataset allocates no buffer and reads nothing, so ReadRow must not be called
        ' when Rows or Cols is zero.
        If _rows > 0 And _cols > 0 Then
            ' Each type gets about 64 KB of elements: 8192 x 8 bytes, or 16384 x 4 bytes. Any
            ' other type gets 8192 elements.
            If GetType(T) Is GetType(Double) Then
                _bufferRows = 8192
            ElseIf GetType(T) Is GetType(Single) Then
                _bufferRows = 16384
            ElseIf GetType(T) Is GetType(Int32) Then
                _bufferRows = 16384
            Else
                _bufferRows = 8192
            End If
            ' The element budget is shared across the columns. For example, Double with 3 columns
            ' gives 8192 \ 3 = 2730 rows per block. A block always holds at least one row.
            _bufferRows = _bufferRows \ _cols
            If _bufferRows < 1 Then _bufferRows = 1
            Dim chunks As Int64() = hr.GetChunkSize(datasetName)
            ' A block never spans more rows than one chunk along the first dimension, and never
            ' more rows than the dataset holds.
            If chunks.Count > 0 AndAlso _bufferRows > chunks(0) Then _bufferRows = chunks(0)
            If _bufferRows > _rows Then _bufferRows = _rows
            If nDims = 1 Then
                _buffer1D = Array.CreateInstance(GetType(T), _bufferRows)
            Else
                _buffer2D = Array.CreateInstance(GetType(T), _bufferRows, _cols)
            End If

            _rowsRead = 0
            ' The first block is loaded here so that the first ReadRow can index the buffer
            ' directly.
            FillBuffer()
        End If
    End Sub

    ''' <summary>
    ''' Gets the number of rows in the buffered dataset
    ''' </summary>
    Public ReadOnly Property Rows() As Integer
        Get
            Return _rows
        End Get
    End Property
    ''' <summary>
    ''' Gets the number of columns in the buffered dataset
    ''' </summary>
    Public ReadOnly Property Cols() As Integer
        Get
            Return _cols
        End Get
    End Property
    ''' <summary>
    ''' Gets the underlying HDF Reader being used to buffer the dataset.
    ''' </summary>
    Public ReadOnly Property hr() As H5Reader
        Get
            Return _hr
        End Get
    End Property
    ''' <summary>
    ''' Gets the name of the dataset for which this buffer holds values
    ''' </summary>
    Public ReadOnly Property DatasetName() As String
        Get
            Return _datasetName
        End Get
    End Property

#Region "1D Read Overloads"
    ''' <summary>
    ''' Reads the next row reference in the buffer sequentially from position 0 to Rows() - 1.
    ''' </summary>
    Public Sub ReadRow(ByRef col0 As T)
        ' Callers must stop after Rows calls, because nothing is refilled once every row has been
        ' read.
        If _buffer1D IsNot Nothing Then
            col0 = _buffer1D(_bufferRow)
        Else
            col0 = _buffer2D(_bufferRow, 0)
        End If
        ReloadBufferIfNecessary()
    End Sub
#End Region

#Region "2D Read Overloads"
    ''' <summary>
    ''' Reads the next row reference in the buffer sequentially from position 0 to Rows() - 1.
    ''' </summary>
    Public Sub ReadRow(ByRef col0 As T, ByRef col1 As T)
        ' These overloads index _buffer2D directly, so the dataset must be 2D with at least as
        ' many columns as there are arguments.
        col0 = _buffer2D(_bufferRow, 0)
        col1 = _buffer2D(_bufferRow, 1)
        ReloadBufferIfNecessary()
    End Sub
    ''' <summary>
    ''' Reads the next row reference in the buffer sequentially from position 0 to Rows() - 1.
    ''' </summary>
    Public Sub ReadRow(ByRef col0 As T, ByRef col1 As T, ByRef col2 As T)
        col0 = _buffer2D(_bufferRow, 0)
        col1 = _buffer2D(_bufferRow, 1)
        col2 = _buffer2D(_bufferRow, 2)
        ReloadBufferIfNecessary()
    End Sub
    ''' <summary>
    ''' Reads the next row reference in the buffer sequentially from position 0 to Rows() - 1.
    ''' </summary>
    Public Sub ReadRow(ByRef col0 As T, ByRef col1 As T, ByRef col2 As T, ByRef col3 As T)
        col0 = _buffer2D(_bufferRow, 0)
        col1 = _buffer2D(_bufferRow, 1)
        col2 = _buffer2D(_bufferRow, 2)
        col3 = _buffer2D(_bufferRow, 3)
        ReloadBufferIfNecessary()
    End Sub
    ''' <summary>
    ''' Reads the next row reference in the buffer sequentially from position 0 to Rows() - 1.
    ''' </summary>
    Public Sub ReadRow(ByRef col0 As T, ByRef col1 As T, ByRef col2 As T, ByRef col3 As T, ByRef col4 As T)
        col0 = _buffer2D(_bufferRow, 0)
        col1 = _buffer2D(_bufferRow, 1)
        col2 = _buffer2D(_bufferRow, 2)
        col3 = _buffer2D(_bufferRow, 3)
        col4 = _buffer2D(_bufferRow, 4)
        ReloadBufferIfNecessary()
    End Sub
    ''' <summary>
    ''' Reads the next row reference in the buffer sequentially from position 0 to Rows() - 1.
    ''' </summary>
    Public Sub ReadRow(ByRef col0 As T, ByRef col1 As T, ByRef col2 As T, ByRef col3 As T, ByRef col4 As T, ByRef col5 As T)
        col0 = _buffer2D(_bufferRow, 0)
        col1 = _buffer2D(_bufferRow, 1)
        col2 = _buffer2D(_bufferRow, 2)
        col3 = _buffer2D(_bufferRow, 3)
        col4 = _buffer2D(_bufferRow, 4)
        col5 = _buffer2D(_bufferRow, 5)
        ReloadBufferIfNecessary()
    End Sub
#End Region

#Region "Array Read Overload"
    ''' <summary>
    ''' Reads the next row reference in the buffer sequentially from position 0 to Rows() - 1.
    ''' </summary>
    ''' <param name="cols">reference variables to recieve array of column values</param>
    Public Sub ReadRow(cols As T())

        If _buffer1D IsNot Nothing Then
            cols(0) = _buffer1D(_bufferRow)
        Else
            ' A shorter array receives the first n columns. A longer array keeps its extra entries
            ' unchanged.
            Dim n As Integer = Math.Min(cols.Count, _cols)
            ' BlockCopy counts in bytes, and for Double, Single and Int32 this size matches the
            ' managed element size.
            Dim elementSize As Integer = System.Runtime.InteropServices.Marshal.SizeOf(GetType(T))

            ' A rectangular array is stored row by row, so row r starts at byte r * Cols * size.
            ' For example, Single with 4 columns puts row 10 at byte 160. BlockCopy accepts only
            ' arrays of primitive elements.
            Buffer.BlockCopy(_buffer2D, _bufferRow * _cols * elementSize, cols, 0, n * elementSize)

        End If

        ReloadBufferIfNecessary()

    End Sub
#End Region

    Private Sub FillBuffer()
        Dim rowsLeftToRead As Integer
        ' The last block may be short. For example, 10000 rows in blocks of 2730 ends with a read
        ' of 1810 rows. Entries past that keep old values but are never reached, because reading
        ' stops at Rows.
        If _rowsRead + _bufferRows > _rows Then
            rowsLeftToRead = _rows - _rowsRead
        Else
            rowsLeftToRead = _bufferRows
        End If

        ' Any nonzero count converts to True.
        If rowsLeftToRead Then
            If _buffer1D IsNot Nothing Then
                _hr.ReadElements(_datasetName, _rowsRead, rowsLeftToRead, _buffer1D)
            Else
                _hr.ReadRows(_datasetName, _rowsRead, rowsLeftToRead, _buffer2D)
            End If
        End If
        _bufferRow = 0
    End Sub


    ''' <summary>
    ''' The refill happens right after the last row of a block is consumed, so the next call finds
    ''' fresh data at index 0.
    ''' </summary>
    Private Sub ReloadBufferIfNecessary()
        _bufferRow += 1
        _rowsRead += 1
        If _bufferRow = _bufferRows Then
            If _rowsRead < _rows Then
                'Reload buffer
                FillBuffer()
            End If
        End If
    End Sub

    ''' <summary>
    ''' This only drops references. The H5Reader is not closed here and stays owned by the caller.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        _hr = Nothing
        _buffer1D = Nothing
        _buffer2D = Nothing
    End Sub

End Class

''' <summary>
''' Buffers an HDF Dataset for faster access
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class HDFBufferedStringReader
    Implements IDisposable

    Private _hr As H5Reader
    Private _datasetName As String
    Private _bufferRow As Integer
    Private _bufferRows As Integer
    Private _rowsRead As Integer
    Private _rows As Integer
    Private _buffer1D As String()

    Public Sub New(ByVal hr As H5Reader, ByVal datasetName As String)
        _hr = hr
        _datasetName = datasetName
        Dim nDims As Integer = hr.GetDatasetNDims(datasetName)
        ' Only 1D string datasets are accepted; any other rank throws before anything is read.
        If Not (nDims = 1) Then
            Throw New Exception("Error reading string column from file: '" & hr.Filename & "' only one dimension string columns can be read (dataset name ='" & datasetName & "')")
        End If
        Dim d As Int64() = hr.GetDatasetDimensions(datasetName)
        _rows = d(0)

        ' Block height follows the chunk height, or 1024 rows when the dataset reports no
        ' chunking.
        Dim chunks As Int64() = hr.GetChunkSize(datasetName)
        If chunks.Count > 0 Then
            _bufferRows = chunks(0)
        Else
            _bufferRows = 1024
        End If
        If _bufferRows > _rows Then _bufferRows = _rows
        ' With zero rows, _bufferRows is 0 and this gives an empty array, so FillBuffer reads
        ' nothing.
        ReDim _buffer1D(_bufferRows - 1)

        _rowsRead = 0
        FillBuffer()
    End Sub

    ''' <summary>
    ''' Gets the number of rows in the buffered dataset
    ''' </summary>
    Public ReadOnly Property Rows() As Integer
        Get
            Return _rows
        End Get
    End Property

#Region "String Read Overload"
    ''' <summary>
    ''' Reads the next row reference in the buffer sequentially from position 0 to Rows() - 1.
    ''' </summary>
    ''' <param name="elem">The element to set the buffer value to.</param>
    Public Sub ReadRow(ByRef elem As String)
        ' Trim strips leading and trailing spaces, and it returns an empty string for Nothing.
        elem = Trim(_buffer1D(_bufferRow))
        ReloadBufferIfNecessary()
    End Sub
#End Region

    Private Sub FillBuffer()
        Dim rowsLeftToRead As Integer
        If _rowsRead + _bufferRows > _rows Then
            rowsLeftToRead = _rows - _rowsRead
        Else
            rowsLeftToRead = _bufferRows
        End If

        If rowsLeftToRead > 0 Then
            _hr.ReadStringElements(_datasetName, _rowsRead, rowsLeftToRead, _buffer1D)
        End If
        _bufferRow = 0
    End Sub


    Private Sub ReloadBufferIfNecessary()
        _bufferRow += 1
        _rowsRead += 1
        If _bufferRow = _bufferRows Then
            If _rowsRead < _rows Then
                'Reload buffer
                FillBuffer()
            End If
        End If
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        _hr = Nothing
        _buffer1D = Nothing
    End Sub

End Class
