''' <summary>
''' Holds names for the breakline spacing attributes; the one-cell protection name is used directly
''' as a column key by the layer extensions.
''' </summary>
Public Class EnforceBreaklineConstants
    Public Const sPerimeterSpacing As String = "Perimeter Spacing"
    Public Const sNearSpacing As String = "Near Spacing"
    Public Const sNearRepeats As String = "Near Repeats"
    Public Const sFarSpacing As String = "Far Spacing"
    Public Const sEnforceOneCellProtection As String = "Enforce 1 Cell Protection Radius"
End Class
