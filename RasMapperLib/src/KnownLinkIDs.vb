''' <summary>
''' Integer keys for forward links, of the kind TryGetHecUrl takes.
''' </summary>
Public Class KnownLinkIDs
    ' National Levee Database
    Public Const NLD As Integer = 4
End Class
