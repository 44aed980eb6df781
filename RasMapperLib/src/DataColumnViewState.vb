''' <summary>
''' Three view states for a data column; FreeRange is the default zero value.
''' </summary>
Public Enum DataColumnViewState
    FreeRange
    GrayedOut
    Invisible
End Enum
