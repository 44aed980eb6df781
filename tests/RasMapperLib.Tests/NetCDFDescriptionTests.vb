' A NetCDF-4 file (an HDF5 file) whose variable is packed: the unpacked value is the stored
' value times scale_factor plus add_offset, the usual packing convention.
Public Class NetCDFDescriptionTests

    <Fact>
    Public Sub APackedVariableIsScaledThenOffset()
        Dim file As String = Path.Combine(NewFolder(), "packed.nc")
        Using w As New H5Assist.H5Writer(file)
            w.WriteArray("/x", New Double() {0, 1})
            w.WriteArray("/y", New Double() {0, 1})
            w.WriteArray("/z", New Double(,) {{0, 0}, {0, 0}})
            w.WriteArray("/time", New Double() {0})
            w.WriteArray("/rain", New Single(,,) {{{1, 2}, {3, 4}}})
            w.WriteAttribute("/rain", "scale_factor", 2.0)
            w.WriteAttribute("/rain", "add_offset", 10.0)
        End Using

        Dim desc As New RasMapperLib.NetCDFDescription(file)
        Dim values(,) As Double
        Using r As New H5Assist.H5Reader(file)
            values = desc.GetTransformedData(r, 0)
        End Using

        Assert.Equal(New Double(,) {{12, 14}, {16, 18}}, values)
    End Sub
End Class
