Imports System.ComponentModel
Imports Geospatial.GDALAssist
Imports RasMapperLib.Utilities
Imports Geospatial.Core
Imports System.Windows.Forms

''' <summary>
''' One grid change: its kind, the affected row indices and the new points. ReadOnly fixes only
''' the references; the lists stay as the caller passed them.
''' </summary>
Public Class DGVChangedEventArgs
    Inherits EventArgs

    Public ReadOnly ChangeType As DGVChangedType
    Public ReadOnly ChangedRowsIndices As IList(Of Integer)
    Public ReadOnly NewValues As IList(Of PointM)

    Public Sub New(changeType As DGVChangedType, changedRows As IList(Of Integer), newValue As IList(Of PointM))
        Me.ChangeType = changeType
        Me.ChangedRowsIndices = changedRows
        Me.NewValues = newValue
    End Sub

End Class

''' <summary>
''' Holds chaining on for the given EditPoints for as long as this object lives. Dispose turns
''' it off again, so wrap the grouped edits in a Using block to end chaining even when they
''' throw.
''' </summary>
Public Class DGVChangedChainer
    Implements IDisposable

    Private _editPoints As EditPoints
    Private _queuedChanges As New List(Of DGVChangedEventArgs)()

    Public Sub New(editPts As EditPoints)
        _editPoints = editPts
        ' Chaining starts at construction, not at first use.
        _editPoints.ChainDGVChanged(True)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' The flag is set after the first call, so a second Dispose does not call
        ' ChainDGVChanged(False) again.
        If Not Me.disposedValue Then
            If disposing Then
                _editPoints.ChainDGVChanged(False)
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
    End Sub
#End Region
End Class
