Namespace EditLayers
    ''' <summary>
    ''' Holds back feature-changed redraws while alive. Meant for a Using block so redraws resume
    ''' even if the wrapped work throws. With no editor, suppression is global rather than per
    ''' editor.
    ''' </summary>
    Public Class FeatureChangedRedrawSuppressor : Implements IDisposable

        Private _ftEditor As FeatureEditor

        Public Sub New(Optional ftEditor As FeatureEditor = Nothing)
            _ftEditor = ftEditor

            If _ftEditor Is Nothing Then
                FeatureEditor.SupressFeatureChangedRedrawGlobal(True)
            Else
                _ftEditor.SupressFeatureChangedRedraw(True)
            End If
        End Sub

#Region " IDisposable Support "
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' disposedValue makes a second Dispose a no-op, so the matching False call is sent at
            ' most once.
            If Not Me.disposedValue Then
                If disposing Then

                    If _ftEditor Is Nothing Then
                        FeatureEditor.SupressFeatureChangedRedrawGlobal(False)
                    Else
                        _ftEditor.SupressFeatureChangedRedraw(False)
                    End If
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

    ''' <summary>
    ''' Holds back feature-changed events for one editor. There is no global fallback as in the
    ''' redraw suppressor, so an editor must be passed.
    ''' </summary>
    Public Class FeatureChangedEventFireSuppressor : Implements IDisposable

        Private _ftEditor As FeatureEditor

        Public Sub New(Optional ftEditor As FeatureEditor = Nothing)
            _ftEditor = ftEditor
            _ftEditor.SupressFeatureChangedEvent(True)
        End Sub

#Region " IDisposable Support "
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The flag makes repeated Dispose calls harmless; events are re-enabled at most once.
            If Not Me.disposedValue Then
                If disposing Then

                    _ftEditor.SupressFeatureChangedEvent(False)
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

End Namespace
