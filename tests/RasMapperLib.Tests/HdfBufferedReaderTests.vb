' A plan written by another program may hold contiguous (not chunked) datasets; the
' buffered reader that results sampling reads them through must still get every row, and a
' geometry's cell minimum elevations, stored one row per cell, are read through it too.
Public Class HdfBufferedReaderTests

    <Fact>
    Public Sub ABufferedReadOfAContiguousDatasetGetsItsRows()
        Dim file As String = Path.Combine(NewFolder(), "contiguous.hdf")
        Using w As New H5Assist.H5Writer(file)
            w.WriteUncompressed("/Values", New Single() {1.5F, 2.5F, 3.5F})
        End Using

        Dim rows(2) As Single
        Using r As New H5Assist.H5Reader(file), buffered As New RasMapperLib.HDFBufferedReader(Of Single)(r, "/Values")
            For i As Integer = 0 To 2
                buffered.ReadRow(rows(i))
            Next
        End Using

        Assert.Equal(New Single() {1.5F, 2.5F, 3.5F}, rows)
    End Sub

    ' A table of one column (n x 1) and a dataset of 64-bit integers are both read row by row.
    <Fact>
    Public Sub ABufferedReadOfAOneColumnTableOrOfLongsGetsItsRows()
        Dim file As String = Path.Combine(NewFolder(), "tables.hdf")
        Using w As New H5Assist.H5Writer(file)
            w.WriteArray("/OneColumn", New Double(,) {{1.5}, {2.5}, {3.5}})
            w.WriteArray("/Longs", New Long() {7, 8, 9})
        End Using

        Dim column(2) As Double
        Dim longs(2) As Long
        Using r As New H5Assist.H5Reader(file)
            Using buffered As New RasMapperLib.HDFBufferedReader(Of Double)(r, "/OneColumn")
                For i As Integer = 0 To 2
                    buffered.ReadRow(column(i))
                Next
            End Using
            Using buffered As New RasMapperLib.HDFBufferedReader(Of Long)(r, "/Longs")
                For i As Integer = 0 To 2
                    buffered.ReadRow(longs(i))
                Next
            End Using
        End Using

        Assert.Equal(New Double() {1.5, 2.5, 3.5}, column)
        Assert.Equal(New Long() {7, 8, 9}, longs)
    End Sub

    ' A table saved through two merged column maps is read back through the merged map.
    <Fact>
    Public Sub AMergedColumnMapReadsBackTheColumnsItWrote()
        Dim file As String = Path.Combine(NewFolder(), "table.hdf")
        Dim first As New RasMapperLib.HDF5MemoryDiskMap()
        first.Add("Count", "Count", GetType(Integer))
        Dim second As New RasMapperLib.HDF5MemoryDiskMap()
        second.Add("Depth", "Depth", GetType(Double))
        Dim merged = first.Merge(second)

        Dim written As New System.Data.DataTable()
        written.Columns.Add("Count", GetType(Integer))
        written.Columns.Add("Depth", GetType(Double))
        written.Rows.Add(3, 1.25)
        written.Rows.Add(4, 2.5)
        Using w As New H5Assist.H5Writer(file)
            merged.Write(w, "/Table", written)
        End Using

        Dim read = written.Clone()
        read.Rows.Add(0, 0.0)
        read.Rows.Add(0, 0.0)
        Using r As New H5Assist.H5Reader(file)
            merged.Read(r, "/Table", read)
        End Using

        Assert.Equal(New Object() {3, 1.25}, read.Rows(0).ItemArray)
        Assert.Equal(New Object() {4, 2.5}, read.Rows(1).ItemArray)
    End Sub

    <Fact>
    Public Sub CellMinimumIsReadFromADatasetWithOneRowPerCell()
        Dim file As String = Path.Combine(NewFolder(), "geometry.hdf")
        Using w As New H5Assist.H5Writer(file)
            w.WriteUncompressed("/Cells Minimum Elevation", New Single() {10.5F, 11.5F, 12.5F})
        End Using

        Dim cellMinimum(2) As Single
        Dim read As Boolean
        Using r As New H5Assist.H5Reader(file)
            read = RasMapperLib.MeshFV2D.GetCellMinimum(r, "", cellMinimum)
        End Using

        Assert.True(read)
        Assert.Equal(New Single() {10.5F, 11.5F, 12.5F}, cellMinimum)
    End Sub
End Class
