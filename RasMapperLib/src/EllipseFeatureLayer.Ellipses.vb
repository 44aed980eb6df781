' Lazily yields the layer's ellipses in index order, fetching each through Ellipse(I) as iteration
' advances.
Imports Geospatial.Core


Partial Public Class EllipseFeatureLayer
    Inherits AffineFeatureLayer

    Private Iterator Function Ellipses() As IEnumerable(Of Ellipse)
        ' With zero features lastIndex is -1, so the loop runs no times and yields nothing.
        Dim lastIndex As Integer = Me.FeatureCount() - 1
        For I As Integer = 0 To lastIndex

            Dim item As Ellipse = Me.Ellipse(I)
            Yield item
        Next
    End Function
End Class
