' Column hierarchy: a tile column holds render-block columns, and each of those holds raster
' columns that pair an index with a fraction. These types only carry data, and each constructor
' starts its list empty.
Namespace Terrain
    Public Class TileColumn
        Public Index As Int32
        Public RenderBlockColumns As List(Of RenderBlockColumn)

        Public Sub New(index As Int32)
            Me.RenderBlockColumns = New List(Of RenderBlockColumn)
            Me.Index = index
        End Sub
    End Class

    Public Class RenderBlockColumn
        Public index As Int32
        Public RasterColumns As List(Of RasterColumn)

        Public Sub New(index As Int32)
            Me.RasterColumns = New List(Of RasterColumn)
            Me.index = index
        End Sub
    End Class

    Public Structure RasterColumn
        Public Index As Int32
        Public Fraction As Single

        Public Sub New(index As Int32, fraction As Single)
            Me.Index = index
            Me.Fraction = fraction
        End Sub
    End Structure
End Namespace
