' Merges the extrema sequences of several locations into one series of windows, each a time span
' with a shared slope and the range of values seen across every location. Combine builds a min/max
' envelope and a combined slope for each time step up to the first location's last extremum. It
' then groups runs of equal slope into streaks and turns each streak into a Window. An empty list
' gives Nothing, and a single location uses its own ToWindowSeries.
Namespace ArrivalTime
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Class MultiLocationTimeSeriesExtrema
        Inherits List(Of TimeSeriesExtrema)

        ''' <returns>Returns Nothing if the MultiLocationTimeSeriesExtrema object contains no TimeSeriesExtrema.</returns>
        Public Function Combine() As WindowSeries
            If Me.Count = 0 Then
                Return Nothing
            ElseIf Me.Count = 1 Then
                Return Me(0).ToWindowSeries()
            Else
                Me.Validate()
                'The time of the last extremum at the first location
                Dim lastTime As Integer = Me(0).Last.LocalExtrema.Time
                ' The envelope arrays hold one entry for each time step from 0 to lastTime. The
                ' slope array holds one fewer, because slope i describes the interval from time i
                ' to i+1.
                Dim envelopeMinimum(lastTime) As Single
                Dim envelopeMaximum(lastTime) As Single
                Dim overallSlopes(lastTime - 1) As Slope
                ' These start values are neutral under Min and Max, so the first real value
                ' replaces them and untouched entries never change the window ranges computed
                ' below.
                For index As Integer = 0 To lastTime
                    envelopeMinimum(index) = Single.MaxValue
                    envelopeMaximum(index) = Single.MinValue
                Next
                For locationIndex As Integer = 0 To Me.Count - 1
                    For extremaIndex As Integer = 0 To Me(locationIndex).Count - 2
                        Dim extremum1 As LocalExtremaValue = Me(locationIndex)(extremaIndex)
                        Dim extremum2 As LocalExtremaValue = Me(locationIndex)(extremaIndex + 1)
                        ' Every step from extremum1 up to, but not including, extremum2 belongs to
                        ' this segment. The segment's range is taken as bounded by its two
                        ' endpoint values, so both of them widen the envelope.
                        For timeIndex = extremum1.LocalExtrema.Time To extremum2.LocalExtrema.Time - 1
                            Dim overallSlope As Slope = overallSlopes(timeIndex)
                            'Set the running envelope data
                            envelopeMinimum(timeIndex) = Math.Min(envelopeMinimum(timeIndex), extremum1.Value)
                            envelopeMaximum(timeIndex) = Math.Max(envelopeMaximum(timeIndex), extremum1.Value)
                            envelopeMinimum(timeIndex) = Math.Min(envelopeMinimum(timeIndex), extremum2.Value)
                            envelopeMaximum(timeIndex) = Math.Max(envelopeMaximum(timeIndex), extremum2.Value)
                            'Set the running slope data
                            If extremum1.LocalExtrema.Extrema = ExtremaType.Minima Then
                                If locationIndex = 0 OrElse overallSlope = Slope.Increasing Then
                                    overallSlopes(timeIndex) = Slope.Increasing
                                Else
                                    overallSlopes(timeIndex) = Slope.Indeterminate
                                End If
                            Else
                                If locationIndex = 0 OrElse overallSlope = Slope.Decreasing Then
                                    overallSlopes(timeIndex) = Slope.Decreasing
                                Else
                                    overallSlopes(timeIndex) = Slope.Indeterminate
                                End If
                            End If
                        Next
                    Next
                Next
                ' Each call collects the runs of consecutive slope entries that match one slope
                ' value, so the three lists together split the steps by slope.
                Dim increasingStreaks As List(Of ListExtensionMethods.Streak) = ListExtensionMethods.MutuallyExclusiveStreaks(overallSlopes, Function(sl As Slope) sl = Slope.Increasing)
                Dim decreasingStreaks As List(Of ListExtensionMethods.Streak) = ListExtensionMethods.MutuallyExclusiveStreaks(overallSlopes, Function(sl As Slope) sl = Slope.Decreasing)
                Dim indeterminateStreaks As List(Of ListExtensionMethods.Streak) = ListExtensionMethods.MutuallyExclusiveStreaks(overallSlopes, Function(sl As Slope) sl = Slope.Indeterminate)
                ' These give the lowest and highest envelope values over an inclusive range of
                ' time steps.
                Dim minimum = Function(startTime As Integer, stopTime As Integer) As Single
                                  Dim value As Single = Single.MaxValue
                                  For time As Integer = startTime To stopTime
                                      value = Math.Min(value, envelopeMinimum(time))
                                  Next
                                  Return value
                              End Function
                Dim maximum = Function(startTime As Integer, stopTime As Integer) As Single
                                  Dim value As Single = Single.MinValue
                                  For time As Integer = startTime To stopTime
                                      value = Math.Max(value, envelopeMaximum(time))
                                  Next
                                  Return value
                              End Function
                Dim windowSeries As New WindowSeries()
                For Each Streak As ListExtensionMethods.Streak In increasingStreaks
                    Dim startTime As Integer = Streak.StartIndex
                    ' The window ends one step past the streak's last slope index, because that
                    ' slope covers the interval ending there. For example, slopes 2 to 4 give a
                    ' window from time 2 to 5, with its range taken over envelope entries 2 to 5.
                    Dim envelopeEndTime As Integer = Streak.StopIndex + 1
                    ' Only streaks with a nonzero StreakType become windows.
                    If Streak.StreakType <> 0 Then
                        Dim windowMinimum As Single = minimum(startTime, envelopeEndTime)
                        Dim windowMaximum As Single = maximum(startTime, envelopeEndTime)
                        windowSeries.Add(New Window(startTime, envelopeEndTime, windowMinimum, windowMaximum, Slope.Increasing))
                    End If
                Next
                For Each Streak As ListExtensionMethods.Streak In decreasingStreaks
                    Dim startTime As Integer = Streak.StartIndex
                    Dim envelopeEndTime As Integer = Streak.StopIndex + 1
                    If Streak.StreakType <> 0 Then
                        Dim windowMinimum As Single = minimum(startTime, envelopeEndTime)
                        Dim windowMaximum As Single = maximum(startTime, envelopeEndTime)
                        windowSeries.Add(New Window(startTime, envelopeEndTime, windowMinimum, windowMaximum, Slope.Decreasing))
                    End If
                Next
                For Each Streak As ListExtensionMethods.Streak In indeterminateStreaks
                    Dim startTime As Integer = Streak.StartIndex
                    Dim envelopeEndTime As Integer = Streak.StopIndex + 1
                    If Streak.StreakType <> 0 Then
                        Dim windowMinimum As Single = minimum(startTime, envelopeEndTime)
                        Dim windowMaximum As Single = maximum(startTime, envelopeEndTime)
                        windowSeries.Add(New Window(startTime, envelopeEndTime, windowMinimum, windowMaximum, Slope.Indeterminate))
                    End If
                Next
                ' Windows are added grouped by slope type, so sorting puts them in the order
                ' defined by Window's own comparison.
                windowSeries.Sort()
                Return windowSeries
            End If
        End Function

        Private Sub Validate()

        End Sub

    End Class

End Namespace
