Option Strict On
Namespace EditLayers.EditOperations
    ''' <summary>
    ''' Holds no resources. Dispose only records that it ran, so calling it again does nothing.
    ''' </summary>
    Public Class NoneSuppressor
        Implements IDisposable

#Region " IDisposable Support "
        ' To detect redundant calls
        Private disposedValue As Boolean

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                Me.disposedValue = True
            End If
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
