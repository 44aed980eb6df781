''' <summary>
''' Holds args for message logging events from RAS Mapper
''' </summary>
Public Class MessageLogEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Handlers can only tell whether the type is Header; every other message type looks the
    ''' same to them.
    ''' </summary>
    Sub New(msg As String, ty As Global.Utility.Progress.MessageType)
        Message = msg
        _type = ty
    End Sub
    Property Message As String
    Private _type As Global.Utility.Progress.MessageType = Global.Utility.Progress.MessageType.Default
    Public ReadOnly Property IsHeader As Boolean
        Get
            Return _type = Global.Utility.Progress.MessageType.Header
        End Get
    End Property
End Class

''' <summary>
''' Holds args for percent-done progress update events from RAS Mapper
''' </summary>
Public Class ProgressReportEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Details is an empty string, not Nothing, when the caller omits it.
    ''' </summary>
    Public Sub New(percentProgress As Single, Optional details As String = "")
        PercentComplete = percentProgress
        Me.Details = details
    End Sub

    Public ReadOnly Property PercentComplete As Single
    Public ReadOnly Property Details As String

End Class
