' Wraps a WinForms OxyPlot view around one owned PlotModel, adding keyed primary and secondary
' axes, panning, rubber-band and axis-strip zooming, point hit-testing, polyline measuring and
' clipboard export. Callers call LoadPlotModel first, then add axes and series through this class,
' because the limit updates and the mouse handlers find axes by key and by edge on the shared
' model. Mouse input arrives through the model's MouseDown, MouseMove and MouseUp events. These
' share the press position, the saved button and the mode flags, so a press, its drag and its
' release act as one gesture. Holding Z or Control arms the rubber-band or measuring mode that the
' mouse handlers then read.
Imports OxyPlot
Imports OxyPlot.Series
Imports OxyPlot.Axes
Imports OxyPlot.WindowsForms

<Runtime.InteropServices.ComVisible(False)> _
Public Class OxyPlotHEC
    Inherits OxyPlot.WindowsForms.PlotView

    ''' <summary>
    ''' When True, MouseMove labels the data point nearest the cursor within 2 pixels; it is read on
    ''' every move, so it can be switched at any time.
    ''' </summary>
    Public DoHitTest As Boolean = False

    ''' <summary>
    ''' The single model behind this view; every axis, series and annotation method here acts on it,
    ''' and LoadPlotModel attaches it to the view.
    ''' </summary>
    Private _plotModel As PlotModel = New PlotModel
    ''' <summary>
    ''' Set once the first MouseEnter has built the zoom and hit-test annotations, so they are added
    ''' to the model only once.
    ''' </summary>
    Private _isAnnotationLoaded As Boolean = False
    ''' <summary>
    ''' Overlay rectangle shared by rubber-band and axis-strip zooming; it stays Nothing until the
    ''' first MouseEnter, and the press and move handlers write to it, so they depend on that event
    ''' having fired.
    ''' </summary>
    Private _zoomRegion As OxyPlot.Annotations.RectangleAnnotation
    ''' <summary>
    ''' True from a press beside the bottom or left axis until its release; MouseMove then stretches
    ''' one side of the overlay.
    ''' </summary>
    Private _isZoomByAxis As Boolean = False
    ''' <summary>
    ''' True from a Z-held press inside the plot area until its release; MouseMove then redraws the
    ''' overlay as a rectangle anchored at the press point.
    ''' </summary>
    Private _isZoomByRegion As Boolean = False
    ''' <summary>
    ''' Label and marker for the hit-tested point; the label is added on first MouseEnter, the
    ''' marker on the first successful hit.
    ''' </summary>
    Private _htText As OxyPlot.Annotations.TextAnnotation = New OxyPlot.Annotations.TextAnnotation
    Private _htPoint As OxyPlot.Annotations.EllipseAnnotation = New OxyPlot.Annotations.EllipseAnnotation
    ''' <summary>
    ''' Screen positions of the last press, move and release; MouseUp compares press and release to
    ''' tell a click from a drag.
    ''' </summary>
    Private _MouseDownPt As OxyPlot.ScreenPoint
    Private _MouseMovePt As OxyPlot.ScreenPoint
    Private _MouseUpPt As OxyPlot.ScreenPoint
    ''' <summary>
    ''' Set by a plain left press inside the plot area and cleared on release; MouseMove skips all
    ''' its work while it is set.
    ''' </summary>
    Private _isPanning As Boolean = False
    ''' <summary>
    ''' Held-key states, where Z arms rubber-band zoom and Control arms polyline measuring; KeyDown
    ''' sets either one only while both are clear.
    ''' </summary>
    Private _isZDown As Boolean = False
    Private _isMeasuring As Boolean = False
    ''' <summary>
    ''' Vertices of the polyline being measured, in data units; each new measurement replaces the
    ''' list, and it is set to Nothing after the results are shown.
    ''' </summary>
    Private _measureLine As List(Of PointF) = New List(Of PointF)
    ''' <summary>
    ''' Magenta line through the recorded vertices, and the preview segment from the last vertex to
    ''' the cursor.
    ''' </summary>
    Private _measureLineAnno As OxyPlot.Annotations.PolylineAnnotation = New OxyPlot.Annotations.PolylineAnnotation
    Private _nextLineAnno As OxyPlot.Annotations.PolylineAnnotation = New OxyPlot.Annotations.PolylineAnnotation

    ''' <summary>
    ''' Axis lookup keys; the mouse, zoom and measuring handlers work only on the axes keyed primary
    ''' X and primary Y.
    ''' </summary>
    Public Const sYAxisPrimary As String = "PrimaryY"
    Public Const sYAxisSecondary As String = "SecondaryY"
    Public Const sXAxisPrimary As String = "PrimaryX"
    Public Const sXAxisSecondary As String = "SecondaryX"

    '----------------------------------------------------
    '   Plot Model Utilities
    Private axisPadding As Double = 0.01
    ''' <summary>
    ''' Attaches the model to the view, subscribes the model-level mouse handlers and builds the
    ''' context menu; each call subscribes the handlers again, so call it once.
    ''' </summary>
    Public Function LoadPlotModel() As PlotModel
        Me.Model = _plotModel
        AddHandler _plotModel.MouseDown, AddressOf OxyPlotHEC_MouseDown
        AddHandler _plotModel.MouseMove, AddressOf OxyPlotHEC_MouseMove
        AddHandler _plotModel.MouseUp, AddressOf OxyPlotHEC_MouseUp
        AddHandler _plotModel.MouseEnter, AddressOf OxyPlotHEC_MouseEnter
        _plotModel.LegendPlacement = OxyPlot.LegendPlacement.Outside
        Load_ContextMenu()
        Return _plotModel
    End Function

    Public Sub UpdateAxisLimits()
        ' Clears the old absolute limits, which would bound the recalculated range, then recalculates
        ' the model at once so ActualMinimum and ActualMaximum reflect the current data
        ' before they are copied into the absolute limits that bound panning and zooming.
        For Each objAxis As Axis In _plotModel.Axes
            objAxis.AbsoluteMinimum = Double.MinValue
            objAxis.AbsoluteMaximum = Double.MaxValue
        Next
        CType(_plotModel, IPlotModel).Update(True)
        'populate Y axis limits
        For Each objSeries As LineSeries In _plotModel.Series
            ' A series whose YAxisKey matches no left or right axis is skipped; every item in
            ' Series must be a LineSeries, or the loop's cast fails.
            Dim objAxis As Axis = GetYAxis(objSeries.YAxisKey)
            If Not objAxis Is Nothing Then
                objAxis.AbsoluteMinimum = objAxis.ActualMinimum()
                objAxis.AbsoluteMaximum = objAxis.ActualMaximum()
                'Handle case where all points have the same Y value.
                If objAxis.AbsoluteMaximum <= objAxis.AbsoluteMinimum Then
                    ' For example, limits of 5 and 5 become 5 and 6.
                    objAxis.AbsoluteMaximum = objAxis.AbsoluteMinimum + 1
                End If
            End If
        Next
        'populate X axis limits
        For Each objSeries As LineSeries In _plotModel.Series
            ' An X axis shared by several series is set once per series, with the same values each
            ' time, since the model is not recalculated inside the loop.
            Dim objAxis As Axis = GetXAxis(objSeries.XAxisKey)
            If Not objAxis Is Nothing Then
                objAxis.AbsoluteMinimum = objAxis.ActualMinimum()
                objAxis.AbsoluteMaximum = objAxis.ActualMaximum()
                'Handle case where all points have the same X value.
                If objAxis.AbsoluteMaximum <= objAxis.AbsoluteMinimum Then
                    objAxis.AbsoluteMaximum = objAxis.AbsoluteMinimum + 1
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Limits are refreshed only when the series already has points; a series filled after it is
    ''' added leaves the limits unchanged until UpdateAxisLimits is called.
    ''' </summary>
    Public Sub AddSeries(ByVal series As LineSeries)
        _plotModel.Series.Add(series)
        'Update the absolute Axis minimums so that they only go as low as the minimum data point.
        If series.Points.Count > 0 Then
            UpdateAxisLimits()
        End If
    End Sub

    '------------------------------------------------------
    '   Coordinate Axis Utilities

    '   Formatting of Axes
    Public Sub ClearAxis()
        _plotModel.Axes.Clear()
    End Sub
    ''' <summary>
    ''' Each axis added here takes part in Y-axis syncing through AxisChanged and gets padding of
    ''' 0.01, one percent of its range beyond the data at each end.
    ''' </summary>
    Public Sub AddAxis(ByVal newAxis As Axis)
        _plotModel.Axes.Add(newAxis)
        AddHandler newAxis.AxisChanged, AddressOf AxisChanged
        newAxis.MinimumPadding = axisPadding
        newAxis.MaximumPadding = axisPadding
    End Sub
    ''' <summary>
    ''' Linear axis with gridlines, stored under the primary Y key; the title, format and rounding
    ''' setters and all the mouse handlers look it up by that key.
    ''' </summary>
    Public Sub AddYAxisPrimary(ByVal title As String, ByVal units As String, _
                               Optional ByVal key As String = sYAxisPrimary, _
                               Optional ByVal position As OxyPlot.Axes.AxisPosition = OxyPlot.Axes.AxisPosition.Left, _
                               Optional ByVal stringFormat As String = "0.00")
        Dim objAxis As OxyPlot.Axes.LinearAxis = New OxyPlot.Axes.LinearAxis
        objAxis.Position = position
        objAxis.Title = title
        objAxis.StringFormat = stringFormat
        objAxis.MajorGridlineStyle = OxyPlot.LineStyle.Solid
        objAxis.MinorGridlineStyle = OxyPlot.LineStyle.Dot
        objAxis.Key = key
        objAxis.Unit = units
        AddAxis(objAxis)
    End Sub
    ''' <summary>
    ''' Unlike the primary axis, it has no gridlines and a fixed 0.00 format; on the left or right
    ''' edge it counts as a Y axis, so AxisChanged keeps it in step with the primary.
    ''' </summary>
    Public Sub AddYAxisSecondary(ByVal title As String, ByVal units As String, _
                                 Optional ByVal key As String = sYAxisSecondary, _
                                 Optional ByVal position As OxyPlot.Axes.AxisPosition = OxyPlot.Axes.AxisPosition.Right)
        Dim objAxis As OxyPlot.Axes.LinearAxis = New OxyPlot.Axes.LinearAxis
        objAxis.Position = position
        objAxis.Title = title
        objAxis.StringFormat = "0.00"
        objAxis.Key = key
        objAxis.Unit = units
        AddAxis(objAxis)
    End Sub
    ''' <summary>
    ''' Date axis titled Time under the primary X key; CreateLine only adds data when a date axis
    ''' sits on the top or bottom edge.
    ''' </summary>
    Public Sub AddXAxisPrimaryDate(Optional ByVal key As String = sXAxisPrimary, Optional ByVal position As OxyPlot.Axes.AxisPosition = OxyPlot.Axes.AxisPosition.Bottom)
        Dim objAxis As OxyPlot.Axes.DateTimeAxis = New OxyPlot.Axes.DateTimeAxis
        objAxis.Position = position
        objAxis.Title = "Time"
        objAxis.StringFormat = "ddMMMyyyy HH:mm"
        objAxis.IntervalLength = 100
        objAxis.MinorIntervalType = OxyPlot.Axes.DateTimeIntervalType.Hours
        objAxis.MajorGridlineStyle = OxyPlot.LineStyle.Solid
        objAxis.MinorGridlineStyle = OxyPlot.LineStyle.Dot
        objAxis.Key = key
        AddAxis(objAxis)
    End Sub
    ''' <summary>
    ''' Linear counterpart of the date axis under the same key; add only one of them, because
    ''' lookups return the first axis whose key matches.
    ''' </summary>
    Public Sub AddXAxisPrimary(ByVal title As String, ByVal units As String, _
                               Optional ByVal key As String = sXAxisPrimary, _
                               Optional ByVal position As OxyPlot.Axes.AxisPosition = OxyPlot.Axes.AxisPosition.Bottom)
        Dim objAxis As OxyPlot.Axes.LinearAxis = New OxyPlot.Axes.LinearAxis
        objAxis.Position = position
        objAxis.Title = title
        objAxis.StringFormat = "0.00"
        objAxis.MajorGridlineStyle = OxyPlot.LineStyle.Solid
        objAxis.MinorGridlineStyle = OxyPlot.LineStyle.Dot
        objAxis.Key = key
        objAxis.Unit = units
        AddAxis(objAxis)
    End Sub
    ''' <summary>
    ''' Top-edge linear X axis without gridlines; AxisChanged syncs only left and right axes, so
    ''' this axis is not kept in step with the primary X.
    ''' </summary>
    Public Sub AddXAxisSecondary(ByVal title As String, ByVal units As String, _
                                 Optional ByVal key As String = sXAxisSecondary, _
                                 Optional ByVal position As OxyPlot.Axes.AxisPosition = OxyPlot.Axes.AxisPosition.Top)
        Dim objAxis As OxyPlot.Axes.LinearAxis = New OxyPlot.Axes.LinearAxis
        objAxis.Position = position
        objAxis.Title = title
        objAxis.StringFormat = "0.00"
        objAxis.Key = key
        objAxis.Unit = units
        AddAxis(objAxis)
    End Sub


    '   Axis Utilities
    Private Function GetXAxes() As List(Of Axis)
        ' Classifies axes by edge, not by type, so an axis's Position decides which lookup can
        ' find it.
        Dim listAxes As List(Of Axis) = New List(Of Axis)
        For Each objAxis As Axis In _plotModel.Axes
            If objAxis.Position = AxisPosition.Bottom Or objAxis.Position = AxisPosition.Top Then
                listAxes.Add(objAxis)
            End If
        Next
        Return listAxes
    End Function
    ''' <summary>
    ''' Returns the first bottom or top axis whose Key equals key, or Nothing when none matches.
    ''' </summary>
    Private Function GetXAxis(Optional ByVal key As String = sXAxisPrimary) As Axis
        Dim objAxis As Axis = Nothing
        For Each axisX As Axis In GetXAxes()
            If axisX.Key = key Then
                objAxis = axisX
                Exit For
            End If
        Next
        Return objAxis
    End Function
    Private Function GetYAxes() As List(Of Axis)
        Dim listAxes As List(Of Axis) = New List(Of Axis)
        For Each objAxis As Axis In _plotModel.Axes
            If objAxis.Position = AxisPosition.Left Or objAxis.Position = AxisPosition.Right Then
                listAxes.Add(objAxis)
            End If
        Next
        Return listAxes
    End Function
    ''' <summary>
    ''' Returns the first left or right axis whose Key equals key, or Nothing when none matches.
    ''' </summary>
    Private Function GetYAxis(Optional ByVal key As String = sYAxisPrimary) As Axis
        Dim objAxis As Axis = Nothing
        For Each axisY As Axis In GetYAxes()
            If axisY.Key = key Then
                objAxis = axisY
                Exit For
            End If
        Next
        Return objAxis
    End Function

    '   Y Axis Formatting
    Public Sub SetYAxisTitle(ByVal yAxisTitle As String, ByVal units As String)
        ' Changes only the primary Y axis and does nothing when it has not been added.
        Dim axisPrimaryY As Axis = Me.GetYAxis(OxyPlotHEC.sYAxisPrimary)
        If Not axisPrimaryY Is Nothing Then
            axisPrimaryY.Title = yAxisTitle
            axisPrimaryY.Unit = units
        End If
    End Sub
    Public Sub SetYAxisStringFormat(ByVal yAxisFormat As String)
        Dim axisPrimaryY As Axis = Me.GetYAxis(OxyPlotHEC.sYAxisPrimary)
        If Not axisPrimaryY Is Nothing Then
            axisPrimaryY.StringFormat = yAxisFormat
        End If
    End Sub
    ''' <summary>
    ''' Recomputes the primary Y label format from its minor tick step on every AxisChanged, so
    ''' label precision follows panning and zooming; the lambda has no name, so it cannot be
    ''' detached later.
    ''' </summary>
    Public Sub SetYAxisRoundingToMinorTick()
        Dim axisPrimaryY As Axis = Me.GetYAxis(OxyPlotHEC.sYAxisPrimary)
        If Not axisPrimaryY Is Nothing Then
            AddHandler axisPrimaryY.AxisChanged, Sub(ByVal ob As Object, ByVal ev As OxyPlot.Axes.AxisChangedEventArgs)
                                                     ForcePrimaryYAxisRoundingSet()
                                                 End Sub
        End If
    End Sub
    ''' <summary>
    ''' Requires a primary Y axis that is a LinearAxis, since the lookup result is read without a
    ''' Nothing check; when the minor step is NaN, the format is left unchanged.
    ''' </summary>
    Public Sub ForcePrimaryYAxisRoundingSet()
        Dim axisPrimaryY As LinearAxis = Me.GetYAxis(OxyPlotHEC.sYAxisPrimary)
        Dim minorStepSize As Double = axisPrimaryY.ActualMinorStep
        If Not Double.IsNaN(minorStepSize) Then
            Dim strFormat As String = GetSigFigFormatString(minorStepSize)
            axisPrimaryY.StringFormat = strFormat
        End If
    End Sub
    ''' <summary>
    ''' Steps from 0.1 up to 2000 get two decimals, steps of 2000 and above get exponent notation
    ''' with four decimals, and zero or negative steps get two decimals. Below 0.1, the decimal
    ''' count is the rounded-up negated base-10 log plus 1. A step of 0.05 gives log -1.30, ceiling
    ''' 2, plus 1, so ".000"; a step of 0.001 gives 3 plus 1, so ".0000".
    ''' </summary>
    Private Function GetSigFigFormatString(ByVal minorTickStepSize As Double) As String
        Dim strFormat As String
        If minorTickStepSize <= 0 Then
            strFormat = "0.00"
        ElseIf minorTickStepSize >= 2000 Then
            strFormat = "E4"
        ElseIf minorTickStepSize >= 0.1 Then
            strFormat = "0.00"
        Else
            Dim tickLog As Double = Math.Log(minorTickStepSize, 10)
            Dim digits As Integer = Math.Ceiling(tickLog * -1) + 1
            strFormat = "."
            For i As Integer = 0 To digits - 1
                strFormat &= "0"
            Next
        End If
        Return strFormat
    End Function
    ''' <summary>
    ''' Keeps every other left or right axis showing the same fraction of its data range as the axis
    ''' that changed, so several Y axes pan and zoom together.
    ''' </summary>
    Private Sub AxisChanged(ByVal sender As Object, ByVal e As OxyPlot.Axes.AxisChangedEventArgs)
        Dim aChangedAxis As Axis = CType(sender, OxyPlot.Axes.Axis)

        If aChangedAxis.Position = AxisPosition.Left Or aChangedAxis.Position = AxisPosition.Right Then
            Dim yAxes As List(Of Axis) = GetYAxes()
            If yAxes.Count > 1 Then
                For Each axis As Axis In yAxes
                    If Not axis.Equals(aChangedAxis) Then
                        ' Detached while it is zoomed, so any AxisChanged the zoom raises does not
                        ' re-enter this handler and push back onto the axis that started it.
                        RemoveHandler axis.AxisChanged, AddressOf AxisChanged
                        AxisZoom(aChangedAxis, axis)
                        AddHandler axis.AxisChanged, AddressOf AxisChanged
                    End If
                Next
            End If
        ElseIf aChangedAxis.Position = AxisPosition.Bottom Then
            If aChangedAxis.GetType() Is GetType(OxyPlot.Axes.DateTimeAxis) Then
            End If

        End If
    End Sub
    Private Sub AxisDateTimeFormat(ByVal changedAxis As Axis)
        Dim span As Double = 1000
        Dim strFormat As String = "ddMMMyyyy HH:mm"
        Dim intervalLength As Double = 100

        With changedAxis
            span = .ActualMaximum - .ActualMinimum
            If span > 100 Then
                strFormat = "ddMMM"
                intervalLength = 6
            ElseIf span > 10 Then
                strFormat = "ddMMM"
                intervalLength = 6
            ElseIf span > 1 Then
                strFormat = "HH:mm"
                intervalLength = 5
            Else
                strFormat = "HH:mm"
                intervalLength = 4
            End If
            .StringFormat = strFormat
            .IntervalLength = intervalLength
            .MajorStep = span / 10
            .Title = "Test"
        End With
    End Sub
    ''' <summary>
    ''' Maps the base axis's visible range to fractions of its data range, then zooms the other axis
    ''' to the same fractions of its own data. For example, base data 0 to 100 showing 25 to 75
    ''' gives 0.25 and 0.75, so an axis with data 10 to 30 is zoomed to 15 to 25.
    ''' </summary>
    Private Sub AxisZoom(ByVal baseAxis As Axis, ByRef newAxis As Axis)
        If Not newAxis Is Nothing Then
            Dim dataMin As Double = baseAxis.DataMinimum
            Dim dataMax As Double = baseAxis.DataMaximum
            Dim newMin As Double = baseAxis.ActualMinimum
            Dim newMax As Double = baseAxis.ActualMaximum

            Dim dataRange As Double = (dataMax - dataMin)
            Dim newMaxRatio As Double = (newMax - dataMin) / (dataRange)
            Dim newMinRatio As Double = (newMin - dataMin) / (dataRange)

            Dim newAxisMin As Double = newAxis.DataMinimum + (newAxis.DataMaximum - newAxis.DataMinimum) * newMinRatio
            Dim newAxisMax As Double = newAxis.DataMinimum + (newAxis.DataMaximum - newAxis.DataMinimum) * newMaxRatio

            newAxis.Zoom(newAxisMin, newAxisMax)
            ' False redraws without re-reading series data, which is enough after an axis range
            ' change.
            Me._plotModel.InvalidatePlot(False)
        End If
    End Sub

    '-------------------------------------------------------
    '   User Controls
    '   Left click pan
    '       Z + left drag rubber band zoom
    '       double click zoom
    '       esc key reset zoom
    '   Right click -- copy plot XY values to clipboard

    '   Reset everything back to full extent/original settings
    Private Sub ZoomFull()
        ' Reset returns each axis to its automatic range; both the Escape key and the context menu
        ' lead here.
        For Each oxyAxis In _plotModel.Axes()
            oxyAxis.Reset()
        Next
        Me.Refresh()
        For Each oxyAxis In _plotModel.Axes()
            oxyAxis.Reset()
        Next
        Me.Refresh()
    End Sub
    ''' <summary>
    ''' Collapses the overlay to zero size at the absolute-minimum corner, so it shows nothing
    ''' between gestures; it does nothing unless both axes exist.
    ''' </summary>
    Private Sub ZoomRegionReset(ByVal xAxis As OxyPlot.Axes.Axis, ByVal yAxis As OxyPlot.Axes.Axis)
        If (Not xAxis Is Nothing) AndAlso (Not yAxis Is Nothing) Then
            _zoomRegion.MinimumX = xAxis.AbsoluteMinimum
            _zoomRegion.MaximumX = xAxis.AbsoluteMinimum
            _zoomRegion.MinimumY = yAxis.AbsoluteMinimum
            _zoomRegion.MaximumY = yAxis.AbsoluteMinimum
        End If
    End Sub
    ''' <summary>
    ''' Built on first MouseEnter rather than in LoadPlotModel, so axes added after loading are in
    ''' place to position it; the alpha of 120 of 255 keeps the data visible under the band.
    ''' </summary>
    Private Sub Load_ZoomAnnotation()
        _zoomRegion = New OxyPlot.Annotations.RectangleAnnotation
        _zoomRegion.Fill = OxyPlot.OxyColor.FromArgb(120, 135, 206, 235)
        Dim xAxis As Axis = GetXAxis(sXAxisPrimary)
        Dim yAxis As Axis = GetYAxis(sYAxisPrimary)
        ZoomRegionReset(xAxis, yAxis)
        _plotModel.Annotations.Add(_zoomRegion)
        _plotModel.InvalidatePlot(True)
    End Sub
    ''' <summary>
    ''' Adds the empty hit-test label; EnsureAxes binds it to the model's axes, so its TextPosition
    ''' is read in data units.
    ''' </summary>
    Private Sub Load_HitTestAnnotation()
        With _htText
            .Text = ""
            .TextPosition = New OxyPlot.DataPoint(0, 0)
            .TextColor = OxyPlot.OxyColors.Black
            .FontSize = 8
            .TextHorizontalAlignment = OxyPlot.HorizontalAlignment.Left
            .Background = OxyPlot.OxyColor.FromArgb(10, 10, 10, 125)
            .Stroke = OxyPlot.OxyColor.FromArgb(0, 0, 0, 255)
        End With
        _plotModel.Annotations.Add(_htText)
        _htText.EnsureAxes()
    End Sub
    ''' <summary>
    ''' Key auto-repeat while Control is held also arrives here, and the guard keeps it from
    ''' restarting the vertex list; the guard also prevents one mode from starting while the other
    ''' is on.
    ''' </summary>
    Private Sub OxyPlotHEC_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If (Not _isZDown And Not _isMeasuring) Then
            If (e.KeyCode = System.Windows.Forms.Keys.ControlKey) Then
                _isMeasuring = True
                _measureLine = New List(Of PointF)
                Me.Cursor = Cursors.Cross
            ElseIf e.KeyCode = System.Windows.Forms.Keys.Z Then
                _isZDown = True
                Me.Cursor = Me.ZoomRectangleCursor
            End If
        End If
    End Sub
    ''' <summary>
    ''' Releasing Control ends measuring and reports; when no vertices were recorded, the report
    ''' step only clears the measure annotations. Escape returns to full extent.
    ''' </summary>
    Private Sub OxyPlotHEC_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
        If (e.KeyCode = System.Windows.Forms.Keys.ControlKey) Then
            _isMeasuring = False
            Me.Cursor = Cursors.Default
            LineMeasureResults()
        End If
        If e.KeyCode = System.Windows.Forms.Keys.Z Then
            _isZDown = False
            Me.Cursor = Cursors.Default
        End If
        If e.KeyCode = System.Windows.Forms.Keys.Escape Then
            ZoomFull()
        End If
    End Sub
    ''' <summary>
    ''' Builds the overlay and label on first entry and records that, so later entries add nothing
    ''' more.
    ''' </summary>
    Private Sub OxyPlotHEC_MouseEnter(ByVal sender As Object, ByVal e As OxyPlot.OxyMouseEventArgs)
        If Not _isAnnotationLoaded Then
            Load_ZoomAnnotation()
            Load_HitTestAnnotation()
            _isAnnotationLoaded = True
        End If
    End Sub
    ''' <summary>
    ''' -1 means no press is pending; MouseDown stores the button before rewriting the event, so
    ''' MouseUp sees the real Left even when the press was passed on as Right.
    ''' </summary>
    Private _mouseButton As OxyMouseButton = -1
    ''' <summary>
    ''' Inside the plot area, a left press is passed on as Right and starts panning, a rubber band
    ''' if Z is held, or nothing if measuring; a right press clears the hit-test label. Outside it,
    ''' a press beside the bottom or left axis starts an axis-strip zoom.
    ''' </summary>
    Private Sub OxyPlotHEC_MouseDown(ByVal sender As Object, ByVal e As OxyPlot.OxyMouseDownEventArgs)
        _MouseDownPt = e.Position
        _mouseButton = e.ChangedButton
        Dim xAxis As Axis = GetXAxis(sXAxisPrimary)
        Dim yAxis As Axis = GetYAxis(sYAxisPrimary)
        If (Not xAxis Is Nothing) AndAlso (Not yAxis Is Nothing) Then
            Dim dXCoord As Double = xAxis.InverseTransform(e.Position.X)
            Dim dYCoord As Double = yAxis.InverseTransform(e.Position.Y)
            'Fake left mouse down events as right down events.
            If dYCoord >= yAxis.ActualMinimum AndAlso dYCoord <= yAxis.ActualMaximum _
                AndAlso dXCoord >= xAxis.ActualMinimum AndAlso dXCoord <= xAxis.ActualMaximum Then

                ' The passed-on event loses Control unless Z is held, in which case Control is
                ' set, and the overlay starts as a point at the press position.
                If e.ChangedButton = OxyMouseButton.Left Then
                    e.ChangedButton = OxyMouseButton.Right
                    If e.ModifierKeys = OxyModifierKeys.Control Then
                        e.ModifierKeys = OxyModifierKeys.None
                    End If
                    If _isZDown Then
                        e.ModifierKeys = OxyModifierKeys.Control
                        _zoomRegion.MinimumX = dXCoord
                        _zoomRegion.MinimumY = dYCoord
                        _zoomRegion.MaximumX = dXCoord
                        _zoomRegion.MaximumY = dYCoord
                        _isZoomByRegion = True
                    ElseIf Not _isMeasuring Then
                        _isPanning = True
                        Me.Cursor = Cursors.SizeAll
                    End If
                ElseIf e.ChangedButton = OxyMouseButton.Right Then
                    _htText.Text = ""
                    _plotModel.InvalidatePlot(False)
                    e.Handled = True
                End If
            Else
                ' A press below the Y range lies over the bottom axis strip and starts a
                ' horizontal zoom spanning the full Y height; a press left of the X range starts a
                ' vertical one. The Y test runs first, so the bottom-left corner counts as
                ' horizontal, and presses above or to the right start nothing.
                If dYCoord < yAxis.ActualMinimum Then
                    Me.Cursor = Me.ZoomHorizontalCursor
                    _zoomRegion.MinimumX = dXCoord
                    _zoomRegion.MinimumY = yAxis.ActualMinimum
                    _zoomRegion.MaximumY = yAxis.ActualMaximum
                    _isZoomByAxis = True
                ElseIf dXCoord < xAxis.ActualMinimum Then
                    Me.Cursor = Me.ZoomVerticalCursor
                    _zoomRegion.MinimumY = dYCoord
                    _zoomRegion.MinimumX = xAxis.ActualMinimum
                    _zoomRegion.MaximumX = xAxis.ActualMaximum
                    _isZoomByAxis = True
                End If
                ' Every press outside the plot area is marked handled, whether or not it started a
                ' zoom.
                e.Handled = True
            End If
        End If
    End Sub
    Private Sub OxyPlotHEC_MouseMove(ByVal sender As Object, ByVal e As OxyPlot.OxyMouseEventArgs)
        ' While panning, this handler updates nothing, including the preview and the hit test.
        If Not _isPanning Then
            _MouseMovePt = e.Position
            Dim xAxis As Axis = GetXAxis(sXAxisPrimary)
            Dim yAxis As Axis = GetYAxis(sYAxisPrimary)
            If (Not xAxis Is Nothing) AndAlso (Not yAxis Is Nothing) Then
                Dim dXCoord As Double = xAxis.InverseTransform(e.Position.X)
                Dim dYCoord As Double = yAxis.InverseTransform(e.Position.Y)
                If _isZoomByRegion Then
                    Me.Cursor = ZoomRectangleCursor
                    Dim x1 As Double = xAxis.InverseTransform(_MouseDownPt.X)
                    Dim y1 As Double = yAxis.InverseTransform(_MouseDownPt.Y)
                    Dim x2 As Double = dXCoord
                    Dim y2 As Double = dYCoord
                    ' Min and Max normalize the band so a drag in any direction works: a press at
                    ' X 10, Y 5 with the cursor at X 4, Y 8 gives X 4 to 10 and Y 5 to 8.
                    Dim dXMin As Double = Math.Min(x1, x2)
                    Dim dYMin As Double = Math.Min(y1, y2)
                    Dim dXMax As Double = Math.Max(x1, x2)
                    Dim dYMax As Double = Math.Max(y1, y2)
                    _zoomRegion.MinimumX = dXMin
                    _zoomRegion.MaximumX = dXMax
                    _zoomRegion.MinimumY = dYMin
                    _zoomRegion.MaximumY = dYMax
                    _plotModel.InvalidatePlot(False)
                ElseIf _isZoomByAxis Then
                    ' The pressed strip is recovered from the overlay: full Y height means a
                    ' horizontal drag and full X width a vertical one, and only the free side
                    ' follows the cursor.
                    If _zoomRegion.MinimumY = yAxis.ActualMinimum AndAlso _
                                _zoomRegion.MaximumY = yAxis.ActualMaximum Then
                        Me.Cursor = ZoomHorizontalCursor
                        _zoomRegion.MaximumX = dXCoord
                    ElseIf _zoomRegion.MinimumX = xAxis.ActualMinimum AndAlso _
                               _zoomRegion.MaximumX = xAxis.ActualMaximum Then
                        Me.Cursor = ZoomVerticalCursor
                        _zoomRegion.MaximumY = dYCoord
                    End If
                    _plotModel.InvalidatePlot(False)
                ElseIf DoHitTest Then
                    ' Looks for a series within 2 pixels and its nearest actual data point,
                    ' without interpolation; the found series must be a LineSeries for this
                    ' assignment to succeed.
                    Dim objLineSeries As LineSeries = _plotModel.GetSeriesFromPoint(_MouseMovePt, 2)
                    If Not objLineSeries Is Nothing Then
                        Dim trackerHitResult As TrackerHitResult = objLineSeries.GetNearestPoint(_MouseMovePt, False)
                        If Not trackerHitResult Is Nothing Then
                            Dim pt As DataPoint = trackerHitResult.DataPoint
                            _htText.Text = "X: " & Format(pt.X, "0.00") & "  Y: " & Format(pt.Y, "0.00")
                            _htText.TextPosition = pt
                            _htPoint.X = pt.X
                            _htPoint.Y = pt.Y
                            ' The marker is 4 screen pixels converted to data units on each axis,
                            ' so it keeps the same on-screen size at any zoom.
                            _htPoint.Width = Math.Abs(xAxis.InverseTransform(_MouseMovePt.X + 2) - xAxis.InverseTransform(_MouseMovePt.X - 2))
                            _htPoint.Height = Math.Abs(yAxis.InverseTransform(_MouseMovePt.Y + 2) - yAxis.InverseTransform(_MouseMovePt.Y - 2))
                            If Not _plotModel.Annotations.Contains(_htPoint) Then
                                _plotModel.Annotations.Add(_htPoint)
                            End If
                            _plotModel.InvalidatePlot(False)
                        End If
                    End If
                End If
                ' While a measurement has vertices, this draws a segment from the last vertex to
                ' the cursor; because the list is Nothing after results are shown, the preview
                ' stops then.
                If (Not _measureLine Is Nothing) AndAlso (Not _measureLine.Count = 0) Then
                    _nextLineAnno.Text = ""
                    _nextLineAnno.Points.Clear()
                    _nextLineAnno.Points.Add(New DataPoint(_measureLine.Last.X, _measureLine.Last.Y))
                    _nextLineAnno.Points.Add(New DataPoint(dXCoord, dYCoord))
                    _nextLineAnno.Color = OxyPlot.OxyColor.FromArgb(255, 0, 255, 255)
                    If Not _plotModel.Annotations.Contains(_nextLineAnno) Then
                        _plotModel.Annotations.Add(_nextLineAnno)
                    End If
                    _plotModel.InvalidatePlot(False)
                End If
                e.Handled = True
            End If
        End If
    End Sub
    Private Sub OxyPlotHEC_MouseUp(ByVal sender As Object, ByVal e As OxyPlot.OxyMouseEventArgs)
        _MouseUpPt = e.Position
        ' Works from the button saved at press time and then clears it, so each press leads to at
        ' most one release action.
        Dim m As OxyMouseButton = _mouseButton
        If m <> -1 Then
            _mouseButton = -1

            If m = OxyMouseButton.Left Then
                Dim xAxis As Axis = GetXAxis(sXAxisPrimary)
                Dim yAxis As Axis = GetYAxis(sYAxisPrimary)
                If (Not xAxis Is Nothing) AndAlso (Not yAxis Is Nothing) Then
                    Dim dXCoord As Double = xAxis.InverseTransform(e.Position.X)
                    Dim dYCoord As Double = yAxis.InverseTransform(e.Position.Y)
                    If _isPanning Then
                        m = OxyMouseButton.Right
                        Me.Cursor = Cursors.Default
                        _isPanning = False
                    ElseIf _isMeasuring Then
                        ' Each left click while measuring adds a vertex in data units and rebuilds
                        ' the magenta line from all vertices; the annotation is added to the model
                        ' only once.
                        Dim objPtF As PointF = New PointF(dXCoord, dYCoord)
                        _measureLine.Add(objPtF)
                        If (Not _measureLine Is Nothing) AndAlso (Not _measureLine.Count = 0) Then
                            _measureLineAnno.Text = ""
                            _measureLineAnno.Tag = "Measure"
                            _measureLineAnno.Points.Clear()
                            For i As Integer = 0 To _measureLine.Count - 1
                                _measureLineAnno.Points.Add(New DataPoint(_measureLine(i).X, _measureLine(i).Y))
                            Next
                            _measureLineAnno.Color = OxyColors.Magenta
                            If Not _plotModel.Annotations.Contains(_measureLineAnno) Then
                                _plotModel.Annotations.Add(_measureLineAnno)
                                _plotModel.InvalidatePlot(False)
                            End If
                        End If
                        e.Handled = True
                    ElseIf _isZoomByRegion Then
                        ' A press and release at the same pixel count as a click, so the axes keep
                        ' their range and only the overlay is cleared.
                        If _MouseDownPt.Equals(_MouseUpPt) = False Then
                            xAxis.Zoom(_zoomRegion.MinimumX, _zoomRegion.MaximumX)
                            yAxis.Zoom(_zoomRegion.MinimumY, _zoomRegion.MaximumY)
                        End If
                        ZoomRegionReset(xAxis, yAxis)
                        _plotModel.InvalidatePlot(False)
                        _isZoomByRegion = False
                    ElseIf _isZoomByAxis AndAlso _MouseDownPt.Equals(_MouseUpPt) = False Then
                        xAxis.Zoom(_zoomRegion.MinimumX, _zoomRegion.MaximumX)
                        yAxis.Zoom(_zoomRegion.MinimumY, _zoomRegion.MaximumY)
                        ZoomRegionReset(xAxis, yAxis)
                        _plotModel.InvalidatePlot(False)
                        _isZoomByAxis = False
                    Else
                        _isZoomByAxis = False
                        ZoomRegionReset(xAxis, yAxis)
                        _plotModel.InvalidatePlot(False)
                        e.Handled = True
                    End If
                End If
            ElseIf m = OxyMouseButton.Right Then
                e.Handled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Requires both primary axes. While measuring, a double-click only ends the measurement and
    ''' shows its results. Otherwise, a left double-click calls ZoomAt with 1.12 at the pointed data
    ''' position, a right one with 0.88, and other buttons with 1, which changes nothing.
    ''' </summary>
    Private Sub OxyPlotHEC_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDoubleClick
        Dim xAxis As Axis = GetXAxis(sXAxisPrimary)
        Dim yAxis As Axis = GetYAxis(sYAxisPrimary)
        Dim dXCoord As Double = xAxis.InverseTransform(e.X)
        Dim dYCoord As Double = yAxis.InverseTransform(e.Y)
        If _isMeasuring Then
            _isMeasuring = False
            Me.Cursor = Cursors.Default
            LineMeasureResults()
            Exit Sub
        End If
        Dim zoomFactor As Double = 1
        Dim zoomDelta As Double = 0.12

        If e.Button = System.Windows.Forms.MouseButtons.Left Then
            zoomFactor += zoomDelta
        ElseIf e.Button = System.Windows.Forms.MouseButtons.Right Then
            zoomFactor -= zoomDelta
        End If
        'x
        xAxis.ZoomAt(zoomFactor, dXCoord)
        'y
        yAxis.ZoomAt(zoomFactor, dYCoord)
        ZoomRegionReset(xAxis, yAxis)
        _plotModel.InvalidatePlot(False)
    End Sub

    ''' <summary>
    ''' Both menu handlers take no parameters and are wired through Visual Basic's relaxed delegate
    ''' conversion.
    ''' </summary>
    Private Sub Load_ContextMenu()
        Dim objMenu As System.Windows.Forms.ContextMenu = New System.Windows.Forms.ContextMenu
        Me.ContextMenu = objMenu

        Dim miCopy As System.Windows.Forms.MenuItem = New System.Windows.Forms.MenuItem
        miCopy.Text = "Copy Values to Clipboard"
        objMenu.MenuItems.Add(miCopy)
        AddHandler miCopy.Click, AddressOf CopyPlotData2Clipboard

        Dim miFull As System.Windows.Forms.MenuItem = New System.Windows.Forms.MenuItem
        miFull.Text = "Zoom to Full Extent"
        objMenu.MenuItems.Add(miFull)
        AddHandler miFull.Click, AddressOf ZoomFull

        Me.ContextMenu = objMenu
    End Sub

    '----------------------------------------------------------
    '   Measurement results for the drawn polyline
    Private Sub LineMeasureResults()
        ' Removes the cursor preview, then reports dx and dy between the first and last vertices,
        ' the open polyline's length and the signed enclosed area, and copies the vertices. Double
        ' division does not throw, so a dx of 0 gives an infinite or NaN slope.
        _plotModel.Annotations.Remove(_nextLineAnno)
        _plotModel.InvalidatePlot(False)
        If _measureLine IsNot Nothing AndAlso _measureLine.Count > 0 Then
            Dim dx As Double = _measureLine.Last.X - _measureLine.First.X
            Dim dy As Double = _measureLine.Last.Y - _measureLine.First.Y
            Dim slope As Double = dy / dx
            ' Order matters here. Length is taken before ComputeArea appends the first vertex to
            ' this same list, so the closing edge is not counted; the clipboard copy and the point
            ' count in the message both expect that appended vertex to be present.
            Dim pLength As Double = ComputeLength(_measureLine)
            Dim pArea As Double = ComputeArea(_measureLine)
            MeasureLine2Clipboard()
            MessageBox.Show("Summary results for the Polyline" & vbCrLf & vbCrLf & _
                        "   dx = " & Format(dx, "0.000") & vbCrLf & _
                        "   dy = " & Format(dy, "0.000") & vbCrLf & _
                        "   dx/dy = " & Format(slope, "0.00000") & vbCrLf & vbCrLf & _
                        "Total Line Length = " & Format(pLength, "0.00") & vbCrLf & _
                        "Area in Polygon   = " & Format(pArea, "0.00") & vbCrLf & vbCrLf & _
                        "" & _measureLine.Count - 1 & " points (X,Y) were copied to the clipboard")
        End If
        _plotModel.Annotations.Remove(_measureLineAnno)
        _plotModel.InvalidatePlot(False)
        ' Setting the list to Nothing stops MouseMove's preview until the next Control press
        ' creates a new list.
        _measureLine = Nothing
    End Sub
    ''' <summary>
    ''' Sums straight segment lengths between consecutive vertices: (0,0), (3,4), (3,0) gives 5 plus
    ''' 4, which is 9, and a single vertex gives 0. The loop bound reads _measureLine, so pts must
    ''' be that same list.
    ''' </summary>
    Private Function ComputeLength(ByVal pts As List(Of PointF)) As Double
        Dim totLength As Double = 0
        Dim pt1 As PointF = pts(0)
        For i As Integer = 1 To _measureLine.Count - 1
            Dim pt2 As PointF = pts(i)
            Dim ptLength As Double = (Math.Sqrt(((pt2.X - pt1.X) ^ 2) + ((pt2.Y - pt1.Y) ^ 2)))
            totLength += ptLength
            pt1 = pt2
        Next
        Return totLength
    End Function
    ''' <summary>
    ''' Closes the polygon by appending the first vertex to the passed list, which is _measureLine
    ''' itself, then sums dx times mean Y over each edge. The result is signed: the square (0,0),
    ''' (1,0), (1,1), (0,1) gives 0 + 0 - 1 + 0 = -1, and tracing it the other way gives +1. One or
    ''' two vertices give 0.
    ''' </summary>
    Private Function ComputeArea(ByVal pts As List(Of PointF)) As Double
        Dim totArea As Double = 0
        pts.Add(pts(0))
        If pts.Count > 2 Then
            For i As Integer = 0 To _measureLine.Count - 2
                Dim pt1 As PointF = pts(i)
                Dim pt2 As PointF = pts(i + 1)
                Dim dx As Single = pt2.X - pt1.X
                Dim avgY As Single = (pt2.Y + pt1.Y) / 2
                Dim segArea As Single = dx * avgY
                totArea += segArea
            Next
        End If
        Return totArea
    End Function
    ''' <summary>
    ''' Writes one tab-separated X and Y line per vertex and stops before the last entry, which is
    ''' the closing copy ComputeArea appended.
    ''' </summary>
    Private Sub MeasureLine2Clipboard()
        Dim strOutput As String = ""
        For i As Integer = 0 To _measureLine.Count - 2
            Dim p As PointF = _measureLine(i)
            strOutput &= p.X & vbTab & p.Y
            strOutput &= vbCrLf
        Next
        SetClipboardText(strOutput)
    End Sub
    '-----------------------------------------------------
    '   Data clipboard for review in Excel
    Private Sub CopyPlotData2Clipboard()
        ' Builds a tab-delimited table with one X and Y column pair per series. It has a row of
        ' axis and series titles, where untitled series become Series0, Series1 and so on, then a
        ' row of X/Y labels, then one row per point index. Shorter series are padded with two
        ' tabs, so series of 3 and 1 points give 3 data rows, with the second series blank in the
        ' last two.
        Me.Cursor = Cursors.WaitCursor
        Dim maxItemCt As Integer = 0
        Dim oSB As System.Text.StringBuilder = New System.Text.StringBuilder
        Dim seriesCol As List(Of LineSeries) = New List(Of LineSeries)
        For Each objLineSeries As LineSeries In _plotModel.Series
            If objLineSeries.Points.Count > maxItemCt Then
                maxItemCt = objLineSeries.Points.Count
            End If
            seriesCol.Add(objLineSeries)
        Next
        If Not seriesCol Is Nothing Then
            For i As Integer = 0 To seriesCol.Count - 1
                Dim objSeries As LineSeries = seriesCol(i)
                Dim objSeriesName As String = objSeries.Title
                Dim objAxisName As String = objSeries.XAxis.Title
                If objSeriesName = "" Then objSeriesName = "Series" & i.ToString
                oSB.Append(objAxisName & vbTab & objSeriesName & vbTab)
            Next
            oSB.Append(vbCrLf)

            For i As Integer = 0 To seriesCol.Count - 1
                oSB.Append("X" & vbTab & "Y" & vbTab & "")
            Next
            oSB.Append(vbCrLf)

            For i As Integer = 0 To maxItemCt - 1
                For j As Integer = 0 To seriesCol.Count - 1
                    Dim currentSeries As LineSeries = seriesCol(j)
                    Dim numberOfPoints As Integer = currentSeries.Points.Count
                    If i < numberOfPoints Then
                        oSB.Append(currentSeries.Points(i).X & vbTab & currentSeries.Points(i).Y & vbTab)
                    Else
                        oSB.Append(vbTab & vbTab)
                    End If
                Next
                oSB.Append(vbCrLf)
            Next
        End If
        Dim strData As String = oSB.ToString
        SetClipboardText(strData)

        Me.Cursor = Cursors.Default
        MessageBox.Show("Data values exported to Clipboard (tab delimited).", "Data Export")
    End Sub
    Public Sub CreateLine(ByVal x() As DateTime, ByVal y() As Double)
        Dim isDateTimeAxis As Boolean = False
        For Each axis As Axis In _plotModel.Axes
            If axis.GetType() Is GetType(DateTimeAxis) AndAlso _
                (axis.Position = AxisPosition.Top Or axis.Position = AxisPosition.Bottom) Then
                isDateTimeAxis = True
            End If
        Next

        'Only create a line if we have a DateTimeAxis set-up
        If isDateTimeAxis Then
            Dim dateTimeLine As LineSeries = New LineSeries
            For i As Integer = 0 To x.Count - 1
                dateTimeLine.Points.Add(New DataPoint(DateTimeAxis.ToDouble(x(i)), y(i)))
            Next
            _plotModel.Series.Add(dateTimeLine)
            _plotModel.InvalidatePlot(True)
        End If

    End Sub
    Private Sub Setup_VerticalLine()



    End Sub

    Private Sub OxyPlotHEC_MouseEnter1(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.MouseEnter

    End Sub

    ''' <summary>
    ''' Every resize resets all axes to their automatic range, discarding any zoom or pan.
    ''' </summary>
    Private Sub OxyPlotHEC_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        For Each axis In _plotModel.Axes()
            axis.Reset()
        Next
    End Sub

End Class
