''' <summary>
''' Used to throw elsewhere for when a selection changes so that results rendering can be refreshed
''' </summary>
Public Class SelectionChangedEventArgs
    Inherits EventArgs

    Public Sub New(selType As SelectionType)
        Me.SelectionType = selType
    End Sub

    ''' <summary>
    ''' Unlike ChangeType this field is writable, so any handler may overwrite it.
    ''' </summary>
    Public SelectionType As SelectionType
End Class
