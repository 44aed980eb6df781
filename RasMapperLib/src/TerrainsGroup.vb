''' <summary>
''' The top-level "Terrains" group that holds the terrain layers.
''' </summary>
Public Class TerrainsGroup
    Inherits BaseGroup

    Public Const sTerrains As String = "Terrains"

    Public Overrides ReadOnly Property NodeName As String
        Get
            Return sTerrains
        End Get
    End Property

    Public Overrides ReadOnly Property NodeText As String
        Get
            Return sTerrains
        End Get
    End Property

    Public Overrides ReadOnly Property XMLNodeName As String
        Get
            Return sTerrains
        End Get
    End Property

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        Me.ContextMenuStrip.Items.Add("Create a New RAS Terrain", Nothing, Sub(ob, ev) SharedData.RasMapper?.CreateNewTerrainLayer())
    End Sub

    ''' <summary>
    ''' Every terrain layer in the group, at any depth, in tree order.
    ''' </summary>
    Public Function FindAllTerrains() As List(Of TerrainLayer)
        Return FindAllLayers().OfType(Of TerrainLayer)().ToList
    End Function

    ''' <summary>
    ''' The first terrain with this name (case ignored), or Nothing.
    ''' </summary>
    Public Function FindTerrainByName(name As String) As TerrainLayer
        If String.IsNullOrEmpty(name) Then Return Nothing
        Return FindAllTerrains().FirstOrDefault(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' The first terrain whose file is terrainFilename (case ignored), or Nothing.
    ''' </summary>
    Public Function FindTerrain(terrainFilename As String) As TerrainLayer
        If String.IsNullOrEmpty(terrainFilename) Then Return Nothing
        Return FindAllTerrains().FirstOrDefault(Function(t) String.Equals(t.SourceFilename, terrainFilename, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' How many terrains are drawn (checked all the way up the tree).
    ''' </summary>
    Public Function PlottedTerrainsCount() As Integer
        Return FindAllTerrains().Where(Function(t) t.NodeAndAllParentsChecked()).Count
    End Function

End Class
