Friend Module GeometryLayerExtensions
    <Runtime.CompilerServices.Extension()>
    Public Function GetAssociatedTerrainLayer(lyr As IGeometryLayer) As TerrainLayer
        Dim mesh = lyr.Geometry
        ' A layer with no geometry has no terrain, so this returns Nothing instead of throwing.
        If mesh Is Nothing Then Return Nothing
        Return mesh.Terrain
    End Function
End Module
