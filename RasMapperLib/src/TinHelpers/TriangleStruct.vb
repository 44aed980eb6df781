Namespace TinHelpers
''' <summary>
''' A value type, so changing a copy taken from a list or array does not change the stored element.
''' </summary>
Public Structure TriangleStruct
    Public p0 As Integer
    Public p1 As Integer
    Public p2 As Integer

    Public at0 As Integer
    Public at1 As Integer
    Public at2 As Integer

    ''' <summary>
    ''' Same low six bits as DevelopmentTriangle's flags. There is no deleted bit here.
    ''' </summary>
    Public EdgeType As Byte
    ' Bitmask: breakline on edge0/edge1/edge2 is 1/2/4,
    ' perimeter on edge0/edge1/edge2 is 8/16/32

    ''' <summary>
    ''' Assign primary structure points into this instance
    ''' </summary>
    ''' <param name="pt0"></param>
    ''' <param name="pt1"></param>
    ''' <param name="pt2"></param>
    ''' <remarks>Resets all adjacent triangles to -1</remarks>
    Public Sub AssignPoints(pt0 As Integer, pt1 As Integer, pt2 As Integer)
        Me.p0 = pt0
        Me.p1 = pt1
        Me.p2 = pt2
        ' Neighbours are reset to -1 meaning none, while EdgeType is kept.
        Me.at0 = -1
        Me.at1 = -1
        Me.at2 = -1
    End Sub

    ''' <summary>
    ''' Given First and Second point, find the associated edge number index of 0 1 or 2, assuming both point indexes are within this triangle
    ''' </summary>
    ''' <param name="pt0">Point A</param>
    ''' <param name="pt1">Point B</param>
    ''' <returns>0 for the edge p0-p1, 1 for the edge p1-p2, otherwise 2</returns>
    ''' <remarks></remarks>
    Public Function GetEdge(pt0 As Integer, pt1 As Integer) As Integer
        ' Any pair that is neither edge 0 nor edge 1 gives 2, including a pair of points that is
        ' not in this triangle.
        If (pt0 = p0 And pt1 = p1) OrElse (pt0 = p1 And pt1 = p0) Then
            Return 0
        ElseIf (pt0 = p1 And pt1 = p2) OrElse (pt0 = p2 And pt1 = p1) Then
            Return 1
        Else
            Return 2
        End If
    End Function

    ''' <summary>
    ''' Returns the Point Index of the first Point of an Edge with index 0, 1 or 2
    ''' </summary>
    ''' <param name="e012">Integer Index of Edge 0, 1 or 2</param>
    ''' <returns>Integer Index of First Point</returns>
    ''' <remarks></remarks>
    Public Function EdgePoint0(ByVal e012 As Integer) As Integer
        ' Edge e runs from point e to point (e+1) mod 3, so edge 2 runs from p2 to p0. Any value
        ' other than 0 or 1 means edge 2.
        If e012 = 0 Then
            Return p0
        ElseIf e012 = 1 Then
            Return p1
        Else
            Return p2
        End If
    End Function

    ''' <summary>
    ''' Returns the Point Index of the second Point of an Edge with index 0, 1 or 2
    ''' </summary>
    ''' <param name="e012">Integer Index of Edge 0, 1 or 2</param>
    ''' <returns>Integer Index of Second Point</returns>
    ''' <remarks></remarks>
    Public Function EdgePoint1(ByVal e012 As Integer) As Integer
        If e012 = 0 Then
            Return p1
        ElseIf e012 = 1 Then
            Return p2
        Else
            Return p0
        End If
    End Function

    ''' <summary>
    ''' Returns the Point Index of Point Index 0 1 or 2.
    ''' </summary>
    ''' <param name="p012">Integer Index of Point 0, 1 or 2</param>
    ''' <returns>Integer Index of Point</returns>
    ''' <remarks></remarks>
    Public Function Point(ByVal p012 As Integer) As Integer
        If p012 = 0 Then
            Return p0
        ElseIf p012 = 1 Then
            Return p1
        Else
            Return p2
        End If
    End Function

    ''' <summary>
    ''' Returns the Index of the third point assuming this triangle contains both input points.
    ''' </summary>
    ''' <param name="firstPoint"></param>
    ''' <param name="secondPoint"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ThirdPoint(firstPoint As Integer, secondPoint As Integer) As Integer
        ' Returns the first vertex matching neither input. When an input is not a vertex, this
        ' need not be the point opposite the given edge.
        If p0 <> firstPoint AndAlso p0 <> secondPoint Then
            Return p0
        ElseIf p1 <> firstPoint AndAlso p1 <> secondPoint Then
            Return p1
        Else
            Return p2
        End If
    End Function

    ''' <summary>
    ''' Orders the triangle's point indices by the values v0, v1 and v2 of its points.
    ''' </summary>
    ''' <param name="v0"></param>
    ''' <param name="v1"></param>
    ''' <param name="v2"></param>
    ''' <param name="min"></param>
    ''' <param name="mid"></param>
    ''' <param name="max"></param>
    ''' <remarks></remarks>
    Public Sub MinMidMaxV(v0 As Double, v1 As Double, v2 As Double, ByRef min As Integer, ByRef mid As Integer, ByRef max As Integer)
        ' Ties go to the earliest branch, so equal values give p0, p1, p2. NaN fails every test
        ' and gives p2, p1, p0.
        If v0 <= v1 AndAlso v1 <= v2 Then 'there are 3! = 6 permutations
            min = p0
            mid = p1
            max = p2
        ElseIf v0 <= v2 AndAlso v2 <= v1 Then
            min = p0
            mid = p2
            max = p1
        ElseIf v1 <= v0 AndAlso v0 <= v2 Then
            min = p1
            mid = p0
            max = p2
        ElseIf v1 <= v2 AndAlso v2 <= v0 Then
            min = p1
            mid = p2
            max = p0
        ElseIf v2 <= v0 AndAlso v0 <= v1 Then
            min = p2
            mid = p0
            max = p1
        Else
            min = p2
            mid = p1
            max = p0
        End If
    End Sub

#Region "AdjacentTriangle Methods"
    ''' <summary>
    ''' As the default property, tri(e) tests for a neighbour, and a negative index means none.
    ''' </summary>
    Default Public ReadOnly Property AdjacentTriangleExists(ByVal e012 As Integer) As Boolean
        Get
            If e012 = 0 Then
                Return at0 >= 0
            ElseIf e012 = 1 Then
                Return at1 >= 0
            Else
                Return at2 >= 0
            End If
        End Get
    End Property


    ReadOnly Property AdjacentTriangle(ByVal e012 As Integer) As Integer
        Get
            If e012 = 0 Then Return at0
            If e012 = 1 Then Return at1

            Return at2
        End Get
    End Property

    Property AdjacentTriangle(ByVal firstpoint As Integer, ByVal secondPoint As Integer) As Integer
        Get
            ' And binds tighter than OrElse, so each pair is matched as a unit in either order. A
            ' pair matching neither edge 0 nor edge 1 falls through to at2.
            If p0 = firstpoint And p1 = secondPoint _
                    OrElse p1 = firstpoint And p0 = secondPoint Then
                Return at0
            ElseIf (p1 = firstpoint And p2 = secondPoint) OrElse (p2 = firstpoint And p1 = secondPoint) Then
                Return at1

            End If
            Return at2
        End Get

        Set(ByVal Value As Integer)
            If p0 = firstpoint And p1 = secondPoint OrElse p1 = firstpoint And p0 = secondPoint Then
                at0 = Value
            ElseIf p1 = firstpoint And p2 = secondPoint OrElse p2 = firstpoint And p1 = secondPoint Then
                at1 = Value
            Else
                ' A pair that is not an edge of this triangle still overwrites at2.
                at2 = Value
            End If

        End Set
    End Property
#End Region

    ''' <summary>
    ''' Compute the plane coefficents of this triangle from the points of the input TIN
    ''' </summary>
    ''' <param name="TIN"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PlaneCoeffients(TIN As Tin) As PlaneM
        Dim planecoeffs As PlaneM = Nothing


        Dim pt0oftri As PointM = TIN.PointM(p0)
        Dim pt1oftri As PointM = TIN.PointM(p1)
        Dim pt2oftri As PointM = TIN.PointM(p2)


        ' A, B and C form the cross product of the two edge deltas, which is the plane normal. The
        ' points (0,0,0), (1,0,0) and (0,1,0) give A=0, B=0, C=1 and D=0. Collinear points give a
        ' zero normal.
        Dim circDelta1 As PointM = pt0oftri.Delta(pt1oftri)
        Dim circDelta2 As PointM = pt0oftri.Delta(pt2oftri)
        ' X Coefficents
        planecoeffs.A = circDelta1.Y * circDelta2.Z - circDelta1.Z * circDelta2.Y
        ' Y Coefficents
        planecoeffs.B = circDelta1.Z * circDelta2.X - circDelta1.X * circDelta2.Z
        ' Z Coefficents
        planecoeffs.C = circDelta1.X * circDelta2.Y - circDelta1.Y * circDelta2.X
        ' Offset in Ax + By + Cz + D = 0
        planecoeffs.D = -planecoeffs.A * pt0oftri.X - planecoeffs.B * pt0oftri.Y - planecoeffs.C * pt0oftri.Z

        ' The M plane is built only when the first point has an M value. Otherwise E to H keep
        ' their default values.
        If Not Double.IsNaN(pt0oftri.M) Then
            planecoeffs.E = circDelta1.Y * circDelta2.M - circDelta1.M * circDelta2.Y

            planecoeffs.F = circDelta1.M * circDelta2.X - circDelta1.X * circDelta2.M

            ' Swapping Z for M does not change the X and Y parts of the cross product, so the M
            ' coefficient equals C.
            planecoeffs.G = planecoeffs.C

            ' Offset in Ex + Fy + Gm + H = 0
            planecoeffs.H = -planecoeffs.E * pt0oftri.X - planecoeffs.F * pt0oftri.Y - planecoeffs.G * pt0oftri.M
        End If

        Return planecoeffs
    End Function

#Region "EdgeType Flags"
    Public Function IsEdge0Breakline() As Boolean
        Return (Me.EdgeType And 1) <> 0
    End Function

    Public Function IsEdge1Breakline() As Boolean
        Return (Me.EdgeType And 2) <> 0
    End Function
    Public Function IsEdge2Breakline() As Boolean
        Return (Me.EdgeType And 4) <> 0
    End Function
    Public Function IsEdge0Perimeter() As Boolean
        Return (Me.EdgeType And 8) <> 0
    End Function
    Public Function IsEdge1Perimeter() As Boolean
        Return (Me.EdgeType And 16) <> 0
    End Function
    Public Function IsEdge2Perimeter() As Boolean
        Return (Me.EdgeType And 32) <> 0
    End Function
#End Region
End Structure


End Namespace
