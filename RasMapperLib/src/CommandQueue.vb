''' <summary>
''' Declares an empty class with no members, so it holds no state and performs nothing.
''' </summary>
Public Class CommandQueue

End Class
