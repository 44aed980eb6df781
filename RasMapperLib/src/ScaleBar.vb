''' <summary>
''' Draws a right-aligned scale bar with a round-number label. The measurement delegate gives the
''' ground distance spanned by the box width for the current raster.
''' GetDenominationAndUnitFromMeasurement picks a round length, preferring one between half and all
''' of that distance, and switches from feet to miles or from meters to kilometers when the lower
''' units run out. Draw renders the bar. GetDrawnRectangle repeats the same calculation to report
''' the area covered, including the label.
''' </summary>
Public Class ScaleBar

    Private _bbox As Rectangle
    Private _units As SharedData.EnumUnits
    Private _getMeasurementLength As Func(Of RasterM, Double)
    ''' <summary>
    ''' Holds the last nonzero measurement, so a zero reading redraws at the previous scale; 0 means
    ''' nothing has been drawn yet.
    ''' </summary>
    Private _lastMeasurement As Double = 0

    Public ReadOnly Property Width As Integer
        Get
            Return _bbox.Width
        End Get
    End Property

    Public ReadOnly Property Height As Integer
        Get
            Return _bbox.Height
        End Get
    End Property

    Public Sub New(units As SharedData.EnumUnits, x As Integer, y As Integer, width As Integer, height As Integer, getMeasurementLength As Func(Of RasterM, Double))
        _bbox = New Rectangle(x, y, width, height)
        _units = units
        _getMeasurementLength = getMeasurementLength
    End Sub

    Public Sub SetTopLeft(x As Integer, y As Integer)
        _bbox = New Rectangle(x, y, _bbox.Width, _bbox.Height)
    End Sub


    ''' <summary>
    ''' The candidate lengths are in ascending order and are searched from the largest down.
    ''' </summary>
    Private _feetDenominations As Double() = {1, 5, 10, 20, 50, 100, 200, 500, 1000, 2000}
    Private _mileDenominations As Double() = {1, 2, 5, 10, 20, 50, 100, 200, 500}
    Private _meterDenominations As Double() = {0.1, 0.5, 1, 2, 5, 10, 20, 50, 100, 200, 500}
    Private _kilometerDenominations As Double() = {1, 2, 5, 10, 50, 100, 1000}
    Public Sub Draw(g As IGraphics, raster As RasterM)
        Dim measurementLength As Double = _getMeasurementLength.Invoke(raster)
        ' If there is no current or previous measurement, nothing is drawn.
        If measurementLength = 0 Then
            measurementLength = _lastMeasurement
            If measurementLength = 0 Then
                Return
            End If
        End If
        _lastMeasurement = measurementLength

        Dim denomination As Double = Double.MinValue
        Dim unitStr As String = ""

        If _units = SharedData.EnumUnits.USCustomary Then
            ' There are 5280 feet per mile and 1000 meters per kilometer, which are the
            ' conversions used when the lower units run out.
            GetDenominationAndUnitFromMeasurement(_feetDenominations, "ft", _mileDenominations, "mi", Function(measurement) measurement / 5280, measurementLength, denomination, unitStr)
        Else
            GetDenominationAndUnitFromMeasurement(_meterDenominations, "m", _kilometerDenominations, "km", Function(measurement) measurement / 1000, measurementLength, denomination, unitStr)
        End If

        'convert to pixels
        Dim dpp As Double = denomination / measurementLength
        Dim sbrush As SolidBrush = Utilities.Drawing.ColorToSolidBrush(Color.Black)
        Dim str As String = denomination.ToString + " " + unitStr
        Dim sfSize = g.MeasureString(str, SharedData.RegularFont)
        sfSize = New SizeF(sfSize.Width + 5, sfSize.Height)
        ' The bar starts delta pixels from the left edge, and the Integer conversion rounds; for
        ' example, 0.333 of a 150 px box gives 50.
        Dim delta As Integer = (1 - dpp) * _bbox.Width
        Using p = New Pen(Color.Black)
            ' The label ends 5 px left of the bar start, because of the padding added to its
            ' measured width.
            g.DrawString(str, SharedData.RegularFont, sbrush, New PointF(_bbox.Left + delta - sfSize.Width, _bbox.Top))
            ' Two half-height ticks with a horizontal line at mid-height; Width-1 keeps the right
            ' tick inside the box.
            g.DrawLine(p, New System.Drawing.Point(_bbox.Left + _bbox.Width - 1, _bbox.Top), New System.Drawing.Point(_bbox.Left + _bbox.Width - 1, _bbox.Top + CInt(_bbox.Height / 2))) ' Far Right vert
            g.DrawLine(p, New System.Drawing.Point(_bbox.Left + delta, _bbox.Top), New System.Drawing.Point(_bbox.Left + delta, _bbox.Top + CInt(_bbox.Height / 2))) 'Left Vert
            g.DrawLine(p, New System.Drawing.Point(_bbox.Left + delta, _bbox.Top + CInt(_bbox.Height / 2)), New System.Drawing.Point(_bbox.Left + _bbox.Width - 1, _bbox.Top + CInt(_bbox.Height / 2))) 'Horiz
        End Using


    End Sub
    Public Function GetDrawnRectangle(g As IGraphics, raster As RasterM) As Rectangle
        Dim measurementLength As Double = _getMeasurementLength.Invoke(raster)
        ' Unlike Draw, a zero measurement does not fall back to the last one and simply reports
        ' the full box.
        If measurementLength = 0 Then
            Return _bbox
        End If

        Dim denomination As Double = Double.MinValue
        Dim unitStr As String = ""

        If _units = SharedData.EnumUnits.USCustomary Then
            GetDenominationAndUnitFromMeasurement(_feetDenominations, "ft", _mileDenominations, "mi", Function(measurement) measurement / 5280, measurementLength, denomination, unitStr)
        Else
            GetDenominationAndUnitFromMeasurement(_meterDenominations, "m", _kilometerDenominations, "km", Function(measurement) measurement / 1000, measurementLength, denomination, unitStr)
        End If

        'convert to pixels
        Dim dpp As Double = denomination / measurementLength
        Dim str As String = denomination.ToString + " " + unitStr
        Dim sfSize = g.MeasureString(str, SharedData.RegularFont)
        sfSize = New SizeF(sfSize.Width + 5, sfSize.Height)
        Dim delta As Integer = (1 - dpp) * _bbox.Width
        Dim leftBound As Integer = _bbox.Left + delta - CInt(sfSize.Width)
        ' The rectangle spans from the label's left edge to the right tick.
        Dim rect As New Rectangle(leftBound, _bbox.Top, _bbox.Left + _bbox.Width - 1 - leftBound, _bbox.Height)


        Return rect

    End Function

    ''' <summary>
    ''' Overwrites measurementLength with the higher-unit value when it switches units, and leaves
    ''' unitStr empty until a choice is made.
    ''' </summary>
    Private Sub GetDenominationAndUnitFromMeasurement(lowerDenomination As Double(), lowerDenominationUnitStr As String, higherDenomination As Double(), higherDenominationUnitStr As String, lowerToHigherConversion As Func(Of Double, Double), ByRef measurementLength As Double, ByRef denomination As Double, ByRef unitStr As String)

        For i = lowerDenomination.Length - 1 To 0 Step -1
            Dim val As Double = lowerDenomination(i) / measurementLength
            ' Takes the largest candidate that is at least half and at most all of the length.
            If val <= 1 AndAlso val >= 0.5 Then
                denomination = lowerDenomination(i)
                unitStr = lowerDenominationUnitStr
                Exit For
            ElseIf val <= 1 AndAlso val < 0.5 Then
                If i + 1 = lowerDenomination.Length Then
                    'check higher units
                    Dim newMeasLength As Double = lowerToHigherConversion(measurementLength)
                    val = higherDenomination(0) / newMeasLength
                    If val <= 1 Then
                        Exit For
                    Else
                        denomination = lowerDenomination(i)
                        unitStr = lowerDenominationUnitStr
                        Exit For
                    End If
                Else
                    val = lowerDenomination(i + 1) / measurementLength
                    If val <= 1 Then
                        denomination = lowerDenomination(i + 1)
                        unitStr = lowerDenominationUnitStr
                        Exit For
                    Else
                        denomination = lowerDenomination(i)
                        unitStr = lowerDenominationUnitStr
                        Exit For
                    End If
                End If
            ElseIf val > 1 AndAlso i = 0 Then

                'very tiny scale; lets divide by two until we get a reasonable value
                Dim denom As Double = lowerDenomination(0) / 2
                Do While String.IsNullOrEmpty(unitStr)
                    val = denom / measurementLength
                    If val <= 1 Then
                        denomination = denom
                        unitStr = lowerDenominationUnitStr
                    End If
                    denom /= 2
                Loop

            End If
        Next

        ' Reached when one higher unit fits within the length; for example, 2500 m becomes 2.5 km,
        ' which selects 2 km.
        If String.IsNullOrEmpty(unitStr) Then
            'check higher units
            measurementLength = lowerToHigherConversion(measurementLength)
            Dim val As Double
            For i = higherDenomination.Length - 1 To 0 Step -1
                val = higherDenomination(i) / measurementLength
                If val <= 1 AndAlso val >= 0.5 Then
                    denomination = higherDenomination(i)
                    unitStr = higherDenominationUnitStr
                    Exit For
                ElseIf val <= 1 AndAlso val < 0.5 Then
                    If i + 1 = higherDenomination.Length Then
                        'check higher units
                        Dim checkVal As Double = higherDenomination(higherDenomination.Length - 1) * 2
                        val = checkVal / measurementLength
                        If val <= 1 Then
                            Exit For
                        Else
                            denomination = higherDenomination(i)
                            unitStr = higherDenominationUnitStr
                            Exit For
                        End If
                    Else
                        val = higherDenomination(i + 1) / measurementLength
                        If val <= 1 Then
                            denomination = higherDenomination(i + 1)
                            unitStr = higherDenominationUnitStr
                            Exit For
                        Else
                            denomination = higherDenomination(i)
                            unitStr = higherDenominationUnitStr
                            Exit For
                        End If
                    End If
                End If
            Next

            ' Keeps doubling from twice the largest candidate until it fits; for example, 5000 km
            ' gives 2000 km.
            Dim tempDen As Double = higherDenomination(higherDenomination.Length - 1) * 2
            Do While String.IsNullOrEmpty(unitStr)
                Dim newVal As Double = tempDen / measurementLength
                If newVal <= 1 Then
                    denomination = tempDen
                    unitStr = higherDenominationUnitStr
                End If
                tempDen *= 2
            Loop
        End If

    End Sub

End Class
