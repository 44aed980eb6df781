' Shows each cross section's cutline-to-XS ratio as an "r=" label at the line's last vertex. The
' constructor adds a grayed-out ratio column and a hidden validity column to the layer. It also
' subscribes to cross-section changes, so that attribute edits clear the validity flag and refresh
' the ratio with GetRValueQuick. PlotLayer gets the value separately through GetRValue, rounds it
' to two places, and draws it.
Imports System.Drawing
<System.Runtime.InteropServices.ComVisible(False)>
Public Class RenderRValueModifier(Of T As RASXS)
    Inherits RenderModifier(Of T)
    Public Sub New(lyr As T)
        MyBase.New(lyr)
        'set the layer to the invalid value
        lyr.AddAttributeColumn("Cutline to XS Ratio", GetType(Single), Nothing, DataColumnViewState.GrayedOut)
        ' This column is invisible and serves only as a flag that the stored ratio came from the
        ' quick path.
        lyr.AddAttributeColumn("Cutline to XS Ratio Valid", GetType(Boolean), Nothing, DataColumnViewState.Invisible)

        AddHandler lyr.XS.FeatureChanged, Sub(ob, ev)
                                              Select Case ev.ChangeType
                                                  ' Insert, Delete and GeometryModify are matched but
                                                  ' do nothing. Visual Basic cases do not fall
                                                  ' through, so only AttributeModify updates the
                                                  ' columns.
                                                  Case FeatureChangeType.Insert
                                                  Case FeatureChangeType.Delete
                                                  Case FeatureChangeType.GeometryModify

                                                  Case FeatureChangeType.AttributeModify
                                                      ' For each changed feature, the flag is cleared
                                                      ' first and then the ratio column is overwritten
                                                      ' with the quick estimate.
                                                      For Each index As Integer In ev.FeatureIndicesChanged
                                                          Layer.FeatureRow(index)("Cutline to XS Ratio Valid") = False
                                                          Layer.FeatureRow(index)("Cutline to XS Ratio") = lyr.GetRValueQuick(index)
                                                      Next
                                              End Select
                                          End Sub
    End Sub

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        Dim rast As RasterM = plot.Raster
        Static rValueLabelBrush As Brush = New SolidBrush(Color.Black)
        Dim rValueLabelFont As Font = SharedData.RegularFont
        For i As Integer = 0 To Me.Layer.FeatureCount - 1

            Dim rValue As Single = Me.Layer.GetRValue(i)
            ' Features without a ratio return NaN and get no label.
            If Not Single.IsNaN(rValue) Then
                Dim xsLine As Polyline = Me.Layer.GetPolyline(i)
                Dim lineEnd As PointM = xsLine(xsLine.Count - 1)
                ' The label is drawn only when the last vertex falls inside the raster extent.
                If rast.Contains(lineEnd) Then
                    Dim pt As System.Drawing.Point = rast.CreatePixelPoint(lineEnd)
                    ' Math.Round widens the Single to Double and the result is narrowed back. A
                    ' ratio of 0.8467 becomes 0.85 and is shown as "r=0.85".
                    rValue = Math.Round(rValue, 2)
                    Dim labelText As String = "r=" & rValue.ToString()
                    ' No mask is passed here, so overlap checking uses only the raster and
                    ' graphics context. The text is placed above the pixel of the line end.
                    Utilities.Drawing.DrawStringCheckOverlap(rast, Nothing, g, rValueLabelFont, rValueLabelBrush, Utilities.Drawing.StringPosition.Above, pt.X, pt.Y, labelText)
                End If
            End If
        Next
    End Sub

End Class
