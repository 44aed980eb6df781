''' <summary>
''' Returns the first-seen instance for equal text, storing unseen text, so equal strings share one
''' object.
''' </summary>
Public Class SingleString
    Private _dictionary As New Dictionary(Of String, String)
    Public Function GetFirstInstance(s As String) As String
        Dim s2 As String = s
        If _dictionary.TryGetValue(s2, s) Then
            s2 = s
        Else
            _dictionary.Add(s2, s2)
        End If
        Return s2
    End Function
End Class
