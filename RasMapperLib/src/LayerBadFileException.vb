Partial Public Class Layer
    ''' <summary>
    ''' Thrown when a layer's source file lacks data it must have or holds it in a form that can't
    ''' be read (for example a result written by an older version).
    ''' </summary>
    Public Class BadFileException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerException As Exception)
            MyBase.New(message, innerException)
        End Sub
    End Class
End Class
