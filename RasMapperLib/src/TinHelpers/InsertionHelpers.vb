Namespace TinHelpers
    ''' <summary>
    ''' given a point, it's current tri index and where it wants to go, this will give the edge index
    ''' on the left and right side of a breakline
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure InsertionHolePointTriangles
        ''' <summary>
        ''' the index of the triangle one side of the break
        ''' </summary>
        ''' <remarks></remarks>
        Public triangleLeft As Integer

        ''' <summary>
        ''' the index of the triangle the other side of the break
        ''' </summary>
        ''' <remarks></remarks>
        Public triangleRight As Integer
    End Structure

    ''' <summary>
    ''' Bit flags packed in one byte. The E0, E1 and E2 Break flags are 1, 2 and 4, the E0, E1 and
    ''' E2 Perim flags are 8, 16 and 32, and Deleted is 64. AnyPerimOrBreak is 63, so And with it
    ''' keeps the edge bits and drops Deleted; for example (64 Or 2) And 63 gives 2. Bit 128 is
    ''' unused.
    ''' </summary>
    Public Enum TriangleFlags As Byte
        ''' <summary>
        ''' The edge from the right angle side counterclockwise from the hypotenuse
        ''' </summary>
        ''' <remarks></remarks>
        E0Break = 1

        ''' <summary>
        ''' The edge from the hypotenuse to the first non-right angle point
        ''' </summary>
        ''' <remarks></remarks>
        E1Break = 2

        ''' <summary>
        ''' The other edge from the hypotenuse to the right angle vertex
        ''' </summary>
        ''' <remarks></remarks>
        E2Break = 4

        ''' <summary>
        ''' This edge from the first non-right angle point to the hypotenuse is an edge of the perimeter
        ''' </summary>
        ''' <remarks></remarks>
        E0Perim = 8

        ''' <summary>
        ''' This edge from the hypotenuse to the second non-right angle point is an edge of the perimeter
        ''' </summary>
        ''' <remarks></remarks>
        E1Perim = 16

        ''' <summary>
        ''' This edge from the right angle side is an edge of the perimeter
        ''' </summary>
        ''' <remarks></remarks>
        E2Perim = 32

        ''' <summary>
        ''' flagged for deletion
        ''' </summary>
        ''' <remarks></remarks>
        Deleted = 64

        ''' <summary>
        ''' used for masking
        ''' </summary>
        ''' <remarks></remarks>
        AnyPerimOrBreak = E0Break Or E1Break Or E2Break Or E0Perim Or E1Perim Or E2Perim
    End Enum
End Namespace
