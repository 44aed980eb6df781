' Records the insertion of a run of points into one feature at a start index so that the edit can
' be applied and undone. Apply inserts the stored points at _startIndex and then raises a
' feature-changed notice that lists the new point indices. Undo deletes the same number of points
' at the same index. It then sends the vacated indices along with the removed points, converted to
' Point objects. Undo works by position only, so it expects the feature to be in the state that
' Apply left it.
Imports System.Collections.Generic
Imports System.Linq


Namespace EditLayers.EditOperations

Public Class InsertPointsOnFeature
    Inherits EditOperation

    Private ReadOnly _points As List(Of PointM)
    Private ReadOnly _startIndex As Integer
    Private ReadOnly _fid As Integer

    Public Sub New(editLayer As FeatureEditor, selectedFt As SelectedFeature, points As List(Of PointM), startIndex As Integer)
        MyBase.New(editLayer, selectedFt)
        _points = points
        _startIndex = startIndex
        _fid = selectedFt.FID
    End Sub

    Public Sub New(editLayer As FeatureEditor, featureToAddIdx As Integer, points As List(Of PointM), startIndex As Integer)
        MyBase.New(editLayer, featureToAddIdx, False)
        _points = points
        _startIndex = startIndex
        ' In this overload, the integer handed to the base constructor is also the feature id that
        ' is edited.
        _fid = featureToAddIdx
    End Sub

    Public Sub New(editLayer As FeatureEditor, featureToAddIdx As Integer, fromLayer As Points, startIndex As Integer)
        MyBase.New(editLayer, featureToAddIdx, False)
        ' The points are read from fromLayer once, here, rather than at Apply time.
        _points = fromLayer.CopyPoints()
        _startIndex = startIndex
        _fid = featureToAddIdx
    End Sub

    Public Overrides Sub Apply()
        _ftEditor.ActiveLayer.EditableFeature(_fid).InsertPoints(_startIndex, _points)
        Notify(True)
    End Sub

    Public Overrides Sub Undo()
        ' Removes exactly the range that Apply inserted: _points.Count points starting at
        ' _startIndex.
        _ftEditor.ActiveLayer.EditableFeature(_fid).DeletePoints(_startIndex, _points.Count)
        Notify(False)
    End Sub

    Private Sub Notify(applyOp As Boolean)
        If applyOp Then
            ' The indices come from Enumerable.Range; a start of 3 with 2 points reports indices 3
            ' and 4.
            _ftEditor.ActiveLayer.NotifyFeatureChanged(
                New FeatureChangedEventArgs(_fid, FeatureChangedType.FeatureModified,
                                            Enumerable.Range(_startIndex, _points.Count), FeatureChangedType.FeatureAdded))
        Else
            _ftEditor.ActiveLayer.NotifyFeatureChanged(
                New FeatureChangedEventArgs(_fid, FeatureChangedType.FeatureModified,
                                            Enumerable.Range(_startIndex, _points.Count), FeatureChangedType.FeatureDeleted, _points.Select(Function(p) New Point(p))))
        End If
    End Sub
End Class

End Namespace
