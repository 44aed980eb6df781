' Reverses the point order of one feature in the active layer. The editor's Type decides whether
' the feature is read as Points, Polyline or Polygon. The reversed copy then replaces the feature
' as a new editable object of the matching kind. Reversing twice restores the original order, so
' Undo calls Apply. A Point layer is left unchanged, and any other type throws
' NotImplementedException.
Namespace EditLayers.EditOperations

Public Class ReverseFeature
    Inherits EditOperation

    Private ReadOnly _featureToReverse As Integer

    Public Sub New(editLayer As FeatureEditor, featureToReverse As Integer, Optional isSilent As Boolean = False)
        MyBase.New(editLayer, featureToReverse, isSilent)
        _featureToReverse = featureToReverse
    End Sub

    Public Overrides Sub Apply()
        ' A single point has no order to reverse.
        If _ftEditor.Type = GetType(Point) Then
            Return
        End If

        Dim layer As FeatureLayer = _ftEditor.ActiveLayer

        If _ftEditor.Type = GetType(Points) Then
            Dim reversedPts As New PointMs()
            Dim ptsFt As Points = DirectCast(layer.Feature(_featureToReverse), Points)
            ' When no feature is found for this id, nothing is written, and Undo is likewise a
            ' no-op.
            If ptsFt IsNot Nothing Then
                ptsFt.CopyToReverse(reversedPts)
                layer.SetFeature(_featureToReverse, New PointsEditable(reversedPts))
            End If
        ElseIf _ftEditor.Type = GetType(Polyline) Then
            Dim ptsFt As Polyline = DirectCast(layer.Feature(_featureToReverse), Polyline)
            If ptsFt IsNot Nothing Then
                Dim reversedPts As New PointMs()
                ptsFt.CopyToReverse(reversedPts)
                layer.SetFeature(_featureToReverse, New PolylineEditable(reversedPts))
            End If
        ElseIf _ftEditor.Type = GetType(Polygon) Then
            Dim ptsFt As Polygon = DirectCast(layer.Feature(_featureToReverse), Polygon)
            If ptsFt IsNot Nothing Then
                Dim reversedPts As New PointMs()
                ptsFt.CopyToReverse(reversedPts)
                layer.SetFeature(_featureToReverse, New PolygonEditable(reversedPts))
            End If
        Else
            ' Only Point, Points, Polyline and Polygon editors are handled.
            Throw New NotImplementedException()
        End If
    End Sub

    Public Overrides Sub Undo()
        Apply()
    End Sub

    Public Overrides Function ToString() As String
        Return "Reversed FID=" + _featureToReverse.ToString()
    End Function
End Class

End Namespace
