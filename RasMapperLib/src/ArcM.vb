''' <summary>
''' Describes a circular arc by its center, endpoints and turning direction, and converts it into
''' polyline vertices. Assign stores the geometry and takes the radius from the center-to-start
''' distance. GetPointMs then derives the swept angle from the endpoint bearings. It appends the
''' vertices to the caller's PointMs and leaves Angle and DeltaAngle set on the arc as a side
''' effect.
''' </summary>
Public Structure ArcM
    Public CenterPoint As PointM
    Public StartPoint As PointM
    Public EndPoint As PointM
    Public IsCCW As Boolean
    Public Radius As Double
    Public Angle As Double
    Public DeltaAngle As Double
    ''' <summary>
    ''' The maximum angular step, 2.5 degrees in radians. It is shared by every arc, so changing it
    ''' changes the vertex density of all of them.
    ''' </summary>
    Public Shared AngleDiscritization As Double = 2.5 * (Math.PI / 180)

    Public Sub Assign(ByVal centerPt As PointM, ByVal startPt As PointM, ByVal endPt As PointM, ByVal ccw As Boolean)
        Me.CenterPoint = centerPt
        Me.Radius = Me.CenterPoint.DistanceTo(startPt)
        Me.StartPoint = startPt
        Me.EndPoint = endPt
        Me.IsCCW = ccw
    End Sub

    Public Sub GetPointMs(ByVal includeStartPtEndPt As Boolean, ByVal pointMs As PointMs)
        Dim seg As SegmentM = Nothing
        'Compute the arc start and end angles.
        seg.Assign(Me.CenterPoint, Me.StartPoint)
        Dim startAngle As Double = seg.Bearing()
        seg.Assign(Me.CenterPoint, Me.EndPoint)
        Dim endAngle As Double = seg.Bearing()
        ' Unwrapping makes the sweep positive for counterclockwise arcs and negative for clockwise
        ' ones. For example, a counterclockwise arc from 350 to 10 degrees becomes 350 to 370, a
        ' sweep of 20 degrees.
        If Me.IsCCW = True Then
            If endAngle < startAngle Then
                endAngle += Math.PI * 2
            End If
        Else
            If endAngle > startAngle Then
                endAngle -= Math.PI * 2
            End If
        End If
        Me.Angle = endAngle - startAngle
        ' A 20 degree sweep gives 8 segments of 2.5 degrees each. If the sweep is zero, no
        ' interior points are added.
        Dim segCount As Integer = CInt(Math.Ceiling((Math.Abs(Me.Angle) / AngleDiscritization)))
        Me.DeltaAngle = Me.Angle / segCount

        If includeStartPtEndPt = True Then pointMs.Add(Me.StartPoint)

        Dim myBearing As Double = startAngle
        ' Only the segCount-1 interior vertices are computed here; the exact stored start and end
        ' points bracket them.
        For i As Integer = 1 To segCount - 1
            myBearing += Me.DeltaAngle
            pointMs.Add(Me.CenterPoint.X + Me.Radius * Math.Cos(myBearing), Me.CenterPoint.Y + Me.Radius * Math.Sin(myBearing))
        Next
        If includeStartPtEndPt = True Then pointMs.Add(Me.EndPoint)
    End Sub

End Structure
