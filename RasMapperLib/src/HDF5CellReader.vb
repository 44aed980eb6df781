Imports H5Assist
''' <summary>
''' Keeps the in-memory column definitions used to build a table together with the map that reads
''' and writes the table against a compound HDF5 dataset.
''' </summary>
Public Class DatatableLoadManager

#Region "Fields"

    Private _columnList As New List(Of MappedColumnDefinition)()

    Private _h5MemoryMap As New HDF5MemoryDiskMap()

#End Region

    Private Enum MemoryDiskMappingType
        MemoryOnly
        DiskOnly
        MemoryAndDisk
    End Enum

    Private Class MappedColumnDefinition

        Public InMemoryName As String

        Public DiskName As String

        Public Mapping As MemoryDiskMappingType

        Public Type As Type

        Public ViewState As DataColumnViewState = DataColumnViewState.FreeRange

        Public Group As DataColumnGroup = Nothing

        ''' <summary>
        ''' Only the in-memory side is filled in here.
        ''' </summary>
        Public Sub New(memoryColumnName As String, colType As Type, Optional colGroup As DataColumnGroup = Nothing,
                       Optional viewState As DataColumnViewState = DataColumnViewState.FreeRange)
            Me.InMemoryName = memoryColumnName
            Me.Type = colType
            Me.Group = colGroup
            Me.ViewState = viewState
        End Sub
    End Class

#Region "Public Methods"

    ''' <summary>
    ''' Add a mapped column
    ''' </summary>
    ''' <param name="memoryColumnName">The in memory column name.</param>
    ''' <param name="diskColumnName">The disk bound column name.</param>
    ''' <param name="colType">The column's data type.</param>
    Public Sub Add(memoryColumnName As String, diskColumnName As String, colType As Type, Optional colGroup As DataColumnGroup = Nothing,
                   Optional viewState As DataColumnViewState = DataColumnViewState.FreeRange)

        ' The column is registered both in the disk map and in the in-memory column list, so it is
        ' read, written and created by InitializeDataTable.
        _h5MemoryMap.Add(memoryColumnName, diskColumnName, colType)
        _columnList.Add(New MappedColumnDefinition(memoryColumnName, colType, colGroup, viewState))

    End Sub

    ''' <summary>
    ''' Add a memory only column.
    ''' </summary>
    ''' <param name="memoryColumnName">The in memory column name.</param>
    ''' <param name="colType">The column's data type.</param>
    Public Sub Add(memoryColumnName As String, colType As Type, Optional colGroup As DataColumnGroup = Nothing,
                   Optional viewState As DataColumnViewState = DataColumnViewState.FreeRange)
        ' This column goes only into the column list, so Read and Write never touch it.
        _columnList.Add(New MappedColumnDefinition(memoryColumnName, colType, colGroup, viewState))
    End Sub

    ''' <summary>
    ''' Adds a write only column with a default write operation.
    ''' </summary>
    ''' <typeparam name="T">The value type of the column.</typeparam>
    ''' <param name="diskColumnName">The disk bound name.</param>
    ''' <param name="writeValue">The default write operation.</param>
    Public Sub AddWriteOnly(Of T As Structure)(diskColumnName As String, writeValue As Func(Of Integer, T))
        ' A write-only column exists only in the disk map, so InitializeDataTable never adds it to
        ' the table.
        _h5MemoryMap.AddWriteOnly(diskColumnName, writeValue)
    End Sub

    ''' <summary>
    ''' Checks the data table and adds in columns that
    ''' should be in memory only and are missing.
    ''' </summary>
    ''' <param name="dt">The data table to initialize.</param>
    Public Sub InitializeDataTable(dt As DataTable)
        ' Every defined column that is missing from the table is added, including mapped ones, so
        ' run this before Read. Columns already present keep their existing type and are not
        ' checked.
        For cpt = 0 To _columnList.Count - 1
            Dim colDef As MappedColumnDefinition = _columnList(cpt)
            Dim memoryName As String = colDef.InMemoryName
            Dim colIndex As Integer = dt.Columns.IndexOf(memoryName)
            If colIndex = -1 Then
                ' Only columns are added here. The table's rows must already exist before Read can
                ' fill them.
                dt.Columns.Add(New CustomDataColumn(memoryName, colDef.Type, colDef.ViewState, colDef.Group))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Read a fully configured datatable.
    ''' </summary>
    ''' <param name="hr">The H5Reader object used to read the data.</param>
    ''' <param name="dataset">The name of the input dataset.</param>
    ''' <param name="dt">The data table to fill.</param>
    Public Sub Read(hr As H5Reader, dataset As String, dt As DataTable)
        _h5MemoryMap.Read(hr, dataset, dt)
    End Sub

    ''' <summary>
    ''' Write a fully configured datatable.
    ''' </summary>
    ''' <param name="hw">The H5Writer object used to write the data.</param>
    ''' <param name="dataset">The name of the output dataset.</param>
    ''' <param name="dt">The data table to write.</param>
    Public Sub Write(hw As H5Writer, dataset As String, dt As DataTable)
        _h5MemoryMap.Write(hw, dataset, dt)
    End Sub

    ''' <summary>
    ''' Merge two DatatableLoadManagers.  Returns a new instance.
    ''' </summary>
    ''' <param name="dtManagerOther">The other DatatableLoadManager to merge with this one.</param>
    ''' <returns>Returns a new instance of a DatatableLoadManager.</returns>
    Public Function Merge(dtManagerOther As DatatableLoadManager) As DatatableLoadManager

        Dim merged As New DatatableLoadManager()

        For cpt = 0 To _columnList.Count - 1
            ' Columns are appended without removing duplicates. InitializeDataTable adds a
            ' repeated name only once because IndexOf finds the existing column.
            merged.AddColumn(_columnList(cpt))
        Next
        For cpt = 0 To dtManagerOther._columnList.Count - 1
            merged.AddColumn(dtManagerOther._columnList(cpt))
        Next

        ' The disk map is merged separately; it keeps one entry per disk name.
        merged._h5MemoryMap = Me._h5MemoryMap.Merge(dtManagerOther._h5MemoryMap)
        Return merged

    End Function

    Private Sub AddColumn(col As MappedColumnDefinition)
        _columnList.Add(col)
    End Sub

#End Region

End Class

''' <summary>
''' Holds per-column read, pre-write and write actions. Write runs all pre-write actions to build
''' the compound type, creates the dataset, then runs the write actions in the same order.
''' </summary>
Public Class HDF5MemoryDiskMap

#Region "Fields"

    ''' <summary>
    ''' The list of _readExecutions used to read bytes from the HDF5 file.
    ''' </summary>
    Dim _readExecutions As New List(Of Action(Of DataTable, Dictionary(Of CompoundFieldDefinition, Array)))

    ''' <summary>
    ''' The list of _preWrite used to setup the data table required.
    ''' </summary>
    Dim _preWriteExecutions As New List(Of Action(Of DataTable, CompoundTypeDefinition))

    ''' <summary>
    ''' The list of _writeExecutions used to write data to the hdf file.
    ''' </summary>
    Dim _writeExecutions As New List(Of Action(Of CompoundWriter, DataTable, Type))

    Dim _writeColumnNames As New List(Of String)

    ''' <summary>
    ''' Column types stored on disk as strings: to-string, from-string and the string length.
    ''' </summary>
    Private Shared _typeSerializers As New Dictionary(Of Type, Tuple(Of Func(Of Object, String), Func(Of String, Object), Integer))

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Registers how columns of type T (such as an enum) are written as strings of length
    ''' maxStringLength and read back.
    ''' </summary>
    Public Shared Sub SetTypeSerializer(Of T)(toDisk As Func(Of Object, String), fromDisk As Func(Of String, Object), maxStringLength As Integer)
        SyncLock _typeSerializers
            _typeSerializers(GetType(T)) = Tuple.Create(toDisk, fromDisk, maxStringLength)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Adds a two way read / write column to the map.
    ''' </summary>
    ''' <param name="memoryColumnName">The in-memory column name.</param>
    ''' <param name="diskColumnName">The disk bound column name.</param>
    ''' <param name="colType">The data type for the column.</param>
    Public Sub Add(memoryColumnName As String, diskColumnName As String, colType As Type)

        _readExecutions.Add(
            Sub(dt As DataTable, columns As Dictionary(Of CompoundFieldDefinition, Array))
                TryFillField(dt, columns, memoryColumnName, diskColumnName)
            End Sub
        )
        ' This name list has one entry per pre-write and write action pair, and Merge relies on
        ' that.
        _writeColumnNames.Add(diskColumnName)

        If colType Is GetType(Integer) Then

            _preWriteExecutions.Add(Sub(dt As DataTable, ctd As CompoundTypeDefinition) _
                                        ctd.AddField(Of Integer)(diskColumnName))
            _writeExecutions.Add(Sub(hcw As CompoundWriter, dt As DataTable, type As Type) _
                                     TryWriteField(dt, hcw, memoryColumnName, diskColumnName, 0))
        ElseIf colType Is GetType(Short) Then

            _preWriteExecutions.Add(Sub(dt As DataTable, ctd As CompoundTypeDefinition) _
                                        ctd.AddField(Of Short)(diskColumnName))
            _writeExecutions.Add(Sub(hcw As CompoundWriter, dt As DataTable, type As Type) _
                                     TryWriteField(dt, hcw, memoryColumnName, diskColumnName, 0))

        ElseIf colType Is GetType(Byte) Then

            _preWriteExecutions.Add(Sub(dt As DataTable, ctd As CompoundTypeDefinition) _
                                        ctd.AddField(Of Byte)(diskColumnName))
            _writeExecutions.Add(Sub(hcw As CompoundWriter, dt As DataTable, type As Type) _
                                     TryWriteField(dt, hcw, memoryColumnName, diskColumnName, 0))

        ElseIf colType Is GetType(Boolean) Then

            _preWriteExecutions.Add(Sub(dt As DataTable, ctd As CompoundTypeDefinition) _
                                        ctd.AddField(Of Boolean)(diskColumnName))
            _writeExecutions.Add(Sub(hcw As CompoundWriter, dt As DataTable, type As Type) _
                                     TryWriteField(dt, hcw, memoryColumnName, diskColumnName, False))

        ElseIf colType Is GetType(long) Then

            _preWriteExecutions.Add(Sub(dt As DataTable, ctd As CompoundTypeDefinition) _
                                        ctd.AddField(Of long)(diskColumnName))
            _writeExecutions.Add(Sub(hcw As CompoundWriter, dt As DataTable, type As Type) _
                                     TryWriteField(dt, hcw, memoryColumnName, diskColumnName, 0))
        ElseIf colType Is GetType(Single) Then 'Single and Datatable.Single are not the same thing.

            _preWriteExecutions.Add(Sub(dt As DataTable, ctd As CompoundTypeDefinition) _
                                        ctd.AddField(Of Single)(diskColumnName))
            ' DBNull is written as NaN, which TryFillField turns back into DBNull on read. The
            ' integer, short, byte and long columns instead write DBNull as 0, and that reads back
            ' as 0.
            _writeExecutions.Add(Sub(hcw As CompoundWriter, dt As DataTable, type As Type) _
                                     TryWriteField(dt, hcw, memoryColumnName, diskColumnName, Single.NaN))
        ElseIf colType Is GetType(Double) Then

            _preWriteExecutions.Add(Sub(dt As DataTable, ctd As CompoundTypeDefinition) _
                                        ctd.AddField(Of Double)(diskColumnName))
            _writeExecutions.Add(Sub(hcw As CompoundWriter, dt As DataTable, type As Type) _
                                     TryWriteField(dt, hcw, memoryColumnName, diskColumnName, Double.NaN))

        ElseIf colType Is GetType(String) Then

            _preWriteExecutions.Add(Sub(dt As DataTable, ctd As CompoundTypeDefinition) _
                                        ctd.AddStringField(diskColumnName, MaxStringLength(dt, memoryColumnName)))
            _writeExecutions.Add(Sub(hcw As CompoundWriter, dt As DataTable, type As Type) _
                                     TryWriteStringField(dt, hcw, memoryColumnName, diskColumnName))

        ElseIf _typeSerializers.ContainsKey(colType) Then
            Dim ser = _typeSerializers(colType)
            _readExecutions(_readExecutions.Count - 1) =
                Sub(dt As DataTable, columns As Dictionary(Of CompoundFieldDefinition, Array))
                    Dim colIndex = dt.Columns.IndexOf(memoryColumnName)
                    If colIndex = -1 Then Return
                    For Each column In columns
                        If column.Key.Name <> diskColumnName Then Continue For
                        For cpt = 0 To Math.Min(column.Value.Length, dt.Rows.Count) - 1
                            dt.Rows(cpt)(colIndex) = ser.Item2(CStr(column.Value.GetValue(cpt)))
                        Next
                        Return
                    Next
                End Sub
            _preWriteExecutions.Add(Sub(dt As DataTable, ctd As CompoundTypeDefinition) _
                                        ctd.AddStringField(diskColumnName, ser.Item3))
            _writeExecutions.Add(Sub(hcw As CompoundWriter, dt As DataTable, type As Type)
                                     Dim memoryIndex = dt.Columns.IndexOf(memoryColumnName)
                                     Dim diskIndex = hcw.DataType.ColumnIndex(diskColumnName)
                                     If memoryIndex = -1 OrElse diskIndex = -1 Then Return
                                     Dim newArr(dt.Rows.Count - 1) As String
                                     For cpt = 0 To dt.Rows.Count - 1
                                         Dim v = dt.Rows(cpt)(memoryIndex)
                                         ' A table can hold an enum column's values as the underlying integer.
                                         If IsDBNull(v) Then v = Nothing Else If colType.IsEnum AndAlso Not colType.IsInstanceOfType(v) Then v = [Enum].ToObject(colType, v)
                                         newArr(cpt) = ser.Item1(v)
                                     Next
                                     hcw.WriteColumn(diskIndex, newArr)
                                 End Sub)
        Else
            ' An unsupported column type fails when the column is registered, not later during a
            ' read or write.
            Throw New NotImplementedException()
        End If

    End Sub

    ''' <summary>
    ''' Adds a one way write only column to the map.
    ''' </summary>
    ''' <typeparam name="T">The structure type that will be written.</typeparam>
    ''' <param name="diskColumnName">The disk bound name.</param>
    ''' <param name="writeValue">The write function to apply.</param>
    Public Sub AddWriteOnly(Of T As Structure)(diskColumnName As String, writeValue As Func(Of Integer, T))

        _writeColumnNames.Add(diskColumnName)
        _preWriteExecutions.Add(Sub(dt As DataTable, ctd As CompoundTypeDefinition) _
                                    ctd.AddField(Of T)(diskColumnName))
        _writeExecutions.Add(Sub(hcw As CompoundWriter, dt As DataTable, type As Type)
                                 'We should be checking the type here, but in this case it will be thrown and caught.... lazy.
                                 Dim colIndex = hcw.DataType.ColumnIndex(diskColumnName)
                                 ' If no field with this name exists in the compound type, the
                                 ' column is skipped and nothing is written.
                                 If colIndex = -1 Then
                                     Return
                                 End If
                                 ' writeValue receives row indexes from 0 to Rows.Count - 1. Its
                                 ' result alone fills the column, without reading the table.
                                 Dim newCol(dt.Rows.Count - 1) As T
                                 For i = 0 To dt.Rows.Count - 1
                                     newCol(i) = writeValue(i)
                                 Next
                                 hcw.WriteColumn(colIndex, newCol)
                             End Sub)

    End Sub

    Public Sub AddStringWriteOnly(diskColumnName As String, writeValue As Func(Of Integer, String))
        _writeColumnNames.Add(diskColumnName)

        _preWriteExecutions.Add(Sub(dt As DataTable, ctd As CompoundTypeDefinition)
                                    Dim maxLen As Integer = 0
                                    For i = 0 To dt.Rows.Count - 1
                                        ' writeValue is called for every row here to size the
                                        ' field and again when writing, so it must return the same
                                        ' string for the same index both times.
                                        maxLen = Math.Max(maxLen, writeValue.Invoke(i).Length)
                                    Next
                                    ctd.AddStringField(diskColumnName, maxLen)
                                End Sub)
        _writeExecutions.Add(Sub(hcw As CompoundWriter, dt As DataTable, type As Type)

                                 Dim colIndex = hcw.DataType.ColumnIndex(diskColumnName)
                                 If colIndex = -1 Then
                                     Return
                                 End If
                                 Dim newCol(dt.Rows.Count - 1) As String
                                 For i = 0 To dt.Rows.Count - 1
                                     newCol(i) = writeValue.Invoke(i)
                                 Next
                                 hcw.WriteColumn(colIndex, newCol)

                             End Sub)
    End Sub

    ''' <summary>
    ''' Read a fully configured datatable.
    ''' </summary>
    ''' <param name="hr">The H5Reader object used to read the data.</param>
    ''' <param name="dataset">The name of the input dataset.</param>
    ''' <param name="dt">The data table to fill.</param>
    Public Sub Read(hr As H5Reader, dataset As String, dt As DataTable)

        ' The whole dataset is read once, and every read action looks up its own field in this
        ' shared result.
        Dim columns = hr.ReadCompoundElements(dataset)

        For cpt = 0 To _readExecutions.Count - 1
            _readExecutions(cpt).Invoke(dt, columns)
        Next

    End Sub

    ''' <summary>
    ''' Write a fully configured datatable.
    ''' </summary>
    ''' <param name="hw">The H5Writer object used to write the data.</param>
    ''' <param name="dataset">The name of the output dataset.</param>
    ''' <param name="dt">The data table to write.</param>
    Public Sub Write(hw As H5Writer, dataset As String, dt As DataTable)

        ' A table with no rows returns before the dataset is created, so nothing is written to the
        ' file.
        If dt.Rows.Count = 0 Then Exit Sub

        'This is really only checking for the type, but try to write if the 
        'column doesn't exist.
        Dim ctd As New CompoundTypeDefinition
        For cpt = 0 To _preWriteExecutions.Count - 1
            _preWriteExecutions(cpt).Invoke(dt, ctd)
        Next

        ' The dataset length equals the row count, and it is created with the full compound type
        ' before any column is written.
        hw.Create1DCompoundDataset(dataset, dt.Rows.Count, ctd)

        Using hcw As New CompoundWriter(hw, dataset, dt.Rows.Count)
            For cpt = 0 To _writeExecutions.Count - 1
                ' ctd.Fields(cpt) is matched to the write action by position, so each registered
                ' column must add exactly one pre-write action, one field and one write action,
                ' all in the same order.
                _writeExecutions.Item(cpt).Invoke(hcw, dt, ctd.Fields(cpt).Type)
            Next
        End Using
    End Sub

#End Region

#Region "Private Helper Methods"

    Private Function TryFillField(dt As DataTable,
                                  columns As Dictionary(Of CompoundFieldDefinition, Array),
                                  dtColumnName As String, diskColumnName As String) As Boolean

        Dim nameInMemory As String = dtColumnName
        Dim colIndex = dt.Columns.IndexOf(nameInMemory)
        If colIndex = -1 Then

            ' A mapped column that is absent from the table is skipped on read.
            Return False

        Else

            For Each column In columns
                ' Fields are matched by exact disk name, and the first match is used.
                If column.Key.Name = diskColumnName Then

                    Dim array = column.Value
                    ' Values are only set on rows the table already has; no rows are added. Extra
                    ' file elements or extra table rows beyond the shorter of the two are left
                    ' untouched.
                    Dim rowCount = Math.Min(array.Length, dt.Rows.Count)

                    'Because NaN is reserved for DBNull we need to set to DBNull if we see a NaN.
                    If column.Key.Type Is GetType(Single) Then
                        For cpt = 0 To rowCount - 1
                            Dim sng = CSng(array.GetValue(cpt))
                            If Single.IsNaN(sng) Then
                                dt.Rows(cpt)(colIndex) = DBNull.Value
                            Else
                                dt.Rows(cpt)(colIndex) = sng
                            End If

                        Next
                    ElseIf column.Key.Type Is GetType(Double) Then
                        For cpt = 0 To rowCount - 1
                            Dim dbl = CDbl(array.GetValue(cpt))
                            If Double.IsNaN(dbl) Then
                                dt.Rows(cpt)(colIndex) = DBNull.Value
                            Else
                                dt.Rows(cpt)(colIndex) = dbl
                            End If

                        Next
                    Else


                        For cpt = 0 To rowCount - 1
                            dt.Rows(cpt)(colIndex) = array.GetValue(cpt)
                        Next
                    End If
                    Return True

                End If
            Next

            ' Getting here means the file has no field with this disk name, so the memory column
            ' keeps its current values.
            Debug.Assert(SharedData.IsTestingUtility)
            Return False

        End If

    End Function

    Private Function TryWriteField(Of T As Structure)(dt As DataTable,
                                                      hcw As CompoundWriter,
                                                      dtColumnName As String,
                                                      diskColumnName As String,
                                                      Optional fallBackValue As T = Nothing) As Boolean

        'Some columns are memory only.
        Dim nameInMemory As String = dtColumnName
        Dim memoryIndex = dt.Columns.IndexOf(nameInMemory)
        ' A column missing from the table writes nothing for its field.
        If memoryIndex = -1 Then
            Return False
        End If

        Dim diskIndex = hcw.DataType.ColumnIndex(diskColumnName)
        If diskIndex = -1 Then
            ' The pre-write step added a field with this name, so a missing disk index means the
            ' type and write lists are out of step.
            Debug.Assert(False)
            Return False
        End If

        Dim newArr(dt.Rows.Count - 1) As T
        For cpt = 0 To dt.Rows.Count - 1
            Dim v = dt.Rows(cpt)(memoryIndex)
            If v Is Nothing OrElse IsDBNull(v) Then
                newArr(cpt) = fallBackValue
            Else
                ' The cell's boxed value must convert to T. A column whose stored type cannot
                ' convert throws here.
                newArr(cpt) = CType(dt.Rows(cpt)(memoryIndex), T)
            End If
        Next

        hcw.WriteColumn(Of T)(diskIndex, newArr)
        Return True

    End Function

    Private Function TryWriteStringField(dt As DataTable,
                                         hcw As CompoundWriter,
                                         dtColumnName As String,
                                         diskColumnName As String) As Boolean

        'Some columns are memory only.
        Dim nameInMemory As String = dtColumnName
        Dim memoryIndex = dt.Columns.IndexOf(nameInMemory)
        If memoryIndex = -1 Then
            Return False
        End If

        Dim diskIndex = hcw.DataType.ColumnIndex(diskColumnName)
        If diskIndex = -1 Then
            Debug.Assert(False)
            Return False
        End If

        Dim newArr(dt.Rows.Count - 1) As String
        For cpt = 0 To dt.Rows.Count - 1
            ' DBNull, and any value that is not a String, is written as Nothing.
            newArr(cpt) = TryCast(dt.Rows(cpt)(memoryIndex), String)
        Next

        hcw.WriteColumn(diskIndex, newArr)
        Return True

    End Function

    ''' <summary>
    ''' Nothing and DBNull cells are ignored, and other values are measured as strings.
    ''' </summary>
    Private Function MaxStringLength(dt As DataTable, colName As String) As Integer

        Dim colIndex = dt.Columns.IndexOf(colName)
        If colIndex = -1 Then
            Return 0
        End If

        Dim maxLength As Integer = 0
        For cpt = 0 To dt.Rows.Count - 1
            Dim v = dt.Rows(cpt)(colIndex)
            If v IsNot Nothing AndAlso
               Not IsDBNull(v) Then
                maxLength = Math.Max(maxLength, CStr(v).Length)
            End If
        Next

        Return maxLength

    End Function

    Public Function Merge(other As HDF5MemoryDiskMap) As HDF5MemoryDiskMap

        Dim hmap As New HDF5MemoryDiskMap()

        'Im kinda lazy at the moment.
        For cpt = 0 To Me._writeColumnNames.Count - 1
            If Not hmap._writeColumnNames.Contains(Me._writeColumnNames(cpt)) Then
                hmap._writeColumnNames.Add(Me._writeColumnNames(cpt))
                ' The three lists are indexed with the same cpt, so they must stay parallel. When
                ' a disk name appears twice, the first entry is kept, and entries from Me win over
                ' those from other.
                hmap._preWriteExecutions.Add(Me._preWriteExecutions(cpt))
                hmap._writeExecutions.Add(Me._writeExecutions(cpt))
            End If

        Next

        For cpt = 0 To other._writeColumnNames.Count - 1
            If Not hmap._writeColumnNames.Contains(other._writeColumnNames(cpt)) Then
                hmap._writeColumnNames.Add(other._writeColumnNames(cpt))
                ' Entries from other are appended after Me's, so on disk the merged field order is
                ' Me's fields followed by other's new ones.
                hmap._preWriteExecutions.Add(other._preWriteExecutions(cpt))
                hmap._writeExecutions.Add(other._writeExecutions(cpt))
            End If

        Next

        hmap._readExecutions.AddRange(Me._readExecutions)
        hmap._readExecutions.AddRange(other._readExecutions)

        Return hmap

    End Function

#End Region

End Class
