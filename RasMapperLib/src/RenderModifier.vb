' Lets a feature layer be drawn in some other way than its normal rendering. The generic base
' keeps a typed reference to the layer it draws. RenderPolylineAsPolygonModifier draws each
' polyline as a polygon offset by that feature's width. It caches the polygon and a validity flag
' in two attribute columns that it adds to the layer. Changes to listed columns, or modified
' features, only clear the flag, and GetPolygon rebuilds the polygon lazily on the next PlotLayer.
Imports OSGeo.OGR

Public MustInherit Class RenderModifier

    ''' <summary>
    ''' plot the layer using the modifier.
    ''' </summary>
    ''' <remarks></remarks>
    Public MustOverride Sub PlotLayer(plot As Plot, g As Geospatial.Rendering.IGraphics)

End Class

Public MustInherit Class RenderModifier(Of T As FeatureLayer)
    Inherits RenderModifier

    Protected Layer As T

    Sub New(lyr As T)
        Layer = lyr
    End Sub

End Class

Public Class RenderPolylineAsPolygonModifier(Of T As {FeatureLayer, IProvidePolyline, IProvideWidth})
    Inherits RenderModifier(Of T)

    ''' <summary>
    ''' Names of the per-feature cache columns that the constructor adds to the layer's attribute
    ''' table.
    ''' </summary>
    Const sCachedPolygon As String = "Cached Polygon"
    Const sCachedPolygonValid As String = "Cached Polygon Valid"

    Public Sub New(lyr As T)
        MyBase.New(lyr)

        lyr.AddAttributeColumn(sCachedPolygon, GetType(Polygon))
        lyr.AddAttributeColumn(sCachedPolygonValid, GetType(Boolean))

    End Sub

    ''' <summary>
    ''' When Nothing, PlotLayer uses the layer's own Symbology. The function is called on every
    ''' plot, so a symbology it returns later is picked up.
    ''' </summary>
    Private _getOverrideSymbology As Func(Of Symbology) = Nothing

    ''' <param name="overrideSymbology">Draws with this symbology instead of the layer's (Nothing: the layer's)</param>
    Public Sub New(lyr As T, columnDependencies As IList(Of String), Optional invalidateOnFeatureChanged As Boolean = True,
                   Optional overrideSymbology As Func(Of Symbology) = Nothing)
        Me.New(lyr)
        _getOverrideSymbology = overrideSymbology
        If columnDependencies IsNot Nothing Then
            For Each c In columnDependencies
                ' An edit to any listed column only clears that row's valid flag. The old polygon
                ' stays in the row until GetPolygon rebuilds it.
                lyr.RegisterAttributeChangedAction(c, Sub(drow) drow(sCachedPolygonValid) = False)
            Next
        End If
        If invalidateOnFeatureChanged Then
            ' Only FeatureModified changes are handled by the handler; other change types leave
            ' the cache as it is.
            AddHandler lyr.FeatureChanged, AddressOf _Layer_FeatureChanged
        End If
    End Sub

    Private Function GetCachedPolygon(fid As Integer) As Polygon
        Dim v = Layer.FeatureRow(fid)(sCachedPolygon)
        ' Rows that have never been cached hold DBNull, which maps to Nothing and forces a build.
        If v Is Nothing OrElse IsDBNull(v) Then Return Nothing
        Return TryCast(v, Polygon)
    End Function
    Private Sub SetCachedPolygon(fid As Integer, pgon As Polygon)
        Layer.FeatureRow(fid)(sCachedPolygon) = pgon
    End Sub

    Private Function GetCachedPolygonValid(fid As Integer) As Boolean
        Dim v = Layer.FeatureRow(fid)(sCachedPolygonValid)
        ' A missing flag counts as invalid, so a fresh row is always rebuilt.
        If v Is Nothing OrElse IsDBNull(v) Then Return False
        Return CBool(v)
    End Function
    Private Sub SetCachedPolygonValid(fid As Integer, valid As Boolean)
        Layer.FeatureRow(fid)(sCachedPolygonValid) = valid
    End Sub

    Public Function GetPolygon(fid As Integer) As Polygon
        Dim pgon = GetCachedPolygon(fid)
        If pgon Is Nothing OrElse Not GetCachedPolygonValid(fid) Then
            Dim width = Layer.GetWidth(fid)
            ' A NaN, zero or negative width returns Nothing without caching, so the check runs
            ' again on each call and PlotLayer draws the plain polyline instead.
            If Single.IsNaN(width) OrElse width <= 0 Then Return Nothing
            Dim line = Layer.GetPolyline(fid)
            If Not Polyline.IsValidPolyline(line) Then Return Nothing
            ' The end points that GetOffsetPolygon outputs are not used here.
            Dim pnt01, pnt11 As PointMs
            pgon = line.GetOffsetPolygon(width, pnt01, pnt11)
            SetCachedPolygon(fid, pgon)
            SetCachedPolygonValid(fid, True)
        End If
        Return pgon
    End Function

    Public Overrides Sub PlotLayer(plot As Plot, g As Geospatial.Rendering.IGraphics)
        Dim symbology As Symbology = If(_getOverrideSymbology IsNot Nothing, _getOverrideSymbology(), Layer.Symbology)
        For i As Integer = 0 To Layer.FeatureCount - 1
            Dim pgon = GetPolygon(i)
            If pgon Is Nothing Then
                ' Fallback for features with no usable width or polyline: the raw polyline is
                ' drawn with the same symbology and options.
                Layer.GetPolyline(i).PlotFeature(plot, g, symbology, Layer.SelectedPlotOptions)
            Else
                pgon.PlotFeature(plot, g, symbology, Layer.SelectedPlotOptions)
            End If
        Next
    End Sub

    Private Sub _Layer_FeatureChanged(ob As Object, ev As FeatureChangedEventArgs)
        If ev.ChangeType = FeatureChangedType.FeatureModified Then
            For Each i In ev.FeatureIndicesChanged
                ' Only invalidates; the rebuild waits for the next GetPolygon call.
                Layer.FeatureRow(i)(sCachedPolygonValid) = False
            Next
        End If
    End Sub

End Class
