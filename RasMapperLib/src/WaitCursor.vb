''' <summary>
''' Shows the wait cursor on a control until disposed, so use it in a Using block.
''' </summary>
Public Class WaitCursor
    Implements IDisposable

    Private _ctrl As Control = Nothing
    Private _crsr As Cursor

    ' pass in the control you want to temporarily change the cursor on
    Public Sub New(ByVal ctrl As Control)
        ' With no control, both construction and disposal do nothing.
        If (ctrl Is Nothing) Then
            Return
        End If

        _ctrl = ctrl
        _crsr = _ctrl.Cursor
        _ctrl.Cursor = Cursors.WaitCursor
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If (_ctrl Is Nothing) Then
            Return
        End If

        ' Restores the cursor captured at construction, so nested uses unwind in order.
        _ctrl.Cursor = _crsr
    End Sub
End Class
