''' <summary>
''' Web-mercator map tiles (EPSG 900913, metres): at zoom z the world square is split into 2^z by
''' 2^z tiles, x counted from the west edge and y from the north edge, as in the tile database.
''' </summary>
Public Class TiledRegion

    ''' <summary>Half the width of the web-mercator world square, in metres.</summary>
    Private Const MercatorOrigin As Double = 20037508.342789244

    Private Shared Function TileSize(z As Integer) As Double
        Return 2 * MercatorOrigin / (1 << z)
    End Function

    ''' <summary>The tile index holding the coordinate, clamped to the tiles of zoom z.</summary>
    Private Shared Function TileIndex(z As Integer, distanceFromOrigin As Double) As Integer
        Dim idx As Double = System.Math.Floor(distanceFromOrigin / TileSize(z))
        Return CInt(System.Math.Max(0, System.Math.Min((1 << z) - 1, idx)))
    End Function

    Public Shared Function GetLeftTileIdx(z As Integer, box As GDALAssist.Corners) As Integer
        Return TileIndex(z, box.Left + MercatorOrigin)
    End Function

    Public Shared Function GetRightTileIdx(z As Integer, box As GDALAssist.Corners) As Integer
        Return TileIndex(z, box.Right + MercatorOrigin)
    End Function

    Public Shared Function GetTopTileIdx(z As Integer, box As GDALAssist.Corners) As Integer
        Return TileIndex(z, MercatorOrigin - box.Top)
    End Function

    Public Shared Function GetBotTileIdx(z As Integer, box As GDALAssist.Corners) As Integer
        Return TileIndex(z, MercatorOrigin - box.Bottom)
    End Function

    ''' <summary>The web-mercator box of tile (x, y) at zoom z.</summary>
    Public Shared Function GetTileMercatorBBox(z As Integer, x As Integer, y As Integer) As GDALAssist.Corners
        Dim size As Double = TileSize(z)
        Dim left As Double = -MercatorOrigin + x * size
        Dim top As Double = MercatorOrigin - y * size
        Return New GDALAssist.Corners(top, left, left + size, top - size)
    End Function

End Class
