Namespace EditLayers
''' <summary>
''' Class to be the Editor of Polygon Layers that have holes in them.
''' </summary>
''' <remarks>This is where all the mouse click events, double click, etc. are handled for a Polygon layer.  These events are kicked out to this class from the main form.
''' This class is a runtime object in that, it is not saved out to the configuration file, but gets created at runtime.
''' This editor is to handle the complex polygon made up of lakes and islands.  While editing, switch between islands and lakes so when a polygon was created of the closure poly type (e.g. lake), it will activate the assoicated
''' polygon closure (island) so it's easy to switch back and forth between lakes and islands.  The holes and lakes/islands are stored in memory in separate layers.
''' The "Lake Editor" will only be able to see the lakes that it maintains, and the "Island" editor will only be able to see the Island layers that it maintains. There is
''' a special layer for the storage of the complete polygons that have had lakes and islands subtracted off in the complete polygon layer. See LakeIETransform for how this
''' is accomplished when lakes and islands are updated.
''' There is an option to only work on one pair of lakes and islands at a time, which will make all other polygons (loop area) invisible.</remarks>
Public Class LakeIslandFeatureEditor
    Inherits PolygonFeatureEditor
    Private _polygonLayer As LakeIslandFeatureLayer

    Public Sub New(polyLayer As LakeIslandFeatureLayer)
        MyBase.New(polyLayer)
        _polygonLayer = polyLayer
        'This is here to allow the layer to be defined before the Lake and Islands layers are set up in the Lake Island Feature Layer.
        'i.e. The Lake and Islands layers are kept in the Lake Island Feature layer, and they are not available until just before this method is created.
        'For any other time, these layers will will be brought into the LakeIslandFeatureLayer. That is all initialized through this constructor.
        If _polygonLayer.FeatureCount = 1 Then
            _polygonLayer.CreateLakesAndIslandsFromComplexPolygon(_polygonLayer.Polygon(0))
            _polygonLayer.DeleteFeature(0)
        ElseIf _polygonLayer.FeatureCount > 1 Then
            Throw New Exception("Can't handle multiple complex polygons in this layer yet")
        End If
    End Sub

    Protected Overrides Sub OnFeatureOpened(ByVal fid As Integer)
        MyBase.OnFeatureOpened(fid)
        Dim poly = _polygonLayer.Polygon(fid)
        ' Opened features are normalised to positive signed area.
        If poly.Area < 0 Then
            _polygonLayer.SetFeature(fid, poly.Reverse)
        End If
    End Sub

    Protected Overrides Function OnFeatureClosing(ByVal fid As Integer) As Boolean
        If MyBase.OnFeatureClosing(fid) = False Then Return False
        Dim poly As Polygon
        ' On closing, lakes keep positive signed area and islands negative, so the two kinds can
        ' be told apart when the complex polygon is rebuilt.
        If _polygonLayer.IsInLakeMode Then
            poly = _polygonLayer.Polygon(fid)
            If poly.Area < 0 Then
                _polygonLayer.SetFeature(fid, poly.Reverse)
            End If
        ElseIf _polygonLayer.IsInIslandMode Then
            poly = _polygonLayer.Polygon(fid)
            If poly.Area > 0 Then
                _polygonLayer.SetFeature(fid, poly.Reverse)
            End If
        End If
        Return True
    End Function

    Protected Overrides Sub AfterImportingFeaturesFromShape(newFids As List(Of Integer))
        MyBase.AfterImportingFeaturesFromShape(newFids)
    End Sub

    ''' <summary>
    ''' The LakeAndIsland layer is combined with the CompletePolygon layer and stored so only the polygon minus the lakes and islands are stored within the layer.
    ''' </summary>
    Protected Overrides Sub OnFeatureEditorClosing()
        MyBase.OnFeatureEditorClosing()
        ' The complex polygon must be built before the lakes and islands are cleared. It is
        ' re-added with feature-changed notifications suppressed.
        Dim cmpPoly = _polygonLayer.GetComplexPolygonFromLakesAndIslands()
        _polygonLayer.ClearLakesAndIslands()
        _polygonLayer.SuppressFeatureChanged(True)
        _polygonLayer.AddFeature(cmpPoly)
        _polygonLayer.SuppressFeatureChanged(False)
    End Sub

End Class
End Namespace
