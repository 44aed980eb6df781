' Wraps an OxyPlot WindowsForms PlotView so callers can clear it, reach it and report each series
' they add.
Imports System.Runtime.InteropServices
Imports OxyPlot.WindowsForms
Imports OxyPlot.Series

Namespace Oxy
<ComVisible(False)>
Public Interface IPlotOxy
    Sub ClearPlot()
    Function GetPlotObject() As PlotView
    Sub NotifySeriesAdded(series As Series)
End Interface
End Namespace
