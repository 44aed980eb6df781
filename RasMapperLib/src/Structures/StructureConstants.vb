' Shared string constants for the attribute column names of structure layers and for the names of
' structure types.
Namespace Structures
    Public Class StructureConstants


        Public Const sType = "Type"
        Public Const sStructureConn = "Connection"
        Public Const sUSSegment = "US Segment"
        Public Const sDSSegment = "DS Segment"
        Public Const sUSCellCount = "US Cells Count"
        Public Const sDSCellCount = "DS Cells Count"
        ''' <summary>
        ''' These two strings match the column names that the structure polyline extensions create
        ''' and read, so both must stay identical.
        ''' </summary>
        Public Const sUSCellList = "US Cells Crossed"
        Public Const sDSCellList = "DS Cells Crossed"
        Public Const sPolygonStructure = "Polygon Structure"
        Public Const sGroupName = "Group Name"
        Public Const sGroupIndex = "Group Index"
        Public Class Types
            Public Const Bridge = "Bridge"
            Public Const Culvert = "Culvert"
            Public Const MultipleOpening = "Multiple Opening"
            Public Const Inline = "Inline"
            Public Const Lateral = "Lateral"
            Public Const Connection = "Connection"
        End Class

    End Class
End Namespace
