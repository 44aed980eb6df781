' Plots series with OxyPlot and lists each series' points in a grid on a second tab, which also
' offers a combined table that lines up all line series by X. A caller-supplied updater returns
' the series and annotations, and RefreshDataSource rebuilds the plot from it. The event form of
' SetUpdater subscribes RefreshDataSource to an outside event and queues the matching unsubscribe,
' which runs when the form closes. NotifySeriesAdded puts the combined-table entry first in the
' list box, so list index i maps to model series i-1. TrySetAxisBounds remembers the last real
' bounds, and an all-zero request reuses them.
Imports OxyPlot
Imports OxyPlot.Axes
Imports OxyPlot.WindowsForms
Imports OxyPlot.Annotations
Imports OxyPlot.Series
Imports RasMapperLib.Oxy

Public Class PlotTimeSeries
    Implements IPlotOxy

    ''' <summary>
    ''' Table currently bound to the grid; it is rebuilt on every list selection, not edited in
    ''' place.
    ''' </summary>
    Private _dt As New DataTable
    Private ReadOnly _ownerForm As Form
    Private _refreshMapSeries As EventHandler
    ''' <summary>
    ''' Series appended after the updater's series on each refresh; only the event form of
    ''' SetUpdater sets it.
    ''' </summary>
    Private _staticSeries As List(Of Series) = Nothing
    Private _updater As Func(Of OxyPlottables)
    ''' <summary>
    ''' Its checked state drives both TableValue rounding and the grid format strings.
    ''' </summary>
    Private _tsiNoRounding As ToolStripMenuItem

    ''' <summary>
    ''' Filled by SetUpdater and run once each in the FormClosing handler.
    ''' </summary>
    Private ReadOnly _unsubscriptions As New List(Of Action)
    Private _maintainAxisBoundsOnUpdate As Boolean = True
    ''' <summary>
    ''' These start at zero, so an all-zero bounds request before any real one gives 0 to 0.01 on
    ''' both axes after the widening step.
    ''' </summary>
    Private _prevMinX As Double = 0.0
    Private _prevMaxX As Double = 0.0
    Private _prevMinY As Double = 0.0
    Private _prevMaxY As Double = 0.0

    ' This is the label used for the merged combined table.
    Private Const MergedTableName As String = "Combined Table"


    Sub New(ByVal plotTitle As String, Optional ByVal ownerForm As Form = Nothing)

        ' This call is required by the designer.
        InitializeComponent()
        _plt.Model = Me.CreateDefaultPlotModel(plotTitle)

        ' Add any initialization after the InitializeComponent() call.
        _ownerForm = ownerForm

        SetStandardHotkeys()

        dgv.ContextMenuStrip = New ContextMenuStrip
        ' Clicking flips the check mark and reruns the selection handler, so the grid is rebuilt
        ' with the new rounding and format.
        _tsiNoRounding = dgv.ContextMenuStrip.Items.Add("Display in full precision (no rounding)", Nothing,
                                                     Sub(ob As Object, ev As EventArgs)
                                                         Dim tsi As ToolStripMenuItem = TryCast(ob, ToolStripItem)
                                                         If tsi IsNot Nothing Then
                                                             tsi.Checked = Not tsi.Checked
                                                         End If
                                                         lstSeries_SelectedIndexChanged(ob, ev)
                                                     End Sub)

    End Sub

    Private Sub PlotTimeSeries_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If _ownerForm IsNot Nothing Then

            ' Centering and ownership apply only when an owner form was passed to the constructor.
            Me.CenterOn(_ownerForm)
            Me.Owner = _ownerForm

        End If
    End Sub

    Private Sub PlotTimeSeries_Closing(sender As Object, e As EventArgs) Handles Me.FormClosing
        For Each unsubscribe In _unsubscriptions
            unsubscribe()
        Next
    End Sub

    ''' <summary>
    ''' Annotations added here are wiped by the next RefreshDataSource, which clears the model's
    ''' annotations.
    ''' </summary>
    Public Sub AddAnnotations(annos As List(Of Annotation))
        Dim model = _plt.Model
        For Each anno In annos
            model.Annotations.Add(anno)
        Next
    End Sub

    ''' <summary>
    ''' Passed to SetMultiSeries on each refresh.
    ''' </summary>
    Public Sub MaintainAxisBoundsOnUpdate(ByVal value As Boolean)
        _maintainAxisBoundsOnUpdate = value
    End Sub

    ''' <summary>
    ''' No event is hooked here, so the plot updates only when RefreshDataSource is called directly,
    ''' and any earlier static series stay in place.
    ''' </summary>
    Public Sub SetUpdater(ByVal getMapSeries As Func(Of OxyPlottables))
        _updater = getMapSeries
    End Sub

    Public Sub SetUpdater(Of E As EventArgs)(ByVal getMapSeries As Func(Of OxyPlottables),
                                            subscribe As Action(Of EventHandler(Of E)),
                                      unsubscribe As Action(Of EventHandler(Of E)),
                                      Optional ByVal staticSeries As List(Of Series) = Nothing)
        _updater = getMapSeries
        _staticSeries = staticSeries
        ' The unsubscribe is queued before subscribing, and both pass ItsUpdateTime, so closing
        ' the form detaches the same handler.
        _unsubscriptions.Add(Sub() unsubscribe(AddressOf ItsUpdateTime))
        subscribe(AddressOf ItsUpdateTime)
    End Sub

    Private Sub ItsUpdateTime(ob As Object, ev As EventArgs)

        RefreshDataSource()

    End Sub

    ''' <summary>
    ''' Exits without change if there is no updater or it returns Nothing; otherwise the series are
    ''' replaced, annotations are swapped for the updater's, and the plot is redrawn with data
    ''' update.
    ''' </summary>
    Public Sub RefreshDataSource()
        If _updater Is Nothing Then Exit Sub
        Dim model As PlotModel = _plt.Model
        Dim p As OxyPlottables = _updater()
        If p Is Nothing Then Exit Sub
        Dim lst As New List(Of Series)
        If p.Series.ContainsData Then
            lst.AddRange(p.Series)
        End If
        If _staticSeries.ContainsData Then
            lst.AddRange(_staticSeries)
        End If

        If lst.Count > 0 Then
            ' X is labelled as station in the shared length units; the current axis-bounds flag
            ' controls whether the view is kept.
            SetMultiSeries("Station", SharedData.LengthUnits, "Value", "Units", lst, _maintainAxisBoundsOnUpdate)
        Else
            ' With no data the series and list are cleared but the axes stay.
            model.Series.Clear()
            lstSeries.Items.Clear()
        End If

        model.Annotations.Clear()
        If p.Annotations.ContainsData Then
            For Each a In p.Annotations
                model.Annotations.Add(a)
            Next
        End If


        ' True makes OxyPlot re-read the series data, not just repaint.
        model.InvalidatePlot(True)

    End Sub

    ''' <summary>
    ''' Horizontal axes are picked by position, so this works whatever axis types the model holds.
    ''' </summary>
    Public Function XAxes() As List(Of Axis)
        Return _
            _plt.Model.Axes _
                .Where(
                Function(ax) _
                    ax.Position = AxisPosition.Bottom _
                    OrElse ax.Position = AxisPosition.Top _
                ).ToList()
    End Function

    Public Function YAxes() As List(Of Axis)
        Return _
            _plt.Model.Axes _
                .Where(
                Function(ax) _
                     ax.Position = AxisPosition.Left _
                    OrElse ax.Position = AxisPosition.Right _
                ).ToList()
    End Function

    Public Sub TrySetAxisBounds(ByVal minX As Double, ByVal maxX As Double, ByVal minY As Double, ByVal maxY As Double)

        ' Any NaN aborts before the remembered bounds are touched.
        If Double.IsNaN(minX) OrElse Double.IsNaN(maxX) OrElse Double.IsNaN(minY) OrElse Double.IsNaN(maxY) Then
            Exit Sub
        End If

        ' All zeros reuses the last bounds; e.g. after (0, 100, 5, 10), a call with (0, 0, 0, 0)
        ' reapplies 0 to 100 and 5 to 10.
        If minX = 0.0 AndAlso maxX = 0.0 AndAlso minY = 0.0 AndAlso maxY = 0.0 Then
            minX = _prevMinX
            maxX = _prevMaxX
            minY = _prevMinY
            maxY = _prevMaxY
        Else
            _prevMinX = minX
            _prevMaxX = maxX
            _prevMinY = minY
            _prevMaxY = maxY
        End If


        ' Only the first X and first Y axis are set.
        Dim y0 = YAxes.FirstOrDefault()
        Dim x0 = XAxes.FirstOrDefault()
        If y0 Is Nothing OrElse x0 Is Nothing Then Exit Sub

        ' An empty or reversed range is widened; min 5 and max 5 becomes 5 to 5.01.
        If maxX <= minX Then
            maxX = minX + 0.01
        End If

        If maxY <= minY Then
            maxY = minY + 0.01
        End If
        x0.Minimum = minX
        x0.Maximum = maxX
        y0.Minimum = minY
        y0.Maximum = maxY

    End Sub

    ''' <summary>
    ''' Points must not be empty, because First and Last are read.
    ''' </summary>
    Public Sub ColorUnder(ByVal series As OxyPlot.Series.LineSeries, ByVal minY As Double, ByVal color As OxyColor)

        Dim model = _plt.Model

        Dim minX = series.Points.First.X
        Dim maxX = series.Points.Last.X

        ' The polygon is the curve's points plus two baseline corners at the first and last X at
        ' minY, which outline the area under the line.
        Dim pa As New PolygonAnnotation
        pa.Points.AddRangeReverse(series.Points)
        pa.Points.Add(New OxyPlot.DataPoint(minX, minY))
        pa.Points.Add(New OxyPlot.DataPoint(maxX, minY))

        pa.Fill = color

        ' Drawn below the series so the line stays visible over the fill.
        pa.Layer = AnnotationLayer.BelowSeries

        model.Annotations.Add(pa)

    End Sub

    Private Sub lstSeries_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstSeries.SelectedIndexChanged
        Dim i As Integer = lstSeries.SelectedIndex
        If i <> -1 Then
            dgv.SuspendLayout()
            dgv.DataSource = Nothing

            ' Entry 0 is the combined table whenever any series was added through
            ' NotifySeriesAdded.
            If CStr(lstSeries.SelectedItem) = MergedTableName Then

                _dt = CreateMergedDataTable()

            ElseIf CStr(lstSeries.Items(0)) = MergedTableName Then

                ' The merged table has been added and subtract-1 so that the index lines up to the _plt series.
                _dt = CreateDataTable(_plt.Model.Series(i - 1))

            Else

                _dt = CreateDataTable(_plt.Model.Series(i))

            End If

            ' Three decimals are shown, although TableValue keeps four; an empty format shows the
            ' stored value unformatted.
            Dim fmt = "0.000"
            If _tsiNoRounding.Checked Then fmt = ""

            dgv.DataSource = _dt
            dgv.RowHeadersWidth = 20
            ' Only the index, X and first value column are sized, so the extra columns of the
            ' combined table keep default widths.
            dgv.Columns(0).Width = 40
            dgv.Columns(1).Width = 100
            dgv.Columns(2).Width = 100
            ' Axes(0) is treated as the X axis here and in every table builder.
            If TypeOf _plt.Model.Axes(0) Is DateTimeAxis Then
                dgv.Columns(1).DefaultCellStyle.Format = "ddMMMyyyy HH:mm:ss"
            Else
                dgv.Columns(1).DefaultCellStyle.Format = fmt
            End If
            dgv.Columns(2).DefaultCellStyle.Format = fmt

            dgv.ResumeLayout()

        End If
    End Sub

    ''' <summary>
    ''' Only line and scatter series get a table; other series types return Nothing.
    ''' </summary>
    Private Function CreateDataTable(series As OxyPlot.Series.Series) As DataTable
        If TypeOf series Is OxyPlot.Series.LineSeries Then
            Return CreateDataTable(TryCast(series, OxyPlot.Series.LineSeries))
        ElseIf TypeOf series Is OxyPlot.Series.ScatterSeries Then
            Return CreateDataTable(TryCast(series, OxyPlot.Series.ScatterSeries))
        End If

        Return Nothing

    End Function

    ''' <summary>A table cell value: rounded to 4 places unless full precision is checked.</summary>
    Private Function TableValue(v As Double) As Double
        ' With rounding on, 1.234567 becomes 1.2346.
        Return If(_tsiNoRounding.Checked, v, Math.Round(v, 4))
    End Function

    ''' <summary>
    ''' Builds an index column counting from 1, an X column, and a Y column whose names come from
    ''' the first two axes' titles and units.
    ''' </summary>
    Private Function CreateDataTable(series As OxyPlot.Series.LineSeries) As DataTable

        Dim dt As New DataTable
        dt.Columns.Add(New DataColumn(" ", GetType(Integer)))

        Dim isDates As Boolean = TypeOf _plt.Model.Axes(0) Is DateTimeAxis
        If isDates Then
            dt.Columns.Add(New DataColumn(_plt.Model.Axes(0).Title, GetType(DateTime)))

        Else
            dt.Columns.Add(New DataColumn(_plt.Model.Axes(0).Title & " (" & _plt.Model.Axes(0).Unit & ")", GetType(Double)))
        End If

        dt.Columns.Add(New DataColumn(_plt.Model.Axes(1).Title & " (" & _plt.Model.Axes(1).Unit & ")", GetType(Double)))

        If series IsNot Nothing Then
            For i = 0 To series.Points.Count - 1

                Dim dr As DataRow

                dr = dt.NewRow
                dr(0) = i + 1
                If isDates Then
                    ' On a date axis X is an OLE Automation date, so the whole part is the day and
                    ' the fraction is the time of day.
                    dr(1) = DateTime.FromOADate(series.Points(i).X)
                Else
                    dr(1) = TableValue(series.Points(i).X)
                End If
                dr(2) = TableValue(series.Points(i).Y)
                dt.Rows.Add(dr)

            Next
        End If

        Return dt

    End Function

    ''' <summary>
    ''' Same layout and conversions as the line-series table, read from scatter points.
    ''' </summary>
    Private Function CreateDataTable(series As OxyPlot.Series.ScatterSeries) As DataTable

        Dim dt As New DataTable
        dt.Columns.Add(New DataColumn(" ", GetType(Integer)))

        Dim isDates As Boolean = TypeOf _plt.Model.Axes(0) Is DateTimeAxis
        If isDates Then
            dt.Columns.Add(New DataColumn(_plt.Model.Axes(0).Title, GetType(DateTime)))

        Else
            dt.Columns.Add(new DataColumn( _plt.Model.Axes(0).Title & " (" & _plt.Model.Axes(0).Unit & ")", GetType(Double)))
        End If

        dt.Columns.Add(new DataColumn( _plt.Model.Axes(1).Title & " (" & _plt.Model.Axes(1).Unit & ")", GetType(Double)))

        If series IsNot Nothing Then
            For i = 0 To series.Points.Count - 1

                Dim dr As DataRow

                dr = dt.NewRow
                dr(0) = i + 1
                If isDates Then
                    dr(1) = DateTime.FromOADate(series.Points(i).X)
                Else
                    dr(1) = TableValue(series.Points(i).X)
                End If
                dr(2) = TableValue(series.Points(i).Y)
                dt.Rows.Add(dr)

            Next
        End If

        Return dt

   End Function


    ''' <summary>
    ''' Merges all line series into one table, one row per distinct X, by walking each series with
    ''' its own index and always taking the smallest pending X. It relies on each series being
    ''' sorted by X. E.g. A at X 1, 2, 4 and B at X 2, 3 give rows 1 (A, empty), 2 (A, B), 3 (empty,
    ''' B), 4 (A, empty).
    ''' </summary>
    Private Function CreateMergedDataTable() As DataTable

        Dim dt As New DataTable
        dt.Columns.Add(New DataColumn(" ", GetType(Integer)))

        ' We can only handle line series using this method right now.
        Dim lines As List(Of LineSeries) = (From srs In _plt.Model.Series Select TryCast(srs, LineSeries)).ToList()
        ' Dropping non-line and empty series ensures every remaining series has a point at index
        ' 0.
        lines.RemoveAll(Function(srs) srs Is Nothing OrElse srs.Points.Count = 0)

        Dim isDates As Boolean = TypeOf _plt.Model.Axes(0) Is DateTimeAxis
        If isDates Then
            dt.Columns.Add(New DataColumn(_plt.Model.Axes(0).Title, GetType(DateTime)))

        Else
            dt.Columns.Add(new DataColumn( _plt.Model.Axes(0).Title & " (" & _plt.Model.Axes(0).Unit & ")", GetType(Double)))
        End If

        For ii = 0 To lines.Count - 1
            Dim newTitle As String = (lines(ii)).Title & " (" & _plt.Model.Axes(1).Unit & ")"
            ' Repeated titles get a counter: a second "Flow (cfs)" becomes "Flow (cfs) (1)", a
            ' third "Flow (cfs) (2)".
            If dt.Columns.Contains(newTitle) Then
                Dim counter As Integer = 1
                While dt.Columns.Contains(newTitle & " (" & counter.ToString() & ")")
                    counter += 1
                End While
                newTitle = newTitle & " (" & counter.ToString() & ")"
            End If
            dt.Columns.Add(New DataColumn(newTitle, GetType(Double)))
        Next

        Dim series_count As Integer = lines.Count
        ' With no line series these arrays are empty, Any is false and the loop never runs,
        ' leaving just the index and X columns.
        Dim indices(series_count - 1) As Integer
        Dim seriesComplete(series_count - 1) As Boolean
        Do While seriesComplete.Any(Function(b) Not b)

            Dim dr As DataRow = dt.NewRow
            ' Row numbers count from 1 in the order rows are added.
            dr(0) = dt.Rows.Count + 1

            Dim minX As Double = Double.MaxValue
            For i = 0 To series_count - 1
                If Not seriesComplete(i) Then ' Check if it's done.
                    minX = Math.Min(minX, lines(i).Points(indices(i)).X)
                End If
            Next

            ' Guard for the case where every series is finished before this pass.
            If minX = Double.MaxValue Then Exit Do

            ' At this x step locate all points - this means look at each series
            ' and if not exhausted look to see if the x matches this step.
            If isDates Then
                dr(1) = DateTime.FromOADate(minX)
            Else
                dr(1) = TableValue(minX)
            End If

            For i = 0 To series_count - 1
                If Not seriesComplete(i) Then
                    ' Exact equality is used, so X values that differ only slightly produce
                    ' separate rows.
                    If minX = lines(i).Points(indices(i)).X Then
                        Dim val As Double = lines(i).Points(indices(i)).Y
                        dr(2 + i) = TableValue(val)
                        indices(i) += 1
                        ' Once a series' index passes its last point it is marked done and no
                        ' longer read.
                        If indices(i) = lines(i).Points.Count Then seriesComplete(i) = True
                    Else

                        ' A series with no point at this X gets an empty cell rather than zero.
                        dr(2 + i) = DBNull.Value
                    End If
                Else
                    dr(2 + i) = DBNull.Value
                End If
            Next

            dt.Rows.Add(dr)
        Loop

        Return dt
    End Function


    Private Sub tabcntrl_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabCtrl.SelectedIndexChanged
        ' Tab 1 holds the grid; selecting the first entry fires the selection handler, which
        ' builds the combined table when that entry exists.
        If tabCtrl.SelectedIndex = 1 Then
            If lstSeries.SelectedIndex = -1 AndAlso lstSeries.Items.Count > 0 Then
                lstSeries.SelectedIndex = 0
            End If
        End If
    End Sub

    ''' <summary>
    ''' Axes are cleared along with series, but annotations stay.
    ''' </summary>
    Public Sub ClearPlot() Implements IPlotOxy.ClearPlot
        Dim model As PlotModel = _plt.Model
        model.Axes.Clear()
        model.Series.Clear()
        lstSeries.Items.Clear()
    End Sub

    Public Function GetPlotObject() As PlotView Implements IPlotOxy.GetPlotObject
        Return _plt
    End Function

    Public Sub NotifySeriesAdded(ByVal series As Series) Implements IPlotOxy.NotifySeriesAdded
        ' The combined-table entry goes in only before the first series, which keeps the
        ' off-by-one mapping used in the selection handler.
        If lstSeries.Items.Count = 0 Then
            lstSeries.Items.Add(MergedTableName)
        End If
        lstSeries.Items.Add(series.Title)
    End Sub

End Class
