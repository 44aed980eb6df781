' Draws the breached part of each structure line as a filled polygon, for result files only. For
' each feature, it reads the breach start and end stations for the profile chosen in the selected
' results map. It cuts that stretch out of the feature's polyline and widens it by the feature's
' width into a polygon. Polygons are cached in two hidden attribute columns on the layer: the
' polygon and a validity flag. The flag is cleared when the animation timestep changes, or when
' the selected animating tree node differs from the one seen on the previous draw.
Imports Utility.Geospatial
Imports Utility.Geometry

<System.Runtime.InteropServices.ComVisible(False)>
Public Class RenderBreachesOnStructure(Of T As {FeatureLayer, IVirtualFeatureLayer, IGeometryLayer, IProvidePolyline, IProvideWidth})
	Inherits RenderModifier(Of T)

	Private _getOverrideSymbology As Func(Of Symbology) = Nothing

	Private Const sCachedPolygon As String = "Cached Breach Polygon"
	Private Const sCachedPolygonValid As String = "Cached Breach Polygon Valid"

	Public Sub New(lyr As T, Optional overrideSymbology As Func(Of Symbology) = Nothing)
		MyBase.New(lyr)

		' Keeping the cache in hidden columns ties each cached polygon to its feature row.
		lyr.AddAttributeColumn(sCachedPolygon, GetType(Polygon), Nothing, DataColumnViewState.Invisible)
		lyr.AddAttributeColumn(sCachedPolygonValid, GetType(Boolean), Nothing, DataColumnViewState.Invisible)

		_getOverrideSymbology = overrideSymbology

		If SharedData.RasMapper IsNot Nothing Then
			' The handler is only attached when a RasMapper instance exists at construction;
			' otherwise only selection changes in PlotLayer invalidate the cache.
			AddHandler SharedData.RasMapper.AnimationTimestepChanged, AddressOf InvalidateAllPolygons
		End If
	End Sub

	''' <summary>
	''' Only the flags are cleared; the stale polygons remain until GetPolygon rebuilds them.
	''' </summary>
	Private Sub InvalidateAllPolygons(sender As Object, ev As EventArgs)
		For i = 0 To Layer.FeatureCount - 1
			Layer.FeatureRow(i)(sCachedPolygonValid) = False
		Next
	End Sub

	Private Function GetCachedPolygon(fid As Integer) As Polygon
		Dim val = Layer.FeatureRow(fid)(sCachedPolygon)
		If val Is Nothing OrElse IsDBNull(val) Then Return Nothing
		Return TryCast(val, Polygon)
	End Function

	Private Sub SetCachedPolygon(fid As Integer, pgon As Polygon)
		Layer.FeatureRow(fid)(sCachedPolygon) = pgon
	End Sub

	Private Function GetCachedPolygonValid(fid As Integer) As Boolean
		Dim val = Layer.FeatureRow(fid)(sCachedPolygonValid)
		If val Is Nothing OrElse IsDBNull(val) Then Return False
		Return CBool(val)
	End Function

	Private Sub SetCachedPolygonValid(fid As Integer, valid As Boolean)
		Layer.FeatureRow(fid)(sCachedPolygonValid) = valid
	End Sub

	''' <summary>
	''' Returns Nothing when the width is NaN or not positive, or when the selected node is not a
	''' profile results map. It also returns Nothing when the breach stations cannot be read or the
	''' polyline is invalid. These Nothing results are not cached, so every later call retries them.
	''' </summary>
	Public Function GetPolygon(fid As Integer) As Polygon
		Dim pgon = GetCachedPolygon(fid)
		If pgon Is Nothing OrElse Not GetCachedPolygonValid(fid) Then
			Dim width = Layer.GetWidth(fid)
			If Single.IsNaN(width) OrElse width <= 0.0 Then Return Nothing
			Dim treeNode = SharedData.RasMapper.tvw.SelectedNode
			If TypeOf treeNode Is IAnimatingLayer = False Then Return Nothing
			Dim iAni = CType(treeNode, IAnimatingLayer)
			Dim startStation As Single, endStation As Single
			Dim struc = CType(Layer.SourceLayer, StructureLayer)
			' The profile index comes from the selected results map, as in StructureLayer.PlotLayer.
			Dim resMap = TryCast(iAni, RASResultsMap)
			If resMap Is Nothing OrElse Not resMap.IsProfile Then Return Nothing
			If struc.TryReadBreachStartEnd(fid, resMap.ProfileIndex, startStation, endStation) = False Then Return Nothing
			Dim pline = Layer.GetPolyline(fid)
			If Polyline.IsValidPolyline(pline) = False Then Return Nothing
			' With start 10 and end 40, the section between the points 10 and 40 along the line is
			' kept; it is then widened by the feature's width into a polygon.
			Dim striped = pline.PolylineSubsection(pline.PointAtDistance(startStation), pline.PointAtDistance(endStation))
			pgon = striped.GetOffsetPolygon(width)
			SetCachedPolygon(fid, pgon)
			SetCachedPolygonValid(fid, True)
		End If
		Return pgon
	End Function

	Public Overrides Sub PlotLayer(plot As Plot, g As Geospatial.Rendering.IGraphics)
		If Layer.Geometry.IsResultFile = False Then Return
		Dim raster = plot.Raster

		Dim symbology As Symbology
		' The override delegate is called on every draw, so its symbology can change between
		' plots.
		If _getOverrideSymbology IsNot Nothing Then symbology = _getOverrideSymbology() Else symbology = Layer.Symbology

		Dim currentAnimationItem = TryCast(SharedData.RasMapper.tvw.SelectedNode, IAnimatingLayer)

		' The cache is cleared when selection moves between two different items, or from an item
		' to none; two draws with nothing selected keep it.
		If currentAnimationItem IsNot Nothing Then
			If currentAnimationItem.Equals(_lastSelectedLayer) = False Then
				InvalidateAllPolygons(Nothing, Nothing)
			End If
		ElseIf _lastSelectedLayer IsNot Nothing Then
			InvalidateAllPolygons(Nothing, Nothing)
		End If

		_lastSelectedLayer = currentAnimationItem

		For i = 0 To Layer.FeatureCount - 1
			' Rows rejected by the layer's filter are skipped before any polygon is built for
			' them.
			If Layer.FeatureRowFilter IsNot Nothing AndAlso Layer.FeatureRowFilter(Layer.FeatureRow(i)) = False Then Continue For

			Dim pgon = GetPolygon(i)
			If pgon IsNot Nothing Then
				pgon.PlotFeature(raster, g, symbology, Layer.SelectedPlotOptions)
			End If
		Next

	End Sub

	''' <summary>
	''' The animating node seen by the previous PlotLayer call, used to detect selection changes.
	''' </summary>
	Private _lastSelectedLayer As IAnimatingLayer
End Class
