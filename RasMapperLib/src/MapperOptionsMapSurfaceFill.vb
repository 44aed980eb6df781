' Lets the user choose default surface fills for terrain and for each results map type, holding
' the edits until they are applied. On load, LoadSequence clears all cached state and
' InitializeTreeView builds the tree. The tree holds a terrain layer, one Hydraulics map per
' distinct map type, and the generic 2D datasets read from each results HDF file, filed under
' Sediment, Additional 2D Variables or Hydraulics. Double-clicking a map or terrain node opens its
' surface-fill dialog, and a changed fill queues an action in _pendingChanges, which raises the
' dirty event. Apply runs the queued actions in order, pushes the stored defaults onto every
' current map and terrain, optionally sparing those with custom fills, and then replots.
Option Strict On
Imports Geospatial.Core
Imports H5Assist
Imports RasMapperLib.Mapping

Public Class MapperOptionsMapSurfaceFill

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Any add or clear on the queue reaches PendingChangesChangedHandler, so the parent
        ' options dialog learns when this page becomes dirty or clean.
        AddHandler _pendingChanges.CollectionChanged, AddressOf PendingChangesChangedHandler
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    ''' <summary>
    ''' True while queued edits await Apply; Apply and LoadSequence both empty the queue.
    ''' </summary>
    Public ReadOnly Property IsDirty As Boolean
        Get
            Return _pendingChanges.Count > 0
        End Get
    End Property

#Region "Members"
    Private _maps As New List(Of RASResultsMap)
    ''' <summary>
    ''' Map types that already have a Hydraulics node; when several results offer the same type,
    ''' only the first results' map is shown.
    ''' </summary>
    Private _mapTypes As New HashSet(Of Mapping.MapTypes)
    ''' <summary>
    ''' Maps an output block name to the parent node chosen for it, so the same block in a later
    ''' results file goes under the same parent without being classified again.
    ''' </summary>
    Private _blockToTreeNode As New Dictionary(Of String, TreeNode)
    ''' <summary>
    ''' Marks dataset groups that already have nodes, and only key presence is tested, so a
    ''' same-named group from a later block or results file is skipped; AddGenericMapType overwrites
    ''' the value with each map it adds.
    ''' </summary>
    Private _groupToTreeNode As New Dictionary(Of String, TreeNode)
    ''' <summary>
    ''' Deferred edits, invoked by Apply in the order they were queued.
    ''' </summary>
    Private _pendingChanges As New ObjectModel.ObservableCollection(Of Action)
#End Region

    Private Sub MapperOptionsMapSurfaceFill_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        LoadSequence()
    End Sub

    ''' <summary>
    ''' Resets every cache before rebuilding, so reloading reflects the current results and discards
    ''' any edits not yet applied.
    ''' </summary>
    Private Sub LoadSequence()
        Me.tvMapType.Nodes.Clear()
        _maps.Clear()
        _mapTypes.Clear()
        _blockToTreeNode.Clear()
        _groupToTreeNode.Clear()
        _pendingChanges.Clear()

        InitializeTreeView()
    End Sub

    ''' <summary>
    ''' HDF group of the unsteady output blocks; each block is a subgroup named by the block.
    ''' </summary>
    Private Const OutputBlocksGroup As String = "Results/Unsteady/Output/Output Blocks"

    Public Sub InitializeTreeView()
        ' Repainting is suspended until EndUpdate at the end, because many nodes may be added.
        Me.tvMapType.BeginUpdate()

        'Add the terrain layer
        Dim tLayer As New TerrainLayer("Terrain")
        tLayer.UseParameters = False
        Me.tvMapType.Nodes.Add(tLayer)

        ' Add the hydraulics map types
        Dim major As TreeNode = Me.tvMapType.Nodes.Add("Hydraulics")
        For Each res As RASResults In SharedData.RasMapper.ResultsGroup.Nodes
            If res.AvailableMapTypes.Count > 0 Then
                For Each mapType As Mapping.MapTypes In res.AvailableMapTypes
                    ' Example: if two results both offer the same map type, the second one adds
                    ' nothing here.
                    If Not _mapTypes.Contains(mapType) Then
                        Dim map As New RASResultsMap(res, mapType)
                        map.UseParameters = False
                        _maps.Add(map)
                        major.Nodes.Add(map)
                        _mapTypes.Add(mapType)
                    End If
                Next
            End If
        Next

        ' Add the "Sediment" name TreeNode
        Dim sedimentMajor As TreeNode = Me.tvMapType.Nodes.Add("Sediment")
        ' Add the "Additional 2D Variables" name TreeNode
        Dim AdditionalMajor As TreeNode = Me.tvMapType.Nodes.Add("Additonal 2D Variables")

        For Each res As RASResults In SharedData.RasMapper.ResultsGroup.Nodes
            ' Only results with a 2D flow area are read, and dataset lookups use the name of the
            ' first area only.
            If res.Geometry.D2FlowArea.FeatureCount <> 0 Then
                Using hdf5Reader As New H5Reader(res.SourceFilename)
                    Dim flowAreaName As String = res.Geometry.D2FlowArea.GetFeatureName(0)
                    ' When the output blocks group is absent the list is empty, so the file adds
                    ' nothing; only blocks holding generic datasets for that flow area are kept.
                    For Each blockName As String In (From blockKey In If(hdf5Reader.ExistsAsGroup(OutputBlocksGroup), hdf5Reader.GetGroupNames(OutputBlocksGroup), New List(Of String))
                                                     Where Generic2DMapParameters.HasGenericDatasets(hdf5Reader, blockKey, flowAreaName)).ToList()
                        Dim refMajor As TreeNode = Nothing
                        ' A block already placed keeps its earlier parent node.
                        If _blockToTreeNode.ContainsKey(blockName) Then
                            refMajor = Me._blockToTreeNode(blockName)
                        ElseIf blockName = "Sediment Bed" OrElse blockName = "Sediment Transport" Then
                            refMajor = sedimentMajor.Nodes.Add(blockName)
                        ElseIf blockName = "Base Output" Then
                            ' Base Output goes under Additional 2D Variables only if it has a
                            ' plottable dataset other than cell Water Surface or face Velocity,
                            ' which are skipped here and below; with only those two it goes under
                            ' Hydraulics.
                            Dim genericDatasets = Generic2DMapParameters.AvailableGenericDatasets(hdf5Reader, blockName, flowAreaName)
                            Dim canGoInAdditional2dVariables = False
                            For Each group As String In genericDatasets.Keys
                                For Each param As Generic2DMapParameters In From g2m In genericDatasets(group)
                                                                            Order By g2m.Index
                                    If param.CanPlot Then
                                        If param.Name = "Water Surface" AndAlso
                                            param.Location = RasMapperLib.Mapping.Location.Cell Then Continue For
                                        If param.Name = "Velocity" AndAlso
                                            param.Location = RasMapperLib.Mapping.Location.Face Then Continue For
                                        canGoInAdditional2dVariables = True
                                        Exit For
                                    End If
                                Next
                                ' The Exit For above leaves only the dataset loop, so this line
                                ' also stops the scan of groups once a qualifying dataset is
                                ' found.
                                If canGoInAdditional2dVariables Then Exit For
                            Next
                            If canGoInAdditional2dVariables Then refMajor = AdditionalMajor Else refMajor = major
                        Else
                            refMajor = major
                        End If
                        Me._blockToTreeNode(blockName) = refMajor

                        Dim blockDatasets = Generic2DMapParameters.AvailableGenericDatasets(hdf5Reader, blockName, flowAreaName)
                        For Each group As String In blockDatasets.Keys
                            ' A group already shown for any block or results file is not added
                            ' again.
                            If _groupToTreeNode.ContainsKey(group) Then Continue For
                            Dim groupMajor As TreeNode = Nothing
                            ' If the group's first dataset reports HasGroup, the group gets its
                            ' own GroupLayer under the block node; otherwise its maps go straight
                            ' under the block node. An empty group leaves groupMajor as Nothing
                            ' and is skipped below.
                            If blockDatasets(group).Count > 0 AndAlso
                                blockDatasets(group).First().HasGroup Then
                                Dim bcLineGroup As New GroupLayer(Nothing, group)
                                refMajor.Nodes.Add(bcLineGroup)
                                Me._groupToTreeNode(group) = bcLineGroup
                                groupMajor = bcLineGroup
                            ElseIf blockDatasets(group).Count > 0 AndAlso
                                Not blockDatasets(group).First().HasGroup Then
                                groupMajor = refMajor
                            End If
                            If groupMajor Is Nothing Then Continue For

                            ' Maps are added in ascending Index order, which sets their order in
                            ' the tree.
                            For Each param As Generic2DMapParameters In From g2m In blockDatasets(group)
                                                                        Order By g2m.Index
                                If param.CanPlot Then
                                    If blockName = "Base Output" AndAlso param.Name = "Water Surface" AndAlso
                                        param.Location = RasMapperLib.Mapping.Location.Cell Then Continue For
                                    If blockName = "Base Output" AndAlso param.Name = "Velocity" AndAlso
                                        param.Location = RasMapperLib.Mapping.Location.Face Then Continue For
                                    ' Datasets whose location is Unknown get no node.
                                    If param.Location <> RasMapperLib.Mapping.Location.Unknown Then
                                        Dim name As String = param.Location.ToString & " "
                                        ' A map type the parameters already carry is reused;
                                        ' otherwise the other overload builds a new one.
                                        If param.AlreadyMadeMaptype IsNot Nothing Then
                                            AddGenericMapType(res, blockName, group, groupMajor, param, param.AlreadyMadeMaptype)
                                        Else
                                            AddGenericMapType(res, blockName, group, groupMajor, param)
                                        End If
                                    End If
                                End If
                            Next
                        Next

                    Next
                End Using
            End If
        Next
        ' Category nodes that received no children are removed so the tree shows no empty
        ' headings.
        If sedimentMajor.Nodes.Count = 0 Then Me.tvMapType.Nodes.Remove(sedimentMajor)
        If AdditionalMajor.Nodes.Count = 0 Then Me.tvMapType.Nodes.Remove(AdditionalMajor)

        'Fancy up the treeview
        major.Expand()

        Me.tvMapType.EndUpdate()
    End Sub

#Region "Add Generic Maps to HDF5"
    ''' <summary>
    ''' Builds a Generic2DMapType from the dataset's block, location, HDF path, name, min/max flag
    ''' and units, passing whether Row equals -1, then hands it to the other overload.
    ''' </summary>
    Private Sub AddGenericMapType(resultsNode As RASResults, blockName As String, grpName As String, parentNode As TreeNode, param As Generic2DMapParameters, Optional virtualDataset As String = "")
        Dim genericMapType As New Generic2DMapType(blockName, param.OutputBlockLocation, param.HDFDataset, param.Name, param.HasMinMax, param.Units, virtualDataset, param.Row = -1)
        AddGenericMapType(resultsNode, blockName, grpName, parentNode, param, genericMapType)
    End Sub

    ''' <summary>
    ''' Wraps the map type in a results map named after the dataset, adds it under parentNode, and
    ''' records it as the node for grpName.
    ''' </summary>
    Private Sub AddGenericMapType(resultsNode As RASResults, blockName As String, grpName As String, parentNode As TreeNode, param As Generic2DMapParameters, genericMapType As Generic2DMapType)
        Dim map As New RASResultsMap(resultsNode, genericMapType)
        map.UseParameters = False
        map.OutputBlockName = blockName
        map.SetDisplayName(param.Name)
        parentNode.Nodes.Add(map)
        Me._maps.Add(map)
        Me._groupToTreeNode(grpName) = map
    End Sub
#End Region

#Region "TreeView Methods"
    ''' <summary>
    ''' Owner-drawn tree: groups and layers paint themselves through the graphics wrapper, with
    ''' BaseGroup tested first, and any other node is drawn by the control.
    ''' </summary>
    Private Sub tvMapType_DrawNode(sender As Object, e As DrawTreeNodeEventArgs) Handles tvMapType.DrawNode
        If TypeOf e.Node Is BaseGroup Then
            DirectCast(e.Node, BaseGroup).DrawNode(IGraphics.ConvertGraphics(e.Graphics))
        ElseIf TypeOf e.Node Is Layer Then
            DirectCast(e.Node, Layer).DrawNode(IGraphics.ConvertGraphics(e.Graphics))
        Else
            e.DrawDefault = True
        End If
    End Sub

    ''' <summary>
    ''' Selects the node under the pointer on any mouse button, so the DoubleClick handler acts on
    ''' the node that was clicked.
    ''' </summary>
    Private Sub tvMapType_MouseDown(sender As Object, e As MouseEventArgs) Handles tvMapType.MouseDown
        Dim tn As TreeNode = Me.tvMapType.GetNodeAt(e.X, e.Y)
        If tn IsNot Nothing Then Me.tvMapType.SelectedNode = tn
    End Sub

    Private Sub tvMapType_DoubleClick(sender As Object, e As EventArgs) Handles tvMapType.DoubleClick

        Dim selectedNode As TreeNode = Me.tvMapType.SelectedNode
        ' Only results maps and terrain layers open a surface-fill editor here; category and group
        ' nodes are ignored.
        If TypeOf selectedNode Is RASResultsMap OrElse TypeOf selectedNode Is TerrainLayer Then

            Dim lay As Layer = DirectCast(selectedNode, Layer)
            ' The fill is captured before the dialog so a change can be detected afterwards.
            Dim origSf As ISurfaceFill = lay.Symbology.SurfaceFill
            lay.ShowDialogSurfaceFillWindow(Nothing)
            If Not origSf.Matches(lay.Symbology.SurfaceFill) Then
                ' The lambda captures the layer and reads its fill when Apply runs, not now.
                ' Double-clicking the same node twice queues two actions, and both store the
                ' latest fill.
                _pendingChanges.Add(
                    Sub()
                        ' Results maps store their default keyed by map type, so it applies to
                        ' every map of that type; terrain stores it by layer.
                        If TypeOf lay Is RasMapperLib.RASResultsMap Then
                            SharedData.MapTypeSurfaceFill.SetDefaultSurfaceFillForMapName(CType(lay, RasMapperLib.RASResultsMap).MapType, lay.Symbology.SurfaceFill)
                        Else
                            SharedData.MapTypeSurfaceFill.SetDefaultSurfaceFillForLayer(lay, lay.Symbology.SurfaceFill)
                        End If
                    End Sub)
                ' Causes a different redraw (not in queue) so the widget is not so slow
                tvMapType.Refresh()
            End If

        End If
    End Sub
#End Region

    Private Sub PendingChangesChangedHandler(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        ' Fires on every add and on each Clear, so both marking and unmarking dirty go through
        ' here.
        MapperOptions.RaiseDirtyChangedEvent(Me, Me.Parent)
    End Sub

    ''' <summary>
    ''' Gathers, across all results, the maps that the Symbology helper reports as having a custom
    ''' surface fill; returns Nothing when there is no RASMapper.
    ''' </summary>
    Private Function GetAllMapsWithCustomSurfaceFills() As HashSet(Of RasMapperLib.RASResultsMap)

        Dim mapsWithSymbology As New HashSet(Of RasMapperLib.RASResultsMap)

        Dim manager As RasMapperLib.RASMapper = RasMapperLib.SharedData.RasMapper
        If manager Is Nothing Then Return Nothing

        Dim allresults As List(Of RasMapperLib.RASResults) = manager.ResultsGroup.FindAllResults

        For Each results As RasMapperLib.RASResults In allresults
            Dim maps As List(Of RasMapperLib.RASResultsMap) = results.FindAllMaps
            mapsWithSymbology.AddRange(RasMapperLib.Symbology.GetMapsWithCustomSurfaceFill(maps))
        Next

        Return mapsWithSymbology

    End Function

    ''' <summary>
    ''' Terrain counterpart of the map search, with the same Nothing result when there is no
    ''' RASMapper.
    ''' </summary>
    Private Function GetAllTerrainsWithCustomSurfaceFills() As HashSet(Of RasMapperLib.TerrainLayer)

        Dim terrainsWithSymbology As New HashSet(Of RasMapperLib.TerrainLayer)

        Dim manager As RasMapperLib.RASMapper = RasMapperLib.SharedData.RasMapper
        If manager Is Nothing Then Return Nothing

        Dim allTerrains As List(Of RasMapperLib.TerrainLayer) = manager.TerrainsGroup.FindAllTerrains

        terrainsWithSymbology.AddRange(RasMapperLib.Symbology.GetTerrainsWithCustomSurfaceFill(allTerrains))

        Return terrainsWithSymbology

    End Function

    ''' <summary>
    ''' Every map not in the given set receives the stored default for its map type, or else its own
    ''' default map fill, and is queued for redraw.
    ''' </summary>
    Private Sub PushSurfaceFillToAllCurrentMaps(mapsWithCustomSymbology As HashSet(Of RasMapperLib.RASResultsMap))

        Dim manager As RasMapperLib.RASMapper = RasMapperLib.SharedData.RasMapper
        If manager Is Nothing Then Return

        Dim allresults As List(Of RasMapperLib.RASResults) = manager.ResultsGroup.FindAllResults

        For Each results As RasMapperLib.RASResults In allresults

            ' Set all Maps
            Dim maps As List(Of RasMapperLib.RASResultsMap) = results.FindAllMaps

            For Each map As RasMapperLib.RASResultsMap In maps

                ' An empty set means every map is reset.
                If Not mapsWithCustomSymbology.Contains(map) Then

                    ' Can we local lookup the default surface fill? or will we need to use the SharedData super default
                    Dim defaultSF As ISurfaceFill = Nothing
                    If SharedData.MapTypeSurfaceFill.TryGetDefaultSurfaceFillForMapName(map.MapType, defaultSF) Then
                        ' Apply this one see to the map
                        map.SurfaceFill = defaultSF
                    Else
                        ' use the super default for this layer, and set the map to that
                        map.SurfaceFill = map.GetDefaultMapSurfaceFill()
                    End If

                    ' Note it needs to be redrawn
                    manager.QueueRedrawTreeNode(map)

                End If

            Next

        Next

    End Sub

    Private Sub PushSurfaceFillToAllTerrains(terrainsWithCustomSymbology As HashSet(Of RasMapperLib.TerrainLayer))

        Dim manager As RasMapperLib.RASMapper = RasMapperLib.SharedData.RasMapper
        If manager Is Nothing Then Return

        Dim allTerrains As List(Of RasMapperLib.TerrainLayer) = manager.TerrainsGroup.FindAllTerrains

        ' For each terrain
        For Each terrain As RasMapperLib.TerrainLayer In allTerrains
            If Not terrainsWithCustomSymbology.Contains(terrain) Then

                ' Can we local lookup the default surface fill? or will we need to use the SharedData super default
                Dim defaultSF As ISurfaceFill = Nothing
                ' Looks up the stored default kept for the terrain layer type as a whole, not per
                ' terrain.
                If SharedData.MapTypeSurfaceFill.TryGetDefaultSurfaceFillForLayer(GetType(TerrainLayer), defaultSF) Then
                    ' Apply this one see to the map
                    If TypeOf defaultSF Is RasMapperLib.SurfaceFill Then
                        ' The DirectCast below requires the terrain's current fill to be a
                        ' SurfaceFill; the stretch and regenerate flags come from the stored
                        ' default.
                        Dim isf As SurfaceFill = DirectCast(defaultSF, SurfaceFill)
                        ' Only the colour scale (with its alpha) and display settings come from the
                        ' stored default. Each terrain keeps its own Values.
                        terrain.SurfaceFill = New RasMapperLib.SurfaceFill(defaultSF.ColorScale,
                                DirectCast(terrain.SurfaceFill, SurfaceFill).ColorValues,
                                isf.IsStretchedRamp,
                                isf.RegenerateForScreen)
                    Else
                        Throw New NotImplementedException
                    End If
                Else
                    ' use the super default for this layer, and set the map to that
                    terrain.SurfaceFill = terrain.GetDefaultSurfaceFill
                End If

                ' Note it needs to be redrawn
                manager.QueueRedrawTreeNode(terrain)

            End If
        Next

    End Sub

    Public Sub Apply()

        ' The flag is inverted: with the box unchecked, override is True, both sets below stay
        ' empty, and all maps and terrains receive the defaults; with it checked, layers with
        ' custom fills are collected and spared.
        Dim overrideCustomSymbology As Boolean = chbNoOverrideSym.Checked = False

        Dim mapsWithCustomSymbology As New HashSet(Of RasMapperLib.RASResultsMap)
        If Not overrideCustomSymbology Then
            ' Collected before the queued actions run, so the sets reflect symbology as it was
            ' before this Apply changed any stored default.
            mapsWithCustomSymbology = GetAllMapsWithCustomSurfaceFills()
        End If

        Dim terrainsWithCustomSymbology As New HashSet(Of RasMapperLib.TerrainLayer)
        If Not overrideCustomSymbology Then
            terrainsWithCustomSymbology = GetAllTerrainsWithCustomSurfaceFills()
        End If

        ' Example: Defaults pressed, then one map type edited, gives a reset followed by the new
        ' default, so the edit survives.
        For Each action In _pendingChanges
            action.Invoke()
        Next

        ' Emptying the queue makes IsDirty false and raises the dirty event.
        _pendingChanges.Clear()

        ' Runs after the queued actions so the pushes read the newly stored defaults.
        PushSurfaceFillToAllCurrentMaps(mapsWithCustomSymbology)
        PushSurfaceFillToAllTerrains(terrainsWithCustomSymbology)

        SharedData.RASMapperReplot(Nothing)

    End Sub

    Private Sub btnApplyAll_Click(sender As Object, e As EventArgs) Handles btnApplyAll.Click
        Apply()
    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        ' The reset of stored defaults is only queued and runs on Apply; meanwhile each shown node
        ' resets its own symbology inside the disposable defaults scope, for display only.
        _pendingChanges.Add(Sub() SharedData.MapTypeSurfaceFill.ResetDefaults())
        Using bulk As New SharedData.MapTypeSurfaceFill.MapTypeSurfaceFillTemporaryAllDefaults

            For Each node As TreeNode In Me.tvMapType.AllChildrenNodes
                If TypeOf node Is RASResultsMap Then
                    Dim layer As RASResultsMap = CType(node, RASResultsMap)
                    layer.ResetDefaultSymbology()
                ElseIf TypeOf node Is TerrainLayer Then
                    Dim layer As TerrainLayer = CType(node, TerrainLayer)
                    layer.ResetDefaultSymbology()
                End If
            Next
        End Using


        ' Repaints the tree so the reset symbology is visible at once.
        tvMapType.Refresh()
    End Sub

End Class
