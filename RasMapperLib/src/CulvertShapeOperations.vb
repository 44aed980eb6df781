Public Module CulvertShapeOperations
    ''' <summary>
    ''' Emits n points from angle theta, stepping by incr; the end angle theta + n*incr is never
    ''' emitted, so the next arc supplies the joint. theta is ByVal, so the caller's copy is
    ''' unchanged.
    ''' </summary>
    Sub CircleSegments(ByVal h As Single, ByVal k As Single, ByVal r As Single, ByVal theta As Double, ByVal incr As Double, ByVal n As Long, ByVal dxy As List(Of Point2Double))
        For i = 0 To n - 1
            dxy.Add(New Point2Double(h + r * Math.Cos(theta), k + r * Math.Sin(theta)))
            theta += incr
        Next
    End Sub

    ''' <summary>
    ''' Same stepping as CircleSegments, but with separate x and y radii.
    ''' </summary>
    Sub EllipseSegments(ByVal h As Single, ByVal k As Single, ByVal rx As Single, ByVal ry As Single, ByVal theta As Double, ByVal incr As Double, ByVal n As Long, ByVal dxy As List(Of Point2Double))
        For i = 0 To n - 1
            dxy.Add(New Point2Double(h + rx * Math.Cos(theta), k + ry * Math.Sin(theta)))
            theta += incr
        Next
    End Sub

    Sub ConspanCulvert(ByVal inputRise As Single, ByVal inputSpan As Single, ByRef dxy As List(Of Point2Double))
        'Compute Conspan culvert shape.  Conspan is essentially a series of arch culverts stacked on each other

        Dim inRise As Single = inputRise
        Dim inSpan As Single = inputSpan
        ' Index of the largest table span (42) in spans.
        Dim cupperSpan As Long = 8

        Dim spans() As Single = {12, 14, 16, 20, 24, 28, 32, 36, 42}

        Dim i As Long
        Dim archRise As Single
        Dim dxyArch As New List(Of Point2Double)
        Dim riseUpper, riseLower As Single

        ' Spans below the table reuse the 12 shape scaled evenly in X and Y, e.g. a span of 10
        ' scales every point by 10/12.
        If inSpan < spans(0) Then
            ConspanCulvertArch(spans(0), archRise, dxyArch)
            For i = 0 To dxyArch.Count - 1
                dxyArch(i) = New Point2Double(dxyArch(i).X * inSpan / spans(0), dxyArch(i).Y * inSpan / spans(0))
            Next
            archRise = archRise * inSpan / spans(0)
        ElseIf inSpan = spans(cupperSpan) Then
            ConspanCulvertArch(spans(cupperSpan), archRise, dxyArch)
        ElseIf inSpan > spans(cupperSpan) Then
            ConspanCulvertArch(spans(cupperSpan), archRise, dxyArch)
            For i = 0 To dxyArch.Count - 1
                dxyArch(i) = New Point2Double(dxyArch(i).X * inSpan / spans(cupperSpan), dxyArch(i).Y * inSpan / spans(cupperSpan))
            Next
            archRise = archRise * inSpan / spans(cupperSpan)
        Else
            For i = 0 To cupperSpan
                If inSpan = spans(i) Then
                    ConspanCulvertArch(inSpan, archRise, dxyArch)
                    Exit For
                ElseIf inSpan > spans(i) AndAlso inSpan < spans(i + 1) Then
                    Dim dxyUpper As New List(Of Point2Double)
                    Dim dxyLower As New List(Of Point2Double)
                    ConspanCulvertArch(spans(i), riseLower, dxyLower)
                    ConspanCulvertArch(spans(i + 1), riseUpper, dxyUpper)
                    ' Linear blend between neighbouring table shapes, e.g. inSpan 18 gives
                    ' fraction 0.5 between 16 and 20. Blending point by point assumes both shapes
                    ' have the same number of points.
                    Dim fraction As Single = (inSpan - spans(i)) / (spans(i + 1) - spans(i))
                    Dim remainder As Single = 1 - fraction
                    archRise = riseLower * remainder + riseUpper * fraction
                    ' dxyArch refers to the same list as dxyUpper. Each element is read before it
                    ' is overwritten at the same index, so the read and the write must stay in one
                    ' statement.
                    dxyArch = dxyUpper
                    For j As Integer = 0 To dxyUpper.Count - 1
                        dxyArch(j) = New Point2Double(dxyLower(j).X * remainder + dxyUpper(j).X * fraction, dxyLower(j).Y * remainder + dxyUpper(j).Y * fraction)
                    Next
                    Exit For
                End If
            Next
        End If

        'Second part of algorithm will adjust culvert points to account for the change in the rise (dr and dx)
        If archRise > inRise Then
            ' An arch taller than the requested rise is squashed vertically, e.g. arch 6 and rise
            ' 4 multiply every Y by 4/6.
            For i = 0 To dxyArch.Count - 1
                dxyArch(i) = New Point2Double(dxyArch(i).X, dxyArch(i).Y * inRise / archRise)
            Next
            archRise = inRise
        End If

        ' A lower arch is lifted by the missing height and given floor points at ±span/2, which
        ' form vertical walls, e.g. rise 8 and arch 5 lift it by 3.
        If archRise < inRise Then
            dxy.Clear()
            dxy.Add(New Point2Double(inSpan / 2, 0))
            For i = 0 To dxyArch.Count - 1
                dxy.Add(New Point2Double(dxyArch(i).X, dxyArch(i).Y + (inRise - archRise)))
            Next
            dxy.Add(New Point2Double(-inSpan / 2, 0))
            Return
        End If

        dxy = dxyArch
    End Sub


    ''' <summary>
    ''' span must be one of the table values. Any other value leaves every n at zero, so no arc
    ''' points are generated.
    ''' </summary>
    Sub ConspanCulvertArch(span As Single, ByRef archRise As Single, dxy As List(Of Point2Double))

        'Compute Conspan culvert shape.  Conspan is essentially a series of arch culverts stacked on each other
        Dim nc As Long = 25 'Number of coordinates for each quadrant of arch

        'compute number of circular segments and radii to construct culvert
        Dim cupperSpan As Long = 2 * nc
        'number of circular connector features going to be used (max is [2,3])
        Const nconductors As Integer = 2
        ' Each array has nconductors + 1 = 3 slots. Shapes with two arcs leave n(2) at 0, so the
        ' third CircleSegments call adds nothing.
        Dim n(nconductors) As Long
        Dim r(nconductors) As Single
        'points for center
        Dim x0(nconductors) As Single
        Dim y0(nconductors) As Single
        'theta start angle
        Dim theta(nconductors) As Double
        Dim incr(nconductors) As Double
        ' Returns Single, so the angles carry single precision.
        Dim toRadians As Func(Of Single, Single) = Function(angle As Single) CSng(Math.PI / 180 * angle)
        Dim i As Integer

        Select Case span
            Case 12
                archRise = 3

                ' nc * 0.5 = 12.5 converts to Long with round-half-to-even, giving 12, and n(1)
                ' takes the other 13 so the quadrant totals 25.
                n(0) = nc * 0.5
                n(1) = nc - n(0)

                'lower connector
                r(0) = 30 / 12
                ' Centres the lower arc so that at theta 0 it starts on the floor at x = span/2.
                x0(0) = span / 2 - r(0)
                y0(0) = 0
                theta(0) = 0
                incr(0) = toRadians(73.74) / n(0)

                'upper connector
                r(1) = 15
                x0(1) = 0
                ' Puts the centre one radius below archRise, so the upper arc reaches archRise at
                ' 90 degrees.
                y0(1) = archRise - r(1)
                theta(1) = toRadians(73.74)
                incr(1) = toRadians(16.26) / n(1)

            Case 14
                archRise = 3

                n(0) = nc * 0.5
                n(1) = nc - n(0) - 1

                'lower connector
                r(0) = 30 / 12
                ' Built on a half-width of 6. The +1 shift below moves the start to 7, which is
                ' 14/2.
                x0(0) = 12 / 2 - r(0)
                y0(0) = 0
                theta(0) = 0
                incr(0) = toRadians(73.74) / n(0)

                'upper connector
                r(1) = 15
                x0(1) = 0
                y0(1) = archRise - r(1)
                theta(1) = toRadians(73.74)
                incr(1) = toRadians(16.26) / n(1)

            Case 16
                archRise = 3.53 '42 inches

                n(0) = nc * 0.5
                n(1) = nc - n(0)

                'lower connector
                r(0) = 3
                x0(0) = span / 2 - r(0)
                y0(0) = 0
                theta(0) = 0
                incr(0) = toRadians(65.85) / n(0)

                'upper connector
                r(1) = 12.59 / toRadians(28.85)
                x0(1) = 0
                y0(1) = archRise - r(1)
                theta(1) = toRadians(75.575)
                incr(1) = toRadians(14.425) / n(1)

            Case 20
                archRise = 4.13 '4ft '49.57 inches

                n(0) = nc * 0.5
                n(1) = nc - n(0)

                'lower connector
                r(0) = 3
                x0(0) = span / 2 - r(0)
                y0(0) = 0
                theta(0) = 0
                incr(0) = toRadians(65.85) / n(0)

                'upper connector
                r(1) = 16.77 / toRadians(38.43)
                x0(1) = 0
                y0(1) = archRise - r(1)
                theta(1) = toRadians(70.785)
                incr(1) = toRadians(19.215) / n(1)

            Case 24
                archRise = 4.93 '5ft '59.57

                n(0) = nc * 0.5
                n(1) = nc - n(0)

                'lower connector
                r(0) = 3
                x0(0) = span / 2 - r(0)
                y0(0) = 0
                theta(0) = 0
                incr(0) = toRadians(65.85) / n(0)

                'upper connector
                r(1) = 21.07 / toRadians(48.29)
                x0(1) = 0
                y0(1) = archRise - r(1)
                theta(1) = toRadians(65.855)
                incr(1) = toRadians(24.145) / n(1)
            Case 28
                archRise = 5.75 '69 inches

                ' nc * 0.33 = 8.25 gives 8, so the three arcs take 8, 8 and 9 points.
                n(0) = nc * 0.33
                n(1) = nc * 0.33
                n(2) = nc - n(0) - n(1)

                'lower connector
                r(0) = 4
                x0(0) = span / 2 - r(0)
                y0(0) = 0
                theta(0) = 0
                incr(0) = toRadians(56.39) / n(0)

                'middle connector
                r(1) = 10
                x0(1) = span / 2 - 1.79 - 5.535
                y0(1) = archRise - 1 - 1.42 - 8.328
                theta(1) = toRadians(56.39)
                incr(1) = toRadians(20.75) / n(1)

                'upper connector
                r(2) = 17.96 / toRadians(25.73)
                x0(2) = 0
                y0(2) = archRise - r(2)
                theta(2) = toRadians(77.135)
                incr(2) = toRadians(12.865) / n(2)
            Case 32
                archRise = 6.51 ''78 inches

                n(0) = nc * 0.33
                n(1) = nc * 0.33
                n(2) = nc - n(0) - n(1)


                'lower connector
                r(0) = 4
                x0(0) = span / 2 - r(0)
                y0(0) = 0
                theta(0) = 0
                incr(0) = toRadians(50.37) / n(0)

                'middle connector
                r(1) = 10
                x0(1) = span / 2 - 1.44 - 6.378
                y0(1) = archRise - 1.52 - 1.92 - 7.702
                theta(1) = toRadians(50.37)
                incr(1) = toRadians(23.81) / n(1)

                'upper connector
                r(2) = 22.09 / toRadians(31.64)
                x0(2) = 0
                y0(2) = archRise - r(2)
                theta(2) = toRadians(74.18)
                incr(2) = toRadians(15.82) / n(2)
            Case 36
                archRise = 7.39 '88.68

                n(0) = nc * 0.33
                n(1) = nc * 0.33
                n(2) = nc - n(0) - n(1)

                'lower connector
                r(0) = 4
                x0(0) = span / 2 - r(0)
                y0(0) = 0
                theta(0) = 0
                incr(0) = toRadians(44.88) / n(0)

                'middle connector
                r(1) = 10
                x0(1) = span / 2 - 1.16 - 7.086
                y0(1) = archRise - 2.17 - 2.4 - 7.056
                theta(1) = toRadians(44.88)
                incr(1) = toRadians(26.16) / n(1)

                'upper connector
                r(2) = 26.48 / toRadians(37.93)
                x0(2) = 0
                y0(2) = archRise - r(2)
                theta(2) = toRadians(71.035)
                incr(2) = toRadians(18.965) / n(2)
            Case 42
                archRise = 9.1875  ' 110.25

                n(0) = nc * 0.33
                n(1) = nc * 0.33
                n(2) = nc - n(0) - n(1)

                'lower connector
                r(0) = 4
                x0(0) = span / 2 - r(0)
                y0(0) = 0
                theta(0) = 0
                incr(0) = toRadians(33.55) / n(0)

                'middle connector
                r(1) = 10
                x0(1) = span / 2 - 9
                y0(1) = -3.3125
                theta(1) = toRadians(33.55)
                incr(1) = toRadians(32.87) / n(1)

                'upper connector
                r(2) = 40
                x0(2) = 0
                y0(2) = archRise - r(2)
                theta(2) = toRadians(66.42)
                incr(2) = toRadians(23.58) / n(2)
        End Select

        dxy.Clear()
        For i = 0 To nconductors
            CircleSegments(x0(i), y0(i), r(i), theta(i), incr(i), n(i), dxy)
        Next

        'extend first conspan dxy enough so that the last element has no 'X' value is at zero
        If span = 14.0 Then
            For i = 0 To dxy.Count - 1
                dxy(i) = New Point2Double(dxy(i).X + 1, dxy(i).Y)
            Next
            'add x=0.5 term to make sure last element is at zero
            dxy.Add(New Point2Double(0.5, dxy(dxy.Count - 1).Y))
        End If

        'fill out remaining points for dx,dy to create full culvert
        'Populate the next n points with zeros (they will be filled in with correct values in following step)
        Dim iStart As Long = dxy.Count
        ' Pads to 2 * nc + 1 = 51 slots: the apex at nc, then the left half from the mirror loop below.
        For i = dxy.Count To cupperSpan
            dxy.Add(New Point2Double())
        Next

        'Set the center of the arch to be at zero delta x.
        dxy(nc) = New Point2Double(0.0, archRise)

        'flip values from last segment to first segment
        For i = 0 To nc - 1
            ' Mirrors the right quarter into the tail in reverse order, so the outline runs from
            ' the right springing to the left.
            dxy(dxy.Count - 1 - i) = New Point2Double(-dxy(i).X, dxy(i).Y)
        Next

        'Remove any points (X=0 and Y=0)
        For i = dxy.Count - 1 To iStart - 1 Step -1
            ' Runs backward so that RemoveAt does not shift entries not yet checked. Points before
            ' iStart - 1 are never removed.
            If dxy(i).X = 0 AndAlso dxy(i).Y = 0 Then
                dxy.RemoveAt(i)
            End If
        Next

    End Sub

End Module
