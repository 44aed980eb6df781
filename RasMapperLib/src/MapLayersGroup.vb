' Acts as the top-level tree group for map layers: its right-click menu creates or imports layers
' and adds them as child nodes of this group, and its lookup methods search the nodes below it.
' Node creation goes through the shared RasMapper instance, so that instance must exist before any
' menu item is clicked. FindLayer, FindLayerBySourceFilename and both FindAllFeatureLayers
' overloads walk the subtree depth-first in tree order and visit nested children, not just direct
' ones.
Imports System.Windows.Forms
''' <summary>
''' A top level group that handles and displays map layers
''' </summary>
Public Class MapLayersGroup : Inherits BaseGroup

    ''' <summary>
    ''' Shown as the tree label; NodeName and NodeText both return it.
    ''' </summary>
    Public Const sMapLayers As String = "Map Layers"
    ''' <summary>
    ''' Space-free form returned by XMLNodeName.
    ''' </summary>
    Public Const sMapLayersXML As String = "MapLayers"

#Region " Layer and TreeNode Overrides"

    Public Overrides ReadOnly Property NodeName() As String
        Get
            Return sMapLayers
        End Get
    End Property

    ''' <summary>
    ''' Returns the text to dispay in the tree node
    ''' </summary>
    Public Overrides ReadOnly Property NodeText() As String
        Get
            Return sMapLayers
        End Get
    End Property

    Public Overrides ReadOnly Property XMLNodeName() As String
        Get
            Return sMapLayersXML
        End Get
    End Property

    ''' <summary>
    ''' Dynamically loads context menu for the treeview.  When Overridden, allows 
    ''' class implementing the RASLayer to add additional options to the menu
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        ' The base items come first so that this group's entries are appended below them.
        MyBase.LoadContextMenuItems(sender, e)

        With Me.ContextMenuStrip
            Dim maplayersmenu = New ToolStripMenuItem("Map Data Layers")
            .Items.Add(maplayersmenu)

            Dim newRasLayerMenu As New ToolStripMenuItem("Create New RAS Layer")
            maplayersmenu.DropDownItems.Add(newRasLayerMenu)
            newRasLayerMenu.DropDownItems.Add("Manning's n Polygon Layer", Nothing, _
             Sub(ob, ev)
                 ' A Nothing result adds no node, so cancelling leaves the tree unchanged.
                 Dim newlayer = SharedData.RasMapper.AddNewManningsLayer("")
                 If newlayer IsNot Nothing Then Me.Nodes.Add(newlayer)
             End Sub)

            ' Only shown when SharedData.DebugMode is on.
            If SharedData.DebugMode Then
                newRasLayerMenu.DropDownItems.Add("Terrain Modification Layer (DEBUG)", Nothing,
                 Sub(ob, ev)

                     Dim layername = "TerrainModification.shp"
                     Dim file = IO.Path.Combine(SharedData.RasMapFolder, layername)
                     ' Finds the first unused shapefile name in the RasMap folder. For example, if
                     ' TerrainModification.shp and TerrainModification_1.shp both exist, the loop
                     ' tries _1 (taken, i becomes 2) and then _2 (free), so the file is
                     ' TerrainModification_2.shp.
                     Dim i As Integer = 1
                     Do While IO.File.Exists(file)
                         file = IO.Path.Combine(SharedData.RasMapFolder, "TerrainModification_" & i.ToString & ".shp")
                         i += 1
                     Loop

                     ' The layer name is the chosen file name without its extension, such as
                     ' TerrainModification_2.
                     Dim newlayer As New TerrainModificationLayer(IO.Path.GetFileNameWithoutExtension(file), file)
                     ' Editing starts before the node is added, so the new layer opens ready for
                     ' drawing.
                     newlayer.StartEditing()
                     Me.Nodes.Add(newlayer)
                 End Sub)
            End If

            Dim newGenericLayerMenu As New ToolStripMenuItem("Create New Generic Layer")
            maplayersmenu.DropDownItems.Add(newGenericLayerMenu)
            newGenericLayerMenu.DropDownItems.Add("Point Layer", Nothing,
             Sub(ob, ev)
                 ' The type argument sets the geometry of the new layer. A created layer is added
                 ' here and then selected in the tree.
                 Dim newlayer = SharedData.RasMapper.AddNewFeatureLayerPromptName(Of Point)("")
                 If newlayer IsNot Nothing Then
                     Me.Nodes.Add(newlayer)
                     SharedData.RasMapper.tvw.SelectedNode = newlayer
                 End If
             End Sub)

            newGenericLayerMenu.DropDownItems.Add("Polyline Layer", Nothing,
             Sub(ob, ev)
                 Dim newlayer = SharedData.RasMapper.AddNewFeatureLayerPromptName(Of Polyline)("")
                 If newlayer IsNot Nothing Then
                     Me.Nodes.Add(newlayer)
                     SharedData.RasMapper.tvw.SelectedNode = newlayer
                 End If
             End Sub)

            newGenericLayerMenu.DropDownItems.Add("Polygon Layer", Nothing,
             Sub(ob, ev)
                 Dim newlayer = SharedData.RasMapper.AddNewFeatureLayerPromptName(Of Polygon)("")
                 If newlayer IsNot Nothing Then
                     Me.Nodes.Add(newlayer)
                     SharedData.RasMapper.tvw.SelectedNode = newlayer
                 End If
             End Sub)

            maplayersmenu.DropDownItems.Add("Add Existing Layer", Nothing,
             Sub(ob, ev)
                 ' This group is passed in as the target for the chosen layer.
                 SharedData.RasMapper.AddExistingRasterOrVectorLayerPopup(Me)
             End Sub)

            .Items.Add("Add Web Imagery Layer ...", Nothing, _
             Sub(ob, ev)
                 SharedData.RasMapper.AddWebImageryLayer()
             End Sub)

            .Items.Add("Add New Manning's n Layer ...", Nothing, _
             Sub(ob, ev)
                 SharedData.RasMapper.CreateNewLandCover("")
             End Sub)
            .Items.Add("Add Existing Manning's n Layer ...", Nothing, _
             Sub(ob, ev)
                 SharedData.RasMapper.AddExistingLandCover()
             End Sub)

        End With

    End Sub

#End Region

    ''' <summary>
    ''' Returns the first node in depth-first order whose Name equals layerName, or Nothing. A
    ''' matching node that is not a Layer ends the scan of its own sibling list, but outer levels
    ''' keep searching.
    ''' </summary>
    Public Function FindLayer(layerName As String) As Layer
        Dim lay As Layer = Nothing

        FindLayerRecurse(Me.Nodes, layerName, lay)

        Return lay
    End Function

    ''' <summary>
    ''' The ByRef layer carries the result back up. Each level checks it after a recursive call so
    ''' the whole walk stops at the first hit.
    ''' </summary>
    Private Sub FindLayerRecurse(treeNodes As TreeNodeCollection, layername As String, ByRef layer As Layer)
        For Each N As TreeNode In treeNodes
            If N.Name = layername Then
                layer = TryCast(N, Layer)
                Exit Sub
            Else
                If N.Nodes.Count > 0 Then
                    FindLayerRecurse(N.Nodes, layername, layer)
                    If layer IsNot Nothing Then Exit Sub
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' A Nothing filename returns Nothing without searching. Matching ignores case because both
    ''' sides are lower-cased.
    ''' </summary>
    Public Function FindLayerBySourceFilename(filename As String) As Layer
        Dim lay As Layer = Nothing

        If filename IsNot Nothing Then
            FindLayerBySourceFilenameRecurse(Me.Nodes, filename, lay)
        End If
        Return lay
    End Function

    Private Sub FindLayerBySourceFilenameRecurse(treeNodes As TreeNodeCollection, filename As String, ByRef layer As Layer)
        For Each N As TreeNode In treeNodes
            ' Nodes with no SourceFilename, and nodes that are not Layers, are never matched, but
            ' their children are still searched.
            If TypeOf N Is Layer AndAlso DirectCast(N, Layer).SourceFilename IsNot Nothing AndAlso DirectCast(N, Layer).SourceFilename.ToLower() = filename.ToLower() Then
                layer = TryCast(N, Layer)
                Exit Sub
            Else
                If N.Nodes.Count > 0 Then
                    FindLayerBySourceFilenameRecurse(N.Nodes, filename, layer)
                    If layer IsNot Nothing Then Exit Sub
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Passing Nothing as the type lets every FeatureLayer through the filter.
    ''' </summary>
    Public Function FindAllFeatureLayers() As List(Of FeatureLayer)
        Dim listFeatureLayers As New List(Of FeatureLayer)

        FindLayersWithFeatureTypes(Me.Nodes, Nothing, listFeatureLayers)

        Return listFeatureLayers
    End Function

    Public Function FindAllFeatureLayers(featureType As Type) As List(Of FeatureLayer)
        Dim listFeatureLayers As New List(Of FeatureLayer)

        FindLayersWithFeatureTypes(Me.Nodes, featureType, listFeatureLayers)

        Return listFeatureLayers
    End Function

    Private Sub FindLayersWithFeatureTypes(treeNodes As TreeNodeCollection, featureType As Type, featurelayers As List(Of FeatureLayer))

        For Each N As TreeNode In treeNodes

            If TypeOf (N) Is FeatureLayer Then
                Dim F As FeatureLayer = N
                ' Keeps a layer only if its AvailableFeatureTypes lists the requested type. For
                ' example, GetType(Polygon) returns only layers that offer polygons.
                If featureType Is Nothing OrElse F.AvailableFeatureTypes.Contains(featureType) Then
                    featurelayers.Add(F)
                End If
            End If

            ' Recursion also runs below matched layers, so nested feature layers appear after
            ' their parent in the list.
            If N.Nodes.Count > 0 Then
                FindLayersWithFeatureTypes(N.Nodes, featureType, featurelayers)
            End If

        Next
    End Sub

End Class
