''' <summary>
''' Base for transforms that rewrite a PointM in place and supply an inverse.
''' </summary>
Public MustInherit Class Transform

    Public MustOverride Sub TransformPointM(ByRef PointM As PointM)

    Public MustOverride Function InverseTransform() As Transform


End Class
