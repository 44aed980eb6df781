Imports System.Globalization
Imports System.Threading

' An SMS grid file (SMSFeatureLayer: ExportAsSMSMeshDefinition writes it, opening the layer reads it)
' keeps period decimals when the machine's culture writes numbers with a decimal comma.
<Collection("GDAL")>
Public Class SmsGridCultureTests

    <Fact>
    Public Sub GridFileUsesPeriodDecimalsUnderACommaCulture()
        Dim dir As String = NewFolder()
        Dim grd As String = Path.Combine(dir, "Mesh_TIN.grd")
        ' The thread's culture is saved here and restored in Finally, so later tests on this
        ' thread don't run under German number formatting.
        Dim saved As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' Under de-DE, 1000.5 formats as "1000,5", so writing that follows the thread's culture
        ' would fail the text check below.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            ' One triangle on the vertices 0, 1 and 2 of the three points given to the TIN.
            Dim tri As New RasMapperLib.TinHelpers.TriangleStruct()
            tri.AssignPoints(0, 1, 2)
            Dim tin As New RasMapperLib.TIN(New List(Of RasMapperLib.PointM) From {
                New RasMapperLib.PointM(1000.5, 2000.25, 10.5), New RasMapperLib.PointM(1100.5, 2000.25, 11.5), New RasMapperLib.PointM(1000.5, 2100.25, 12.5)}, {tri})
            Dim layer As New RasMapperLib.SMSFeatureLayer("Mesh")
            layer.SourceFilename = grd
            layer.AddFeature(tin)
            layer.SetFeatureName(0, "Mesh")
            Assert.True(layer.ExportAsSMSMeshDefinition())
            ' The file must hold X and Y separated by a space, then a tab before Z, all with
            ' period decimals.
            Assert.Contains(" 1000.5 2000.25" & vbTab & "10.5", File.ReadAllText(grd))

            Dim back As New RasMapperLib.SMSFeatureLayer("Back", grd)
            Assert.Equal(1, back.FeatureCount())
            ' Point 1 is expected back as (1100.5, 2000.25, 11.5), so reading under the comma
            ' culture must also parse period decimals.
            Dim p = back.Tin(0).PointM(1)
            Assert.Equal({1100.5, 2000.25, 11.5}, {p.X, p.Y, p.Z})
        Finally
            Thread.CurrentThread.CurrentCulture = saved
        End Try
    End Sub
End Class
