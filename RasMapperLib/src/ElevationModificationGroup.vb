' Groups a terrain's elevation modification layers as child nodes. It loads them from subgroups of
' an HDF5 file, saves their order back to that file, and applies them to rasters, profiles and
' points. Node order is the priority: LoadModificationsFromHDF5 sorts the subgroups by their
' Priority attribute into Nodes, WriteModificationsToHDF writes each node's index back as that
' attribute, and the Obstruct methods walk the nodes in reverse so the top node is applied last.
' Editing is coordinated across the group: starting a session starts each unpopulated child, and
' stopping either saves priorities or reloads from the file to discard changes. Context menus add
' new modifications at the top of the list or copy them to another terrain, and shared helpers
' combine an original elevation with a modification value or profile.
Imports System.ComponentModel
Imports System.Windows.Forms
Imports ClipperLib
Imports Geo.Geometry
Imports Geospatial.Core

Public Class ElevationModificationGroup
    Inherits Layer
    Implements IElevationModificationLayer

    Public Const DefaultModType As ElevationModificationType = ElevationModificationType.SetValue

    Public Const sElevationType As String = "Elevation Type"
    Public Const sElevation As String = "Elevation Value"

    ''' <summary>
    ''' Owning terrain; it is handed to polygon and ground-line modifiers when they are created or
    ''' copied, and it identifies this terrain by name when copying to another one.
    ''' </summary>
    Dim _terrainLayer As TerrainLayer

    ''' <summary>
    ''' The group's name is fixed to "Modifications", and CanRename is False so it stays that way.
    ''' </summary>
    Public Sub New(terrainLayer As TerrainLayer)
        MyBase.New("Modifications")
        _terrainLayer = terrainLayer
    End Sub

    ''' <summary>
    ''' Child layers come from the HDF5 file, not from XML; the XML only carries saved settings for
    ''' layers that already exist. Without a source file nothing is loaded and Nodes is left
    ''' untouched, because LoadModificationsFromHDF5 is never reached.
    ''' </summary>
    Protected Overrides Sub XMLLoadChildren(xmlEl As Xml.XmlElement)
        'Don't call the base implementation
        If Me.SourceFileExists = False Then
            Exit Sub
        End If

        ' Rebuilds Nodes from the file first, so the name matching below has layers to match
        ' against.
        Me.LoadModificationsFromHDF5()

        'Now we load the xml data into each terrain modification layer.
        If xmlEl IsNot Nothing Then
            Dim xmlChildren As Xml.XmlNodeList = xmlEl.SelectNodes("Layer")
            ' Each layer takes the first XML Layer element whose name equals its own. Elements
            ' that match no layer are ignored, and layers with no matching element are left as
            ' loaded from the file.
            For Each modLayer As Layer In Me.AllModifiers
                For Each xmlChildEl As Xml.XmlElement In xmlChildren
                    If String.Equals(Layer.GetLayerNameFromXML(xmlChildEl), modLayer.Name) Then
                        modLayer.XMLLoad(xmlChildEl)
                        Exit For
                    End If
                Next
            Next
        End If
    End Sub

    Public ReadOnly Property LayerName As String
        Get
            Return Me.Name
        End Get
    End Property

    ''' <summary>
    ''' The group can be removed and edited but cannot be renamed or moved, so it keeps its fixed
    ''' name and place under its terrain.
    ''' </summary>
    Public Overrides ReadOnly Property CanRemove As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property CanRename As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanMoveToAnotherLevel As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanMoveWithinLevel As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property CanEdit As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property UsesParentSourceFilename As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary>
    ''' Union of every modifier's extent, starting from Nothing; with no modifiers the result is
    ''' Nothing.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As RasMapperLib.Extent
        Get
            Dim ex As RasMapperLib.Extent = Nothing

            For Each lyr As Layer In Me.AllModifiers
                ex = RasMapperLib.Extent.Union(ex, lyr.Extent)
            Next

            Return ex
        End Get
    End Property


    ''' <summary>
    ''' Each modification is stored as a subgroup of this group named after its layer, carrying the
    ''' Type, Subtype and Priority attributes that LoadModificationsFromHDF5 reads.
    ''' </summary>
    Public Const HDFModificationGroup As String = "/Modifications"
    Public Const HDFTypeAttribute As String = "Type"
    Public Const HDFSubTypeAttribute As String = "Subtype"
    Public Const HDFPriorityAttribute As String = "Priority"


    ''' <summary>
    ''' Synchronises the file with the in-memory node list, but only for subgroups already in the
    ''' file. Each subgroup whose name matches a modifier gets that modifier's zero-based index in
    ''' AllModifiers as its Priority, and each subgroup with no match is deleted. For example, with
    ''' nodes A, B, C, subgroup C gets priority 2 and a subgroup D is removed. A modifier that has
    ''' no subgroup yet gets nothing written here.
    ''' </summary>
    Friend Sub WriteModificationsToHDF()
        Using hw As New H5Assist.H5Writer(Me.SourceFilename)
            'Make sure the HDF5 groups are in the latest version
            TerrainLayer.HDFWriteLatestVersion(hw)

            'Now, in the file, check to see if the modification group has content
            'If so, then we can perform necessary clean-up tasks
            If hw.ExistsAsGroup(HDFModificationGroup) Then
                For Each existingGroupName As String In hw.GetGroupNames(HDFModificationGroup)

                    Dim groupIsAlreadyInMemory As Boolean = False
                    ' Counts the modifiers passed before the match, so it ends as the match's
                    ' zero-based position in node order.
                    Dim groupPriority As Integer = 0
                    For Each modlyr As IElevationModificationLayer In Me.AllModifiers
                        If String.Equals(CType(modlyr, Layer).LayerName, existingGroupName) Then
                            'We have a match, so now update the priority
                            Dim attPath As String = HDFModificationGroup & "/" & existingGroupName
                            hw.WriteAttribute(attPath, ElevationModificationGroup.HDFPriorityAttribute, groupPriority)
                            groupIsAlreadyInMemory = True
                            Exit For
                        Else
                            'Update the priority, so we maintain the hierarchy
                            groupPriority += 1
                        End If
                    Next

                    ' No modifier has this name, so the layer was removed from the tree; its
                    ' subgroup is dropped from the file to match.
                    If groupIsAlreadyInMemory = False Then
                        'essentially we deleted this group and need to get rid of the obj from the hdf file as well
                        Dim modGroupPath As String = ElevationModificationGroup.HDFModificationGroup & "/" & existingGroupName
                        hw.Delete(modGroupPath)
                    End If

                Next
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Rebuilds Nodes from the modification subgroups in the file. Nodes is cleared first, so a
    ''' missing file yields an empty group. Layers are only added after the file has been read
    ''' completely, so an exception while reading also leaves the group empty, with the message
    ''' stored in ErrorMessage.
    ''' </summary>
    Public Sub LoadModificationsFromHDF5()
        Try

            Nodes.Clear()

            If Not SourceFileExists Then
                Exit Sub
            End If

            ' Layers are collected here with their priority and only added to Nodes after sorting.
            ' OrderBy is ascending and stable, so priority 0 becomes the first node, and subgroups
            ' with equal priority keep the order GetGroupNames returned.
            Dim mods As New Dictionary(Of Layer, Integer)
            Using hr As New H5Assist.H5Reader(SourceFilename)
                If hr.ExistsAsGroup(HDFModificationGroup) Then

                    For Each sGroup As String In hr.GetGroupNames(HDFModificationGroup)
                        Dim modPath As String = HDFModificationGroup & "/" & sGroup
                        Dim modType As String = hr.TryReadStringAttributeScalar(modPath, HDFTypeAttribute, "")
                        Dim modSubtype As String = hr.TryReadStringAttributeScalar(modPath, HDFSubTypeAttribute, "")
                        Dim modPriority As Integer = 0
                        ' A subgroup without a Priority attribute gets Int32.MaxValue, which sorts
                        ' it after every subgroup that has one.
                        If Not hr.TryReadAttributeScalar(modPath, HDFPriorityAttribute, modPriority) Then
                            modPriority = Int32.MaxValue
                        End If

                        ' The Type attribute picks the layer class; a subgroup with an empty or
                        ' unrecognised type is skipped without error.
                        If modType = "Circle" Then
                            Dim lyr As New EllipseElevationModificationLayer(sGroup)
                            mods.Add(lyr, modPriority)
                        ElseIf modType = "Rectangle" Then
                            Dim lyr As New RectangleElevationModificationLayer(sGroup)
                            mods.Add(lyr, modPriority)
                        ElseIf modType = "Triangle" Then
                            Dim lyr As New TriangleElevationModificationLayer(sGroup)
                            mods.Add(lyr, modPriority)
                        ElseIf modType = "Polygon" Then
                            Dim lyr As New PolygonElevationModificationLayer(sGroup, _terrainLayer)
                            mods.Add(lyr, modPriority)
                        ElseIf modType = "Levee" Then
                            ' Levee subgroups become ground-line layers whose subtype comes from
                            ' the Subtype attribute text. Text that does not parse as the enum
                            ' gives Unknown, which OnStartEditSession later reports to the user.
                            ' Both branches pass TakeHigher as the modification type.
                            Dim parsedSubType As GroundLineModificationLayer.GroundlineSubmodType
                            If [Enum].TryParse(modSubtype, parsedSubType) Then
                                Dim lyr As New GroundLineModificationLayer(sGroup, _terrainLayer, parsedSubType, ElevationModificationType.TakeHigher)
                                mods.Add(lyr, modPriority)
                            Else
                                Dim lyr As New GroundLineModificationLayer(sGroup, _terrainLayer, GroundLineModificationLayer.GroundlineSubmodType.Unknown, ElevationModificationType.TakeHigher)
                                mods.Add(lyr, modPriority)
                            End If
                        ElseIf modType = "Pier" Then
                            Dim lyr As New PierElevationModificationLayer(sGroup)
                            mods.Add(lyr, modPriority)
                        End If
                    Next
                End If
            End Using

            'Sort by priority and add to tree view
            For Each modLayer In mods.OrderBy(Function(a) a.Value)
                Nodes.Add(modLayer.Key)
            Next
        Catch ex As Exception
            ' The error is stored rather than rethrown, so callers get no exception and may see a
            ' group with fewer layers or none.
            Me.ErrorMessage = "Error loading some modification layers: " & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Obtains the default to-disk and from-disk enum converters for ElevationModificationType,
    ''' passing SetValue as the default. It then registers them, together with the returned default,
    ''' with HDF5MemoryDiskMap.
    ''' </summary>
    Public Shared Sub InitializeElevationModTypeSerializer()
        Dim toDisk As Func(Of Object, String) = Nothing
        Dim fromDisk As Func(Of String, Object) = Nothing
        Dim dv As Integer
        Global.Utility.Extensions.DiskNameAttribute.GetDefaultEnumSerializers(Of ElevationModificationType)(toDisk, fromDisk, dv, ElevationModificationType.SetValue)
        HDF5MemoryDiskMap.SetTypeSerializer(Of ElevationModificationType)(toDisk, fromDisk, dv)
    End Sub

    ''' <summary>The group is being edited while any of its modification layers is (a new one starts editing on its own).</summary>
    Public Overrides ReadOnly Property IsEditingData As Boolean
        Get
            Return MyBase.IsEditingData OrElse AllModifiers().Any(Function(m) CType(m, Layer).IsEditingData)
        End Get
    End Property

    ''' <summary>
    ''' Starts the group's own session, then starts editing on each modifier whose FeatureEditor is
    ''' Nothing; modifiers that already have an editor are left alone. Ground-line modifiers that
    ''' began with an Unknown subtype are only flagged here, so the user sees a single notice rather
    ''' than one per layer.
    ''' </summary>
    Public Overrides Sub OnStartEditSession()
        MyBase.OnStartEditSession()
        Dim anyHadUnknownGroundline As Boolean = False
        For Each modLayer As FeatureLayer In AllModifiers()
            If modLayer.FeatureEditor Is Nothing Then
                'if the feature class is null, then the layer has not been populated and needs to be from the main file
                modLayer.StartEditing()

                'If this is a ground liner then check to see if they need to be converted
                If TypeOf (modLayer) Is GroundLineModificationLayer Then
                    Dim glml As GroundLineModificationLayer = CType(modLayer, GroundLineModificationLayer)
                    If glml.HadUnknownSubmodeTypeOnStart Then
                        anyHadUnknownGroundline = True
                    End If
                End If
            End If
        Next
        If anyHadUnknownGroundline Then
            MessageBox.Show(
                "HEC-RAS converted existing line terrain modifications, please double check they are correct.",
                "Line Modifications Converted",
                MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    ''' <summary>
    ''' Stops the group and every modifier with the same save flag, then settles the file. Saving
    ''' writes priorities and deletes removed subgroups only after each modifier has stopped.
    ''' Cancelling rebuilds Nodes from the file: layers whose subgroups are not in the file
    ''' disappear, and layers removed from the tree but still in the file come back.
    ''' </summary>
    Public Overrides Sub StopEditing(save As Boolean)
        MyBase.StopEditing(save)

        For Each mod_lyr As Layer In Me.AllModifiers
            mod_lyr.StopEditing(save)
            mod_lyr.AfterStoppedEditing()
        Next

        If save Then
            Try
                WriteModificationsToHDF()
            Catch ex As Exception
                ' A failed priority write is reported through ErrorMessage after the modifiers
                ' have already stopped editing.
                ErrorMessage = "Error saving some modification layers: " & ex.Message
            End Try
        Else
            Try
                'We need to restore everything and do some rudimentary check to make sure our various user interface widgets (checkmarks, symbols, etc)
                'are restored back to 
                Dim existingLyrs As List(Of IElevationModificationLayer) = AllModifiers.ToList
                LoadModificationsFromHDF5()
                For Each modLyr As IElevationModificationLayer In existingLyrs
                    For Each restoredLayer As IElevationModificationLayer In AllModifiers()
                        If CType(restoredLayer, Layer).LayerName = CType(modLyr, Layer).LayerName Then
                            Dim foundReturnedLayer As Layer = TryCast(restoredLayer, Layer)
                            Dim sourceLayer As Layer = TryCast(modLyr, Layer)
                            foundReturnedLayer.Checked = sourceLayer.Checked
                            foundReturnedLayer.Symbology = sourceLayer.Symbology
                            Exit For
                        End If
                    Next
                Next
            Catch ex As Exception
                ErrorMessage = "Error loading some modification layers: " & ex.Message
            End Try
        End If

    End Sub

    Public Overrides Sub AfterStoppedEditing()
        MyBase.AfterStoppedEditing()
        'Nothing here.
    End Sub

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        'Do Nothing
    End Sub

    ''' <summary>
    ''' Fills the given menu item with Shapes, Lines and Polygons submenus. Every handler follows
    ''' the same order: run the optional caller action, prompt for a name with a default prefix,
    ''' insert the new layer at index 0 so it becomes the top priority and is applied last, expand
    ''' the group, check the layer, start editing and select it in the tree. If the name prompt does
    ''' not succeed, nothing is added.
    ''' </summary>
    Friend Sub LoadModificationContextMenuItems(tsmiAddNewModification As ToolStripMenuItem, Optional customBeforeClickAction As Action = Nothing)
        Dim tsmiCircle As New ToolStripMenuItem("Shapes")
        tsmiCircle.DropDownItems.Add("Circle/Ellipse", Nothing, Sub(ob, ev)
                                                                    If customBeforeClickAction IsNot Nothing Then customBeforeClickAction()
                                                                    Dim sNewName As String = Nothing
                                                                    If TryNamePrompt(Me, "Ellipses", sNewName) Then
                                                                        Dim ellTerrainMod As New EllipseElevationModificationLayer(sNewName)
                                                                        Me.Nodes.Insert(0, ellTerrainMod)
                                                                        Me.Expand()
                                                                        ellTerrainMod.Checked = True
                                                                        ellTerrainMod.StartEditing()
                                                                        SharedData.RasMapper.tvw.SelectedNode = ellTerrainMod
                                                                    End If
                                                                End Sub)
        tsmiCircle.DropDownItems.Add("Rectangle", Nothing, Sub(ob2, ev2)
                                                               If customBeforeClickAction IsNot Nothing Then customBeforeClickAction()
                                                               Dim sNewName As String = Nothing
                                                               If TryNamePrompt(Me, "Rectangles", sNewName) Then
                                                                   Dim rectTerrainMod As New RectangleElevationModificationLayer(sNewName)
                                                                   Me.Nodes.Insert(0, rectTerrainMod)
                                                                   Me.Expand()
                                                                   rectTerrainMod.Checked = True
                                                                   rectTerrainMod.StartEditing()
                                                                   SharedData.RasMapper.tvw.SelectedNode = rectTerrainMod
                                                               End If
                                                           End Sub)
        tsmiCircle.DropDownItems.Add("Triangle", Nothing, Sub(ob2, ev2)
                                                              If customBeforeClickAction IsNot Nothing Then customBeforeClickAction()
                                                              Dim sNewName As String = Nothing
                                                              If TryNamePrompt(Me, "Triangles", sNewName) Then
                                                                  Dim triTerrainMod As New TriangleElevationModificationLayer(sNewName)
                                                                  Me.Nodes.Insert(0, triTerrainMod)
                                                                  Me.Expand()
                                                                  triTerrainMod.Checked = True
                                                                  triTerrainMod.StartEditing()
                                                                  SharedData.RasMapper.tvw.SelectedNode = triTerrainMod
                                                              End If
                                                          End Sub)
        tsmiCircle.DropDownItems.Add("Elongated Pier", Nothing, Sub(ob2, ev2)
                                                                    If customBeforeClickAction IsNot Nothing Then customBeforeClickAction()
                                                                    Dim sNewName As String = Nothing
                                                                    ' Unlike the other handlers, the pier handler also
                                                                    ' requires a non-empty name from the prompt.
                                                                    If TryNamePrompt(Me, "Piers", sNewName) AndAlso Not String.IsNullOrEmpty(sNewName) Then
                                                                        Dim pier As New PierElevationModificationLayer(sNewName)
                                                                        Me.Nodes.Insert(0, pier)
                                                                        Me.Expand()
                                                                        pier.Checked = True
                                                                        pier.StartEditing()
                                                                        SharedData.RasMapper.tvw.SelectedNode = pier
                                                                    End If
                                                                End Sub)

        Dim tsmiLines As New ToolStripMenuItem("Lines")
        ' High ground and channel share one layer class and differ in subtype and rule: high
        ' ground keeps the higher of the terrain and line elevations, and a channel keeps the
        ' lower.
        tsmiLines.DropDownItems.Add("High Ground", Nothing, Sub(ob2, ev2)
                                                                If customBeforeClickAction IsNot Nothing Then customBeforeClickAction()
                                                                Dim sNewName As String = Nothing
                                                                If TryNamePrompt(Me, "HighGround", sNewName) Then
                                                                    Dim ground_lyr As New GroundLineModificationLayer(sNewName,
                                                                                                                    Me._terrainLayer,
                                                                                                                    GroundLineModificationLayer.GroundlineSubmodType.Levee,
                                                                                                                    ElevationModificationType.TakeHigher)
                                                                    Me.Nodes.Insert(0, ground_lyr)
                                                                    Me.Expand()
                                                                    ground_lyr.Checked = True
                                                                    ground_lyr.StartEditing()
                                                                    SharedData.RasMapper.tvw.SelectedNode = ground_lyr
                                                                End If
                                                            End Sub)
        tsmiLines.DropDownItems.Add("Channel", Nothing, Sub(ob2, ev2)
                                                            If customBeforeClickAction IsNot Nothing Then customBeforeClickAction()
                                                            Dim sNewName As String = Nothing
                                                            If TryNamePrompt(Me, "Channels", sNewName) Then
                                                                Dim ground_lyr As New GroundLineModificationLayer(sNewName,
                                                                                                                Me._terrainLayer,
                                                                                                                GroundLineModificationLayer.GroundlineSubmodType.Channel,
                                                                                                                ElevationModificationType.TakeLower)
                                                                Me.Nodes.Insert(0, ground_lyr)
                                                                Me.Expand()
                                                                ground_lyr.Checked = True
                                                                ground_lyr.StartEditing()
                                                                SharedData.RasMapper.tvw.SelectedNode = ground_lyr
                                                            End If
                                                        End Sub)

        Dim tsmiPolygons As New ToolStripMenuItem("Polygons")
        tsmiPolygons.DropDownItems.Add("Multipoint", Nothing, Sub(ob2, ev2)
                                                                  If customBeforeClickAction IsNot Nothing Then customBeforeClickAction()
                                                                  Dim sNewName As String = Nothing
                                                                  If TryNamePrompt(Me, "Polygons", sNewName) Then
                                                                      Dim poly_lyr As New PolygonElevationModificationLayer(sNewName, Me._terrainLayer)
                                                                      Me.Nodes.Insert(0, poly_lyr)
                                                                      Me.Expand()
                                                                      poly_lyr.Checked = True
                                                                      poly_lyr.StartEditing()
                                                                      SharedData.RasMapper.tvw.SelectedNode = poly_lyr
                                                                  End If
                                                              End Sub)
        tsmiPolygons.DropDownItems.Add("Rectangle", Nothing, Sub(ob2, ev2)
                                                                 If customBeforeClickAction IsNot Nothing Then customBeforeClickAction()
                                                                 Dim sNewName As String = Nothing
                                                                 If TryNamePrompt(Me, "ElevRectangles", sNewName) Then
                                                                     Dim poly_lyr As New PolygonElevationModificationLayer(sNewName, Me._terrainLayer)
                                                                     Me.Nodes.Insert(0, poly_lyr)
                                                                     Me.Expand()
                                                                     poly_lyr.Checked = True
                                                                     ' Set before StartEditing, so the flag is already in
                                                                     ' place when the session begins.
                                                                     poly_lyr.InsertAsRectangle = True
                                                                     poly_lyr.StartEditing()
                                                                     SharedData.RasMapper.tvw.SelectedNode = poly_lyr
                                                                 End If
                                                             End Sub)
        ' Creates an empty polygon layer and then calls AutoFillPolygons with the owning terrain;
        ' the fill runs only after the layer is in the tree, editing and selected.
        tsmiPolygons.DropDownItems.Add("Auto Fill No Data Regions", Nothing, Sub(ob2, ev2)
                                                                                 If customBeforeClickAction IsNot Nothing Then customBeforeClickAction()
                                                                                 Dim sNewName As String = Nothing
                                                                                 If TryNamePrompt(Me, "FilledNoData", sNewName) Then
                                                                                     Dim poly_lyr As New PolygonElevationModificationLayer(sNewName, Me._terrainLayer)
                                                                                     Me.Nodes.Insert(0, poly_lyr)
                                                                                     Me.Expand()
                                                                                     poly_lyr.Checked = True
                                                                                     poly_lyr.StartEditing()
                                                                                     SharedData.RasMapper.tvw.SelectedNode = poly_lyr
                                                                                     'Once the layer is created and selected start the process to fill in no data regions
                                                                                     poly_lyr.AutoFillPolygons(Me._terrainLayer)
                                                                                 End If
                                                                             End Sub)

        tsmiAddNewModification.DropDownItems.Add(tsmiCircle)
        tsmiAddNewModification.DropDownItems.Add(tsmiLines)
        tsmiAddNewModification.DropDownItems.Add(tsmiPolygons)
    End Sub

    ''' <summary>
    ''' Lets the user pick another terrain and copies every modifier of this group into that
    ''' terrain's Modifications group. The owning terrain, matched by name, is excluded from the
    ''' choices. The dialog's selected index maps straight into alllayers because terrainNames is
    ''' built from that list in the same order.
    ''' </summary>
    Protected Sub CopyModificationsToClick()
        'Implement menu option for copying modifications to another terrain
        Dim alllayers As List(Of TerrainLayer) = SharedData.RasMapper.TerrainsGroup.FindAllTerrains()
        ' Scans from the end and stops at the first name match, so only one terrain with the
        ' owner's name is removed.
        For I As Integer = alllayers.Count - 1 To 0 Step -1
            If alllayers(I).Name = Me._terrainLayer.Name Then
                alllayers.Remove(alllayers(I))
                Exit For
            End If
        Next
        Dim terrainNames As New List(Of String)
        For Each terrain As TerrainLayer In alllayers
            terrainNames.Add(terrain.Name)
        Next
        Using frm As New SelectFromDropdown(Of String)(terrainNames, 0)
        frm.SetTitle("Select Recipient Terrain")
        frm.ShowDialog()
        If frm.Success Then
            Dim tlayer As TerrainLayer = alllayers(frm.SelectedIndex)
            ' A recipient with no modifiers may not show its Modifications group yet, so the group
            ' is inserted at the top of that terrain's nodes; CopyModificationsFrom would
            ' otherwise append it at the end.
            If tlayer.Modifications.AllModifiers.Count = 0 AndAlso Not tlayer.Nodes.Contains(tlayer.Modifications) Then
                tlayer.Nodes.Insert(0, tlayer.Modifications)
            End If
            tlayer.Modifications.CopyModificationsFrom({Me})
            ' Editing is started on the recipient's group so the copied layers go through its save
            ' or cancel path in StopEditing.
            tlayer.Modifications.StartEditing()
        End If
        End Using
    End Sub

    ''' <inheritdoc/>
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        ' The new items go just below the last Edit Layer or Stop Editing entry of the base menu.
        ' If neither entry is present, ind stays -1 and becomes 0, putting the items at the top.
        ' Add Modification comes first and Copy Modifications To follows it.
        MyBase.LoadContextMenuItems(sender, e)
        Dim cms As ContextMenuStrip = Me.ContextMenuStrip
        Dim ind As Integer = -1

        For I As Integer = 0 To cms.Items.Count - 1
            If cms.Items(I).Text = "Edit Layer" OrElse cms.Items(I).Text = "Stop Editing" Then
                ind = I
            End If
        Next
        ind += 1 'insert below either edit or stop editing.

        Dim tsmiAddNewModification As ToolStripMenuItem = New ToolStripMenuItem("Add Modification", My.Resources.dozer_16)
        cms.Items.Insert(ind, tsmiAddNewModification)
        LoadModificationContextMenuItems(tsmiAddNewModification)

        ind += 1
        'copy modifications to another terrain
        Dim tsmiCopyToTerrain As New ToolStripMenuItem("Copy Modifications To...", My.Resources.clone_16, Sub(ob, ev)
                                                                                                              CopyModificationsToClick()
                                                                                                          End Sub)
        cms.Items.Insert(ind, tsmiCopyToTerrain)
        ind += 1
    End Sub

    ''' <summary>
    ''' HDF5 uses / as its path separator, so replacing it and \ with _ keeps a name a single path
    ''' component; for example, "A/B\C" becomes "A_B_C".
    ''' </summary>
    Public Shared Function SanitizeHDFDatasetName(name As String) As String
        'Remove backslash and forward slash
        Return name.Replace("\"c, "_"c).Replace("/"c, "_"c)
    End Function

    ''' <summary>
    ''' If returning true, lyr is in a state where modificaiton priority can be changed
    ''' </summary>
    Public Shared Function EnsureCanEditPriority(lyr As Layer) As Boolean
        ' Yes starts editing on the layer and returns True; No and Cancel both return False and
        ' leave editing off.
        If lyr.IsEditingData Then
            Return True
        Else
            If MessageBox.Show("To change elevation modification priority, you must be in edit mode. Start Editing?", "Start Editing?", MessageBoxButtons.YesNoCancel) = Windows.Forms.DialogResult.Yes Then
                lyr.StartEditing()
                Return True
            Else
                Return False
            End If
        End If
    End Function


    ''' <summary>
    ''' Calls FeatureTable on the group and on each modifier; the returned tables are discarded, and
    ''' the group's own call returns Nothing.
    ''' </summary>
    Public Sub ForceLoad()
        Me.FeatureTable()
        For Each mod_lyr In Me.AllModifiers
            mod_lyr.FeatureTable()
        Next
    End Sub

    ''' <summary>
    ''' Applies modifiers from bottom to top. AllModifiers is in node order, so Reverse makes the
    ''' first node (priority 0) apply last, to values the others have already changed. For example,
    ''' nodes A, B, C are applied as C, B, A.
    ''' </summary>
    Public Sub ObstructRaster(raster As RasterM, values() As Single) Implements IElevationModificationLayer.ObstructRaster
        For Each modlayer As IElevationModificationLayer In AllModifiers().Reverse
            modlayer.ObstructRaster(raster, values)
        Next
    End Sub

    ''' <summary>
    ''' Same bottom-to-top order as ObstructRaster, passing the same polylines and profiles to each
    ''' modifier in turn.
    ''' </summary>
    Public Sub ObstructProfiles(polylines As IList(Of Polyline), profiles As IList(Of Profile)) Implements IElevationModificationLayer.ObstructProfiles
        For Each modlayer As IElevationModificationLayer In AllModifiers().Reverse
            modlayer.ObstructProfiles(polylines, profiles)
        Next
    End Sub

    ''' <summary>
    ''' Same order again for point values; the spatial index is passed through unchanged to each
    ''' modifier.
    ''' </summary>
    Public Sub ObstructPoints(points As IPoints, valuesPerPoint() As Single, pointSpIdx As SpatialIndex(Of Integer)) Implements IElevationModificationLayer.ObstructPoints
        For Each modlayer As IElevationModificationLayer In AllModifiers().Reverse
            modlayer.ObstructPoints(points, valuesPerPoint, pointSpIdx)
        Next
    End Sub

    ''' <summary>
    ''' Combines one terrain value with one modification value, where -9999 on either side counts as
    ''' no data. If the terrain has no data, the modification value is used whatever the type; a
    ''' no-data modification leaves the terrain value untouched. Otherwise, with terrain 100 and
    ''' modification 5, SetValue gives 5, AddValue 105, TakeHigher 100 and TakeLower 5. Any other
    ''' type throws NotImplementedException.
    ''' </summary>
    Public Overloads Shared Function GetReplacementValue(origValue As Single, modType As ElevationModificationType, modValue As Single) As Single
        'Implement the different modification types here.
        If origValue = -9999 Then
            Return modValue
        ElseIf modValue = -9999 Then
            Return origValue
        End If

        If modType = ElevationModificationType.SetValue Then
            Return modValue
        ElseIf modType = ElevationModificationType.AddValue Then
            Return origValue + modValue
        ElseIf modType = ElevationModificationType.TakeHigher Then
            If modValue > origValue Then
                Return modValue
            Else
                Return origValue
            End If
        ElseIf modType = ElevationModificationType.TakeLower Then
            If modValue < origValue Then
                Return modValue
            Else
                Return origValue
            End If
        Else
            Throw New NotImplementedException
        End If

    End Function

    ''' <summary>
    ''' Given an existing profile, replaces a portion of the profile (i.e., terrain) with with a flat area based on
    ''' if the terrain modification is at a higher elevation. Modification is made in place.
    ''' </summary>
    Public Overloads Shared Sub ReplaceProfileSubsection(ByRef pf As Profile, pfLength As Single, startStation As Single, endStation As Single, modType As ElevationModificationType, modValue As Single)
        'Swap values if necessary
        If startStation > endStation Then
            ' Stations are normalised so start is the smaller; for example, start 40 and end 10
            ' become 10 to 40.
            Dim t As Single = startStation
            startStation = endStation
            endStation = t
        End If

        If startStation = endStation Then
            'Nothing to do if zero length
            Exit Sub
        End If

        ' The flat section is a two-point profile at modValue from start to end, handed to the
        ' profile overload, which can also reassign pf through ByRef.
        Dim flatProf As New Profile
        flatProf.Add(New Point2D(startStation, modValue))
        flatProf.Add(New Point2D(endStation, modValue))

        ReplaceProfileSubsection(pf, pfLength, startStation, endStation, modType, flatProf)
    End Sub

    ''' <summary>
    ''' Given an existing profile, replaces a portion of the profile (i.e., terrain) with with a subsection profile
    ''' based on the terrain modification. Modification is made in place.
    ''' </summary>
    Public Overloads Shared Sub ReplaceProfileSubsection(ByRef pf As Profile, pfLength As Single, startStation As Single, endStation As Single, modType As ElevationModificationType, subsectionProfile As Profile)

        If subsectionProfile Is Nothing Then
            Exit Sub
        End If

        Dim bufferVal As Single = pfLength / 1000

        'Swap values if necessary
        If startStation > endStation Then
            Dim t As Single = startStation
            startStation = endStation
            endStation = t
        End If

        If startStation = endStation Then
            'Nothing to do if zero length
            Exit Sub
        End If

        'Make sure subsection profile is ordered by station
        subsectionProfile.SortByStation()
        'Get points between the start and end stations, inclusive.
        Dim ss As New Profile
        ' The subsection is clipped to the span: first its elevation interpolated by Query at
        ' startStation, then every subsection point strictly inside the span, then its elevation
        ' at endStation. Sorting first makes the interior points come out in station order.
        ss.Add(New Point2D(startStation, subsectionProfile.Query(startStation)))
        For I As Int32 = 0 To subsectionProfile.Count - 1
            If subsectionProfile(I).X > startStation AndAlso subsectionProfile(I).X < endStation Then
                ' Once the last point added lies within 0.01 of endStation, later interior points
                ' are skipped, so no near-duplicate precedes the closing endStation point. For
                ' example, with endStation 50, a point at 49.995 is kept and any point after it is
                ' dropped.
                If Math.Abs(ss(ss.Count - 1).X - endStation) > 0.01 Then
                    ss.Add(subsectionProfile(I))
                End If
            End If
        Next
        ss.Add(New Point2D(endStation, subsectionProfile.Query(endStation)))

        ' SetValue on an empty profile simply takes the clipped subsection. Otherwise the existing
        ' profile goes through InjectPointsBetweenStations (the flag is True only on this branch),
        ' the subsection points are appended and everything is resorted by station. AddValue,
        ' TakeHigher and TakeLower use the profile's merge methods, whose result is assigned back
        ' through ByRef; unknown types throw.
        If modType = ElevationModificationType.SetValue Then
            If pf.Count = 0 Then
                pf = ss
            Else
                pf.InjectPointsBetweenStations(startStation, endStation, True)
                pf.AddRange(ss)
                pf.SortByStation()
            End If
        ElseIf modType = ElevationModificationType.AddValue Then
            pf = pf.MergeAdd(ss)
        ElseIf modType = ElevationModificationType.TakeHigher Then
            pf.InjectPointsBetweenStations(startStation, endStation, False)
            pf = pf.MergeTakeHigher(ss)
        ElseIf modType = ElevationModificationType.TakeLower Then
            pf.InjectPointsBetweenStations(startStation, endStation, False)
            pf = pf.MergeTakeLower(ss)
        Else
            Throw New NotImplementedException
        End If
    End Sub

    ''' <summary>
    ''' Copies each given modifier into this group as a new layer of the same class, with its
    ''' features and attributes, and makes sure the group itself sits under the owning terrain. The
    ''' list is walked from the end and each copy is inserted at index 0, so the copies keep their
    ''' source order above the existing modifiers. For example, sources A, B, C are inserted as C,
    ''' B, A and end up as A, B, C at the top.
    ''' </summary>
    Public Sub CopyModificationsFrom(modificationLayers As IList(Of IElevationModificationLayer))

        If Not _terrainLayer.Nodes.Contains(Me) Then
            _terrainLayer.Nodes.Add(Me)
        End If

        For I As Integer = modificationLayers.Count - 1 To 0 Step -1
            Dim modLyr As IElevationModificationLayer = modificationLayers(I)
            ' A group in the list is expanded into its child modification layers and copied
            ' recursively, so its layers land at the top in their own order at that point in the
            ' walk.
            If TypeOf modLyr Is ElevationModificationGroup Then
                'Expand any modification groups into their layers
                Dim mg As ElevationModificationGroup = modLyr
                Dim lyrs As New List(Of IElevationModificationLayer)
                For Each nd As Object In mg.Nodes
                    If TypeOf (nd) Is IElevationModificationLayer Then
                        lyrs.Add(nd)
                    End If
                Next
                CopyModificationsFrom(lyrs)
            Else
                Dim copiedLayer As FeatureLayer
                ' Polygon and ground-line copies also carry over their ControlPoints features and
                ' are built against this group's terrain; ground lines keep their source subtype
                ' and modification type.
                If TypeOf modLyr Is PolygonElevationModificationLayer Then
                    'This one is a little bit more involved, since we need to copy the layer without adding to the treeview.
                    copiedLayer = New PolygonElevationModificationLayer(CType(modLyr, Layer).LayerName, Me._terrainLayer)
                    copiedLayer.CopyFeaturesAndAttributes(modLyr)
                    CType(copiedLayer, PolygonElevationModificationLayer).ControlPoints.CopyFeaturesAndAttributes(CType(modLyr, PolygonElevationModificationLayer).ControlPoints)
                ElseIf TypeOf modLyr Is GroundLineModificationLayer Then
                    'This one is a little bit more involved, since we need to copy the layer without adding to the treeview.
                    Dim glml As GroundLineModificationLayer = CType(modLyr, GroundLineModificationLayer)
                    copiedLayer = New GroundLineModificationLayer(CType(modLyr, Layer).LayerName, Me._terrainLayer, glml.SubmodType, glml.DefaultModificationType)
                    copiedLayer.CopyFeaturesAndAttributes(glml)
                    CType(copiedLayer, GroundLineModificationLayer).ControlPoints.CopyFeaturesAndAttributes(CType(modLyr, GroundLineModificationLayer).ControlPoints)
                ElseIf TypeOf (modLyr) Is EllipseElevationModificationLayer Then
                    copiedLayer = New EllipseElevationModificationLayer(CType(modLyr, Layer).LayerName)
                    copiedLayer.CopyFeaturesAndAttributes(modLyr)
                ElseIf TypeOf (modLyr) Is RectangleElevationModificationLayer Then
                    copiedLayer = New RectangleElevationModificationLayer(CType(modLyr, Layer).LayerName)
                    copiedLayer.CopyFeaturesAndAttributes(modLyr)
                ElseIf TypeOf (modLyr) Is PierElevationModificationLayer Then
                    copiedLayer = New PierElevationModificationLayer(CType(modLyr, Layer).LayerName)
                    copiedLayer.CopyFeaturesAndAttributes(modLyr)
                ElseIf TypeOf (modLyr) Is TriangleElevationModificationLayer Then
                    copiedLayer = New TriangleElevationModificationLayer(CType(modLyr, Layer).LayerName)
                    copiedLayer.CopyFeaturesAndAttributes(modLyr)
                Else
                    ' A modifier of any other class throws, after any copies made earlier in the
                    ' walk have already been inserted.
                    Throw New NotImplementedException
                End If

                'Insert into the top so that everything else gets shoved down.
                Me.Nodes.Insert(0, copiedLayer)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Modification groups have no attribute table
    ''' </summary>
    Public Overloads Function FeatureTable() As System.Data.DataTable Implements IFeatureLayer.FeatureTable
        Return Nothing
    End Function

    ''' <summary>
    ''' Yields Nodes in order, so the first item is the top node with priority 0; every node is
    ''' taken as a modification layer.
    ''' </summary>
    Public Iterator Function AllModifiers() As IEnumerable(Of IElevationModificationLayer)
        For Each lyr As IElevationModificationLayer In Me.Nodes
            Yield lyr
        Next
    End Function

    ''' <summary>
    ''' Like AllModifiers, but lazily filtered to ellipse layers, still in node order.
    ''' </summary>
    Public Iterator Function CircleModifiers() As IEnumerable(Of EllipseElevationModificationLayer)
        For Each lyr In Me.Nodes
            If TypeOf lyr Is EllipseElevationModificationLayer Then
                Dim lyr_tr As EllipseElevationModificationLayer = lyr
                Yield lyr_tr
            End If
        Next
    End Function

    ''' <summary>
    ''' Only polygon layers, including those created from the Polygons submenu's Rectangle and Auto
    ''' Fill No Data Regions items.
    ''' </summary>
    Public Iterator Function PolygonModifiers() As IEnumerable(Of PolygonElevationModificationLayer)
        For Each lyr In Me.Nodes
            If TypeOf lyr Is PolygonElevationModificationLayer Then
                Dim lyr_tr As PolygonElevationModificationLayer = lyr
                Yield lyr_tr
            End If
        Next
    End Function

    ''' <summary>
    ''' Only RectangleElevationModificationLayer nodes; polygons drawn with the Polygons submenu's
    ''' Rectangle item appear in PolygonModifiers instead.
    ''' </summary>
    Public Iterator Function RectangleModifiers() As IEnumerable(Of RectangleElevationModificationLayer)
        For Each lyr In Me.Nodes
            If TypeOf lyr Is RectangleElevationModificationLayer Then
                Dim lyr_tr As RectangleElevationModificationLayer = lyr
                Yield lyr_tr
            End If
        Next
    End Function

End Class
