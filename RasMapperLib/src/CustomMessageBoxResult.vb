''' <summary>
''' Choices returned by a custom message box; a default value reads as Cancel.
''' </summary>
Public Enum CustomMessageBoxResult
    Cancel = 0
    Overwrite
    Append
End Enum
