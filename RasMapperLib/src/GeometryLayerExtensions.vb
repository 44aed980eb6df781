''' <summary>
''' Finds the terrain linked to a layer's geometry, and returns Nothing when the layer has no
''' geometry.
''' </summary>
Friend Module GeometryLayerExtensions
    <Runtime.CompilerServices.Extension()>
    Public Function GetAssociatedTerrainLayer(lyr As IGeometryLayer) As TerrainLayer
        Dim geom = lyr.Geometry
        If geom Is Nothing Then Return Nothing
        Return geom.Terrain
    End Function
End Module
