''' <summary>
''' The property-table plots of one 2D flow area opened on a cell or face: the same window as
''' MeshTablesPlotV2 (which shows all six tables for a key face), reached by plot type and index.
''' A cell index is turned into the first face of that cell; a face index plots the volume table
''' of the face's first cell (cellA). Each pane holds the table of its plot type, read from the
''' geometry file (the face profile is cut from the terrain).
''' </summary>
Public Class MeshTablesPlot
    Inherits MeshTablesPlotV2

    Public Sub New(layer As RASD2FlowArea, meshID As Integer, mode As PlotType, index As Integer)
        MyBase.New(New List(Of RASD2FlowArea) From {layer}, layer.Mesh(meshID), KeyFace(layer.Mesh(meshID), mode, index))
        Dim mesh = layer.Mesh(meshID)
        Dim face As Integer = KeyFace(mesh, mode, index)
        Dim cell As Integer = If(mode = PlotType.CellVolumeElevation, index, mesh.Faces(face).cellA)
        Dim len = SharedData.ShortLengthUnits
        PlotTable(plt1, "Cell " & cell & ": Volume - Elevation", "Volume", SharedData.ShortVolumeUnits, layer.ReadCellVolumeTables(meshID, {cell}))
        PlotTable(plt2, "Face " & face & ": Area - Elevation", "Area", SharedData.ShortAreaUnits, layer.ReadFaceAreaTables(meshID, {face}))
        PlotTable(plt3, "Face " & face & ": Wetted Perimeter - Elevation", "Wetted Perimeter", len, layer.ReadFacePerimeterTables(meshID, {face}))
        PlotTable(plt4, "Face " & face & ": Manning's n - Elevation", "Manning's n", "", layer.ReadFaceManningsNTables(meshID, {face}))
        PlotTable(plt5, "Face " & face & ": Conveyance - Elevation", "Conveyance", "", layer.ReadFaceConveyanceTables(meshID, {face}))
        Dim terrain = layer.Geometry.Terrain
        If terrain IsNot Nothing Then
            PlotTable(plt6, "Face " & face & ": Profile", "Station", len, {mesh.GetSingleFaceProfile(terrain, face, layer.GetFilterTolFaceProfile(meshID))})
        End If
    End Sub

    Private Sub PlotTable(plt As OxyPlot.WindowsForms.PlotView, title As String, xTitle As String, xUnits As String, tables As IList(Of Point2DCollection))
        plt.Model.Title = title
        plt.Model.Axes(0).Title = xTitle
        plt.Model.Axes(0).Unit = xUnits
        If tables IsNot Nothing AndAlso tables.Count > 0 Then AddSeries(title, tables(0), plt)
    End Sub

    Private Shared Function KeyFace(mesh As MeshFV2D, mode As PlotType, index As Integer) As Integer
        If mode <> PlotType.CellVolumeElevation Then Return index
        If mesh Is Nothing OrElse index < 0 OrElse index >= mesh.CellCount Then Return 0
        Dim faces = mesh.CellFaces(index)
        If faces Is Nothing OrElse faces.Length = 0 Then Return 0
        Return faces(0)
    End Function

End Class
