''' <summary>
''' Links a list of geometry errors to one feature of one layer by keeping that feature's DataRow
''' instead of its index. Each call looks up the row's current index in the layer's table, so the
''' results follow the row if rows move. A row no longer present gives "N/A" as the name and Nothing
''' as the feature.
''' </summary>
Public Class GeometryErrorCollection
    Inherits GeometryErrorCollectionBase

    Public Layer As FeatureLayer
    Public Row As DataRow

    Public Sub New(lyr As FeatureLayer, fid As Integer, errs As IList(Of GeometryError))
        MyBase.New(errs)
        Layer = lyr
        Row = Layer.FeatureRow(fid)
    End Sub

    Public Overrides Function GetFeatureNames() As String
        Dim fid = Layer.FeatureTable().Rows.IndexOf(Row)
        If fid = -1 Then
            Return "N/A"
        Else
            Return Layer.GetFeatureName(fid)
        End If
    End Function

    Public Overrides Function GetCurrentFeature() As Feature
        Dim fid = Layer.FeatureTable().Rows.IndexOf(Row)
        If fid = -1 Then
            Return Nothing
        Else
            Return Layer.Feature(fid)
        End If
    End Function

    Public Overrides Function GetLayerNames() As String
        Return Layer.Name
    End Function
End Class
