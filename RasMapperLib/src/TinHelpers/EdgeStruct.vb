' Value types that hold TIN edges by point index: a plain pair of points, and a hole-boundary edge
' that also records the triangles outside and inside it.
Namespace TinHelpers
Public Structure EdgeStruct
    Public p0 As Integer
    Public p1 As Integer

    Public Sub AssignPts(ByVal pt0 As Integer, ByVal pt1 As Integer)
        Me.p0 = pt0
        Me.p1 = pt1
    End Sub
End Structure

Public Structure InsertionHoleEdge
    Public p0 As Integer
    Public p1 As Integer
    Public outsideTriangle As Integer
    Public insideTriangle As Integer

    ''' <summary>
    ''' An inside triangle of -1 marks none.
    ''' </summary>
    Public Sub New(p0 as Integer, p1 As Integer, atOutside As Integer, Optional atInside As Integer = -1)
        Me.p0 = p0
        Me.p1 = p1
        Me.outsideTriangle = atOutside
        Me.insideTriangle = atInside
    End Sub
End Structure

End Namespace
