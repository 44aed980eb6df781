''' <summary>
''' Nomenclature for the bounding box points.
''' </summary>
''' <remarks>UpperLeftOne is not a ModificationBoundingBoxIndices 
''' UpperLeftTwo is a rotation-invariant LeftMidside</remarks>
Public Enum ModificationBoundingBoxIndices
    ''' <summary>
    ''' Values 0 to 7 run clockwise around the box from the upper left. Keep these fixed
    ''' integers in order.
    ''' </summary>
    UpperLeftOne = 0
    UpperMidside = 1
    UpperRight = 2
    RightMidside = 3
    LowerRight = 4
    LowerMidside = 5
    LowerLeft = 6
    LeftMidside = 7
    UpperLeftTwo = 8
    Rotation = 9
End Enum
