Imports System.Windows.Forms
Imports RasMapperLib

' The sediment plot window (RASMapperCom.ShowUnsteadySedimentTimeSeries), its Table tab in
' cross-section mode: the series list is rebuilt after each replot.
<Collection("GDAL")>
Public Class SedimentPlotTests

    ''' <summary>
    ''' A series is shown in the table, then the series list loses its selection, as when a replot
    ''' rebuilds it: the table is emptied to its row-number column, without an error.
    ''' </summary>
    <Fact>
    Public Sub AnEmptySeriesSelectionInCrossSectionModeEmptiesTheTable()
        Using form As New SedimentPlot()
            Dim plt = CType(form.Controls.Find("plt", True).Single(), OxyPlotHEC)
            plt.LoadPlotModel()
            CType(form.Controls.Find("rbXS", True).Single(), RadioButton).Checked = True
            Dim series As New OxyPlot.Series.LineSeries With {.Title = "01JAN2000 01:00:00"}
            series.Points.Add(New OxyPlot.DataPoint(10, 3))
            plt.Model.Series.Add(series)
            Dim lstSeries = CType(form.Controls.Find("lstSeries", True).Single(), ListBox)
            Dim dgv = CType(form.Controls.Find("dgv", True).Single(), DataGridView)
            lstSeries.Items.Add(series.Title)
            lstSeries.SelectedIndex = 0
            Assert.Equal(3, CType(dgv.DataSource, Data.DataTable).Columns.Count)

            lstSeries.ClearSelected()

            Assert.Equal(1, CType(dgv.DataSource, Data.DataTable).Columns.Count)
        End Using
    End Sub

    ''' <summary>
    ''' A replot clears the series at heights 1 to 2 and adds one at 10 to 20: the Y axis's
    ''' absolute limits, which bound panning and zooming, take in the new heights.
    ''' </summary>
    <Fact>
    Public Sub AReplotWithHigherDataWidensTheYAxisLimitsToTheNewData()
        Using form As New SedimentPlot()
            Dim plt = CType(form.Controls.Find("plt", True).Single(), OxyPlotHEC)
            plt.LoadPlotModel()
            plt.AddXAxisPrimary("Station", "ft")
            plt.AddYAxisPrimary("Elevation", "ft")
            Dim low As New OxyPlot.Series.LineSeries With {.XAxisKey = OxyPlotHEC.sXAxisPrimary, .YAxisKey = OxyPlotHEC.sYAxisPrimary}
            low.Points.Add(New OxyPlot.DataPoint(0, 1))
            low.Points.Add(New OxyPlot.DataPoint(1, 2))
            plt.AddSeries(low)

            plt.Model.Series.Clear()
            Dim high As New OxyPlot.Series.LineSeries With {.XAxisKey = OxyPlotHEC.sXAxisPrimary, .YAxisKey = OxyPlotHEC.sYAxisPrimary}
            high.Points.Add(New OxyPlot.DataPoint(0, 10))
            high.Points.Add(New OxyPlot.DataPoint(1, 20))
            plt.AddSeries(high)

            Dim yAxis = plt.Model.Axes.Single(Function(a) a.Key = OxyPlotHEC.sYAxisPrimary)
            Assert.InRange(yAxis.AbsoluteMinimum, Double.MinValue, 10)
            Assert.InRange(yAxis.AbsoluteMaximum, 20, Double.MaxValue)
        End Using
    End Sub
End Class
