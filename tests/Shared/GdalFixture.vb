' Sets GDAL up once for the tests that use RasMapperLib in-process, the way the programs do
' (GDALSetup.InitializeMultiplatform on the GDAL folder beside them), before SharedData is first
' touched: SharedData's own setup would otherwise show a modal message box.
' Linked into each such test project; it compiles into that project's namespace.
Public Class GdalFixture
    Public Sub New()
        Dim bin As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(GdalFixture).Assembly.Location), "..", ".."))
        Geospatial.GDALAssist.GDALSetup.InitializeMultiplatform(Path.Combine(bin, "GDAL"))
    End Sub
End Class

<CollectionDefinition("GDAL")>
Public Class GdalCollection
    Implements ICollectionFixture(Of GdalFixture)
End Class

''' <summary>Small input files made with the project's own writers.</summary>
Public Module TestInputs

    Public Function NewFolder() As String
        Return Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())).FullName
    End Function

    ''' <summary>A GeoTIFF of cells of 1 with its top-left corner at (left, top), written by TiffAssist.</summary>
    Public Function WriteTiff(tif As String, left As Double, top As Double, cols As Integer, rows As Integer, value As Func(Of Integer, Integer, Single)) As String
        Dim data(rows - 1, cols - 1) As Single
        For r = 0 To rows - 1
            For c = 0 To cols - 1
                data(r, c) = value(r, c)
            Next
        Next
        TiffAssist.FloatTiffWriter.Write(tif, data, New TiffAssist.TiffMetadata(Of Single)(-9999))
        Geospatial.GDALAssist.Metadata.SetLocationInfo(tif, left, top, 1)
        Return tif
    End Function
End Module
