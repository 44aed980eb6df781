' Undoable edit that moves one feature's row to a new index by copying its column values, deleting
' it and reinserting them at the target; Undo runs the same move in reverse, and equal indices do
' nothing.
Imports RasMapperLib.EditLayers

Namespace EditLayers.EditOperations
Public Class MoveFeatureIndex
    Inherits EditOperation

    Dim _curFID As Integer
    Dim _newFID As Integer


    Public Sub New(editLayer As FeatureEditor, fid As Integer, newFID As Integer)
        MyBase.New(editLayer, New SelectedFeature(fid))
        _curFID = fid
        _newFID = newFID
    End Sub

    Public Overrides Sub Apply()
        Move(_curFID, _newFID)
    End Sub

    Public Overrides Sub Undo()
        Move(_newFID, _curFID)
    End Sub

    Private Sub Move(fromIdx As Integer, toIdx As Integer)
        If Not fromIdx = toIdx Then
            Dim row = _ftEditor.ActiveLayer.FeatureRow(fromIdx)
            Dim lst As New List(Of Object)
            For i = 0 To _ftEditor.ActiveLayer.FeatureTable.Columns.Count - 1
                lst.Add(row(i))
            Next

            ' Deletion comes first, so toIdx is read as an index into the table after the row has
            ' been removed.
            _ftEditor.ActiveLayer.DeleteFeature(fromIdx)
            _ftEditor.ActiveLayer.InsertDatarowRange(New Dictionary(Of Integer, IList(Of Object)) From {{toIdx, lst}})

        End If
    End Sub
End Class
End Namespace
