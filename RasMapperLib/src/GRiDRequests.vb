' Stand-in, written from its one caller (AddWebTerrain): GRiDRequests would query the GRiD elevation service
' for the products over an extent and build the web task that downloads them. That service needs a sign-in and
' nothing in this tree shows its interface, so a GRiD query here says the service is not available in this build
' and finds no products.
Public Class GRiDRequests

    Private Const sNotAvailable As String = "The GRiD web service is not available in this build."

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Would return the GRiD products over ext (in projection), kept to those that touch polygons when
    ''' polygons is given. Not available here: says so in a message box, as USGSRequests reports a failed
    ''' query, and returns no products. (An exception would not reach the user: the form awaits this in
    ''' an Async Sub, and under Mono an exception leaving one is dropped without a word.)
    ''' </summary>
    Public Function GetProductsFromExtent(ext As Extent, projection As GDALAssist.Projection, polygons As List(Of Polygon)) As Task(Of List(Of Product))
        MessageBox.Show(sNotAvailable, "Unable to query GRiD.", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return Task.FromResult(New List(Of Product))
    End Function

    ''' <summary>
    ''' Would return the command that exports the products from the service and downloads them into
    ''' downloadDirectory. Not available here: throws NotSupportedException.
    ''' </summary>
    Public Function GetWebTaskQueryCommand(products As List(Of Product), downloadDirectory As String, openFolder As Boolean) As Scripting.WebTaskQueryCommand
        Throw New NotSupportedException(sNotAvailable)
    End Function

    ''' <summary>
    ''' One product of a query. The form's grid shows the public properties as columns (Name and
    ''' FileSize by name) and its filter reads CellSize.
    ''' </summary>
    Public Class Product
        Public Property Name As String
        Public Property CellSize As Double
        Public Property FileSize As Int64

        Public Function GetFileSizeInBytes() As Int64
            Return FileSize
        End Function

        ''' <summary>
        ''' Would give the product's outline in projection. No geometry is known here: returns False.
        ''' </summary>
        Public Function TryGetGeometry(extent As Extent, projection As GDALAssist.Projection, ByRef poly As Polygon) As Boolean
            poly = Nothing
            Return False
        End Function
    End Class

End Class
