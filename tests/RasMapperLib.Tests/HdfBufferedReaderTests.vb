' A plan written by another program may hold contiguous (not chunked) datasets; the
' buffered reader that results sampling reads them through must still get every row.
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
End Class
