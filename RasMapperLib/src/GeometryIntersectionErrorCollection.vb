''' <summary>
''' Records errors found where features from two layers meet, keeping each feature's DataRow and the
''' intersection points. GetFeatureNames looks up each row's current index in its own layer's table
''' and uses "N/A" for either row that is no longer present. It joins the names as "name1, name2",
''' in the same "layer1, layer2" order as GetLayerNames. GetCurrentFeature returns the intersection
''' points rather than either source feature, so the error row is placed at those points.
''' </summary>
Public Class GeometryIntersectionErrorCollection
    Inherits GeometryErrorCollectionBase


    Public Layer1 As FeatureLayer
    Public Layer2 As FeatureLayer
    Public Row1 As DataRow
    Public Row2 As DataRow
    Public IntersectionPoints As Points
    'The error is between two layers, so both are stored.
    Public Sub New(lyr1 As FeatureLayer, lyr2 As FeatureLayer, fid1 As Integer, fid2 As Integer, intersectionPoints As Points, errs As IList(Of GeometryError))
        MyBase.New(errs)
        Layer1 = lyr1
        Layer2 = lyr2
        Row1 = Layer1.FeatureRow(fid1)
        Row2 = Layer2.FeatureRow(fid2)
        Me.IntersectionPoints = intersectionPoints
    End Sub

    Public Overrides Function GetFeatureNames() As String
        Dim fid1 = Layer1.FeatureTable().Rows.IndexOf(Row1)
        Dim fid2 = Layer2.FeatureTable().Rows.IndexOf(Row2)

        Dim name1 As String = ""
        Dim name2 As String = ""
        If fid1 = -1 Then
            name1 = "N/A"
        Else
            name1 = Layer1.GetFeatureName(fid1)
        End If

        If fid2 = -1 Then
            name2 = "N/A"
        Else
            name2 = Layer2.GetFeatureName(fid2)
        End If
        Return name1 & ", " & name2
    End Function

    Public Overrides Function GetCurrentFeature() As Feature
        Return IntersectionPoints
    End Function

    Public Overrides Function GetLayerNames() As String
        Return Layer1.Name & ", " & Layer2.Name
    End Function
End Class
