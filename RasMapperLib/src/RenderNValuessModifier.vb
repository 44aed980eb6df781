''' <summary>
''' Labels Manning's n values along cross sections. For each feature, every n breakpoint (X is the
''' station, Y is the value) starts a straight segment that ends at the next breakpoint's station,
''' or at the line's last vertex for the final breakpoint. Segments that are visible and non-empty
''' are collected with "n:" labels and handed to RenderLabelTicks. That method draws perpendicular
''' ticks at the segment ends and a text label at each midpoint.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)>
Public Class RenderNValuessModifier(Of T As RASXS)
    Inherits RenderTickedValuesModifier(Of T)

    Public Sub New(lyr As T)
        MyBase.New(lyr)
    End Sub

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        Dim rast As RasterM = plot.Raster
        Dim fontSize As Single = 100.0F 'label size in unprojected georeferenced feet
        ' The mask is passed on so label drawing can avoid overlapping text already placed.
        Dim mask As Byte() = plot.BufferMask()

        If SharedData.UnitsSystem() = SharedData.sSIUnits Then
            fontSize *= 0.3048
        End If

        Dim pts As New PointMs
        For featIndex As Integer = 0 To Me.Layer.FeatureCount - 1

            Dim nvals As Point2DCollection = Me.Layer.GetManningsN(featIndex)
            If Not nvals Is Nothing Then
                Dim segsAndLabels As New System.Collections.Generic.Dictionary(Of SegmentM, String)
                For i As Integer = 0 To nvals.Count - 1
                    Dim ptM As PointM 'the start point for the manning's segment
                    Dim nextPtM As PointM = Nothing
                    ptM = Me.Layer.GetPolyline(featIndex).PointAtDistance(nvals(i).X).PointM
                    ' For stations 0, 40 and 120 on a line, the segments run 0–40, 40–120, and 120
                    ' to the line's final vertex.
                    If Not i = nvals.Count - 1 Then
                        nextPtM = Me.Layer.GetPolyline(featIndex).PointAtDistance(nvals(i + 1).X).PointM
                    Else
                        nextPtM = Me.Layer.GetPolyline(featIndex)(Me.Layer.GetPolyline(featIndex).PointMCount - 1)
                    End If
                    Dim nSeg As New SegmentM(ptM, nextPtM)
                    ' If the whole line lies in the extent, the segment is used unchanged.
                    ' Otherwise it must clip successfully and still have length.
                    If plot.Raster.Contains(Me.Layer.GetPolyline(featIndex)) Then
                        If Not nSeg.Length = 0 Then
                            ' The value is formatted to two decimals, so 0.1 appears as "n: 0.10".
                            segsAndLabels.Add(nSeg, "n: " & nvals(i).Y.ToString("0.00"))
                        End If
                    Else

                        If nSeg.ClipToExtent(plot.Raster) AndAlso Not nSeg.Length = 0 Then
                            segsAndLabels.Add(nSeg, "n: " & nvals(i).Y.ToString("0.00"))
                        End If
                    End If
                Next
                RenderLabelTicks(Me.Layer.GetPolyline(featIndex), segsAndLabels, plot, g, mask)
            End If
        Next
    End Sub

End Class
