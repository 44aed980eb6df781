''' <summary>
''' Declares Warp as a class with no members of its own.
''' </summary>
Public Class Warp

End Class
