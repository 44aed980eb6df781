''' <summary>
''' Identifies how meteorology is given: at points, gridded, constant, or Unknown.
''' </summary>
Public Enum MeteorologyMode
    Point
    Gridded
    Constant
    Unknown
End Enum
