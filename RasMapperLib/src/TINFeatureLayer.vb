
''' <summary>
''' Adds point count, triangle count and area attribute columns for TIN features, and fills them
''' from each TIN. It adds a contour-band shapefile export and exposes the TIN plot options. Drawing
''' is handled by the base layer. Each plot caches the drawn raster and a copy of its values, and
''' the mouse-highlight methods read that cache. It also builds a histogram of Z or M values over
''' all TINs.
''' </summary>
Public Class TinFeatureLayer
    Inherits FeatureLayer

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub


    ''' <summary>
    ''' These names serve both as the column keys added in LoadDefaultAttributeColumns and as the
    ''' row keys written in ResetFeatureAttributes, so both must use the same constants.
    ''' </summary>
    Const sArea As String = "Area"
    Const sPointCount As String = "Points"
    Const sTriangleCount As String = "Triangles"

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        ' The columns are grayed out because their values are set by ResetFeatureAttributes, not
        ' typed in by the user.
        Me.AddAttributeColumn(sPointCount, GetType(Integer), _featureColumnGroup, DataColumnViewState.GrayedOut)
        Me.AddAttributeColumn(sTriangleCount, GetType(Integer), _featureColumnGroup, DataColumnViewState.GrayedOut)
        Me.AddAttributeColumn(sArea, GetType(Double), _featureColumnGroup, DataColumnViewState.GrayedOut)
    End Sub

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        _mnuExport.DropDownItems.Add("Create Contour Bands", Nothing, New EventHandler(
            Sub(ob As Object, ev As EventArgs)
                Dim file = Layer.GetExportFilename("Enter filename for contour band shapefile", "Shapefile (*.shp)|*.shp")
                If Not String.IsNullOrEmpty(file) Then
                    ' The contour interval and rounding factor are fixed here; the user is only
                    ' asked for the output filename.
                    Dim interval As Single = 0.1
                    Dim roundingFactor As Single = 0.5
                    Dim obj As New ContourBandRaster(file, interval, roundingFactor)
                    ' Every TIN is contoured into the same ContourBandRaster, and only then is
                    ' Complete called once; its result is added to the map as a new layer node.
                    For Each tinItem In FeaturesOfType(Of Tin)()
                        obj.ContourTINZ(tinItem)
                    Next
                    Dim v = obj.Complete
                    SharedData.RasMapper.MapLayersGroup.Nodes.Add(v)
                End If
            End Sub))
    End Sub

    Public Overrides Function GetStaticPlotOptions() As System.Collections.Generic.List(Of PlotOption)
        Dim lst As List(Of PlotOption) = MyBase.GetStaticPlotOptions()
        lst.AddRange(RasMapperLib.Tin.GetAvailablePlotOptions(SharedData.DebugMode))
        Return lst
    End Function
    Public Function Tin(fid As Integer) As Tin
        Return Me.Feature(fid)
    End Function
    Dim _bitmapRaster As RasterM
    Dim _currentValues As Single()
    Public Overrides Sub PlotLayer(plot As Plot, ByVal g As System.Drawing.Graphics)
        MyBase.PlotLayer(plot, g)
        ' The highlight methods read these two fields, so they always describe the most recent
        ' plot and are Nothing before the first one.
        _bitmapRaster = plot.Raster
        _currentValues = plot.CopyValueBuffer()
    End Sub

    Public Overrides Function HighlightMouseMove(row As Integer, col As Integer, point As PointM, nearDistance As Double) As Boolean
        Return InterpolatedLayer.RasterHighlightMouseMove(_bitmapRaster, _currentValues, row, col)
    End Function

    Public Overrides Function HighlightPaint(plot As Plot, ByVal g As System.Drawing.Graphics, row As Integer, col As Integer, ByVal point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        Return InterpolatedLayer.RasterHighlightPaint(plot, g, _bitmapRaster, _currentValues, row, col, balloonText, Nothing)
    End Function

    Public Function SurfaceHistogram() As Histogram
        ' A layer with no feature rows has no histogram.
        If Me.FeatureTable.Rows.Count = 0 Then Return Nothing
        Dim maxZ As Double = Double.MinValue
        Dim minZ As Double = Double.MaxValue
        ' The first pass only finds the value range. The "TIN Plot M Surface" option picks M
        ' values or Z values, and TINs without that dimension are skipped.
        For Each tinItem In Tins
            If SelectedPlotOptions("TIN Plot M Surface") Then
                If tinItem.HasM Then
                    If tinItem.MaxM > maxZ Then maxZ = tinItem.MaxM
                    If tinItem.MinM < minZ Then minZ = tinItem.MinM
                End If
            Else
                If tinItem.HasZ Then
                    If tinItem.MaxZ > maxZ Then maxZ = tinItem.MaxZ
                    If tinItem.MinZ < minZ Then minZ = tinItem.MinZ
                End If
            End If
        Next
        ' If no TIN had the chosen dimension, minZ is still Double.MaxValue and maxZ is
        ' Double.MinValue, so min > max and Nothing is returned.
        If minZ > maxZ Then Return Nothing

        Dim h As New Histogram(minZ, maxZ)
        ' The second pass adds the statistics for the same dimension the range was taken from.
        For Each tinItem In Tins()
            If SelectedPlotOptions("TIN Plot M Surface") Then
                h.AddSurfaceStatistics(tinItem.SurfaceStatisticsM)
            Else
                h.AddSurfaceStatistics(tinItem.SurfaceStatisticsZ)
            End If
        Next
        Return h
    End Function


    Public Overrides Function AvailableFeatureTypes() As System.Collections.Generic.List(Of System.Type)
        Dim v = {GetType(Tin)}
        Return v.ToList
    End Function
    Protected Overrides Sub ResetFeatureAttributes(fid As Integer)
        ' Each assignment looks up the feature again through Tin(fid).
        Me.FeatureRow(fid)(sArea) = Tin(fid).Area
        Me.FeatureRow(fid)(sPointCount) = Tin(fid).Count
        Me.FeatureRow(fid)(sTriangleCount) = Tin(fid).TriangleCount
    End Sub


    ''' <summary>
    ''' This yields the same items as FeaturesOfType(Of Tin), typed as a plain sequence for callers
    ''' such as SurfaceHistogram.
    ''' </summary>
    Public Iterator Function Tins() As IEnumerable(Of Tin)
        For Each tinItem In Me.FeaturesOfType(Of Tin)()
            Yield tinItem
        Next
    End Function
End Class
