' Sets GDAL up once for the results tests, the way the programs do (GDALSetup.InitializeMultiplatform
' on the GDAL folder beside them), before SharedData is first touched: SharedData's own setup would
' otherwise show a modal message box.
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
