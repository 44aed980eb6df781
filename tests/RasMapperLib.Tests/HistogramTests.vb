' Surface statistics added to a histogram keep all their area, and colours of discrete bands
' come from the band that holds the value.
Public Class HistogramTests

    <Fact>
    Public Sub QuantilesOfAFlatSurfaceKeepTheirArea()
        Dim constant As New RasMapperLib.Histogram(0.0, 10.0, 10)
        constant.AddQuantiles(50.0, New List(Of Double) From {4.5})
        Assert.Equal(50.0, constant.ComputeArea(), 6)

        Dim flatPart As New RasMapperLib.Histogram(0.0, 10.0, 10)
        flatPart.AddQuantiles(30.0, New List(Of Double) From {1.5, 4.5, 4.5, 7.5})
        Assert.Equal(30.0, flatPart.ComputeArea(), 6)
    End Sub

    <Fact>
    Public Sub ADiscreteBandFillColoursAValueWithItsOwnBand()
        Dim scale As New RasMapperLib.ColorScale({Drawing.Color.Blue, Drawing.Color.Green, Drawing.Color.Red})
        Dim fill As New RasMapperLib.InterpolatedSurfaceFill(scale, {0.0, 10.0, 20.0}, False)

        Assert.Equal(Drawing.Color.Blue.ToArgb(), fill.Color(5.0).ToArgb())
        Assert.Equal(Drawing.Color.Green.ToArgb(), fill.Color(15.0).ToArgb())
        Assert.Equal(Drawing.Color.Red.ToArgb(), fill.Color(25.0).ToArgb())
    End Sub
End Class
