' Builds OxyPlot series, axes and polygon annotations for time series, profiles and filled areas,
' and works out padded axis ranges from them. Series builders take parallel arrays and return
' Nothing when an array is missing or the lengths differ. Profile overloads unpack each profile
' with GetXYVals and then hand the arrays to the array versions. Axis factories tag their axes
' with XAxisKey and YAxisKey, the same keys GetAreaSeries assigns, so those series bind to these
' axes. The AxisMinMax overloads form a chain: a list of series is split by series type, each type
' is reduced to arrays of X and Y, and each non-empty array is padded by ExpandAxisRangeDefault.
Imports OxyPlot
Imports OxyPlot.Series
Imports OxyPlot.Annotations
Imports OxyPlot.Axes


Namespace Oxy
Public Class OxyMethods

    ''' <summary>
    ''' StandardXAxis, StandardYAxis and GetAreaSeries all read these constants, so changing a value
    ''' changes both sides of the axis binding together.
    ''' </summary>
    Public Const XAxisKey As String = "XAxisKey"
    Public Const YAxisKey As String = "YAxisKey"

    ''' <summary>
    ''' Public Shared lists, so a change made through one caller is seen by every other caller in
    ''' the process.
    ''' </summary>
    Public Shared Colors As New List(Of OxyColor)({OxyColors.Blue, OxyColors.CadetBlue, OxyColors.DarkBlue, OxyColors.DeepPink, OxyColors.Gold, OxyColors.Purple, OxyColors.DarkGray, OxyColors.HotPink, OxyColors.LightBlue, OxyColors.ForestGreen, OxyColors.SlateGray})
    Public Shared TerrainColors As New List(Of OxyColor)({OxyColors.Brown, OxyColors.Green, OxyColors.Orange, OxyColors.Black, OxyColors.Red})

    'Put in functions to return commonly-used series, axes, etc.

    'general series
    Public Shared Function GetTimeSeries(ByVal label As String, ByVal units As String, ByVal dates() As DateTime, ByVal values() As Single, ByVal color As OxyColor) As LineSeries
        ' Guards run in this order: Nothing, then length mismatch, then empty. Each failure
        ' returns Nothing instead of throwing, so callers must check for Nothing before adding the
        ' series to a plot.
        If dates Is Nothing OrElse values Is Nothing Then
            Return Nothing
        ElseIf dates.Count <> values.Count Then
            Return Nothing
        ElseIf values.Count = 0 Then
            Return Nothing
        Else
            Dim timeSeries As LineSeries = New LineSeries()
            timeSeries.Title = label
            timeSeries.MarkerType = MarkerType.Circle
            timeSeries.Color = color
            ' Tracker placeholders: {0} is the series title, {2} the X value, shown as a date and
            ' time because X holds DateTimeAxis doubles, and {4} the Y value to two decimals,
            ' followed by the units.
            timeSeries.TrackerFormatString = "{0}" & vbLf & "Time: {2:MM-dd-yyyy HH:mm}" & vbLf & "Value: {4:0.00} " & units
            For i As Integer = 0 To values.Count - 1
                ' Each date is turned into the numeric form DateTimeAxis uses, so the series needs
                ' a DateTimeAxis such as StandardDateAxis for its X values to read as times.
                timeSeries.Points.Add(New DataPoint(DateTimeAxis.ToDouble(dates(i)), values(i)))
            Next
            Return timeSeries
        End If
    End Function

    Public Shared Function GetPointSeries(ByVal label As String, ByVal units As String, ByVal dates() As DateTime, ByVal values() As Single, ByVal color As OxyColor) As ScatterSeries
        If dates Is Nothing OrElse values Is Nothing Then
            Return Nothing
        ElseIf dates.Count <> values.Count Then
            Return Nothing
        ElseIf values.Count = 0 Then
            Return Nothing
        Else
            Dim pointSeries As ScatterSeries = New ScatterSeries()
            pointSeries.Title = label
            pointSeries.MarkerType = MarkerType.Circle
            ' ScatterSeries draws only markers, so the colour goes on MarkerFill rather than on a
            ' line colour.
            pointSeries.MarkerFill = color
            pointSeries.TrackerFormatString = "{0}" & vbLf & "Time: {2:MM-dd-yyyy HH:mm}" & vbLf & "Value: {4:0.00} " & units
            For i As Integer = 0 To values.Count - 1
                pointSeries.Points.Add(New OxyPlot.Series.ScatterPoint(DateTimeAxis.ToDouble(dates(i)), values(i)))
            Next
            Return pointSeries
        End If
    End Function

    ''' <summary>
    ''' Same three guards as the dated overload. X values are taken as given rather than converted
    ''' from dates, and no tracker format is set, so OxyPlot's default tracker text applies.
    ''' </summary>
    Public Shared Function GetPointSeries(ByVal label As String, ByVal xValues() As Single, ByVal yValues() As Single, ByVal color As OxyColor) As ScatterSeries
        If xValues Is Nothing OrElse yValues Is Nothing Then
            Return Nothing
        ElseIf xValues.Count <> yValues.Count Then
            Return Nothing
        ElseIf xValues.Count = 0 Then
            Return Nothing
        Else
            Dim pointSeries As ScatterSeries = New ScatterSeries()
            pointSeries.Title = label
            pointSeries.MarkerType = MarkerType.Circle
            For i As Integer = 0 To xValues.Count - 1
                pointSeries.Points.Add(New OxyPlot.Series.ScatterPoint(CType(xValues(i), Double), CType(yValues(i), Double)))
            Next
            Return pointSeries
        End If
    End Function

    Public Shared Function GetPointSeries(ByVal label As String, ByVal pointValues As List(Of PointM), ByVal color As OxyColor) As ScatterSeries
        ' IsNullOrEmpty treats a Nothing list and a zero-count list the same way, in one check.
        If pointValues.IsNullOrEmpty Then
            Return Nothing
        Else
            Dim pointSeries As ScatterSeries = New ScatterSeries()
            pointSeries.Title = label
            pointSeries.MarkerType = MarkerType.Circle
            pointSeries.MarkerFill = color
            For i As Integer = 0 To pointValues.Count - 1
                pointSeries.Points.Add(New OxyPlot.Series.ScatterPoint(pointValues(i).X, pointValues(i).Y))
            Next
            Return pointSeries
        End If
    End Function

    ''' <summary>
    ''' Unlike the point builders, there is no empty check: two empty arrays pass the guards and
    ''' give a series with no points. When useTracker is False, TrackerFormatString keeps the
    ''' LineSeries default.
    ''' </summary>
    Public Shared Function GetLineSeries(ByVal label As String, ByVal xAxisUnits As String, ByVal yAxisUnits As String, ByVal xValues() As Single, ByVal yValues() As Single, ByVal color As OxyColor, Optional ByVal useTracker As Boolean = True) As LineSeries
        If xValues Is Nothing OrElse yValues Is Nothing Then
            Return Nothing
        ElseIf xValues.Count <> yValues.Count Then
            Return Nothing
        Else
            Dim ls As New LineSeries()
            ls.Title = label
            ls.Color = color
            ls.MarkerType = MarkerType.Circle
            If useTracker Then ls.TrackerFormatString = "{0}" & vbLf & "X: {2:0.00}" & xAxisUnits & vbLf & "Value: {4:0.00} " & yAxisUnits
            For i As Integer = 0 To yValues.Count - 1
                ls.Points.Add(New DataPoint(CType(xValues(i), Double), CType(yValues(i), Double)))
            Next
            Return ls
        End If
    End Function

    Public Shared Function GetAreaSeries(ByVal label As String, ByVal xBottom() As Single, ByVal yBottom() As Single,
                                         ByVal xTop() As Single, ByVal yTop() As Single,
                                         ByVal color As OxyColor) As AreaSeries
        ' Bottom and top arrays are only checked in pairs, so the two boundaries may have
        ' different numbers of points. Points holds the bottom line and Points2 the top, and
        ' AreaSeries fills the space between them.
        If xBottom Is Nothing OrElse yBottom Is Nothing OrElse xTop Is Nothing OrElse yTop Is Nothing Then
            Return Nothing
        ElseIf xBottom.Count <> yBottom.Count Then
            Return Nothing
        ElseIf xTop.Count <> yTop.Count Then
            Return Nothing
        Else
            Dim aSeries As New AreaSeries()
            aSeries.Title = label
            aSeries.Color = color
            ' Binding to the shared keys means the plot must hold axes with these keys, which
            ' StandardXAxis and StandardYAxis provide.
            aSeries.XAxisKey = XAxisKey
            aSeries.YAxisKey = YAxisKey
            For i As Integer = 0 To yBottom.Count - 1
                'Fill area
                aSeries.Points.Add(New DataPoint(CDbl(xBottom(i)), CDbl(yBottom(i))))
            Next
            For i As Integer = 0 To yTop.Count - 1
                'Fill area
                aSeries.Points2.Add(New DataPoint(CDbl(xTop(i)), CDbl(yTop(i))))
            Next
            Return aSeries
        End If
    End Function

    '2D profile methods
    Public Shared Function GetLineSeries(ByVal label As String, ByVal xAxisUnits As String, ByVal yAxisUnits As String, ByVal values As Profile, ByVal color As OxyColor, Optional ByVal useTracker As Boolean = True) As LineSeries
        'Uses the secondary elevations
        If values Is Nothing Then
            Return Nothing
        Else
            Dim xVals() As Single = Nothing
            Dim yVals() As Single = Nothing
            ' GetXYVals fills both arrays through its arguments. If either is left as Nothing, the
            ' array overload returns Nothing.
            values.GetXYVals(xVals, yVals)
            Return GetLineSeries(label, xAxisUnits, yAxisUnits, xVals, yVals, color, useTracker)
        End If
    End Function

    Public Shared Function GetAreaSeries(ByVal label As String, ByVal values1 As Profile, ByVal values2 As Profile, ByVal color As OxyColor) As AreaSeries
        If values1 Is Nothing OrElse values2 Is Nothing Then
            Return Nothing
        Else
            Dim xBottom() As Single = Nothing
            Dim yBottom() As Single = Nothing
            Dim xTop() As Single = Nothing
            Dim yTop() As Single = Nothing
            ' values1 gives the bottom boundary and values2 the top, so the argument order decides
            ' which profile becomes Points and which becomes Points2.
            values1.GetXYVals(xBottom, yBottom)
            values2.GetXYVals(xTop, yTop)
            Return GetAreaSeries(label, xBottom, yBottom, xTop, yTop, color)
        End If
    End Function

    Public Shared Function GetAreaSeriesPaintIfGT(ByVal label As String, ByVal highValues As Profile, ByVal lowValues As Profile, ByVal color As OxyColor, Optional allXValuesMatch As Boolean = True) As AreaSeries
        If highValues Is Nothing OrElse lowValues Is Nothing Then
            Return Nothing
        Else
            Dim xHigh() As Single = Nothing
            Dim yHigh() As Single = Nothing
            Dim xLow() As Single = Nothing
            Dim yLow() As Single = Nothing
            ' Arrays are unpacked in the same high/low order the array overload expects; swapping
            ' the profiles would flip which one is painted over.
            highValues.GetXYVals(xHigh, yHigh)
            lowValues.GetXYVals(xLow, yLow)
            Return GetAreaSeriesPaintIfGT(label, xHigh, yHigh, xLow, yLow, color, allXValuesMatch)
        End If
    End Function

    Public Shared Function GetAreaSeriesPaintIfGT(ByVal label As String, ByVal xHigh() As Single, ByVal yHigh() As Single, ByVal xLow() As Single, ByVal yLow() As Single, ByVal color As OxyColor, Optional allXValuesMatch As Boolean = True) As AreaSeries
        If xHigh Is Nothing OrElse yHigh Is Nothing OrElse xLow Is Nothing OrElse yLow Is Nothing Then
            Return Nothing
        ElseIf xHigh.Count <> yHigh.Count Then
            Return Nothing
        ElseIf xLow.Count <> yLow.Count Then
            Return Nothing
        Else
            If allXValuesMatch Then
                ' High and low points are paired by index below, so the two X arrays must have the
                ' same length; otherwise the result is Nothing.
                If xHigh.Count <> xLow.Count Then Return Nothing
            Else
                Throw New NotImplementedException
            End If

            Dim aSeries As New AreaSeries()

            aSeries.Title = label
            aSeries.Color = color
            If allXValuesMatch Then
                ' The upper boundary takes the larger value at each index, so the area is painted
                ' only where high exceeds low. For example, high 5 over low 3 fills from 3 to 5.
                ' High 2 over low 4 gives top 4 and bottom 4, which has zero height. The upper X
                ' also takes the larger X, which matters only when the paired X values differ.
                For i As Integer = 0 To yHigh.Count - 1
                    'Ensure boundary line is on the top
                    aSeries.Points.Add(New DataPoint(Math.Max(xHigh(i), xLow(i)), Math.Max(yHigh(i), yLow(i))))
                    aSeries.Points2.Add(New DataPoint(xLow(i), yLow(i)))
                Next
            Else
                Throw New NotImplementedException
            End If
            Return aSeries
        End If
    End Function

    ''' <summary>
    ''' The result is a TwoColorAreaSeries whose Limit is the WSEL. The line, the markers, the
    ''' broken-line segments and the first fill all have alpha 0, so the only visible part is Fill2,
    ''' painted in the given colour on its side of the limit.
    ''' </summary>
    Public Shared Function GetWSELAreaSeries(ByVal label As String, ByVal xValues() As Single, ByVal yValues() As Single,
                                             ByVal color As OxyColor, ByVal WSEL As Single, Optional encrLeft As Single = Single.NaN, Optional encrRight As Single = Single.NaN) As TwoColorAreaSeries
        If xValues Is Nothing OrElse yValues Is Nothing Then
            Return Nothing
        ElseIf xValues.Count <> yValues.Count Then
            Return Nothing
        Else
            Dim aSeries As New TwoColorAreaSeries()

            aSeries.Title = label
            aSeries.Color = OxyColor.FromArgb(0, 0, 0, 0)

            aSeries.Fill = aSeries.Color

            ' Limit is the Y value at which TwoColorAreaSeries switches between its first and
            ' second colour sets.
            aSeries.Limit = CType(WSEL, Double)
            aSeries.Color2 = OxyColor.FromArgb(0, 0, 0, 0)
            aSeries.MarkerFill = OxyColor.FromArgb(0, 0, 0, 0) 'Not visible marker
            aSeries.BrokenLineColor = OxyColor.FromArgb(0, 0, 0, 0) 'Not visible line segment

            aSeries.Fill2 = color


            For i As Integer = 0 To yValues.Count - 1
                'Check encroachment limits
                Dim xVal As Double = xValues(i)
                ' Both encroachment bounds default to NaN, and any comparison with NaN is False,
                ' so with the defaults no point is skipped. With encrLeft 100 and encrRight 400,
                ' points at x = 90 and x = 410 are dropped, while x = 100 and x = 400 are kept.
                If xVal < encrLeft Then
                    Continue For
                ElseIf xVal > encrRight Then
                    Continue For
                Else
                    'Fill area
                    aSeries.Points.Add(New DataPoint(xVal, CType(yValues(i), Double)))
                End If
            Next
            Return aSeries
        End If
    End Function

    'Standard axes methods

    Public Shared Function StandardYAxis(ByVal title As String, ByVal units As String,
                                         Optional ByVal minAxisVal As Double = Double.NaN,
                                         Optional ByVal maxAxisVal As Double = Double.NaN) As LinearAxis
        ' Custom limits apply only when both min and max are given; a single bound is ignored
        ' here, unlike in StandardXAxis.
        Dim yAxis As New LinearAxis
        yAxis.Position = AxisPosition.Left
        yAxis.Title = title
        yAxis.Key = YAxisKey
        yAxis.MajorGridlineStyle = LineStyle.Solid
        yAxis.MinorGridlineStyle = LineStyle.Dash
        yAxis.Unit = units
        If (Not Double.IsNaN(minAxisVal)) AndAlso (Not Double.IsNaN(maxAxisVal)) Then
            'Custom y-axis min-max values
            If minAxisVal >= maxAxisVal Then
                ' An empty or inverted range is replaced by a one-unit window centred on the max.
                ' Min 12 with max 10 becomes 9.5 to 10.5, and so does min 10 with max 10.
                minAxisVal = maxAxisVal - 0.5
                maxAxisVal = maxAxisVal + 0.5
            End If
            ' AbsoluteMinimum and AbsoluteMaximum limit how far the user can pan or zoom, not just
            ' the first view.
            yAxis.AbsoluteMinimum = minAxisVal
            yAxis.AbsoluteMaximum = maxAxisVal
        End If
        Return yAxis
    End Function

    Public Shared Function StandardXAxis(ByVal title As String, ByVal units As String,
                                         Optional ByVal minAxisVal As Double = Double.NaN,
                                         Optional ByVal maxAxisVal As Double = Double.NaN) As LinearAxis
        Dim xAxis As New LinearAxis
        xAxis.Position = AxisPosition.Bottom
        xAxis.Title = title
        xAxis.Key = XAxisKey
        xAxis.MajorGridlineStyle = LineStyle.Solid
        xAxis.MinorGridlineStyle = LineStyle.Dash
        xAxis.Unit = units
        ' Each bound is applied on its own here; NaN leaves OxyPlot's default, which is unlimited.
        If (Not Double.IsNaN(minAxisVal)) Then xAxis.AbsoluteMinimum = minAxisVal
        If (Not Double.IsNaN(maxAxisVal)) Then xAxis.AbsoluteMaximum = maxAxisVal
        Return xAxis
    End Function

    Public Shared Function StandardDateAxis(Optional ByVal minAxisVal As Double = Double.NaN,
                                            Optional ByVal maxAxisVal As Double = Double.NaN) As DateTimeAxis
        ' The nested CustomDateTimeAxis is used so that ticks are spaced out when they would crowd
        ' together.
        Dim xAxis As New CustomDateTimeAxis
        xAxis.Position = AxisPosition.Bottom
        ' If either bound is NaN, the midpoint is NaN and DatetimeTitle returns the plain "Time"
        ' title.
        xAxis.Title = DatetimeTitle((minAxisVal + maxAxisVal) / 2)
        xAxis.MajorGridlineStyle = LineStyle.Solid
        xAxis.MinorGridlineStyle = LineStyle.Dash
        xAxis.Unit = Nothing
        ' The label format drops time parts that are zero. A tick with non-zero milliseconds shows
        ' them, a tick on a whole minute shows hours and minutes, and a tick exactly at midnight
        ' shows only day, month and year.
        xAxis.LabelFormatter = Function(time As Double) As String
                                   Dim d As DateTime = DateTimeAxis.ToDateTime(time)
                                   Dim dateString As String

                                   'This fixes the axis labels, which tend to repeat
                                   'Resets tick sizes
                                   Dim majorLabelValues As List(Of Double) = Nothing
                                   Dim majorTickValues As List(Of Double) = Nothing
                                   Dim minorTickValues As List(Of Double) = Nothing

                                   xAxis.GetTickValues(majorLabelValues, majorTickValues, minorTickValues)

                                   If d.Millisecond <> 0 Then
                                       dateString = d.ToString("ddMMMyyyy HHmm:ss.fff")
                                   ElseIf d.Second <> 0 Then
                                       dateString = d.ToString("ddMMMyyyy HHmm:ss")
                                   ElseIf d.Hour <> 0 OrElse d.Minute <> 0 Then
                                       dateString = d.ToString("ddMMMyyyy HHmm")
                                   Else
                                       dateString = d.ToString("ddMMMyyyy")
                                   End If
                                   Return dateString
                               End Function
        If (Not Double.IsNaN(minAxisVal)) Then xAxis.AbsoluteMinimum = minAxisVal
        If (Not Double.IsNaN(maxAxisVal)) Then xAxis.AbsoluteMaximum = maxAxisVal

        'Added this to handle zoom/pan events that can change the time axis
        AddHandler xAxis.AxisChanged, Sub(ob, ev) xAxis.Title = OxyMethods.DatetimeTitle(xAxis)

        Return xAxis
    End Function

    ''' <summary>
    ''' Uses the visible range (ActualMinimum and ActualMaximum), so after a zoom or pan the title
    ''' gives the date at the centre of what is shown.
    ''' </summary>
    Public Shared Function DatetimeTitle(ByVal axis As DateTimeAxis) As String
        Return DatetimeTitle((axis.ActualMinimum + axis.ActualMaximum) / 2)
    End Function

    Public Shared Function DatetimeTitle(ByVal time As Double) As String
        ' NaN arrives when StandardDateAxis was called without one of its bounds. The date uses
        ' the current culture's short date pattern.
        If Not Double.IsNaN(time) Then
            'Set the title according to the date centered on the axis view
            Dim d As DateTime = DateTimeAxis.ToDateTime(time)
            Return "Time (" & d.ToShortDateString() & ")"
        Else
            Return "Time"
        End If
    End Function

    'Axis min-max
    Public Shared Sub AxisMinMax(ByVal series As List(Of OxyPlot.Series.Series),
                                 ByRef minXAxis As Double, ByRef maxXAxis As Double,
                                 ByRef minYAxis As Double, ByRef maxYAxis As Double)
        'Handle different series types individually 
        'specify min and max values for x and y axes
        'Cast the singles to doubles within the functions so no loss of precision 
        'happens when column data is added to list
        Dim xVals As New List(Of Single)
        Dim xMaxVals As New List(Of Single)
        Dim yVals As New List(Of Single)
        Dim yMaxVals As New List(Of Single)
        ' Per-series outputs, overwritten by each typed overload before being added to the lists.
        Dim thisMinX, thisMaxX, thisMinY, thisMaxY As Double
        If series IsNot Nothing Then
            For Each serie In series
                ' Series are dispatched by runtime type in this order. HeatMapSeries is skipped
                ' and adds nothing to the range, and any other series type throws
                ' NotImplementedException, so one such series makes the whole call fail.
                If TypeOf serie Is LineSeries Then
                    AxisMinMax(DirectCast(serie, LineSeries), thisMinX, thisMaxX, thisMinY, thisMaxY)
                ElseIf TypeOf serie Is ScatterSeries Then
                    AxisMinMax(DirectCast(serie, ScatterSeries), thisMinX, thisMaxX, thisMinY, thisMaxY)
                ElseIf TypeOf serie Is AreaSeries Then
                    AxisMinMax(DirectCast(serie, AreaSeries), thisMinX, thisMaxX, thisMinY, thisMaxY)
                ElseIf TypeOf serie Is TwoColorAreaSeries Then
                    AxisMinMax(DirectCast(serie, TwoColorAreaSeries), thisMinX, thisMaxX, thisMinY, thisMaxY)
                ElseIf TypeOf serie Is HeatMapSeries Then
                    Continue For
                Else
                    Throw New NotImplementedException
                End If
                ' Each collected range already carries the 2% padding from ExpandAxisRangeDefault,
                ' so the combined range is the union of the padded ranges.
                xVals.Add(thisMinX)
                yVals.Add(thisMinY)
                xMaxVals.Add(thisMaxX)
                yMaxVals.Add(thisMaxY)
            Next
        End If
        If xVals.Count > 0 AndAlso yVals.Count > 0 Then
            minXAxis = xVals.Min()
            minYAxis = yVals.Min()
            maxXAxis = xMaxVals.Max()
            maxYAxis = yMaxVals.Max()

            ' A flat combined range gives a min equal to the max, because 2% of zero is zero; for
            ' example, a single point at x = 3 gives 3 to 3. Adding 0.01 keeps the axis span
            ' positive.
            If maxXAxis <= minXAxis Then maxXAxis = minXAxis + 0.01
            If maxYAxis <= minYAxis Then maxYAxis = minYAxis + 0.01
        Else
            ' With no usable series, including a Nothing list or one holding only heat maps, both
            ' axes fall back to 0 to 1.
            minXAxis = 0
            maxXAxis = 1
            minYAxis = 0
            maxYAxis = 1
        End If
    End Sub

    Public Shared Sub AxisMinMax(ByVal series As LineSeries,
                                 ByRef minXAxis As Double, ByRef maxXAxis As Double,
                                 ByRef minYAxis As Double, ByRef maxYAxis As Double)
        ' X and Y are padded separately from the series points; an empty series gives 0 to 1 on
        ' both.
        AxisMinMax(series.Points.Select(Function(pt) pt.X).ToArray(), minXAxis, maxXAxis)
        AxisMinMax(series.Points.Select(Function(pt) pt.Y).ToArray(), minYAxis, maxYAxis)
    End Sub

    Public Shared Sub AxisMinMax(ByVal series As ScatterSeries,
                                 ByRef minXAxis As Double, ByRef maxXAxis As Double,
                                 ByRef minYAxis As Double, ByRef maxYAxis As Double)
        AxisMinMax(series.Points.Select(Function(pt) pt.X).ToArray(), minXAxis, maxXAxis)
        AxisMinMax(series.Points.Select(Function(pt) pt.Y).ToArray(), minYAxis, maxYAxis)
    End Sub

    ''' <summary>
    ''' The range covers both boundaries. An empty Points2 gets 0 to 1 from the array overload, and
    ''' those values then enter the Min and Max, so the range stretches to include 0 and 1.
    ''' </summary>
    Public Shared Sub AxisMinMax(ByVal series As AreaSeries,
                                 ByRef minXAxis As Double, ByRef maxXAxis As Double,
                                 ByRef minYAxis As Double, ByRef maxYAxis As Double)
        'Get both main and second elevation values
        Dim minXVal1, maxXVal1, minXVal2, maxXVal2 As Double
        AxisMinMax(series.Points.Select(Function(pt) pt.X).ToArray(), minXVal1, maxXVal1)
        AxisMinMax(series.Points2.Select(Function(pt) pt.X).ToArray(), minXVal2, maxXVal2)
        minXAxis = Math.Min(minXVal1, minXVal2)
        maxXAxis = Math.Max(maxXVal1, maxXVal2)
        Dim minYVal1, maxYVal1, minYVal2, maxYVal2 As Double
        AxisMinMax(series.Points.Select(Function(pt) pt.Y).ToArray(), minYVal1, maxYVal1)
        AxisMinMax(series.Points2.Select(Function(pt) pt.Y).ToArray(), minYVal2, maxYVal2)
        minYAxis = Math.Min(minYVal1, minYVal2)
        maxYAxis = Math.Max(maxYVal1, maxYVal2)
    End Sub

    ''' <summary>
    ''' Only Points is read, so the range follows the single line that GetWSELAreaSeries fills.
    ''' </summary>
    Public Shared Sub AxisMinMax(ByVal series As TwoColorAreaSeries,
                                 ByRef minXAxis As Double, ByRef maxXAxis As Double,
                                 ByRef minYAxis As Double, ByRef maxYAxis As Double)
        Dim minXVal1, maxXVal1 As Double
        AxisMinMax(series.Points.Select(Function(pt) pt.X).ToArray(), minXVal1, maxXVal1)
        minXAxis = minXVal1
        maxXAxis = maxXVal1
        Dim minYVal1, maxYVal1 As Double
        AxisMinMax(series.Points.Select(Function(pt) pt.Y).ToArray(), minYVal1, maxYVal1)
        minYAxis = minYVal1
        maxYAxis = maxYVal1
    End Sub

    Public Shared Sub AxisMinMax(ByVal dates As IList(Of DateTime),
                                 ByRef minAxis As Double, ByRef maxAxis As Double)
        AxisMinMax(dates.Select(Function(d) DateTimeAxis.ToDouble(d)).ToArray(), minAxis, maxAxis)
    End Sub

    Public Shared Sub AxisMinMax(ByVal dates As IList(Of IList(Of DateTime)),
                                 ByRef minAxis As Double, ByRef maxAxis As Double)
        ' All inner date lists are merged into one sequence, so the range spans every list at
        ' once.
        AxisMinMax(dates.SelectMany(Function(dst) dst).Select(Function(dt) DateTimeAxis.ToDouble(dt)).ToArray(), minAxis, maxAxis)
    End Sub

    Public Shared Sub AxisMinMax(ByVal values As IList(Of IList(Of Double)),
                                 ByRef minAxis As Double, ByRef maxAxis As Double)
        AxisMinMax(values.SelectMany(Function(vls) vls).ToArray(), minAxis, maxAxis)
    End Sub

    Public Shared Sub AxisMinMax(ByVal values As IList(Of Single()),
                                 ByRef minAxis As Double, ByRef maxAxis As Double)
        ' Nothing entries in the outer list count as empty arrays, so they neither throw nor
        ' affect the range. If every array is empty, the 0 to 1 fallback applies.
        AxisMinMax(values.SelectMany(Function(vls) If(vls Is Nothing, New Single() {}, vls)).ToArray(), minAxis, maxAxis)
    End Sub

    Public Shared Sub AxisMinMax(ByVal values As Double(),
                                 ByRef minAxis As Double, ByRef maxAxis As Double)

        ' Nothing or zero-length input falls back to 0 to 1, which also keeps Min and Max from
        ' throwing on an empty sequence.
        If IsNullOrEmpty(values) Then
            minAxis = 0
            maxAxis = 1
            Exit Sub
        End If

        Dim actMin As Double = values.Min(Function(d) d)
        Dim actMax As Double = values.Max(Function(d) d)
        ExpandAxisRangeDefault(actMin, actMax, minAxis, maxAxis)
    End Sub

    Public Shared Sub AxisMinMax(ByVal values As Single(),
                                 ByRef minAxis As Double, ByRef maxAxis As Double)
        If IsNullOrEmpty(values) Then
            minAxis = 0
            maxAxis = 1
            Exit Sub
        End If

        ' The Single results widen to Double on assignment, before padding.
        Dim actMin As Double = values.Min(Function(d) d)
        Dim actMax As Double = values.Max(Function(d) d)
        ExpandAxisRangeDefault(actMin, actMax, minAxis, maxAxis)
    End Sub

    ''' <summary>
    ''' Pads each end by 2% of the span. Actual values 100 to 200 give a span of 100 and padding of
    ''' 2, so the axis runs from 98 to 202. A zero span adds nothing and leaves min equal to max.
    ''' </summary>
    Public Shared Sub ExpandAxisRangeDefault(ByVal actualMin As Double, ByVal actualMax As Double, ByRef minAxis As Double, ByRef maxAxis As Double)
        Dim fullRange As Double = actualMax - actualMin
        Dim additional As Double = 0.02 * fullRange
        minAxis = actualMin - additional
        maxAxis = actualMax + additional
    End Sub

    'Annotations 
    'Used to color area under a line series based on the values of another profile or array.
    Public Shared Function GetColorUnderAnnotations(ByVal drawUnder As LineSeries, ByVal colorByValues() As Single, ByVal minY As Double, ByVal polySurfaceFill As SurfaceFill) As List(Of PolygonAnnotation)
        ' Repeats the single minY once per colour value so every point shares the same baseline.
        ' colorByValues must not be Nothing, because its Count is read before the other overload
        ' checks it.
        Return GetColorUnderAnnotations(drawUnder, colorByValues, Enumerable.Repeat(CSng(minY), colorByValues.Count).ToArray, polySurfaceFill)
    End Function

    ''' <summary>
    ''' Splits the area between drawUnder and the minY baseline into polygons, one for each run of
    ''' consecutive points whose colorByValues fall in the same band of polySurfaceFill.ColorValues.
    ''' Each polygon is filled with that band's ColorScale colour and drawn below the series. An
    ''' empty line series makes Points.First throw.
    ''' </summary>
    Public Shared Function GetColorUnderAnnotations(ByVal drawUnder As LineSeries, ByVal colorByValues() As Single, ByVal minY() As Single, ByVal polySurfaceFill As SurfaceFill) As List(Of PolygonAnnotation)
        'Validate inputs
        'MUST BE THE SAME LENGTH!
        Dim points As List(Of DataPoint) = drawUnder.Points
        If points Is Nothing OrElse
            colorByValues Is Nothing OrElse
            minY Is Nothing OrElse
            minY.Count <> points.Count OrElse
            points.Count <> colorByValues.Count Then
            Throw New ArgumentException("Input profile and input values must be the same length.")
        End If
        Dim annotations As New List(Of PolygonAnnotation)
        Dim minX As Double = drawUnder.Points.First.X
        Dim maxX As Double = drawUnder.Points.Last.X
        Dim currentAnnotation As PolygonAnnotation = Nothing
        Dim previousColorValueIndex As Integer = -1
        Dim bottomPolygonPoints As New List(Of DataPoint)
        'Must start at the END at the NaN to the first data point
        'for easier annotation construction
        For i = points.Count - 1 To 0 Step -1
            ' Walking from the last point to the first, top points go into the polygon in falling
            ' index order, while their baseline partners wait in bottomPolygonPoints. Those are
            ' added in reverse when the run ends, so the outline closes as a ring.
            Dim thisPoint As DataPoint = New DataPoint(points(i).X, points(i).Y)
            'Find which color area thisPoint falls into
            Dim thisValue As Single = colorByValues(i)
            ' Band index is j-1 for the first j from 1 whose ColorValues(j) is at least the value;
            ' values above every entry take the last index. With ColorValues 0, 5, 10: the value 3
            ' gives 0, the value 5 gives 0, 7 gives 1, 12 gives 2, and -1 gives 0.
            Dim thisColorValueIndex As Integer = polySurfaceFill.ColorValues.Count - 1
            For j = 1 To polySurfaceFill.ColorValues.Count - 1
                If thisValue <= polySurfaceFill.ColorValues(j) Then
                    thisColorValueIndex = j - 1
                    Exit For
                End If
                'Greater than the last value.  thisColorValueIndex already set
            Next
            ' A run closes when the band changes or at index 0, so the final run is also emitted.
            ' The closing point is added to the old polygon and also starts the new one, so
            ' neighbouring polygons share that edge and leave no gap.
            If previousColorValueIndex <> thisColorValueIndex OrElse i = 0 Then
                'Different color area or first point
                'Close the last annotation if not the first point
                If i <> points.Count - 1 Then
                    currentAnnotation.Points.Add(thisPoint)
                    currentAnnotation.Points.Add(New DataPoint(points(i).X, minY(i)))
                    ' Example: a run opened at index 9 that closes at index 5 has top points 9, 8,
                    ' 7, 6 and 5, then the base at 5, then the stored bases 6, 7, 8 and 9, which
                    ' walk back along minY to the start.
                    currentAnnotation.Points.AddRangeReverse(bottomPolygonPoints)
                    annotations.Add(currentAnnotation)
                End If
                'New annotation- Add the current point separately, otherwise there would be no annotation
                currentAnnotation = New PolygonAnnotation
                currentAnnotation.Points.Add(thisPoint)
                bottomPolygonPoints.Clear()
                bottomPolygonPoints.Add(New DataPoint(thisPoint.X, minY(i)))
                ' ColorScale.Colors is indexed by band, so it needs an entry for every band index
                ' reached. The System.Drawing colour is copied channel by channel into an
                ' OxyColor, alpha included.
                Dim newColor As System.Drawing.Color = polySurfaceFill.ColorScale.Colors(thisColorValueIndex)
                Dim newOxyColor As OxyColor = OxyColor.FromArgb(newColor.A, newColor.R, newColor.G, newColor.B)
                currentAnnotation.Layer = AnnotationLayer.BelowSeries
                currentAnnotation.Fill = newOxyColor
                previousColorValueIndex = thisColorValueIndex
            Else
                currentAnnotation.Points.Add(thisPoint)
                bottomPolygonPoints.Add(New DataPoint(thisPoint.X, minY(i)))
            End If
        Next
        Return annotations
    End Function

    ''' <summary>
    ''' Variant with different banding: a value takes the index of the first ColorValues entry
    ''' strictly greater than it. With ColorValues 0, 5, 10, the value 3 maps to 1 and the value 5
    ''' maps to 2, where GetColorUnderAnnotations gives 0 for both. Only the base under a run's
    ''' first point is kept, so each polygon's bottom is a straight edge between two base points.
    ''' </summary>
    Public Shared Function GetColorUnderAnnotationsOld(ByVal drawUnder As LineSeries, ByVal colorByValues() As Single, ByVal minY() As Single, ByVal polySurfaceFill As SurfaceFill) As List(Of PolygonAnnotation)
        'Validate inputs
        'MUST BE THE SAME LENGTH!
        Dim points As List(Of DataPoint) = drawUnder.Points
        If points Is Nothing OrElse
            colorByValues Is Nothing OrElse
            minY Is Nothing OrElse
            minY.Count <> points.Count OrElse
            points.Count <> colorByValues.Count Then
            Throw New ArgumentException("Input profile and input values must be the same length.")
        End If
        Dim annotations As New List(Of PolygonAnnotation)
        Dim minX As Double = drawUnder.Points.First.X
        Dim maxX As Double = drawUnder.Points.Last.X
        Dim currentAnnotation As PolygonAnnotation = Nothing
        Dim bottomPoint As DataPoint
        Dim previousColorValueIndex As Integer = -1
        For i = points.Count - 1 To 0 Step -1
            Dim thisPoint As DataPoint = New DataPoint(points(i).X, points(i).Y)
            'Find which color area thisPoint falls into
            Dim thisValue As Single = colorByValues(i)
            Dim thisColorValueIndex As Integer = polySurfaceFill.ColorValues.Count - 1
            For j = 0 To polySurfaceFill.ColorValues.Count - 1
                If thisValue < polySurfaceFill.ColorValues(j) Then
                    thisColorValueIndex = j
                    Exit For
                End If
                'Greater than the last value.  thisColorValueIndex already set
            Next
            If previousColorValueIndex <> thisColorValueIndex OrElse i = 0 Then
                'Different color area or first point
                'Close the last annotation if not the first point
                If i <> points.Count - 1 Then
                    currentAnnotation.Points.Add(thisPoint)
                    currentAnnotation.Points.Add(New DataPoint(points(i).X, minY(i)))
                    currentAnnotation.Points.Add(bottomPoint)
                    annotations.Add(currentAnnotation)
                End If
                'New annotation- Add the current point separately, otherwise there would be no annotation
                currentAnnotation = New PolygonAnnotation
                currentAnnotation.Points.Add(thisPoint)
                bottomPoint = New DataPoint(thisPoint.X, minY(i))


                Dim newColor As System.Drawing.Color = polySurfaceFill.ColorScale.Colors(thisColorValueIndex)
                Dim newOxyColor As OxyColor = OxyColor.FromArgb(newColor.A, newColor.R, newColor.G, newColor.B)
                currentAnnotation.Layer = AnnotationLayer.BelowSeries
                currentAnnotation.Fill = newOxyColor
                previousColorValueIndex = thisColorValueIndex
            Else
                currentAnnotation.Points.Add(thisPoint)
            End If
        Next
        Return annotations
    End Function

    ''' <summary>
    ''' Date axis whose tick generation doubles the requested step once when neighbouring ticks
    ''' would fall less than 150 pixels apart.
    ''' </summary>
    Public Class CustomDateTimeAxis
        Inherits OxyPlot.Axes.DateTimeAxis

        'Added to prevent tick marks from being too close together

        Protected Overrides Function CreateTickValues(ByVal from As Double, ByVal [to] As Double, ByVal [step] As Double, Optional ByVal maxTicks As Integer = 1000) As IList(Of Double)
            'Create view tick values
            Dim axisLength As Integer = 0
            If Position = AxisPosition.Bottom OrElse Position = AxisPosition.Top Then
                ' The whole plot width or height is taken as the axis length in pixels.
                axisLength = PlotModel.Width
            Else
                axisLength = PlotModel.Height
            End If

            'Px distance between ticks
            Dim tickPxDist As Integer = axisLength * ([step] / ([to] - from))

            'If Xpx distance between ticks < 150, double the x-axis time tick 
            Const minPixelsBetweenTicks As Integer = 150
            ' Example: a 600-pixel-wide plot spanning 10 units with a step of 1 puts ticks 60
            ' pixels apart, so the step becomes 2 (120 pixels). The step is doubled only once, so
            ' the spacing can still be under 150 pixels.
            If tickPxDist < minPixelsBetweenTicks Then
                [step] *= 2
            End If

            Return MyBase.CreateTickValues(from, [to], [step], maxTicks)

        End Function

    End Class

End Class

End Namespace
