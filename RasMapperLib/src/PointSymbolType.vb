''' <summary>
''' Marker shapes for point symbols, numbered from Square as 0 to Triangle as 5.
''' </summary>
Public Enum PointSymbolType
    Square = 0
    Circle
    Cross
    Diamond
    X
    Triangle
End Enum
