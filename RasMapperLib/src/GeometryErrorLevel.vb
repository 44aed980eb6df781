''' <summary>
''' Geometry error severities numbered 0 to 2 from Info through Fatal, so they compare by value.
''' </summary>
Public Enum GeometryErrorLevel
    Info = 0
    Warning
    Fatal
End Enum
