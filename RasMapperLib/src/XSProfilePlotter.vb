' Hosts an OxyPlot view in a Windows Forms control that serves as a plot target. The constructor
' gives the view a titled model. Choosing a combo-box entry empties that model, and callers get
' the view to draw into.
Imports OxyPlot.WindowsForms
Imports OxyPlot
Imports RasMapperLib.Oxy
Imports System.Windows.Forms

Public Class XSProfilePlotter
    Implements Oxy.IPlotOxy

    Sub New(plotTitle As String, riverXS As Dictionary(Of Tuple(Of String, Integer), Tuple(Of String, Integer)))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me._plt.Model = Me.CreateDefaultPlotModel(plotTitle)
        Me.SetStandardHotkeys()

        ' Each item shows its Item2 property, so items need one, as Tuple items have.
        cbRivReach.DisplayMember = "Item2"

    End Sub

    Private Sub cbRivReach_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbRivReach.SelectedIndexChanged
        ClearPlot()

        Dim iSel As Integer = Me.cbRivReach.SelectedIndex

    End Sub

    Public Sub ClearPlot() Implements Oxy.IPlotOxy.ClearPlot
        ' Only axes and series are removed; the model and its title stay for reuse.
        With Me._plt.Model
            .Axes.Clear()
            .Series.Clear()
        End With
    End Sub

    Public Function GetPlotObject() As PlotView Implements Oxy.IPlotOxy.GetPlotObject
        Return _plt
    End Function

    Public Sub NotifySeriesAdded(series As Series.Series) Implements Oxy.IPlotOxy.NotifySeriesAdded

    End Sub
End Class
