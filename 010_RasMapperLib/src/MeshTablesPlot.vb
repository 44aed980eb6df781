''' <summary>
''' The property-table plots of one 2D flow area opened on a cell or face: the same window as
''' MeshTablesPlotV2 (which shows all six tables for a key face), reached by plot type and index.
''' A cell index is turned into the first face of that cell.
''' </summary>
Public Class MeshTablesPlot
    Inherits MeshTablesPlotV2

    Public Sub New(layer As RASD2FlowArea, meshID As Integer, mode As PlotType, index As Integer)
        MyBase.New(New List(Of RASD2FlowArea) From {layer}, layer.Mesh(meshID), KeyFace(layer.Mesh(meshID), mode, index))
    End Sub

    Private Shared Function KeyFace(mesh As MeshFV2D, mode As PlotType, index As Integer) As Integer
        If mode <> PlotType.CellVolumeElevation Then Return index
        If mesh Is Nothing OrElse index < 0 OrElse index >= mesh.CellCount Then Return 0
        Dim faces = mesh.CellFaces(index)
        If faces Is Nothing OrElse faces.Length = 0 Then Return 0
        Return faces(0)
    End Function

End Class
