' Extension methods that redraw a plot held behind IPlotOxy or PlotTimeSeries with OxyPlot. Each
' Set method clears the plot, gets its model through GetPlotModel, works out axis ranges with
' OxyMethods.AxisMinMax, adds a date or value x axis and a y axis, then adds the series and passes
' each one to NotifySeriesAdded. Overloads that take doubles or Point2DCollection profiles convert
' their input to Single arrays and call the matching overload. Input checks run before ClearPlot,
' so input they reject leaves the current plot as it was. SetMultiSeries can also widen the new
' axes to take in the bounds the plot showed before.
Imports System.Collections.Generic
Imports OxyPlot
Imports System.Runtime.CompilerServices
Imports OxyPlot.Series
Imports OxyPlot.Axes

Namespace Oxy
    ''' <summary>
    ''' A series of extension methods used to easily set standard series on an oxy plot.
    ''' </summary>
    Public Module OxyPlotExtensionMethods


        ''' <summary>
        ''' Gets the underlying OxyPlot model control from the IPlotOxy interface.
        ''' </summary>
        ''' <param name="oxy">The IPlotOxy interface.</param>
        ''' <returns>An OxyPlot.Model used to draw the oxyplot.</returns>
        <System.Runtime.CompilerServices.Extension()>
        Public Function GetPlotModel(ByVal oxy As IPlotOxy) As PlotModel
            ' Every Set method reads the model through this after ClearPlot and adds its new axes
            ' and series to it.
            Return oxy.GetPlotObject.Model
        End Function

        ''' <summary>
        ''' Creates a branded default PlotModel for adding axes and series to, instead of using an Oxyplot provided default.
        ''' </summary>
        ''' <param name="oxy">The oxy.</param>
        ''' <param name="title">The title.</param>
        ''' <returns>PlotModel.</returns>
        <System.Runtime.CompilerServices.Extension()>
        Public Function CreateDefaultPlotModel(ByVal oxy As IPlotOxy, ByVal title As String) As PlotModel
            'Set the plot model
            Return New PlotModel With {.Title = title, .TitleFontSize = 12, .LegendPosition = LegendPosition.TopRight, .Padding = New OxyThickness(2, 2, 30, 2)}
        End Function

        ''' <summary>
        ''' Sets the standard hotkeys on the plot controller.
        ''' </summary>
        <Extension()> _
        Public Sub SetStandardHotkeys(ByVal oxy As IPlotOxy)
            ' A new controller takes the place of any earlier one when it is assigned below.
            Dim controller As New PlotController
            ' Clearing first means only the bindings set up here are active, and OxyPlot's default
            ' gestures are dropped.
            controller.InputCommandBindings.Clear()

            'Setup bindings to support pan and zoom.
            controller.BindMouseEnter(PlotCommands.HoverTrack)
            ' The middle and right buttons both pan, and the left button draws a zoom box.
            controller.BindMouseDown(OxyMouseButton.Middle, PlotCommands.PanAt)
            controller.BindMouseDown(OxyMouseButton.Left, PlotCommands.ZoomRectangle)
            controller.BindMouseDown(OxyMouseButton.Right, PlotCommands.PanAt)
            controller.BindMouseWheel(PlotCommands.ZoomWheel)
            ' Escape runs OxyPlot's Reset command.
            controller.BindKeyDown(OxyKey.Escape, PlotCommands.Reset)
            oxy.GetPlotObject.Controller = controller
        End Sub

#Region "Time Series Generation"

        ''' <summary>
        ''' One bar per date on a logarithmic value axis, so every value must be above zero.
        ''' </summary>
        <Extension()> _
        Public Sub SetColumnSeries(ByVal oxy As IPlotOxy, ByVal legendLabel As String, ByVal yAxisTitle As String, ByVal yAxisUnits As String, ByVal dates() As Date, ByVal values() As Double)
            oxy.ClearPlot()
            Dim pm As PlotModel = oxy.GetPlotModel
            ' With no dates the x axis falls back to 0 to 1, so an empty call still draws empty
            ' axes.
            Dim dMin As Double = 0, dMax As Double = 1
            If dates.Count > 0 Then OxyMethods.AxisMinMax(dates, dMin, dMax)
            pm.Axes.Add(OxyMethods.StandardDateAxis(dMin, dMax))
            pm.Axes.Add(New LogarithmicAxis With {.Position = AxisPosition.Left, .Title = yAxisTitle, .Unit = yAxisUnits, .Key = OxyMethods.YAxisKey,
                                                   .MajorGridlineStyle = LineStyle.Solid, .MinorGridlineStyle = LineStyle.Dash})
            Dim bars As New LinearBarSeries With {.Title = legendLabel, .FillColor = OxyColors.Blue,
                                                  .TrackerFormatString = "{0}" & vbLf & "Time: {2:MM-dd-yyyy HH:mm}" & vbLf & "Value: {4:0.00} " & yAxisUnits}
            ' Bars are paired by index up to the shorter array. For example, 5 dates and 3 values
            ' give 3 bars.
            For i As Integer = 0 To System.Math.Min(dates.Count, values.Count) - 1
                bars.Points.Add(New DataPoint(DateTimeAxis.ToDouble(dates(i)), values(i)))
            Next
            pm.Series.Add(bars)
            oxy.NotifySeriesAdded(bars)
        End Sub

        <Extension()> _
        Public Sub SetTimeSeries(ByVal oxy As IPlotOxy, ByVal legendLabel As String, ByVal yAxisTitle As String, ByVal yAxisUnits As String, ByVal dates() As Date, ByVal values() As Double)
            ' Each Double is narrowed to Single, so precision beyond Single is lost, and the call
            ' goes to the Single overload.
            oxy.SetTimeSeries(legendLabel, yAxisTitle, yAxisUnits, dates, values.Select(Function(dbl As Double) CSng(dbl)).ToArray)
        End Sub

        <Extension()> _
        Public Sub SetTimeSeries(ByVal oxy As IPlotOxy, ByVal legendLabel As String, ByVal yAxisTitle As String, ByVal yAxisUnits As String, ByVal dates() As Date, ByVal values() As Single)

            oxy.ClearPlot()
            Dim pm As PlotModel = oxy.GetPlotModel

            Dim dMin As Double, dMax As Double, yMin As Double, yMax As Double

            ' No dates means both axes get a 0 to 1 range, and the values are not looked at.
            If dates.Count = 0 Then
                dMin = 0
                dMax = 1
                yMin = 0
                yMax = 1
            Else
                OxyMethods.AxisMinMax(dates, dMin, dMax)
                ' The y range comes from all the values, whether or not there are as many values
                ' as dates.
                OxyMethods.AxisMinMax(values, yMin, yMax)
            End If

            pm.Axes.Add(OxyMethods.StandardDateAxis(dMin, dMax))
            pm.Axes.Add(OxyMethods.StandardYAxis(yAxisTitle, yAxisUnits, yMin, yMax))

            Dim _ls = OxyMethods.GetTimeSeries(legendLabel, yAxisUnits, dates, values, Oxyplot.OxyColors.Blue)

            ' When GetTimeSeries returns Nothing, the plot keeps its fresh axes but has no series.
            If _ls IsNot Nothing Then
                pm.Series.Add(_ls)
                oxy.NotifySeriesAdded(_ls)
            End If

        End Sub

        <Extension()> _
        Public Sub SetMultiTimeSeries(ByVal oxy As IPlotOxy, ByVal seriesTitles As IList(Of String), ByVal yAxisTitle As String, ByVal yAxisUnits As String, ByVal dates As IList(Of IList(Of Date)), ByVal values As List(Of Single()))
            ' Passing Nothing for colors makes the colors come from the OxyMethods.Colors palette.
            oxy.SetMultiTimeSeries(seriesTitles, yAxisTitle, yAxisUnits, dates, values, Nothing)
        End Sub

        <Extension()> _
        Public Sub SetMultiTimeSeries(ByVal oxy As IPlotOxy, ByVal seriesTitles As IList(Of String), ByVal yAxisTitle As String, ByVal yAxisUnits As String, ByVal dates As IList(Of IList(Of Date)), ByVal values As List(Of Single()), ByVal colors As IList(Of OxyColor))

            ' These checks all run before ClearPlot, so bad arguments leave the current plot as it
            ' was.
            If seriesTitles Is Nothing OrElse dates Is Nothing OrElse values Is Nothing Then
                Exit Sub
            End If

            ' Titles, date lists and value arrays must have equal counts, because they are matched
            ' by index in the loop.
            If seriesTitles.Count <> dates.Count OrElse dates.Count <> values.Count Then
                Exit Sub
            End If

            ' Given colors may outnumber the titles, and the extra ones go unused, but fewer
            ' colors than titles is rejected.
            If colors IsNot Nothing AndAlso colors.Count < seriesTitles.Count Then
                Exit Sub
            End If

            oxy.ClearPlot()
            Dim pm As PlotModel = oxy.GetPlotModel

            Dim dMin As Double, dMax As Double, yMin As Double, yMax As Double

            ' The count checks above make zero date lists mean zero titles, so only 0 to 1 axes
            ' are drawn.
            If dates.Count = 0 Then
                dMin = 0
                dMax = 1
                yMin = 0
                yMax = 1
            Else
                OxyMethods.AxisMinMax(dates, dMin, dMax)
                ' The x and y ranges span every series together, so all the lines share one pair
                ' of axes.
                OxyMethods.AxisMinMax(values, yMin, yMax)
            End If

            pm.Axes.Add(OxyMethods.StandardDateAxis(dMin, dMax))
            pm.Axes.Add(OxyMethods.StandardYAxis(yAxisTitle, yAxisUnits, yMin, yMax))

            If colors Is Nothing Then
                Try
                    ' Palette colors are taken in order, one per title. Any exception is swallowed
                    ' and leaves colors as Nothing.
                    colors = OxyMethods.Colors.Take(seriesTitles.Count).ToList
                Catch ex As Exception

                End Try

                ' This return comes after ClearPlot and after the axes were added. For example, 3
                ' titles and a palette of 2 colors leave axes with no series.
                If colors Is Nothing OrElse colors.Count <> seriesTitles.Count Then
                    Return
                End If
            End If

            For i As Integer = 0 To seriesTitles.Count - 1
                ' Titles, dates, values and colors are matched by index, and the count checks
                ' above guarantee an entry in each list for every title.
                Dim _ls = OxyMethods.GetTimeSeries(seriesTitles(i), yAxisUnits, dates(i), values(i), colors(i))
                If _ls IsNot Nothing Then
                    pm.Series.Add(_ls)
                    oxy.NotifySeriesAdded(_ls)
                End If
            Next

        End Sub

#End Region

        <Extension()> _
        Public Sub SetMultiProfileSeries(ByVal oxy As IPlotOxy, ByVal seriesTitles As IList(Of String), ByVal xAxisTitle As String, ByVal xAxisUnits As String, ByVal yAxisTitle As String, ByVal yAxisUnits As String, ByVal profiles As IList(Of Point2DCollection), Optional ByVal colors As IList(Of OxyColor) = Nothing)
            ' The x and y arrays are kept one entry per profile so they stay aligned by index with
            ' seriesTitles.
            Dim xVals As New List(Of Single())
            Dim yVals As New List(Of Single())
            For Each prof As Point2DCollection In profiles
                Dim _x As Single() = Nothing
                Dim _y As Single() = Nothing
                ' A Nothing profile adds Nothing arrays instead of being skipped, so later
                ' profiles keep their index.
                If prof IsNot Nothing Then
                    prof.GetXYVals(_x, _y)
                End If
                xVals.Add(_x)
                yVals.Add(_y)
            Next
            oxy.SetMultiProfileSeries(seriesTitles, xAxisTitle, xAxisUnits, yAxisTitle, yAxisUnits, xVals, yVals, colors)
        End Sub


        <Extension()> _
        Public Sub SetMultiProfileSeries(ByVal oxy As IPlotOxy, ByVal seriesTitles As IList(Of String), ByVal xAxisTitle As String, ByVal xAxisUnits As String, ByVal yAxisTitle As String, ByVal yAxisUnits As String, ByVal xAxisValues As IList(Of Single()), ByVal yAxisValues As IList(Of Single()), Optional ByVal colors As IList(Of OxyColor) = Nothing)

            If seriesTitles Is Nothing OrElse xAxisValues Is Nothing OrElse yAxisValues Is Nothing Then
                Exit Sub
            End If

            ' Titles, x arrays and y arrays must match in count. Otherwise the method exits before
            ' clearing the plot.
            If seriesTitles.Count <> xAxisValues.Count OrElse xAxisValues.Count <> yAxisValues.Count Then
                Exit Sub
            End If

            oxy.ClearPlot()
            Dim pm As PlotModel = oxy.GetPlotModel

            Dim dMin As Double, dMax As Double, yMin As Double, yMax As Double

            If xAxisValues.Count = 0 Then
                dMin = 0
                dMax = 1
                yMin = 0
                yMax = 1
            Else
                ' The x range is worked out over all profiles' x arrays, and likewise for y.
                OxyMethods.AxisMinMax(xAxisValues, dMin, dMax)
                OxyMethods.AxisMinMax(yAxisValues, yMin, yMax)
            End If

            pm.Axes.Add(OxyMethods.StandardXAxis(xAxisTitle, xAxisUnits, dMin, dMax))
            pm.Axes.Add(OxyMethods.StandardYAxis(yAxisTitle, yAxisUnits, yMin, yMax))

            ' Unlike the time series version, a color list of any other length is replaced, not
            ' only a shorter one. For example, 4 colors for 3 titles are swapped for 3 colors
            ' sampled from the palette without replacement.
            If colors Is Nothing OrElse colors.Count <> seriesTitles.Count Then
                colors = OxyMethods.Colors.SampleWithoutReplacement(seriesTitles.Count)
                If colors Is Nothing Then
                    Return
                End If
            End If

            For i As Integer = 0 To seriesTitles.Count - 1
                ' Each series takes the colors entry with the same index, and a Nothing result
                ' from GetLineSeries is skipped.
                Dim _ls = OxyMethods.GetLineSeries(seriesTitles(i), xAxisUnits, yAxisUnits, xAxisValues(i), yAxisValues(i), colors(i), True)
                If _ls IsNot Nothing Then
                    pm.Series.Add(_ls)
                    oxy.NotifySeriesAdded(_ls)
                End If
            Next

        End Sub

        <Extension()> _
        Public Sub SetProfileSeries(ByVal oxy As IPlotOxy, ByVal seriesTitle As String, ByVal xAxisTitle As String, ByVal xAxisUnits As String, ByVal yAxisTitle As String, ByVal yAxisUnits As String, ByVal xAxisValues As Single(), ByVal yAxisValues As Single(), ByVal color As OxyColor)

            ' Both arrays must be non-empty. Otherwise nothing happens and the current plot stays
            ' on screen.
            If xAxisValues.Count <> 0 AndAlso yAxisValues.Count <> 0 Then
                oxy.ClearPlot()
                Dim pm As PlotModel = oxy.GetPlotModel

                Dim dMin As Double, dMax As Double, yMin As Double, yMax As Double

                If xAxisValues.Count = 0 Then
                    dMin = 0
                    dMax = 1
                    yMin = 0
                    yMax = 1
                Else
                    OxyMethods.AxisMinMax(xAxisValues, dMin, dMax)
                    OxyMethods.AxisMinMax(yAxisValues, yMin, yMax)
                End If

                pm.Axes.Add(OxyMethods.StandardXAxis(xAxisTitle, xAxisUnits, dMin, dMax))
                pm.Axes.Add(OxyMethods.StandardYAxis(yAxisTitle, yAxisUnits, yMin, yMax))

                ' The x and y arrays are passed on as given, with no check that their lengths
                ' match.
                Dim _ls = OxyMethods.GetLineSeries(seriesTitle, xAxisUnits, yAxisUnits, xAxisValues, yAxisValues, color, True)
                If _ls IsNot Nothing Then
                    pm.Series.Add(_ls)
                    oxy.NotifySeriesAdded(_ls)
                End If
            End If

        End Sub

        <Extension()> _
        Public Sub SetProfileSeries(ByVal oxy As IPlotOxy, ByVal seriesTitle As String, ByVal xAxisTitle As String, ByVal xAxisUnits As String, ByVal yAxisTitle As String, ByVal yAxisUnits As String, ByVal profile As Point2DCollection, ByVal color As OxyColor)
            Dim _x As Single() = Nothing
            Dim _y As Single() = Nothing
            ' GetXYVals fills the two arrays from the profile, and the call then goes to the array
            ' overload.
            profile.GetXYVals(_x, _y)
            oxy.SetProfileSeries(seriesTitle, xAxisTitle, xAxisUnits, yAxisTitle, yAxisUnits, _x, _y, color)
        End Sub

        <Extension()> _
        Public Sub SetStElevSeries(ByVal oxy As PlotTimeSeries, ByVal series As List(Of OxyPlot.Series.Series))
            ' Station and elevation both use SharedData.LengthUnits, and bounds from the previous
            ' view are kept.
            oxy.SetMultiSeries("Station", SharedData.LengthUnits, "Elevation", SharedData.LengthUnits, series, True)
        End Sub

#Region "SETMULTISERIES"

        <Extension()> _
        Public Sub SetMultiSeries(ByVal oxy As PlotTimeSeries, _
                                   ByVal xAxisTitle As String, ByVal xAxisUnits As String, _
                                   ByVal yAxisTitle As String, ByVal yAxisUnits As String, _
                                   ByVal series As List(Of OxyPlot.Series.Series), _
                                   Optional ByVal preservePreviousBounds As Boolean = True)

            'Grab the previous axes and bounds.
            Dim _xAxis As Axis = oxy.XAxes.FirstOrDefault
            ' The old axes and their visible ranges are read first, because the plot is cleared
            ' and new axes are built below.
            Dim _yAxis As Axis = oxy.YAxes.FirstOrDefault

            Dim xMin As Double = Double.NaN
            Dim xMax As Double = Double.NaN
            Dim yMin As Double = Double.NaN
            ' NaN marks a bound with no earlier axis behind it.
            Dim yMax As Double = Double.NaN

            If _xAxis IsNot Nothing Then
                ' ActualMinimum and ActualMaximum hold the range the axis was showing, including
                ' any zoom or pan.
                xMin = _xAxis.ActualMinimum
                xMax = _xAxis.ActualMaximum
            End If

            If _yAxis IsNot Nothing Then
                ' A caller passing the literal "Units" gets the previous y axis unit string
                ' instead.
                If yAxisUnits = "Units" Then
                    yAxisUnits = _yAxis.Unit
                End If
                yMin = _yAxis.ActualMinimum
                yMax = _yAxis.ActualMaximum
            End If

            'Clear anything on the plot and start generating new one.
            oxy.ClearPlot()

            Dim pm As PlotModel = GetPlotModel(oxy)

            Dim _dMin As Double, _dMax As Double, _yMin As Double, _yMax As Double
            ' This overload of AxisMinMax finds both ranges in one pass over the given series.
            OxyMethods.AxisMinMax(series, _dMin, _dMax, _yMin, _yMax)

            ' When an earlier x axis existed, its visible range is merged into the data range. For
            ' example, data over 5 to 10 with an old x axis at 0 to 8 gives a new x axis from 0 to
            ' 10.
            If preservePreviousBounds Then
                If Not Double.IsNaN(xMin) Then _dMin = Math.Min(_dMin, xMin)
                If Not Double.IsNaN(xMin) Then _dMax = Math.Max(_dMax, xMax)
                If Not Double.IsNaN(xMin) Then _yMin = Math.Min(_yMin, yMin)
                If Not Double.IsNaN(xMin) Then _yMax = Math.Max(_yMax, yMax)
            End If

            pm.Axes.Add(OxyMethods.StandardXAxis(xAxisTitle, xAxisUnits, _dMin, _dMax))
            pm.Axes.Add(OxyMethods.StandardYAxis(yAxisTitle, yAxisUnits, _yMin, _yMax))

            ' The caller's series objects are added as they are, with no copy or new styling.
            If series IsNot Nothing Then
                For i As Integer = 0 To series.Count - 1
                    pm.Series.Add(series(i))
                    oxy.NotifySeriesAdded(series(i))
                Next
            End If

            ' The earlier visible bounds, NaN where there was no axis, go to TrySetAxisBounds only
            ' after the new series are on the plot.
            If preservePreviousBounds Then oxy.TrySetAxisBounds(xMin, xMax, yMin, yMax)

        End Sub

#End Region


    End Module


End Namespace
