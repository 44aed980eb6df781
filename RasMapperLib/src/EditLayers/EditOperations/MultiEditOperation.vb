' Bundles several edit operations so that they act as one. The list must hold at least one
' operation, because the selection is copied from its first entry. Apply and Undo both run inside
' a FeatureChangedRedrawSuppressor scope.
Imports System.Collections.Generic
Imports System.Linq

Namespace EditLayers.EditOperations

Public Class MultiEditOperation
    Inherits EditOperation

    Private ReadOnly _operations As List(Of EditOperation)

    Public Sub New(editLayer As FeatureEditor, operations As List(Of EditOperation))
        MyBase.New(editLayer, operations.First().CopySelectedFeatures())
        _operations = operations
    End Sub

    Public Overrides Sub Apply()
        Using New FeatureChangedRedrawSuppressor(_ftEditor)
            For i As Integer = 0 To _operations.Count - 1
                _operations(i).Apply()
            Next
        End Using
    End Sub

    Public Overrides Sub Undo()
        Using New FeatureChangedRedrawSuppressor(_ftEditor)
            ' Runs in reverse so that each Undo sees the state its own Apply produced.
            For i As Integer = _operations.Count - 1 To 0 Step -1
                _operations(i).Undo()
            Next
        End Using
    End Sub
End Class

End Namespace
