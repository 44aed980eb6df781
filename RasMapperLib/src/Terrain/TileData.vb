Namespace Terrain
    ''' <summary>
    ''' Contains data from the perimeter of this tile and all of its render blocks
    ''' </summary>
    Public Class TileData
        ''' <summary>
        ''' Holds the three arrays RenderBlock.SetTile takes; nothing in this class sets
        ''' TimeLastUsed.
        ''' </summary>
        Public tileValues As Single() = Nothing
        Public perimeterValues As Single(,) = Nothing
        Public mask As Byte(,) = Nothing
        Public TimeLastUsed As Long
    End Class

End Namespace
