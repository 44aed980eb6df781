' Row counterpart of the column hierarchy: a tile row holds render-block rows, each listing raster
' rows as index and fraction pairs. The lists start empty, and nothing here fills them.
Namespace Terrain
    Public Class TileRow
        Public Index As Int32
        Public RenderBlockRows As List(Of RenderBlockRow)

        Public Sub New(index As Int32)
            Me.RenderBlockRows = New List(Of RenderBlockRow)
            Me.Index = index
        End Sub
    End Class


    Public Class RenderBlockRow
        Public index As Int32
        Public RasterRows As List(Of RasterRow)

        Public Sub New(index As Int32)
            Me.RasterRows = New List(Of RasterRow)
            Me.index = index
        End Sub
    End Class

    Public Structure RasterRow
        Public Index As Int32
        Public Fraction As Single

        Public Sub New(index As Int32, fraction As Single)
            Me.Index = index
            Me.Fraction = fraction
        End Sub
    End Structure

End Namespace
