''' <summary>
''' Provides computation as well as serves as the interface between dialogs and
''' thread-safe code.
''' </summary>
''' <remarks></remarks>
Public Class Computable
    Implements RasMapperLib.Progress.IAmComputable
    ''' <summary>
    ''' Wraps an action so a progress display can run it. The title becomes the display header.
    ''' </summary>
    Private _title As String
    Private _operation As Action(Of Global.Utility.Progress.ProgressReporter)
    Private _cw As RasMapperLib.Progress.IDisplayProgress
    Sub New(ByVal operation As Action(Of Global.Utility.Progress.ProgressReporter), ByVal title As String)
        _operation = operation
        _title = title
    End Sub
    Public Sub Initialize(cw As RasMapperLib.Progress.IDisplayProgress) Implements RasMapperLib.Progress.IAmComputable.Initialize
        _cw = cw
        ' A Nothing title leaves the header untouched.
        If Not _title Is Nothing Then
            _cw.SetHeaderText(_title)
        End If
    End Sub
    Public Sub Run(ProgressReport As Action(Of Integer), CheckPendingCancellation As Func(Of Boolean)) Implements RasMapperLib.Progress.IAmComputable.Run
        ' The operation's reporter passes progress and cancellation through the window's
        ' delegates, and its messages become lines of the window.
        Dim reporter As New Global.Utility.Progress.ActionProgressReporter(ProgressReport, Sub(msg, msgType) _cw?.AddLine(msg), CheckPendingCancellation)
        ' Exceptions from the operation propagate to the caller.
        _operation.Invoke(reporter)
    End Sub
    Public Sub Complete() Implements RasMapperLib.Progress.IAmComputable.Complete
    End Sub
End Class
