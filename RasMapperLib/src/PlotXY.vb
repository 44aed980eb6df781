' Windows form that plots named line series and shows the selected series' points in a table. Each
' Add method builds its series through CreateSeries, which registers it with plt before the points
' are filled in. Call the Add methods before Show, because the series list is filled only once, on
' the Shown event. The table is rebuilt from plt.Model whenever the list selection or the
' precision menu item changes. The last graphic passed in is pushed to SharedData.RasMapper when
' the form is activated and removed when it closes.
Imports OxyPlot
Imports OxyPlot.Series

Public Class PlotXY
    
    ''' <summary>
    ''' Set once in the constructor; it decides whether the table's X column holds DateTime values
    ''' converted from OLE Automation dates or raw doubles.
    ''' </summary>
    Dim _dateAxis As Boolean
    ''' <summary>
    ''' Only the most recent graphic passed to an Add overload is kept; each such call replaces the
    ''' previous one.
    ''' </summary>
    Dim _graphic As IGraphic
    Dim _tsiNoRounding As ToolStripMenuItem
    ''' <summary>
    ''' Number of decimals used in the table format; -1 leaves cells unformatted.
    ''' </summary>
    Dim _nDigit As Integer
    Dim _AddSymbols As Boolean

    ''' <summary>
    ''' Delegates to the full constructor with empty unit strings.
    ''' </summary>
    Sub New(caption As String, dateAxis As Boolean, xAxisTitle As String, yAxisTitle As String, Optional AddSymbols As Boolean = False, Optional nDigit As Integer = 3)
        Me.New(caption, dateAxis, xAxisTitle, "", yAxisTitle, "", AddSymbols, nDigit)
    End Sub

    Sub New(caption As String, dateAxis As Boolean, xAxisTitle As String, xAxisUnits As String, yAxisTitle As String, yAxisUnits As String, Optional AddSymbols As Boolean = False, Optional nDigit As Integer = 3)
        _AddSymbols = AddSymbols
        _nDigit = nDigit
        InitializeComponent()
        Me.Text = caption

        ' The plot model must be loaded before any axis or series is added to it.
        plt.LoadPlotModel()

        _dateAxis = dateAxis
        ' In date mode the X title and units are not passed to the axis.
        If (dateAxis) Then
            plt.AddXAxisPrimaryDate("PrimaryX", OxyPlot.Axes.AxisPosition.Bottom)
        Else
            plt.AddXAxisPrimary(xAxisTitle, xAxisUnits, "PrimaryX", OxyPlot.Axes.AxisPosition.Bottom)
        End If

        plt.AddYAxisPrimary(yAxisTitle, yAxisUnits, "PrimaryY", OxyPlot.Axes.AxisPosition.Left, "0.00")

        dgv.ContextMenuStrip = New ContextMenuStrip
        ' The handler flips the check itself and then rebuilds the table, so the new precision
        ' shows at once.
        _tsiNoRounding = dgv.ContextMenuStrip.Items.Add("Display in full precision (no rounding)", Nothing, Sub(ob, ev)
                                                                                                               Dim tsi As ToolStripMenuItem = TryCast(ob, ToolStripItem)
                                                                                                               If (tsi IsNot Nothing) Then tsi.Checked = Not tsi.Checked
                                                                                                               LoadLineDataToTable()
                                                                                                           End Sub)

    End Sub
    ''' <summary>
    ''' The series is added to the plot while still empty; callers then append points to the
    ''' returned object.
    ''' </summary>
    Private Function CreateSeries(seriesName As String) As OxyPlot.Series.LineSeries
        Dim s As New OxyPlot.Series.LineSeries
        s.Title = seriesName
        If (_AddSymbols) Then
            s.MarkerSize = 4
            s.MarkerFill = OxyColors.Green
            s.MarkerType = MarkerType.Circle
        End If
        plt.AddSeries(s)

        Return s
    End Function

    ''' <summary>
    ''' Add series with data of points
    ''' </summary>
    ''' <param name="seriesName">Series name</param>
    ''' <param name="points">Data points, Z values are used. XY projection is used to calculate distances between points</param>
    Public Sub AddSeriesStaZ(seriesName As String, points As PointMs)
        Dim s As OxyPlot.Series.LineSeries = CreateSeries(seriesName)

        ' Running station along the line: points (0,0), (3,4) and (3,10) give X values 0, 5 and
        ' 11, with each point's Z as Y.
        Dim dT As Double = 0.0
        For i = 0 To points.Count - 1
            If (i > 0) Then dT += points(i).DistanceTo(points(i - 1))
            s.Points.Add(New OxyPlot.DataPoint(dT, points(i).Z))
        Next

    End Sub

    Public Sub AddSeriesXY(seriesName As String, points As PointMs)
        Dim s As OxyPlot.Series.LineSeries = CreateSeries(seriesName)

        For i = 0 To points.Count - 1
            s.Points.Add(New OxyPlot.DataPoint(points(i).X, points(i).Y))
        Next

    End Sub

    Public Sub AddSeriesXY(seriesName As String, x() As Double, y() As Double, graphic As IGraphic)
        Dim s As OxyPlot.Series.LineSeries = CreateSeries(seriesName)

        ' The loop is driven by the length of x, so y must have at least as many elements.
        For i = 0 To x.Count - 1
            s.Points.Add(New OxyPlot.DataPoint(x(i), y(i)))
        Next

        Me._graphic = graphic
    End Sub

    Public Sub AddSeriesXY(seriesName As String, x() As Double, y() As Single)
        Dim s As OxyPlot.Series.LineSeries = CreateSeries(seriesName)

        For i = 0 To x.Count - 1
            s.Points.Add(New OxyPlot.DataPoint(x(i), y(i)))
        Next

    End Sub

    Public Sub AddSeriesXY(seriesName As String, x() As Double, y() As Single, graphic As IGraphic)
        Dim s As OxyPlot.Series.LineSeries = CreateSeries(seriesName)

        For i = 0 To x.Count - 1
            s.Points.Add(New OxyPlot.DataPoint(x(i), y(i)))
        Next

        Me._graphic = graphic
    End Sub

    Public Sub AddSeriesXY(seriesName As String, startDate As Date, x() As Double, y() As Single)
        Dim s As OxyPlot.Series.LineSeries = CreateSeries(seriesName)

        ' x values are day offsets in which 1 means startDate itself: if startDate is OADate
        ' 45000, x = 1 gives 45000 and x = 1.5 gives startDate plus 12 hours.
        Dim oad As Double = startDate.ToOADate() - 1
        For i = 0 To x.Count - 1
            s.Points.Add(New OxyPlot.DataPoint(oad + x(i), y(i)))
        Next
    End Sub

    Public Sub AddProfileSeriesXY(seriesName As String, x() As Double, y(,) As Single, graphic As IGraphic)
        Dim s As OxyPlot.Series.LineSeries = CreateSeries(seriesName)

        For i = 0 To x.Count - 1
            ' Only the first row of y is plotted, indexed by column.
            s.Points.Add(New OxyPlot.DataPoint(x(i), y(0, i)))
        Next

        Me._graphic = graphic

    End Sub

    Public Sub AddTimeSeriesXY(seriesName As String, x() As Double, y(,) As Single, graphic As IGraphic)
        Dim s As OxyPlot.Series.LineSeries = CreateSeries(seriesName)

        For i = 0 To x.Count - 1
            ' Only the first column of y is plotted, indexed by row.
            s.Points.Add(New OxyPlot.DataPoint(x(i), y(i, 0)))
        Next

        Me._graphic = graphic
    End Sub

    ''' <summary>
    ''' Adding points from 2D point collection
    ''' </summary>
    Public Sub AddSeriesXY(seriesName As String, point2DCol As Point2DCollection)
        ' A Nothing collection creates no series at all, so the list and the plot stay unchanged.
        If Not point2DCol Is Nothing Then
            Dim s As OxyPlot.Series.LineSeries = CreateSeries(seriesName)

            For i = 0 To point2DCol.Count - 1
                ' NaN points are dropped rather than kept as gaps, so the line joins the
                ' neighbours on either side of them.
                If Not Single.IsNaN(point2DCol(i).Y) Then
                    s.Points.Add(New OxyPlot.DataPoint(point2DCol(i).X, point2DCol(i).Y))
                End If
            Next
        End If
    End Sub

    Public Overloads Sub Show()
        ' Axis limits are computed from the series present now; series added after Show are not
        ' covered by this call.
        plt.UpdateAxisLimits()
        plt.Focus()
        MyBase.Show()
    End Sub

    Private Sub lstSeries_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lstSeries.SelectedIndexChanged
        LoadLineDataToTable()
    End Sub

    Private Sub LoadLineDataToTable()
        Dim fmt As String = ""
        ' With rounding on and _nDigit = 3, fmt becomes "0.000"; a checked menu item or -1 leaves
        ' fmt empty, so values show unrounded.
        If (Not _tsiNoRounding.Checked And _nDigit <> -1) Then
            fmt = "0." & Space(_nDigit).Replace(" ", "0")
        End If

        dgv.SuspendLayout()
        dgv.DataSource = Nothing
        Dim dt As New DataTable
        ' First column is a 1-based row number.
        dt.Columns.Add(New DataColumn(" ", GetType(System.Int32)))
        If _dateAxis Then
            ' Axes(0) and Axes(1) are taken as X and Y because the constructor adds the axes in
            ' that order.
            dt.Columns.Add(New DataColumn(plt.Model.Axes(0).Title, GetType(System.DateTime)))
        Else
            dt.Columns.Add(New DataColumn(plt.Model.Axes(0).Title & " (" & plt.Model.Axes(0).Unit & ")", GetType(System.Double)))
        End If
        dt.Columns.Add(New DataColumn(plt.Model.Axes(1).Title & " (" & plt.Model.Axes(1).Unit & ")", GetType(System.Double)))

        Dim ls As LineSeries = Nothing
        ' The list index matches the model's series index because the list is filled from
        ' Model.Series in the same order.
        If lstSeries.SelectedIndex >= 0 Then ls = plt.Model.Series(lstSeries.SelectedIndex)
        If Not ls Is Nothing Then
            For i = 0 To ls.Points.Count - 1
                Dim row As DataRow = dt.NewRow()

                row(0) = (i + 1)
                If _dateAxis Then
                    ' Converts back from the OLE Automation date stored as X.
                    row(1) = DateTime.FromOADate(ls.Points(i).X)
                Else
                    row(1) = ls.Points(i).X
                End If
                row(2) = ls.Points(i).Y

                dt.Rows.Add(row)
            Next
        End If

        dgv.DataSource = dt
        dgv.RowHeadersWidth = 20
        dgv.Columns(0).Width = 40
        dgv.Columns(1).Width = 100
        dgv.Columns(2).Width = 100
        If _dateAxis Then
            dgv.Columns(1).DefaultCellStyle.Format = "ddMMMyyyy HH:mm:ss"
        Else
            dgv.Columns(1).DefaultCellStyle.Format = fmt
        End If
        dgv.Columns(2).DefaultCellStyle.Format = fmt

        dgv.ResumeLayout()

    End Sub
    Private Sub tabcntrl_SelectedIndexChanged(sender As Object, e As EventArgs) Handles tabcntrl.SelectedIndexChanged
        ' Opening the second tab with nothing selected picks the first series; that selection
        ' change loads the table.
        If tabcntrl.SelectedIndex = 1 AndAlso lstSeries.SelectedIndex = -1 AndAlso lstSeries.Items.Count > 0 Then
            lstSeries.SelectedIndex = 0
        End If
    End Sub

    Private Sub PlotXY_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Runs once when the form is first shown.
        For Each ser As OxyPlot.Series.Series In plt.Model.Series
            lstSeries.Items.Add(ser.Title)
        Next
    End Sub

    Private Sub PlotXY_Activated(sender As Object, e As EventArgs) Handles MyBase.Activated
        ' Every graphic element is cleared from the shared mapper, so only this form's graphic
        ' remains; the map is redrawn only when a graphic was added.
        If Not SharedData.RasMapper Is Nothing Then
            SharedData.RasMapper.ClearGraphicElements()
            If Not _graphic Is Nothing Then
                SharedData.RasMapper.AddGraphicElement(_graphic)
                SharedData.RasMapper.RefreshPlot(True)
            End If
        End If
    End Sub

    Private Sub PlotXY_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        If Not SharedData.RasMapper Is Nothing Then
            SharedData.RasMapper.RemoveGraphicElement(_graphic)
        End If
    End Sub
End Class
