Imports RasMapperLib

''' <summary>
''' A gauged meteorology layer with a ratio, rasterized and saved into the plan for its computation:
''' the saved grid carries the ratio, as the layer's point queries do.
''' </summary>
<Collection("GDAL")>
Public Class PointMetRatioTests

    <Fact>
    Public Sub SavedGridRowsCarryTheRatio()
        Dim dir As String = PlanFile.NewFolder()
        Dim hdf As String = PlanFile.Write(dir, Nothing, Nothing, "Plan.p01.tmp.hdf")
        ' One gauge at the middle of the 2D area: 3 at the plan start, 5 an hour later.
        Dim times = PlanFile.ProfileNames.Select(Function(s) Date.ParseExact(s, "ddMMMyyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)).ToList()
        Dim series As New Geospatial.PairedData.TimeSeries(times, New Double() {3, 5})
        Dim gauge As New Geospatial.Rasterizers.TimeSeriesGauge(series, New PointM(10, 10).Convert())
        Dim resampler As New Geospatial.Rasterizers.SimpleTimeSeriesResampler({gauge}, New Geospatial.Vectors.InverseDistanceInterpolator(2))
        Dim grid As New RasterM(4, 4, 20, 0, 20, 0)
        Dim layer As New PointMetTimeSeriesLayer("Temperature", resampler.AsTimeSeriesRaster(grid.Convert()))
        layer.Ratio = 2.0F

        Dim folder As String = "Event Conditions/Meteorology/Temperature"
        Assert.True(layer.RasterizeSaveData(hdf, folder, New RASResults(hdf)))

        Using r As New H5Assist.H5Reader(hdf)
            Dim values(,) As Single = Nothing
            r.ReadDataset(folder & "/Values", values)
            Assert.Equal(2, values.GetLength(0))
            Assert.Equal(16, values.GetLength(1))
            For c = 0 To 15
                Assert.Equal(6.0F, values(0, c))
                Assert.Equal(10.0F, values(1, c))
            Next
        End Using
    End Sub
End Class
