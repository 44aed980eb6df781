' Draws edge lines that are computed from the cross-section geometry rather than stored. The
' constructor builds its own RASEdgeLines on the same geometry and subscribes to cross-section
' add, delete and modify events. Those events only mark the cached lines stale. GetPolyline
' recomputes them lazily on the next request, and PlotLayer draws every feature with a hot-pink
' pen.
Imports System.Drawing

Public Class RenderCalculatedEdgeLineModifier
    Inherits RenderModifier
    ''' <summary>
    ''' Starts False so the first GetPolyline call computes the edge lines.
    ''' </summary>
    Private _polyValid As Boolean = False

    Private _originalEdgeLines As RASEdgeLines

    Private _penWidth As Single = 2

    Private _penColor As System.Drawing.Color = Drawing.Color.HotPink

    Public Sub New(edgeLines As RASEdgeLines)
        MyBase.New
        ' A new RASEdgeLines is built from the passed object's Geometry, and the passed object
        ' itself is not kept. Recomputation therefore happens on this private instance.
        _originalEdgeLines = New RASEdgeLines(edgeLines.Geometry)

        ' any time that we get a vertex change, need to recompute the edge lines
        AddHandler edgeLines.Geometry.XS.FeatureChanged, Sub(ob, ev)
                                                             Select Case ev.ChangeType
                                                                 Case FeatureChangedType.FeatureAdded, FeatureChangedType.FeatureDeleted, FeatureChangedType.FeatureModified
                                                                     _polyValid = False
                                                             End Select

                                                         End Sub
    End Sub
    Public Function GetPolyline(fid As Integer) As Polyline
        If Not _polyValid Then
            ' A single ComputeEdgeLines call serves every fid. The flag is set only after it runs,
            ' so later calls reuse the result until an event clears the flag again.
            _originalEdgeLines.ComputeEdgeLines(False)
            _polyValid = True
        End If
        Return _originalEdgeLines.GetPolyline(fid)
    End Function

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        Dim rast As RasterM = plot.Raster
        ' The pen is created on each draw and disposed after the loop. The brush is a shared
        ' system brush and is left alone.
        Dim edgePen As Pen = New Pen(_penColor, _penWidth)
        Dim sym As Symbology = New Symbology(edgePen, Drawing.Brushes.HotPink, PointSymbol.DefaultCircle)

        For fIndex As Integer = 0 To _originalEdgeLines.FeatureCount - 1
            Dim p As Polyline = GetPolyline(fIndex)
            p.PlotFeature(rast, g, sym)
        Next
        edgePen.Dispose()

    End Sub
End Class
