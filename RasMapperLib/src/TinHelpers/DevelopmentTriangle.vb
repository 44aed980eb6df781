Namespace TinHelpers
''' <summary>
''' A Class to Support Development of Unstructured Meshes. These are applicable where the edge
''' relationships have been completed. Methods within the class can be applied to updating these triangles
''' after modifications have been completed.
''' </summary>
''' <remarks></remarks>
Public Class DevelopmentTriangle
    ''' <summary>
    ''' p0 to p2 are point indices, and at0 to at2 are the indices of adjacent triangles. Edge 0
    ''' joins p0 and p1, edge 1 joins p1 and p2, and edge 2 joins p2 and p0.
    ''' </summary>
    Public p0, p1, p2 As Integer
    Public at0, at1, at2 As Integer

    ' Bitwise flags for breaklines and perimeters; bitmasks are 
    ' BL0: flags(0)=1; BL1: flags(1)=2; BL2: flags(2)=4; 
    ' PER0: flags(3)=8; PER1 flags(4)=16; PER2: flags(5)=32; 
    ' IsDeleted: flags(6)=64
    Private Flags As Byte


    ''' <summary>
    ''' No method in this class clears a bit, so edge and deleted marks are permanent once set.
    ''' </summary>
    Public Function GetFlags() As Byte
        Return Flags
    End Function

    ''' <summary>
    ''' Create a Triangle Structure based on Indicies
    ''' </summary>
    ''' <param name="p0"></param>
    ''' <param name="p1"></param>
    ''' <param name="p2"></param>
    ''' <param name="at0"></param>
    ''' <param name="at1"></param>
    ''' <param name="at2"></param>
    ''' <remarks>Should set breakline information from Edge List</remarks>
    Public Sub New(ByVal p0 As Integer, ByVal p1 As Integer, ByVal p2 As Integer, ByVal at0 As Integer, ByVal at1 As Integer, ByVal at2 As Integer)
        Me.p0 = p0
        Me.p1 = p1
        Me.p2 = p2
        Me.at0 = at0
        Me.at1 = at1
        Me.at2 = at2
        Me.Flags = 0
    End Sub

    ''' <summary>
    ''' Update the adjacent triangle information (e.g. during rearrangement process)
    ''' </summary>
    ''' <param name="sourceVal">Value to update</param>
    ''' <param name="destVal">The integer that should replace that index for the adjacent triangle.</param>
    ''' <remarks></remarks>
    Public Sub ChangeAT(ByVal sourceVal As Integer, ByVal destVal As Integer)
        ' Only the first slot holding sourceVal is replaced. If sourceVal appears in no slot, an
        ' exception is thrown.
        If at0 = sourceVal Then
            at0 = destVal
        ElseIf at1 = sourceVal Then
            at1 = destVal
        ElseIf at2 = sourceVal Then
            at2 = destVal
        Else
            Throw New ArgumentException("Triangle " & sourceVal.ToString & " does not exist as an AT triangle.")
        End If
    End Sub


    ''' <summary>
    ''' Any index other than 0, 1 or 2 throws.
    ''' </summary>
    Public Function AdjacentTriangleIdx(ByVal at012 As Integer) As Integer
        If at012 = 0 Then
            Return at0
        ElseIf at012 = 1 Then
            Return at1
        ElseIf at012 = 2 Then
            Return at2
        Else
            Throw New ArgumentException("at012")
        End If
    End Function

    Public Function AdjacentPointIdx(ByVal pt012 As Integer) As Integer
        If pt012 = 0 Then
            Return Me.p0
        ElseIf pt012 = 1 Then
            Return Me.p1
        ElseIf pt012 = 2 Then
            Return Me.p2
        Else
            Throw New ArgumentException("pt012")
        End If
    End Function

#Region "Flag structure Get/Set"
#Region "IsDeleted"
    Public Function IsDeleted() As Boolean
        Return (Me.Flags And 64) <> 0
    End Function

    Public Sub MarkDeleted()
        Me.Flags = Me.Flags Or 64
    End Sub
#End Region
#Region "Perimeter Marking"
    Public Sub SetEdge(e012 As Integer, isPerimeter As Boolean)
        ' Any e012 other than 0 or 1 is treated as edge 2. isPerimeter False marks a breakline,
        ' and two calls can set both marks on one edge.
        If e012 = 0 Then
            If isPerimeter Then
                Me.Flags = Me.Flags Or 8
            Else
                Me.Flags = Me.Flags Or 1
            End If
        ElseIf e012 = 1 Then
            If isPerimeter Then
                Me.Flags = Me.Flags Or 16
            Else
                Me.Flags = Me.Flags Or 2
            End If
        Else
            If isPerimeter Then
                Me.Flags = Me.Flags Or 32
            Else
                Me.Flags = Me.Flags Or 4
            End If
        End If
    End Sub

    'Helpers
    Public Function IsAnyEdgePerimOrBreakline() As Boolean
        ' 63 covers the six edge bits and excludes the deleted bit (64).
        Return (Me.Flags And 63) <> 0
    End Function

    Public Function IsEdge0Breakline() As Boolean
        Return (Me.Flags And 1) <> 0
    End Function

    Public Function IsEdge1Breakline() As Boolean
        Return (Me.Flags And 2) <> 0
    End Function
    Public Function IsEdge2Breakline() As Boolean
        Return (Me.Flags And 4) <> 0
    End Function
    Public Function IsEdge0Perimeter() As Boolean
        Return (Me.Flags And 8) <> 0
    End Function
    Public Function IsEdge1Perimeter() As Boolean
        Return (Me.Flags And 16) <> 0
    End Function
    Public Function IsEdge2Perimeter() As Boolean
        Return (Me.Flags And 32) <> 0
    End Function
#End Region
#End Region
#Region "Traversal Methods"
    ''' <summary>
    ''' Assuming that this triangle contains the aroundPointIdx, then one of two 
    ''' adjacent triangles exists in the aroundPoint's clockwise direction. This
    ''' function returns the adjacent triangle (or -1, if nonexistent) and sets the
    ''' reference variable isEdgeBLorPerim. 
    ''' </summary>
    ''' <param name="aroundPointIdx">Index of shared point against which we want to find a "clockwise" adjacent triangle.</param>
    ''' <param name="isEdgeBLorPerim">Returns true if the adjacent triangle exists and the edge shared with the triangle is a Breakline or Perimeter</param>
    ''' <returns>Index of adjacent triangle or -1, if neighboring triangle doesn't exist.</returns>
    ''' <remarks>No exceptions thrown if point or point's adjacent triangle is not found, rather isEdgeBLorPerim is not set and -1 is returned to indicate nonexistent.</remarks>
    Public Function GetCWTriangle(aroundPointIdx As Integer, ByRef isEdgeBLorPerim As Boolean) As Integer
        ' Going clockwise from a point crosses the edge that starts at it, so p0 uses edge 0 and
        ' at0.
        If Me.p0 = aroundPointIdx Then
            isEdgeBLorPerim = Me.IsEdge0Breakline OrElse Me.IsEdge0Perimeter
            Return Me.at0
        ElseIf Me.p1 = aroundPointIdx Then
            isEdgeBLorPerim = Me.IsEdge1Breakline OrElse Me.IsEdge1Perimeter
            Return Me.at1
        ElseIf Me.p2 = aroundPointIdx Then
            isEdgeBLorPerim = Me.IsEdge2Breakline OrElse Me.IsEdge2Perimeter
            Return Me.at2
        Else
            ' When the point is not in this triangle, isEdgeBLorPerim is left unchanged.
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Assuming that this triangle contains the aroundPointIdx, then one of two 
    ''' adjacent triangles exists in the aroundPoint's counterclockwise direction. This
    ''' function returns the adjacent triangle (or -1, if nonexistent) and sets the
    ''' reference variable isEdgeBLorPerim. 
    ''' </summary>
    ''' <param name="aroundPointIdx">Index of shared point against which we want to find a "counterclockwise" adjacent triangle.</param>
    ''' <param name="isEdgeBLorPerim">Returns true if the adjacent triangle exists and the edge shared with the triangle is a Breakline or Perimeter</param>
    ''' <returns>Index of adjacent triangle or -1, if neighboring triangle doesn't exist.</returns>
    ''' <remarks>No exceptions thrown if point or point's adjacent triangle is not found, rather isEdgeBLorPerim is not set and -1 is returned to indicate nonexistent.</remarks>
    Public Function GetCCWTriangle(aroundPointIdx As Integer, ByRef isEdgeBLorPerim As Boolean) As Integer
        ' Going counterclockwise crosses the edge that ends at the point, so p0 uses edge 2 and
        ' at2.
        If Me.p0 = aroundPointIdx Then
            isEdgeBLorPerim = Me.IsEdge2Breakline OrElse Me.IsEdge2Perimeter
            Return Me.at2
        ElseIf Me.p1 = aroundPointIdx Then
            isEdgeBLorPerim = Me.IsEdge0Breakline OrElse Me.IsEdge0Perimeter
            Return Me.at0
        ElseIf Me.p2 = aroundPointIdx Then
            isEdgeBLorPerim = Me.IsEdge1Breakline OrElse Me.IsEdge1Perimeter
            Return Me.at1
        Else
            Return -1
        End If
    End Function
#End Region

    ''' <summary>
    ''' Compute a circumcircle (hence CircleM struct) based upon the coordinates of 
    ''' the three triangle points.
    ''' </summary>
    ''' <param name="pts">The point coordinates that the triangle points are indexing</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CircumCircleCompute(pts As List(Of PointM)) As CircleM
        ' p0, p1 and p2 must be valid indices into pts.
        Dim circ As New CircleM
        circ.Compute(pts(Me.p0), pts(Me.p1), pts(Me.p2))
        Return circ
    End Function


    Public Shared Function CircumCircleCompute(p0 As PointM, p1 As PointM, p2 As PointM) As CircleM
        Dim circ As New CircleM
        circ.Compute(p0, p1, p2)
        Return circ
    End Function
End Class

End Namespace
