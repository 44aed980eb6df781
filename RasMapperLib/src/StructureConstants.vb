''' <summary>
''' Collects the attribute names used for structure features: river location, connection and
''' structure IDs, upstream and downstream segments with their crossed cells, and grouping.
''' </summary>
Public Class StructureConstants
    Public Const sType As String = "Type"
    Public Const sStructureRiver As String = "River"
    Public Const sStructureReach As String = "Reach"
    Public Const sStructureRS As String = "RS"
    Public Const sStructureConn As String = "Connection"
    Public Const sStructureID As String = "Struct ID"
    Public Const sUSSegment As String = "US Segment"
    Public Const sDSSegment As String = "DS Segment"
    ''' <summary>
    ''' The count and cell-list names come in upstream/downstream pairs, so both sides need to
    ''' change together.
    ''' </summary>
    Public Const sUSCellCount As String = "US Cells Count"
    Public Const sDSCellCount As String = "DS Cells Count"
    Public Const sUSCellList As String = "US Cells Crossed"
    Public Const sDSCellList As String = "DS Cells Crossed"
    Public Const sPolygonStructure As String = "Polygon Structure"
    Public Const sGroupName As String = "Group Name"
    Public Const sGroupIndex As String = "Group Index"
End Class
