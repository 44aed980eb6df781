' Polygon layer of terrain modifications, where each feature has an automatically named column and
' a free-range Elevation value that is read back as NaN when unset.
Imports OSGeo.OGR
Imports System.Xml

Public Class TerrainModificationLayer
    Inherits PolygonFeatureLayer

    Public Const sElevation As String = "Elevation"

    Public Sub New()
        MyBase.New("Terrain Modification Layer")
    End Sub
    Public Sub New(lyrName As String)
        MyBase.New(lyrName)
    End Sub
    Public Sub New(lyrName As String, filename As String)
        MyBase.New(lyrName, filename)
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()

        MyBase.LoadDefaultAttributeColumns()
        AddAutoNameColumn()
        ' add the additional attributes
        AddAttributeColumn(sElevation, GetType(Single), Nothing, DataColumnViewState.FreeRange)
    End Sub

    Public Function GetElevation(pId As Integer) As Single
        ' NaN means no elevation has been set for the feature.
        Return FeatureTable.GetSingle(pId, sElevation, Single.NaN)
    End Function
    Public Sub SetElevation(pid As Integer, elev As Single)
        ' Writes the value straight into the row without any range check.
        FeatureRow(pid)(sElevation) = elev
    End Sub

    ''' <summary>
    ''' Adds nothing beyond the base metadata load.
    ''' </summary>
    Protected Overrides Sub XMLLoadMetadata(xmlLayer As XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
    End Sub

End Class
