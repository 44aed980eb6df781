''' <summary>
''' Holds off table reloads on a feature layer from construction until the first Dispose, which
''' turns reloads back on. Wrap a batch of edits in a Using block.
''' </summary>
Public Class FeatureTableReloadSuppressor : Implements IDisposable
    Private _ftl As FeatureLayer
    Public Sub New(ftl As FeatureLayer)
        _ftl = ftl
        _ftl.SuppressTableReload(True)
    End Sub

    Private disposedValue As Boolean ' To detect redundant calls
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                _ftl.SuppressTableReload(False)
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
End Class
