' Draws the bank stations of every cross section in a RASXS layer. For each feature it gets the
' left and right bank points and keeps the pair only when all four coordinates are numbers. It
' then plots all kept points in one MultiPoint with the shared bank-line symbology.
Imports System.Drawing
<System.Runtime.InteropServices.ComVisible(False)>
Public Class RenderBankStationsModifier(Of T As RASXS)
    Inherits RenderModifier(Of T)

    Public Sub New(lyr As T)
        MyBase.New(lyr)
    End Sub

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        Dim rast As RasterM = plot.Raster


        Static bankStationBrush As Brush = New SolidBrush(Color.Red)


        Dim pts As New PointMs
        For i As Integer = 0 To Me.Layer.FeatureCount - 1


            Dim ptL As PointM = Me.Layer.GetLeftBankPoint(i)
            Dim ptR As PointM = Me.Layer.GetRightBankPoint(i)

            ' Points are kept or dropped as a pair, so a section with only one valid bank
            ' contributes nothing.
            If Not Double.IsNaN(ptL.X) AndAlso Not Double.IsNaN(ptL.Y) AndAlso Not Double.IsNaN(ptR.X) AndAlso Not Double.IsNaN(ptR.Y) Then
                pts.Add(ptL)
                pts.Add(ptR)
            End If
        Next
        Dim multiPt As New MultiPoint(pts)
        multiPt.PlotFeature(plot.Raster, g, SharedData.LayerSymbology.BankLines)
    End Sub

End Class
