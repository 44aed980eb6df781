Imports RasMapperLib.Oxy

''' <summary>
''' The Combined Table of a plot window whose first series is not a line (points, as the bank points
''' of a cross-section plot): the table holds the lines only, each under its own header.
''' </summary>
<Collection("Window")>
Public Class PlotTimeSeriesTableTests

    <Fact>
    Public Sub TheCombinedTableHeadsEachLineWithItsOwnTitle()
        Window.Run(Sub()
                       Dim banks As New OxyPlot.Series.ScatterSeries With {.Title = "Bank Points"}
                       banks.Points.Add(New OxyPlot.Series.ScatterPoint(0, 5))
                       Dim ground As New OxyPlot.Series.LineSeries With {.Title = "Ground"}
                       ground.Points.Add(New OxyPlot.DataPoint(0, 1.5))
                       ground.Points.Add(New OxyPlot.DataPoint(1, 2.5))
                       Dim plot As New PlotTimeSeries("Profile")
                       plot.SetMultiSeries("Station", "ft", "Elevation", "ft", New List(Of OxyPlot.Series.Series) From {banks, ground}, True)
                       plot.Show()

                       Dim list = AllControls(plot).OfType(Of ListBox)().Single(Function(c) c.Name = "lstSeries")
                       list.SelectedIndex = 0
                       Dim table = CType(AllControls(plot).OfType(Of DataGridView)().Single(Function(c) c.Name = "dgv").DataSource, System.Data.DataTable)

                       Assert.Equal("Combined Table", CStr(list.SelectedItem))
                       Assert.Equal({" ", "Station (ft)", "Ground (ft)"}, table.Columns.Cast(Of System.Data.DataColumn)().Select(Function(c) c.ColumnName).ToArray())
                       Assert.Equal({1.5, 2.5}, table.Rows.Cast(Of System.Data.DataRow)().Select(Function(r) CDbl(r(2))).ToArray())
                       plot.Close()
                   End Sub)
    End Sub
End Class
