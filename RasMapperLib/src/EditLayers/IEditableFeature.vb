Imports System.Runtime.InteropServices

Namespace EditLayers
    ''' <summary>
    ''' Point-level editing of one feature by index. The edited result is produced as a Feature by
    ''' Save.
    ''' </summary>
    <ComVisible(False)> Public Interface IEditableFeature
        Sub TransformFeature(ByVal transformer As Transform)
        Sub TransformPoint(ByVal transformer As Transform, ByVal index As Integer)
        ''' <summary>
        ''' Transforms the points at the given indexes; the affine shapes read the first index as a
        ''' handle of their modification bounding box instead.
        ''' </summary>
        Sub TransFormPoints(ByVal transformer As Transform, ByVal indexes As IList(Of Integer))
        Sub DeletePoints(ByVal indexes As IList(Of Integer))
        Sub DeletePoints(ByVal start As Integer, ByVal count As Integer)
        Sub InsertPoint(ByVal point As PointM, ByVal index As Integer)
        Sub InsertPoints(ByVal startIdx As Integer, ByVal points As IList(Of PointM))
        ''' <summary>
        ''' sortedIndexes must come in sorted order. The startIdx overload inserts one contiguous
        ''' run instead.
        ''' </summary>
        Sub InsertPoints(ByVal sortedIndexes As IList(Of Integer), ByVal points As IList(Of PointM))
        Function Point(ByVal index As Integer) As PointM
        Function GetPoints(ByVal indices() As Integer) As PointM()
        Function Save() As Feature
    End Interface
End Namespace
