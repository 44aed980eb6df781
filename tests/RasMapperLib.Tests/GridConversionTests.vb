' The ConvertTMSFLT jobs: .flt to .tms and back, through RasMapperLib's GridWriter and GridReader.
Public Class GridConversionTests

    ''' <summary>
    ''' The header describes 3 columns by 2 rows, with cell size 2, lower-left corner (100.5, 200),
    ''' nodata -9999 and little-endian order. Values are stored row by row, so six are expected.
    ''' </summary>
    Private Shared Function WriteFlt(dir As String, values As Single()) As String
        Dim flt As String = Path.Combine(dir, "grid.flt")
        File.WriteAllLines(Path.ChangeExtension(flt, "hdr"), {"ncols 3", "nrows 2", "xllcorner 100.5", "yllcorner 200", "cellsize 2", "NODATA_value -9999", "byteorder LSBFIRST"})
        ' Each Single takes 4 bytes, so six values need 24. BlockCopy copies them in machine byte
        ' order.
        Dim bytes(values.Length * 4 - 1) As Byte
        Buffer.BlockCopy(values, 0, bytes, 0, bytes.Length)
        File.WriteAllBytes(flt, bytes)
        Return flt
    End Function

    <Fact>
    Public Sub FltToTmsAndBackGivesTheSameGrid()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        ' The rows read -9999, 1.5, 2.25 and then 3, -9999, -9999. Every real value is a multiple
        ' of the 0.25 tolerance, so rounding leaves it unchanged.
        Dim values As Single() = {-9999, 1.5, 2.25, 3, -9999, -9999}
        Dim flt As String = WriteFlt(dir, values)
        Dim tms As String = Path.ChangeExtension(flt, "tms")

        RasMapperLib.GridWriter.ConvertfltToTMS(flt, New RasMapperLib.GridWriterParameters(tms, "Stage", "Feet", 0.25F))
        Dim back As String = Path.Combine(dir, "back.flt")
        RasMapperLib.GridWriter.ConvertTMStoflt(New RasMapperLib.GridReader(tms), back)

        ' Byte-for-byte equality means the .flt to .tms and back trip changes no value, including
        ' the nodata cells.
        Assert.Equal(File.ReadAllBytes(flt), File.ReadAllBytes(back))
        Dim header As String = File.ReadAllText(Path.ChangeExtension(back, "hdr"))
        ' The written header pads each key with spaces, and these checks match that spacing
        ' exactly.
        Assert.Contains("xllcorner     100.5", header)
        Assert.Contains("nrows         2", header)
    End Sub

    <Fact>
    Public Sub TmsKeepsNameUnitsAndToleranceAndRoundsToIt()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
        ' With tolerance 0.5, 1.26 becomes 1.5 (1.26 / 0.5 = 2.52, rounded to 3) and 2.49 becomes
        ' 2.5 (4.98 rounded to 5). The nodata -9999 is kept as it is.
        Dim flt As String = WriteFlt(dir, {1.26F, -9999, 2.49F, 3, 4, -9999})
        Dim tms As String = Path.ChangeExtension(flt, "tms")

        RasMapperLib.GridWriter.ConvertfltToTMS(flt, New RasMapperLib.GridWriterParameters(tms, "Depth", "Meters", 0.5F))
        Dim reader As New RasMapperLib.GridReader(tms)

        Assert.Equal("Depth", reader.ValueName)
        Assert.Equal("Meters", reader.ValueUnits)
        Assert.Equal(0.5F, reader.Tolerance)
        ' Values is indexed (row, column), so (0, 1) is the nodata cell of the first row.
        Assert.Equal(1.5F, reader.Values(0, 0))
        Assert.Equal(-9999.0F, reader.Values(0, 1))
        Assert.Equal(2.5F, reader.Values(0, 2))
    End Sub

    <Fact>
    Public Sub ParametersAreIncompleteWithoutNameUnitsOrTolerance()
        ' An empty name or a NaN tolerance each leaves the parameters incomplete.
        Assert.True(New RasMapperLib.GridWriterParameters("a.tms", "Stage", "Feet", 0.01F).AllParametersSet())
        Assert.False(New RasMapperLib.GridWriterParameters("a.tms", "", "Feet", 0.01F).AllParametersSet())
        Assert.False(New RasMapperLib.GridWriterParameters("a.tms", "Stage", "Feet", Single.NaN).AllParametersSet())
    End Sub
End Class
