''' <summary>
''' The station-elevation plot window (PlotTimeSeries: plot, series list and table) hosted as a
''' child control inside another window, so the same plotting helpers (SetStElevSeries and the
''' other IPlotOxy extensions) drive it. maintainAxisBounds keeps the zoom when the series are
''' replaced.
''' </summary>
Public Class PlotV2Control
    Inherits PlotTimeSeries

    Public Sub New(title As String, maintainAxisBounds As Boolean)
        MyBase.New(title, Nothing)
        TopLevel = False
        FormBorderStyle = FormBorderStyle.None
        ShowInTaskbar = False
        ControlBox = False
        Text = title
        MaintainAxisBoundsOnUpdate(maintainAxisBounds)
    End Sub

    ''' <summary>Redraws the plot with the model's current series (data re-read).</summary>
    Public Sub InvalidatePlot()
        GetPlotObject().InvalidatePlot(True)
    End Sub

End Class
