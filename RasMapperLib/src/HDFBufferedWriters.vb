Imports H5Assist

''' <summary>
''' Buffered HDF Writer class compatible with Strings for Column Labels
''' </summary>
Public Class HDFBufferedStringWriter
    Implements IDisposable

    ''' <summary>
    ''' Strings go into an extendible 1D dataset in blocks of about 64 KB. Rows reach the file only
    ''' when a block fills or on Dispose.
    ''' </summary>
    Private Const _maxBufferSize As Integer = 65536
    Private _hw As H5Writer
    Private _datasetName As String
    Private _bufferRow As Integer
    Private _bufferRows As Integer
    Private _rowsWritten As Integer = 0
    Private _buffer1D As String()

    Public Sub New(ByVal hw As H5Writer, ByVal datasetName As String, ByVal rows As Integer _
                   , ByVal maxStringSize As Integer, ByVal rowName As String, ByVal colName As String)
        _hw = hw
        _datasetName = datasetName
        ' For example, maxStringSize 32 gives 2048 rows per block. maxStringSize must be 1 to
        ' 65536: zero throws DivideByZeroException, and anything larger gives a 0-row block that
        ' AddRow cannot index.
        _bufferRows = _maxBufferSize \ maxStringSize
        ' A rows value of zero or less means the final count is unknown, and the full block is
        ' kept. A positive count can only shrink the block.
        If rows > 0 AndAlso _bufferRows > rows Then _bufferRows = rows
        _hw.Create1dExtendibleStringDataset(datasetName, _bufferRows, maxStringSize)

        ReDim _buffer1D(_bufferRows - 1)

        hw.WriteAttribute(Of String)(datasetName, "Row", rowName)
        hw.WriteAttribute(Of String)(datasetName, "Column", colName)

        _bufferRow = 0

    End Sub

#Region "Add Row Reference"

    Public Sub AddRow(ByVal col0 As String)
        ' Nothing and "" are both stored as an empty string.
        If String.IsNullOrEmpty(col0) Then
            _buffer1D(_bufferRow) = ""
        Else
            _buffer1D(_bufferRow) = col0
        End If
        _bufferRow += 1
        _rowsWritten += 1
        If _bufferRow = _bufferRows Then
            'Write the buffer
            FlushBuffer()
        End If
    End Sub

#End Region

    ''' <summary>
    '''     Gets the current number of rows written so far
    ''' </summary>
    Public ReadOnly Property RowsWritten As Integer
        Get
            Return _rowsWritten
        End Get
    End Property

    Private Sub FlushBuffer()
        ' Passing _bufferRow appends only the filled entries, which lets Dispose write a partial
        ' block.
        _hw.AddStringElements(_datasetName, _buffer1D, _bufferRow)
        _bufferRow = 0
    End Sub
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Rows still in the buffer reach the file only here, so skipping Dispose loses up to one
        ' block of rows. ActiveWriter returns Nothing afterwards.
        If _bufferRow > 0 Then
            FlushBuffer()
        End If
        _hw = Nothing
        _buffer1D = Nothing
    End Sub

    Public ReadOnly Property ActiveWriter As H5Writer
        Get
            Return _hw
        End Get
    End Property
End Class


''' <summary>
''' Buffered HDF Writer class
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class HDFBufferedWriter(Of T)
    Implements IDisposable

    Private Shared _maxBufferSize As Integer = 65536
    Private _hw As H5Writer
    Private _datasetName As String
    Private _bufferRow As Integer
    Private _bufferRows As Integer
    Private _rowsWritten As Integer = 0
    Private _cols As Integer
    Private _buffer1D As T()
    Private _buffer2D As T(,)

    ''' <summary>
    ''' Creates a new HDF writer object to write a dataset to HDF
    ''' </summary>
    ''' <param name="hw">A valid H5 writer to write to.</param>
    ''' <param name="datasetName">The name of the dataset one wishes to write.</param>
    ''' <param name="rows">The number of rows in the dataset.</param>
    ''' <param name="cols">The number of columns in the dataset.</param>
    ''' <param name="rowName">The row title.</param>
    ''' <param name="colNames">THe column titles</param>
    Public Sub New(ByVal hw As H5Writer, ByVal datasetName As String, ByVal rows As Integer, ByVal cols As Integer, ByVal rowName As String, ByVal ParamArray colNames() As String)
        _hw = hw
        _datasetName = datasetName
        _cols = cols
        ' Each type gets 65536 bytes of elements: 8192 Doubles, or 16384 Singles or Int32s.
        If GetType(T) Is GetType(Double) Then
            _bufferRows = _maxBufferSize \ 8
        ElseIf GetType(T) Is GetType(Single) Then
            _bufferRows = _maxBufferSize \ 4
        ElseIf GetType(T) Is GetType(Int32) Then
            _bufferRows = _maxBufferSize \ 4
        End If
        ' The element budget is shared across the columns. For example, Single with 3 columns
        ' gives 16384 \ 3 = 5461 rows per block.
        _bufferRows = _bufferRows \ cols
        If rows > 0 AndAlso _bufferRows > rows Then _bufferRows = rows
        ' A single column is written as a 1D dataset, and only the one-value and array overloads
        ' of AddRow fill _buffer1D.
        If cols = 1 Then
            _hw.Create1dExtendibleDataset(datasetName, GetType(T), _bufferRows)
            _buffer1D = Array.CreateInstance(GetType(T), _bufferRows)
        Else
            _hw.Create2dExtendibleDataset(datasetName, GetType(T), _bufferRows, cols)
            _buffer2D = Array.CreateInstance(GetType(T), _bufferRows, cols)
        End If

        hw.WriteAttribute(Of String)(datasetName, "Row", rowName)
        ' All column names are stored in one "Column" attribute.
        hw.WriteAttribute(Of String)(datasetName, "Column", colNames)

        _bufferRow = 0

    End Sub


#Region "One Dimensional Indexing Add Row AddRow Overload"

    ''' <summary>
    ''' Adds a row to the extensible one dimensional HDF5 dataset
    ''' </summary>
    Public Sub AddRow(ByVal col0 As T)
        _buffer1D(_bufferRow) = col0
        WriteBufferIfNecessary()
    End Sub

#End Region

#Region "Two Dimensional Indexing AddRow Overloads"
    ''' <summary>
    ''' Adds a row to the extensible two dimensional HDF5 dataset
    ''' </summary>
    Public Sub AddRow(ByVal col0 As T, ByVal col1 As T)
        ' The fixed overloads write into _buffer2D, so the writer needs at least that many columns
        ' and more than one.
        _buffer2D(_bufferRow, 0) = col0
        _buffer2D(_bufferRow, 1) = col1
        WriteBufferIfNecessary()
    End Sub

    ''' <summary>
    ''' Adds a row to the extensible two dimensional HDF5 dataset
    ''' </summary>
    Public Sub AddRow(ByVal col0 As T, ByVal col1 As T, ByVal col2 As T)
        _buffer2D(_bufferRow, 0) = col0
        _buffer2D(_bufferRow, 1) = col1
        _buffer2D(_bufferRow, 2) = col2
        WriteBufferIfNecessary()
    End Sub

    ''' <summary>
    ''' Adds a row to the extensible two dimensional HDF5 dataset
    ''' </summary>
    Public Sub AddRow(ByVal col0 As T, ByVal col1 As T, ByVal col2 As T, ByVal col3 As T)
        _buffer2D(_bufferRow, 0) = col0
        _buffer2D(_bufferRow, 1) = col1
        _buffer2D(_bufferRow, 2) = col2
        _buffer2D(_bufferRow, 3) = col3
        WriteBufferIfNecessary()
    End Sub

    ''' <summary>
    ''' Adds a row to the extensible two dimensional HDF5 dataset
    ''' </summary>
    Public Sub AddRow(ByVal col0 As T, ByVal col1 As T, ByVal col2 As T, ByVal col3 As T, ByVal col4 As T)
        _buffer2D(_bufferRow, 0) = col0
        _buffer2D(_bufferRow, 1) = col1
        _buffer2D(_bufferRow, 2) = col2
        _buffer2D(_bufferRow, 3) = col3
        _buffer2D(_bufferRow, 4) = col4
        WriteBufferIfNecessary()
    End Sub

    ''' <summary>
    ''' Adds a row to the extensible two dimensional HDF5 dataset
    ''' </summary>
    Public Sub AddRow(ByVal col0 As T, ByVal col1 As T, ByVal col2 As T, ByVal col3 As T, ByVal col4 As T, ByVal col5 As T)
        _buffer2D(_bufferRow, 0) = col0
        _buffer2D(_bufferRow, 1) = col1
        _buffer2D(_bufferRow, 2) = col2
        _buffer2D(_bufferRow, 3) = col3
        _buffer2D(_bufferRow, 4) = col4
        _buffer2D(_bufferRow, 5) = col5
        WriteBufferIfNecessary()
    End Sub
    ''' <summary>
    ''' Adds a row to the extensible two dimensional HDF5 dataset
    ''' </summary>
    Public Sub AddRow(ByVal col0 As T, ByVal col1 As T, ByVal col2 As T, ByVal col3 As T, ByVal col4 As T, ByVal col5 As T, ByVal col6 As T)
        _buffer2D(_bufferRow, 0) = col0
        _buffer2D(_bufferRow, 1) = col1
        _buffer2D(_bufferRow, 2) = col2
        _buffer2D(_bufferRow, 3) = col3
        _buffer2D(_bufferRow, 4) = col4
        _buffer2D(_bufferRow, 5) = col5
        _buffer2D(_bufferRow, 6) = col6
        WriteBufferIfNecessary()
    End Sub

#End Region


#Region "Array Add Row Overload"
    ''' <summary>
    ''' Adds a row to the HDF5 dataset
    ''' </summary>
    Public Sub AddRow(ByVal ParamArray cols() As T)
        ' This reads exactly Cols values: extra values are ignored, and fewer throw
        ' IndexOutOfRangeException. Separate arguments from one to seven bind to the fixed
        ' overloads, so this overload runs for an array or for eight or more values.
        If _cols = 1 Then
            _buffer1D(_bufferRow) = cols(0)
        Else
            For col As Integer = 0 To _cols - 1
                _buffer2D(_bufferRow, col) = cols(col)
            Next
        End If
        WriteBufferIfNecessary()
    End Sub
#End Region

    ''' <summary>
    '''     Gets the current number of rows written so far
    ''' </summary>
    Public ReadOnly Property RowsWritten As Integer
        Get
            Return _rowsWritten
        End Get
    End Property

    Private Sub FlushBuffer()
        If _cols = 1 Then
            _hw.AddElements(_datasetName, _buffer1D, _bufferRow)
        Else
            _hw.AddRows(_datasetName, _buffer2D, _bufferRow)
        End If
        _bufferRow = 0
    End Sub

    Private Sub WriteBufferIfNecessary()
        ' RowsWritten counts every row handed to AddRow, including rows still in the buffer and
        ' not yet in the file.
        _bufferRow += 1
        _rowsWritten += 1
        If _bufferRow = _bufferRows Then
            FlushBuffer()
        End If
    End Sub

    Public Sub Dispose() Implements System.IDisposable.Dispose
        ' Rows still in the buffer reach the file only here, so skipping Dispose loses up to one
        ' block of rows.
        If _bufferRow > 0 Then
            FlushBuffer()
        End If
        _hw = Nothing
        _buffer1D = Nothing
        _buffer2D = Nothing
    End Sub

    Public ReadOnly Property ActiveWriter As H5Writer
        Get
            Return _hw
        End Get
    End Property
End Class
