' Manages how a RAS geometry layer draws its children, maps rasters, points and cut lines onto the
' geometry, builds its context menu, runs edit sessions, and keeps its terrain and land cover
' associations. MapPixels keeps one cached RASGeometryMapPoints for rasters, while the point and
' line overloads build a new one on each call. The XY filter tolerance and nominal length are
' computed lazily and cached in fields. Stopping an edit saves or discards the feature layers and
' then sends one XML update to the VB6 updater. The Terrain getter resolves and caches the terrain
' layer, and only SetTerrain writes the association back to the file.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports System.Xml
Imports H5Assist
Imports RasMapperLib.EditLayers
Imports RasMapperLib.Utility

'RASGeometry is a class that holds all data and related information for a ras geometry.
Partial Public Class RASGeometry
    Inherits Layer


    ''' <summary>
    ''' Draws child layers in two passes. For each type in RenderRank, the first layer of exactly
    ''' that type is kept if it is checked all the way up. That list is then reversed and drawn
    ''' after every other checked child, so it lands on top. For example, if RenderRank is {A, B, C}
    ''' and all three are present, the list becomes {C, B, A}, and A is drawn last and appears
    ''' topmost. Each layer's exceptions are swallowed, so one failing layer does not stop the rest.
    ''' The function always returns True.
    ''' </summary>
    Public Overrides Function PlotChildrenOverride(plot As Plot, g As Graphics) As Boolean
        ' sort all the subordinate layers according to the RenderRank
        Dim selected As New List(Of Layer)

        For Each checkType In RenderRank
            ' The match uses exact GetType equality, so a subclass of a ranked type does not
            ' match, and only the first layer of each type is considered.
            Dim lyr = Layers.FirstOrDefault(Function(ly) ly.GetType() = checkType)
            If lyr IsNot Nothing Then
                If lyr.CheckedAllTheWayUp Then selected.Add(lyr)
            End If
        Next

        ' the selected list has all the special layers to be rendered last, in reverse order
        selected.Reverse()

        ' now flatten the children of this geometry layer
        Dim allchildren = FlattenCheckedChildrenDFS()

        ' correct the order to be altered only by "DrawOnTop" which is not implemented and not necessary for now
        allchildren.Reverse()

        ' The layer currently open in the editor is skipped in both passes, as are the ranked
        ' layers, which are drawn in the second loop.
        For i = 0 To allchildren.Count - 1
            Dim lyr = allchildren(i)
            ' only render lyr if it is not in the selected list (which will be rendered later), and not currently being edited
            If Not (selected.Contains(lyr)) AndAlso Not (lyr Is SharedData.RasMapper?.Editor?.ActiveLayer) AndAlso TypeOf lyr Is Layer Then
                Try
                    lyr.PlotLayer(plot, g)
                Catch ex As Exception
                    ' when lyr was being edited is removed during the loop, this can throw
                End Try
            End If
        Next

        ' This second pass runs after every other child has been drawn, so these layers paint over
        ' the rest in the reversed RenderRank order.
        For i = 0 To selected.Count - 1
            Dim lyr = selected(i)
            Try
                lyr.PlotLayer(plot, g)
            Catch ex As Exception
            End Try
        Next
        Return True
    End Function


    ''' <summary>
    ''' Picks the message according to whether results are attached. With results, the same text is
    ''' also copied onto the Results object so that it reports the error too.
    ''' </summary>
    Private Sub PropagateFileNotFoundErr()
        Me.ErrorMessage = "File '" & IO.Path.GetFileName(Me.SourceFilename) & "' not found."
        If Me.Results Is Nothing Then
            Me.ErrorMessage = "Geometry file '" & IO.Path.GetFileName(Me.SourceFilename) & "' not found. Please recompute your geometry."
        Else
            Me.ErrorMessage = "Results file '" & IO.Path.GetFileName(Me.SourceFilename) & "' not found. Please recompute your results."
            Me.Results.ErrorMessage = Me.ErrorMessage
        End If
    End Sub


    ''' <summary>
    ''' Returns True when the raster overlaps the extent of the storage area, the 2D flow area or
    ''' the XS interpolation surface layer. OrElse stops at the first overlap found.
    ''' </summary>
    Public Overloads Function Overlaps(raster As RasterM) As Boolean

        If raster.Overlaps(Me._StorageArea.Extent) OrElse
            raster.Overlaps(Me._D2FlowArea.Extent) OrElse
            raster.Overlaps(Me._XSInterpolationSurface.Extent) Then
            Overlaps = True
        Else
            Overlaps = False
        End If
    End Function

    ''' <summary>
    ''' Drops the cached map so that the next MapPixels(raster) call rebuilds it from scratch.
    ''' </summary>
    Public Sub ClearMapPixels()
        _mapPixels = Nothing
    End Sub

    ''' <summary>
    ''' Creates the cached map on first use and recomputes it only when the raster differs by
    ''' EqualRasterM. Calling this twice with the same raster runs ComputeForRaster once, and both
    ''' callers get the same shared object.
    ''' </summary>
    Public Function MapPixels(raster As RasterM) As RASGeometryMapPoints
        If _mapPixels Is Nothing Then _mapPixels = New RASGeometryMapPoints(Me)
        If _mapPixels.Raster Is Nothing OrElse Not _mapPixels.Raster.EqualRasterM(raster) Then
            _mapPixels.ComputeForRaster(raster)
        End If
        Return _mapPixels
    End Function

    ''' <summary>
    ''' The result is not stored in _mapPixels, so mapping arbitrary points never replaces the
    ''' raster cache that the other overload relies on.
    ''' </summary>
    Public Function MapPixels(pms As IPoints) As RASGeometryMapPoints
        'Make a new map points and DON'T assign it to mapPixels, this is for a custom geometry map.
        Dim mp = New RASGeometryMapPoints(Me)
        mp.ComputeForPoints(pms, True, Nothing)
        Return mp
    End Function

    ''' <summary>
    ''' Maps along a polyline into a fresh, uncached object. The intersections list is passed ByRef
    ''' so that ComputeForLine can fill or replace it. A NaN maxSegmentLen is passed through
    ''' unchanged for ComputeForLine to interpret.
    ''' </summary>
    Public Function MapPixels(cutLine As Polyline, ByRef intersections As List(Of PointOnPolyline), Optional maxSegmentLen As Double = Double.NaN) As RASGeometryMapPoints
        'Map from a current polyline.
        Dim mp = New RASGeometryMapPoints(Me)
        mp.ComputeForLine(cutLine, intersections, maxSegmentLen)
        Return mp
    End Function

    ''' <summary>
    ''' Same as the plain line overload, but hands ComputeForLine a specific terrain layer to sample
    ''' instead of leaving that choice to it.
    ''' </summary>
    Public Function MapPixels(cutLine As Polyline, cutTerrain As TerrainLayer, ByRef intersections As List(Of PointOnPolyline), Optional maxSegmentLen As Double = Double.NaN) As RASGeometryMapPoints
        'Map from a current polyline.
        Dim mp = New RASGeometryMapPoints(Me)
        mp.ComputeForLine(cutLine, cutTerrain, intersections, maxSegmentLen)
        Return mp
    End Function

    ''' <summary>
    ''' Adds caller-supplied points along the line and passes a fixed 1/100 as the last argument,
    ''' which ComputeForLine defines.
    ''' </summary>
    Public Function MapPixels(cutLine As Polyline, extraPoints As List(Of PointOnPolyline), ByRef intersections As List(Of PointOnPolyline), Optional maxSegmentLen As Double = Double.NaN) As RASGeometryMapPoints
        'Map from a current polyline.
        Dim mp = New RASGeometryMapPoints(Me)
        mp.ComputeForLine(cutLine, extraPoints, intersections, maxSegmentLen, 1 / 100)
        Return mp
    End Function

#Region "FileOperations"
    ''' <summary>
    ''' Tests whether the HDF file can be opened by H5Writer and disposes the writer at once. Any
    ''' exception, such as a lock held by another process, yields False, so the property never
    ''' throws.
    ''' </summary>
    Public ReadOnly Property HDFFileIsFree() As Boolean
        Get
            'See if the geometry can be opened for writing, meaning it is 
            ' not being written to by another process. (needed for updater)
            Try
                Using Writer As New H5Writer(Me.SourceFilename, True, False)
                End Using
                HDFFileIsFree = True
            Catch ex As Exception
                HDFFileIsFree = False
            End Try
        End Get
    End Property

#End Region
#Region "Geometry Parameters"
    Public ReadOnly Property SIUnits() As Boolean
        Get
            SIUnits = _SIUnits
        End Get
    End Property

    ''' <summary>
    ''' Returns the cached nominal length, computing it from the nominal extent's DeltaXY only while
    ''' it is still NaN. If NominalExtent returns Nothing, the field stays NaN and the computation
    ''' is tried again on the next call.
    ''' </summary>
    Private Function NominalLength() As Double
        'Get the feature table for one of the XS layers so that the nominal length and river structure is populated
        '(Without this, nominal length will be NaN momentarily after loading a geometry that already has a filter tolerance computed.)
        Me.XS.FeatureTable()
        Me.River.FeatureTable()
        Me.StorageArea.FeatureTable()
        Me.D2FlowArea.FeatureTable()

        If Double.IsNaN(_nominalLength) Then
            Dim nomRect = Me.NominalExtent
            If nomRect IsNot Nothing AndAlso True Then
                _nominalLength = nomRect.DeltaXY()
            End If
        End If
        NominalLength = _nominalLength
    End Function

    ''' <summary>
    ''' The polygons of the geometry's regions (2D flow area perimeters and storage areas), used to
    ''' keep only the web products that touch them. Nothing when the geometry has neither, so the
    ''' geometry's extent alone applies.
    ''' </summary>
    Public Function GetGeometryRegionPolygons() As List(Of Polygon)
        Dim polygons As New List(Of Polygon)
        ' Flow area perimeters come first and storage areas after, so callers see the polygons in
        ' that order.
        polygons.AddRange(Me.D2FlowArea.FeaturesOfType(Of Polygon)())
        polygons.AddRange(Me.StorageArea.FeaturesOfType(Of Polygon)())
        Return If(polygons.Count = 0, Nothing, polygons)
    End Function

    ''' <summary>
    ''' Unions the extents of six sublayers: XS, rivers, storage areas, 2D flow areas, mesh
    ''' perimeters and mesh points. SharedData.UnionAll decides how empty extents among them are
    ''' combined.
    ''' </summary>
    Public Function NominalExtent() As Extent
        'Get a Nominal extent for geometry, this may change in the future.
        Dim ExtentList As New List(Of IExtent)
        ExtentList.Add(Me.XS.Extent)
        ExtentList.Add(Me.River.Extent)
        ExtentList.Add(Me.StorageArea.Extent)
        ExtentList.Add(Me.D2FlowArea.Extent)
        ExtentList.Add(Me.MeshPerimeters.Extent)
        ExtentList.Add(Me.MeshPoints.Extent)
        Return SharedData.UnionAll(ExtentList)
    End Function


    ''' <summary>
    ''' Caps the tolerance at 0.03 for SI units and 0.1 otherwise, and otherwise uses one
    ''' ten-thousandth of the nominal length. For example, SI with a nominal length of 200 gives
    ''' min(0.03, 0.02) = 0.02, while US units with 50,000 give min(0.1, 5) = 0.1. A NaN or zero
    ''' length falls back to the cap. The value is cached, so a later change in SIUnits only takes
    ''' effect if _filterToleranceXY is reset to NaN.
    ''' </summary>
    Public ReadOnly Property FilterToleranceXY() As Double
        Get
            Dim absoluteMaximum As Double
            If Me.SIUnits = True Then
                absoluteMaximum = 3 / 100
            Else
                absoluteMaximum = 1 / 10
            End If
            If Double.IsNaN(_filterToleranceXY) Then
                Dim nominalLen As Double = NominalLength()
                If Double.IsNaN(nominalLen) OrElse nominalLen = 0 Then
                    _filterToleranceXY = absoluteMaximum
                Else
                    _filterToleranceXY = System.Math.Min(absoluteMaximum, nominalLen * 0.0001)
                End If
            End If
            Return _filterToleranceXY

        End Get

    End Property

    ''' <summary>
    ''' A fixed vertical tolerance of 0.003 for SI units or 0.01 otherwise. It is recomputed on
    ''' every read.
    ''' </summary>
    Public ReadOnly Property FilterToleranceZ() As Double
        Get
            If Me.SIUnits = True Then
                Return 3 / 1000
            Else
                Return 1 / 100
            End If
        End Get

    End Property

    ''' <summary>
    ''' Shares the XY tolerance, so it also inherits that value's caching and its cap of 0.03 or
    ''' 0.1.
    ''' </summary>
    Public ReadOnly Property FilterToleranceTIN() As Double
        Get
            'changed to use FilterToleranceXY rather than an absolute constant.
            Return FilterToleranceXY
        End Get
    End Property

    Public Overrides ReadOnly Property BaseGroupType() As Type
        Get
            Return GetType(GeometriesGroup)
        End Get
    End Property

    Public Overrides ReadOnly Property AllowMoveToAnotherLevel() As Boolean
        Get
            Return _AllowMoveToAnotherLevel
        End Get
    End Property

    Public Overrides ReadOnly Property AllowNameToChange() As Boolean
        Get
            Return _AllowNameToChange
        End Get
    End Property

    ''' <summary>
    ''' A geometry shown as part of a result file cannot be removed from the tree.
    ''' </summary>
    Public Overrides ReadOnly Property AllowRemove As Boolean
        Get
            Return Not IsResultFile
        End Get
    End Property

    ''' <summary>
    ''' Returns the same caps that FilterToleranceXY uses. It is shared, so a default can be had
    ''' without a geometry instance.
    ''' </summary>
    Public Shared Function DefaultFilterToleranceTIN(SIUnits As Boolean) As Double
        If SIUnits = True Then
            Return 3 / 100
        Else
            Return 1 / 10
        End If
    End Function

#End Region

    ''' <summary>
    ''' Builds on the base menu. Result files stop after the base items. Otherwise, index starts at
    ''' 2 and is increased before each Insert, so each new item lands right after the previous one.
    ''' When not editing, Validate goes to 3, Save As to 4 and Delete to 5. When editing, Auto
    ''' Update takes 3 and the others shift down by one. Folder, debug and export entries are
    ''' appended at the end.
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)

        MyBase.LoadContextMenuItems(sender, e)
        If IsResultFile Then Exit Sub
        _mnuPropertiesTSI.Text = "RAS Geometry Properties"
        Dim index = 2
        If IsEditing Then
            index += 1
            'Note, "ob" is just an unused variable, this is a sub, not a formula.
            Dim mnuAutomaticUpdatesTSI = New ToolStripMenuItem("Auto Update Geometry", Nothing, Sub(ob, ev) AutoUpdateAll(Not EditorSettings.GetUpdateAll))
            mnuAutomaticUpdatesTSI.Checked = EditorSettings.GetUpdateAll
            Me.ContextMenuStrip.Items.Insert(index, mnuAutomaticUpdatesTSI)

        End If


        'Note, "ob" is just an unused variable, this is a sub, not a formula.
        Dim mnuValidateGeometry = New ToolStripMenuItem("Validate Geometry", My.Resources.Validate_16, Sub(ob, ev) ValidateGeometry(True))
        index += 1 : Me.ContextMenuStrip.Items.Insert(index, mnuValidateGeometry)

        Dim mnuSaveGeometryAs = New ToolStripMenuItem("Save Geometry As...", My.Resources.Copy_16, Sub(o, ev)
                                                                                                        ' Collects the short IDs of every geometry node
                                                                                                        ' beneath this one and passes them, with the source
                                                                                                        ' file, to SaveGeometryAs.
                                                                                                        Dim geos = Me.FindAllGeometries
                                                                                                        Dim IDs As New HashSet(Of String)
                                                                                                        For Each geo In geos
                                                                                                            IDs.Add(geo.GeometryShortID)
                                                                                                        Next
                                                                                                        SaveGeometryAs(SourceFilename, IDs)
                                                                                                    End Sub)
        index += 1 : Me.ContextMenuStrip.Items.Insert(index, mnuSaveGeometryAs)

        Dim mnuDeleteGeometry = New ToolStripMenuItem("Delete Geometry", My.Resources.Delete_16, Sub(o, ev)
                                                                                                     ' The layer is removed and the map and tree are
                                                                                                     ' redrawn only when the user confirms the prompt.
                                                                                                     If DeleteGeometryPrompt(Me.GeometryShortID, Me.SourceFilename) = True Then
                                                                                                         Me.RemoveLayer()
                                                                                                         RASMapperReplot(Nothing)
                                                                                                         SharedData.RasMapper?.RedrawAllTreeNodes()
                                                                                                     End If
                                                                                                 End Sub)
        index += 1 : Me.ContextMenuStrip.Items.Insert(index, mnuDeleteGeometry)

        ' to complete a RAS Mapper geometry, which is incomplete in debug mode only
        If DebugMode Then
            index += 1
            Dim mnuCompleteForComputations = New ToolStripMenuItem("Complete for computations (Debug)", Nothing, Sub(ob, ev) CompleteForComputations(Nothing))
            Me.ContextMenuStrip.Items.Insert(index, mnuCompleteForComputations)
        End If

        ' Detaches mnuSaveAs_Click from the export item, so clicking it no longer runs that
        ' handler. The dropdown entries added below take its place.
        UnsubscribeToMenuClick(_mnuExport, AddressOf mnuSaveAs_Click)

        ' The folder entry is offered only when the source file exists on disk.
        If File.Exists(Me.SourceFilename) Then
            ContextMenuStrip.Items.Add("Open Folder in Windows Explorer", My.Resources.folder, Sub(ob, ev) mnuOpenFolderInWindowsExplorer())

        End If

        ' for VB6 support
        If DebugMode Then
            ' The message to VB6 is the command name and the file path separated by a carriage
            ' return, the same format used by StartEditing and OnStopEditing.
            ContextMenuStrip.Items.Add("Save Geometry Data (Full Debug)", Nothing, Sub(ob, ev) SendMessageVB6("SaveGeometryDebug" & vbCr & Me.SourceFilename))
        End If

        _mnuExport.DropDownItems.Add("Create Terrain GeoTiff from XS's (Overbanks and Channel)", Nothing, Sub(ob, ev) mnuCreateXSTerrainChannelAndOverbank())
        _mnuExport.DropDownItems.Add("Create Terrain GeoTiff from XS's (Channel Only)", Nothing, Sub(ob, ev) mnuCreateXSTerrainChannelOnly())
        _mnuExport.DropDownItems.Add(New ToolStripSeparator)

        _mnuExport.DropDownItems.Add("Create Point Shapefile of XS-River Intersections", Nothing, AddressOf mnuCreateXSRiverIntersections)
        _mnuExport.DropDownItems.Add("Create Polygon Shapefile of Geometry Region", Nothing, AddressOf mnuCreateModelRegionPolygon)
        _mnuExport.DropDownItems.Add("Create Polygon Shapefile for XS Vegetation Regions", Nothing, AddressOf mnuCreateXSVegetationRegions)

    End Sub

    ''' <summary>
    ''' Depth-first search over this node's descendants. The node itself is excluded, because the
    ''' search starts from Me.Nodes.
    ''' </summary>
    Public Overloads Function FindAllGeometries() As List(Of RASGeometry)
        FindAllGeometries = New List(Of RASGeometry)
        FindGeometries(Me.Nodes, FindAllGeometries)
    End Function

    ''' <summary>
    ''' Pre-order recursion: a matching node is added before its own children are searched, so
    ''' geometries nested inside geometries are also found.
    ''' </summary>
    Private Sub FindGeometries(treeNodes As TreeNodeCollection, geometries As List(Of RASGeometry))
        For Each node As TreeNode In treeNodes
            If TypeOf node Is RASGeometry Then
                geometries.Add(CType(node, RASGeometry))
            End If
            If node.Nodes.Count > 0 Then
                FindGeometries(node.Nodes, geometries)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns either "Edit Geometry" or "Edit Terrain", but for Geometry this is more like "Edit Geometry (BETA)"
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides Function GetEditContextMenuTitle() As String
        Return "Edit Geometry (BETA)"
    End Function

    ''' <summary>
    ''' The first call creates the form and fills it through ShowProperties. Later calls only show
    ''' the existing form again and bring it to the front.
    ''' </summary>
    Public Overrides Sub ShowPropertiesWindow(Optional layerTab As LayerProperties.LayerPropertyTab = LayerProperties.LayerPropertyTab.SymbologyTab)
        If frmProperties Is Nothing Then
            'This will call this window again, so to avoid recursion, check for nothing.
            frmProperties = New RasGeometryProperties
            frmProperties.ShowProperties(Me, SharedData.RasMapper)
        Else
            'This will just show the window again (because it already created the form).
            frmProperties.Show()
            frmProperties.BringToFront()
        End If
    End Sub

#Region ".NET Geometry"

    ''' <summary>
    ''' Ignores layers that are not geometry layers. Otherwise it builds an XML document whose root
    ''' element is named sGeometry, with a Filename attribute and the layer's update node as its
    ''' only child. The serialized text goes to UpdateGeometry.
    ''' </summary>
    Public Overloads Shared Sub AlertVB6LayerUpdated(onlayer As FeatureLayer)
        If Not TypeOf onlayer Is IGeometryLayer Then Exit Sub
        'Call this geometry layer updater (not dotnet), since the message for both are shared.
        Dim outdoc As New XmlDocument()
        Dim outnode As XmlElement = outdoc.CreateElement(sGeometry)
        outdoc.AppendChild(outnode)
        outnode.SetAttribute("Filename", onlayer.SourceFilename)
        outnode.AppendChild(onlayer.GetLayerUpdateXML(outdoc))
        UpdateGeometry(outdoc.InnerXml)
    End Sub

    ''' <summary>
    ''' Just like the single layer version, but this one lumps-together all the updated layers
    ''' in the same geometry for one dotnet call.  This is because Updater no longer
    ''' reads the layers independently and refreshes the geometry layers all at once.
    ''' </summary>
    ''' <param name="onlayers"></param>
    Public Overloads Shared Sub AlertVB6LayerUpdated(onlayers As List(Of FeatureLayer))
        ' Returns at once for a null or empty list. The file name of the first layer is used for
        ' the whole batch, and nothing is sent if that file is missing. Only IGeometryLayer
        ' entries add child nodes, so a list without any still sends a root with no children.
        If onlayers.IsNullOrEmpty Then Exit Sub
        ' process the whole list of layers

        ' if it is a geometry layer, call this geometry layer updater (not dotnet), since the message for both are shared.
        Dim doc As New XmlDocument()
        Dim outnode As XmlElement = doc.CreateElement(sGeometry)
        doc.AppendChild(outnode)
        Dim filename As String = onlayers.First().SourceFilename
        If Not File.Exists(filename) Then Exit Sub
        outnode.SetAttribute("Filename", filename)
        For Each lyr In onlayers
            If TypeOf lyr Is IGeometryLayer Then
                outnode.AppendChild(lyr.GetLayerUpdateXML(doc))
            End If
        Next
        UpdateGeometry(doc.InnerXml)
    End Sub

#End Region

    ''' <summary>
    ''' Result files cannot be edited. VB6 is told first, then every child layer and every non-null
    ''' group starts editing, then the geometry is validated and the node is redrawn and expanded.
    ''' Any exception shows a generic message and skips the remaining steps.
    ''' </summary>
    Public Overrides Sub StartEditing()
        If IsResultFile Then Exit Sub
        Try
            SendMessageVB6("StartEditing" + vbCr + Me.SourceFilename)

            'Start the editing at this level.
            For Each lyr In Layers
                lyr.StartEditing()
            Next
            For Each grp In Groups
                If grp IsNot Nothing Then grp.StartEditing()
            Next

            ValidateGeometry(False)
            DrawNode(Nothing)
            Expand()
        Catch ex As Exception
            MessageBox.Show("Error editing layer.")
        End Try
    End Sub

    ''' <summary>
    ''' First warns about structures whose upstream or downstream river and reach were changed by
    ''' the cross-section editor. Then non-feature layers stop editing. Feature layers are saved or
    ''' discarded under one reload suppressor, and finally the groups stop editing, all under a wait
    ''' cursor. Result files are left untouched.
    ''' </summary>
    Public Overrides Sub StopEditing(save As Boolean)
        If IsResultFile Then Exit Sub

        ' DirectCast passes Nothing through, so with no cross-section editor the structure check
        ' is skipped. An editor of another type would throw here.
        Dim xsEditor = DirectCast(XS.FeatureEditor, CrossSectionEditor)
        If xsEditor IsNot Nothing Then
            Dim riversAffected As New List(Of String)
            For i = 0 To Structures.FeatureCount - 1
                Dim riName = Structures.GetUSRiverName(i)
                Dim reachName = Structures.GetUSReachName(i)
                Dim dsRiName = Structures.GetDSRiverName(i)
                Dim dsReachName = Structures.GetDSReachName(i)

                ' Upstream names are checked first, and the ElseIf means a structure is listed
                ' once even if both of its ends lie on modified reaches. For example, a structure
                ' upstream on (R1, Reach A) is listed when that pair is in ModifiedRivers,
                ' whatever its downstream pair is.
                If Not String.IsNullOrEmpty(riName) AndAlso
                    Not String.IsNullOrEmpty(reachName) AndAlso xsEditor.ModifiedRivers.Contains(New Tuple(Of String, String)(riName, reachName)) Then
                    riversAffected.Add(Structures.GetFeatureName(i)) 'This will actually be a node ID.
                ElseIf Not String.IsNullOrEmpty(dsRiName) AndAlso
                    Not String.IsNullOrEmpty(dsReachName) AndAlso xsEditor.ModifiedRivers.Contains(New Tuple(Of String, String)(dsRiName, dsReachName)) Then
                    riversAffected.Add(Structures.GetFeatureName(i))
                End If

            Next

            If riversAffected.Count > 0 Then
                MessageBox.Show("Warning: The following structures may have been affected by river-stationing changes, and may need to be fixed in the Geometric Editor..." &
                                Environment.NewLine & String.Join(Environment.NewLine, riversAffected))
            End If
        End If

        ' The list of feature layers is built once and shared by the save and discard paths below.
        Dim FeatureLayers = Me.Layers.Where(Function(lyr) TypeOf lyr Is FeatureLayer).Select(Function(l) CType(l, FeatureLayer)).ToList
        For Each lyr In Me.Layers
            If Not TypeOf lyr Is FeatureLayer Then
                lyr.OnStopEditing()
            End If
        Next

        Using New WaitCursor(SharedData.RasMapper)
            'Should not redraw tree nodes until it is done as a whole.
            If save = True Then
                ReportMessage("Saving Geometry...", False, False)
                Dim updatedLayers As New List(Of FeatureLayer)
                ' Every save in the loop runs while one suppressor over the full list is alive. It
                ' is disposed only after the last layer has been handled.
                Using New MultiLayerReloadSuppressor(FeatureLayers)
                    For Each lyr In FeatureLayers
                        updatedLayers.Add(lyr)
                        Dim fEdit = lyr.FeatureEditor
                        ' A layer without an open editor saves itself directly. Otherwise its
                        ' editor saves and closes it.
                        If fEdit Is Nothing Then
                            lyr.Save()
                        Else
                            fEdit.SaveAndClose()
                        End If
                        lyr.OnStopEditing()
                    Next
                End Using
                ' Runs after the suppressor has been disposed and sends every feature layer,
                ' whether or not it changed, as one batch.
                AlertVB6LayerUpdated(updatedLayers)
                ReportMessage("Geometry " & InSingleQuotes(Name) & " saved.", True, False)
            Else
                Using New MultiLayerReloadSuppressor(FeatureLayers)
                    For Each lyr In FeatureLayers
                        Dim fEdit = lyr.FeatureEditor
                        If fEdit IsNot Nothing Then
                            fEdit.CloseWithoutSaving()
                        End If
                        ' On discard the feature table is cleared after the editor closes, so the
                        ' edited in-memory table is not kept.
                        lyr.ClearFeatureTable()
                        lyr.OnStopEditing()
                    Next
                End Using
            End If

            For Each grp In Groups
                If grp IsNot Nothing Then grp.OnStopEditing()
            Next

        End Using

    End Sub

    ''' <summary>
    ''' After the base behavior, the geometry and auto-update parameters are written, and then VB6
    ''' is told that editing stopped.
    ''' </summary>
    Public Overrides Sub OnStopEditing()
        MyBase.OnStopEditing()

        'This shouldn't be needed because it will write whenever anything changes now.
        Me.WriteParameters()
        Me.WriteAutoUpdateParameters()
        SendMessageVB6("StopEditing" + vbCr + Me.SourceFilename)
    End Sub


    ''' <summary>
    ''' Currently only used for testing.
    ''' </summary>
    Public Sub LoadSaveAllLayers()
        ' Every feature table is loaded before the suppressor is created, so all layers are in
        ' memory before any save starts.
        Dim FeatureLayers As List(Of FeatureLayer) = Me.Layers.Where(Function(lyr) TypeOf lyr Is FeatureLayer).Select(Function(l) CType(l, FeatureLayer)).ToList
        For Each lyr In FeatureLayers
            lyr.FeatureTable()
        Next
        Using New MultiLayerReloadSuppressor(FeatureLayers)
            For Each lyr In FeatureLayers
                lyr.Save()
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Hidden nodes draw nothing, not even the base node. The editing pencil is added only while
    ''' data is being edited.
    ''' </summary>
    Protected Overrides Sub DrawNodeInternal(g As System.Drawing.Graphics)

        If Not Me.IsVisible Then Exit Sub
        MyBase.DrawNodeInternal(g)

        If Me.IsEditingData Then
            DrawEditingPencil(g)
        End If

    End Sub


#Region "Terrain"

    Public ReadOnly Property TerrainFilename() As String
        Get
            Return _terrainFilename
        End Get
    End Property

    Public ReadOnly Property TerrainLayername() As String
        Get
            Return _terrainLayername
        End Get
    End Property

    ''' <summary>
    ''' Returns the terrain file's last-modified time in DSS date format, or an empty string when
    ''' the file is missing.
    ''' </summary>
    Public ReadOnly Property TerrainFileDate() As String
        Get
            If File.Exists(_terrainFilename) Then
                TerrainFileDate = Utility.DSS.ConvertToDSSDateTime(FileSystem.FileDateTime(_terrainFilename))
            Else
                Return ""
            End If

        End Get
    End Property

    ''' <summary>
    ''' Returns the cached terrain when one is set. Inside RAS Mapper it searches the terrains group
    ''' by file name, then by layer name, then takes the first available terrain. Standalone, it
    ''' loads the file directly, then tries the map document's XML by name, then the first terrain
    ''' file whose sources all exist. Nothing found leaves _terrain Nothing, so the next read
    ''' searches again.
    ''' </summary>
    Public Property Terrain() As TerrainLayer
        Get
            If _terrain IsNot Nothing Then Return _terrain
            ' Without the geometry's own file, nothing is resolved or cached.
            If Not SourceFileExists() Then Return Nothing

            Dim geoDisplay = InSingleQuotes(Me.Name)
            If IsResultFile AndAlso Me.Results IsNot Nothing Then geoDisplay = InSingleQuotes(Me.Results.Name)

            If SharedData.RasMapper IsNot Nothing Then

                Dim trl = SharedData.RasMapper.TerrainsGroup.FindTerrain(_terrainFilename)
                ' A match on file name is cached without writing parameters, since the stored
                ' association already points to it.
                If trl IsNot Nothing Then
                    _terrain = trl
                    Return _terrain
                End If

                If trl Is Nothing Then
                    'this method is more aggressive since we are loading geometry here and not on drawing time like in VB6, and otherwise needs a terrain
                    trl = SharedData.RasMapper.TerrainsGroup.FindTerrainByName(_terrainLayername)
                End If

                If trl Is Nothing Then
                    trl = SharedData.RasMapper.TerrainsGroup.FindAllTerrains().FirstOrDefault()
                    If trl IsNot Nothing Then
                        SetTerrain(trl)
                        ReportMessage("Geometry " & geoDisplay & " association was set to the first available terrain " & InSingleQuotes(trl.Name), False, False)
                    End If
                Else
                    ' A terrain found by layer name is written back through SetTerrain, so the
                    ' stored file name follows the layer that was found.
                    SetTerrain(trl) ' when the terrain is found but different than _terrain
                End If

                _terrain = trl

            Else

                'This branch just loads the single layer.
                If File.Exists(_terrainFilename) Then
                    ' Loading straight from the stored file does not call SetTerrain, so nothing
                    ' is written in this case.
                    _terrain = New TerrainLayer("Terrain", _terrainFilename)
                ElseIf SharedData.RasMapDoc IsNot Nothing Then
                    Dim trl = RASMapperCom.GetTerrainFromXML(SharedData.RasMapDoc, _terrainLayername)

                    If trl IsNot Nothing Then
                        SetTerrain(trl)
                    Else
                        Dim trlFiles = RASMapperCom.TerrainFilesAvailable()
                        For Each ffn In trlFiles
                            trl = New TerrainLayer("Terrain", ffn)
                            If trl.AllSourceFilesExist Then
                                SetTerrain(trl)
                                ' The message reads _terrain.Name, which SetTerrain has just
                                ' assigned.
                                ReportMessage("Geometry " & geoDisplay & " association was set to the first valid terrain layer (" & _terrain.Name & ")", False, False)
                                Exit For
                            End If
                        Next
                    End If

                End If
            End If

            Return _terrain
        End Get
        Set(value As TerrainLayer)
            SetTerrain(value)
        End Set
    End Property

    ''' <summary>
    ''' Reads the terrain file name attribute from the geometry group and resolves it relative to
    ''' the HDF file. Returns an empty string when the file, the group or the attribute is missing.
    ''' </summary>
    Public Shared Function GetAssociatedTerrainFilename(geoHDFFilename As String) As String
        If Not File.Exists(geoHDFFilename) Then
            Return ""
        End If

        Dim Terr = ""

        Using Reader As New H5Reader(geoHDFFilename)

            Dim grouppath = sGeometry
            If Reader.ExistsAsGroup(grouppath) Then
                Dim atts = Reader.GetAttributeNames(grouppath)

                If atts.Contains(sTerrainFilename) Then
                    Reader.ReadAttributeScalar(Of String)(grouppath, sTerrainFilename, Terr)
                    Return Utilities.Path.MakeAbsolute(Terr, geoHDFFilename)
                End If
            End If
        End Using

        Return ""
    End Function

    Private Sub mnuGeometryAssociations(sender As Object, e As System.EventArgs)
        Me.AssociateTerrain()
    End Sub

    Public Sub AssociateTerrain()
        Dim f As New ManageGeometryTerrains
        f.ShowAssociations(Me)

    End Sub

    ''' <summary>
    ''' The persistent form: it updates the in-memory association and then writes the parameters to
    ''' the file.
    ''' </summary>
    Public Sub SetTerrain(terrain As TerrainLayer)
        SetTerrainTemporary(terrain)
        Me.WriteParameters()
    End Sub

    ''' <summary>
    ''' Rewrites the stored terrain and land cover paths in a copied geometry file so they stay
    ''' relative to the new file. This covers the Geometry group and every group under the 2D Flow
    ''' Areas. The method does nothing if the new file or its Geometry group is missing.
    ''' </summary>
    Public Shared Sub UpdateAssociatedFilenames(prevFilename As String, newFilename As String)
        If Not FileIO.FileSystem.FileExists(newFilename) Then Exit Sub
        Const Geometry As String = "Geometry"
        Using Writer As New H5Writer(newFilename, True, False)
            If Not Writer.ExistsAsGroup(Geometry) Then Return
            Dim GeoAtts = Writer.GetAttributeNames(Geometry)
            If GeoAtts.Contains(sTerrainFilename) Then
                UpdateAssociatedFilenames(Writer, prevFilename, newFilename, Geometry, sTerrainFilename)
            End If
            If GeoAtts.Contains(sLandCoverFilename) Then
                UpdateAssociatedFilenames(Writer, prevFilename, newFilename, Geometry, sLandCoverFilename)
            End If

            Dim tgroup As String = "Geometry/2D Flow Areas"
            If Writer.ExistsAsGroup(tgroup) Then
                Dim names = Writer.GetGroupNames(tgroup)
                For Each tname In names
                    Dim current As String = tgroup & "/" & tname
                    Dim atts = Writer.GetAttributeNames(current)
                    If atts.Contains(sTerrainFilename) Then
                        UpdateAssociatedFilenames(Writer, prevFilename, newFilename, current, sTerrainFilename)
                    End If
                    If atts.Contains(sLandCoverFilename) Then
                        UpdateAssociatedFilenames(Writer, prevFilename, newFilename, current, sLandCoverFilename)
                    End If

                Next

            End If

        End Using


    End Sub

    ''' <summary>
    ''' Resolves the stored path against the old file and re-expresses it relative to the new one.
    ''' For example, "..\Terrain\t.hdf" stored for a geometry in Models\Run1 resolves to
    ''' Models\Terrain\t.hdf, and for a new file placed in Models would become "Terrain\t.hdf".
    ''' </summary>
    Private Shared Sub UpdateAssociatedFilenames(hw As H5Writer, prevFilename As String, newFilename As String, groupname As String, attrname As String)

        Dim s As String = ""
        hw.ReadAttributeScalar(Of String)(groupname, attrname, s)
        s = Utilities.Path.MakeRelative(Utilities.Path.MakeAbsolute(s, prevFilename), newFilename)
        hw.WriteAttribute(groupname, attrname, s)

    End Sub


    ''' <summary>
    ''' Changes only memory. Passing Nothing clears the cached layer but keeps the stored file and
    ''' layer names, so the Terrain getter searches again with them.
    ''' </summary>
    Public Sub SetTerrainTemporary(terrain As TerrainLayer)
        _terrain = terrain
        If _terrain IsNot Nothing Then
            _terrainFilename = _terrain.SourceFilename
            _terrainLayername = _terrain.Name
        End If
    End Sub


#End Region

#Region "LandCover"

    ''' <summary>
    ''' Setting the value writes the parameters immediately, so every assignment is persisted.
    ''' </summary>
    Public Property LandCoverFilename() As String
        Get
            Return _landCoverFilename
        End Get
        Set(value As String)
            _landCoverFilename = value
            Me.WriteParameters()
        End Set
    End Property

    ''' <summary>
    ''' Returns the land cover file's last write time in DSS date format, or an empty string when
    ''' the file does not exist.
    ''' </summary>
    Public ReadOnly Property LandCoverFileDate() As String
        Get
            If IO.File.Exists(_landCoverFilename) Then
                LandCoverFileDate = Utility.DSS.ConvertToDSSDateTime(IO.File.GetLastWriteTime(_landCoverFilename))
            Else
                Return ""
            End If
        End Get
    End Property

#End Region

End Class
