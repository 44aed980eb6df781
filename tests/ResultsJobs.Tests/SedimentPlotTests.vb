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
End Class
