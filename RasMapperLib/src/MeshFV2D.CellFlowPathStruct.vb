' Groups three indices: a downstream cell, the downstream face and a sink cell.
Partial Public Class MeshFV2D
    Inherits Feature

    Public Structure CellFlowPathStruct
        Public DownstreamCell As Integer
        Public DownstreamFace As Integer
        Public SinkCell As Integer
    End Structure

End Class
