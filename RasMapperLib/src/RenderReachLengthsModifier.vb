''' <summary>
''' Labels each cross section's left overbank, channel and right overbank reach lengths. It splits
''' the section at its two bank points into up to three straight segments: first vertex to left
''' bank, left bank to right bank, and right bank to last vertex. These are passed with their length
''' labels to the inherited RenderLabelTicks, which draws ticks at the segment ends and the text at
''' each midpoint.
''' </summary>
Public Class RenderReachLengthsModifier(Of T As RASXS)
    Inherits RenderTickedValuesModifier(Of T)
    Public Sub New(lyr As T)
        MyBase.New(lyr)

    End Sub
    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        Dim rast As RasterM = plot.Raster
        Dim fontSize As Single = 100.0F 'label size in unprojected georeferenced feet
        If SharedData.UnitsSystem() = SharedData.sSIUnits Then
            fontSize *= 0.3048
        End If

        ' The buffer mask is forwarded to label drawing so the length labels can avoid overlapping
        ' text already on the plot.
        Dim mask As Byte() = plot.BufferMask()
        Dim pts As New PointMs
        For i As Integer = 0 To Me.Layer.FeatureCount - 1

            Dim xsLOBLen As Single = Me.Layer.GetLeftOverbankLength(i)
            Dim xsChanLen As Single = Me.Layer.GetChannelLength(i)
            Dim xsROBLen As Single = Me.Layer.GetRightOverbankLength(i)
            Dim ptL As PointM = Me.Layer.GetLeftBankPoint(i)
            Dim ptR As PointM = Me.Layer.GetRightBankPoint(i)
            ' A section missing either bank point is skipped completely, even if the other bank is
            ' defined.
            If Not ptL.EqualXY(PointM.Undefined) AndAlso Not ptR.EqualXY(PointM.Undefined) Then

                Dim segsAndLabels As New System.Collections.Generic.Dictionary(Of SegmentM, String)
                ' A piece is added only when its endpoints differ. So a left bank sitting on the
                ' first vertex yields only the channel and ROB labels, and no zero-length segment
                ' is created.
                If Not Me.Layer.GetPolyline(i).FirstPointM.EqualXY(ptL) Then
                    segsAndLabels.Add(New SegmentM(Me.Layer.GetPolyline(i).FirstPointM, ptL), "LOB Length: " & xsLOBLen.ToString())
                End If
                If Not ptR.EqualXY(ptL) Then
                    segsAndLabels.Add(New SegmentM(ptL, ptR), "Channel Length: " & xsChanLen.ToString())
                End If
                If Not Me.Layer.GetPolyline(i).LastPointM.EqualXY(ptR) Then
                    ' Segments are straight chords between points, not paths along the polyline.
                    ' The lengths shown come from the layer, not from the segments.
                    segsAndLabels.Add(New SegmentM(ptR, Me.Layer.GetPolyline(i).LastPointM), "ROB Length: " & xsROBLen.ToString())
                End If
                RenderLabelTicks(Me.Layer.GetPolyline(i), segsAndLabels, plot, g, mask)
            End If
        Next
    End Sub

End Class
