' Provides map editors for two kinds of layer. ObstructionAreaLayerEditor handles polygon
' obstruction areas. After a polygon is drawn, it scans the cross sections the polygon crosses to
' suggest an elevation, then asks for a name and elevation through a dialog that a subclass
' supplies. After moves, closes, shapefile imports and pastes, it hands each affected FID to the
' subclass's UpdateObstructionArea. When the first polygon is added and cross sections already
' carry blocks, it converts those blocks to polygons. PierElevationFeatureEditor keeps a current
' elevation value and modification mode, stamps them on each added pier, and adds right-click
' commands that apply them to the selected piers.
Imports System.Windows.Forms
Imports RasMapperLib.Utilities
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mapping.FeatureEditor
Imports Utility.Extensions
Imports RasMapperLib.Core.Layers
Imports RasMapperLib.Core.Layers.FeatureLayers

Namespace EditLayers
    ''' <summary>
    ''' Subclasses supply the elevation dialog, the check for blocks on cross sections, and the
    ''' per-feature and all-feature area computations that the shared editing flow here calls.
    ''' </summary>
    Public MustInherit Class ObstructionAreaLayerEditor
        Inherits PolygonFeatureEditor

        Private _layer As ObstructionAreaLayer
        ''' <summary>
        ''' Set only while imported polygons are bulk-added, so that OnFeatureChanged does not treat
        ''' them as a first user-drawn feature and start another import.
        ''' </summary>
        Private _noPrompt As Boolean = False
        ''' <summary>
        ''' Chooses the wording of the confirmation and notice messages, Ineffective Area or Blocked
        ''' Obstruction.
        ''' </summary>
        Private _BlockType As BlockType = BlockType.IneffectiveaArea

        Public Sub New(oaLayer As ObstructionAreaLayer, blockType As BlockType)
            MyBase.New(oaLayer)
            _layer = oaLayer
            _BlockType = blockType
        End Sub

        ''' <summary>
        ''' Finds the highest ground along the stretch of each cross section inside the new polygon
        ''' and offers it as the default elevation. If the dialog is cancelled the polygon is
        ''' removed, yet True is still returned.
        ''' </summary>
        Protected Overrides Function FinishAddingPoints() As Boolean
            If Not MyBase.FinishAddingPoints() Then Return False
            Dim ielev As Single = 0.0!
            ' Single.MinValue marks that no profile point was seen, so a polygon crossing no cross
            ' section suggests 0.
            Dim maxObsElev As Single = Single.MinValue
            ' The polygon just finished is taken to be the first open selected feature.
            Dim fid As Integer = _layer.SelectedFeatures.GetFirstOpenFID
            Dim xslayer As RASXS = _layer.Geometry.XS
            ' The extent query only narrows the candidates; EntryExitPoints then gives the real
            ' entry/exit pairs, and there may be several per cross section.
            Dim xsFIDs As List(Of Integer) = DirectCast(xslayer, PolylineFeatureLayer).SpatialQueryFIDs(_layer.Polygon(fid).GetExtent)
            Dim st1 As Single, st2 As Single
            For i = 0 To xsFIDs.Count - 1
                Dim xsfid As Integer = xsFIDs(i)
                Dim epoints As List(Of Tuple(Of PointOnPolyline, PointOnPolyline)) = _layer.Polygon(fid).EntryExitPoints(xslayer.GetPolyline(xsfid))
                For Each p In epoints
                    ' Station span st1..st2 along the cross section for this entry/exit pair, used
                    ' to bound the profile scan below.
                    _layer.Geometry.GetStation1AndStation2UsingXS(p, xsfid, st1, st2)
                    Dim prof As Profile = xslayer.GetProfile(xsfid)
                    Dim foundran As Boolean = False
                    ' Profile points count from the first X past st1 through the first X past st2,
                    ' inclusive. For X = 0, 10, 20, 30 with st1 = 5 and st2 = 15, the points at 10
                    ' and 20 are compared and the loop stops after 20.
                    For j = 0 To prof.Count - 1
                        If Not foundran Then
                            If st1 < prof(j).X Then foundran = True
                        End If
                        If foundran Then
                            If prof(j).Y > maxObsElev Then
                                maxObsElev = prof(j).Y
                            End If
                        End If
                        If prof(j).X > st2 Then Exit For
                    Next
                Next
            Next
            If maxObsElev <> Single.MinValue Then
                ielev = maxObsElev
            End If
            ' The dialog is returned as Object, so Success, TextValue1 and TextValue2 are resolved
            ' late at run time.
            Dim si2 = GetShowInput2ForElevation(ielev)
            si2.ShowDialog()
            If si2.Success Then
                Dim ivalue1 = si2.TextValue1
                ' Single.Parse throws if the second text value is not a number.
                Dim ivalue2 As Single = Single.Parse(si2.TextValue2)
                _layer.SetName(_layer.SelectedFeatures.GetFirstOpenFID, ivalue1)
                _layer.SetElevation(_layer.SelectedFeatures.GetFirstOpenFID, ivalue2)
                ' Read and cleared by OnFeatureClosing, so the elevation just entered is pushed
                ' through UpdateObstructionArea once.
                _forceElevUpdate = True
            Else
                CancelLastFeatureAdded(fid)
            End If
            Return True
        End Function

        Protected MustOverride Function GetShowInput2ForElevation(suggestedElev As Single) As Object

        ''' <summary>
        ''' Rebuilds the layer's polygons from the obstruction lines stored on every cross section,
        ''' pairing each polygon with that line's elevation.
        ''' </summary>
        Protected Sub ImportObstructionBlocksAsPolygons(Optional deleteOtherPolygons As Boolean = True)
            Dim mode As RASXS.GenerateExportMode
            If TypeOf _layer Is IneffectiveFlowAreaLayer Then
                mode = RASXS.GenerateExportMode.XSIneffective
            ElseIf TypeOf _layer Is BlockedObstructionLayer Then
                mode = RASXS.GenerateExportMode.XSBlockedObstructions
            Else
                ' Only the ineffective-flow and blocked-obstruction layer types have a matching
                ' export mode.
                Throw New NotImplementedException()
            End If

            ' The prompt appears only when existing polygons would be deleted, and any answer but
            ' Yes aborts before anything changes.
            If deleteOtherPolygons AndAlso _layer.FeatureCount > 0 Then
                Dim dmsg = "All existing Ineffective Area polygons will be deleted and replaced.  Continue?"
                If _BlockType = BlockType.BlockedObstruction Then dmsg = "All existing Blocked Obstruction polygons will be deleted and replaced.  Continue?"
                Dim res = MessageBox.Show(dmsg, "Existing Polygons Will Be Deleted", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation)
                If res = DialogResult.No OrElse
                   res = DialogResult.Cancel Then Exit Sub
            End If

            ' Starting offset half-width, 30 in feet or 10 when the length units are meters.
            Dim buffer As Single = 30.0!
            If SharedData.LengthUnits = "meters" Then buffer = 10.0!
            Dim ilayer As New List(Of Feature)
            Dim ielevs As New List(Of Single)
            For i = 0 To _layer.Geometry.XS.FeatureCount - 1
                Dim ilines As List(Of Polyline) = Nothing
                Dim iElevs2 As List(Of Single) = Nothing
                ' Fills two parallel lists for cross section i: obstruction lines and their
                ' elevations, matched by index j.
                _layer.Geometry.XS.GetObstructionLinesAndElevations(mode, i, ilines, iElevs2)
                For j = 0 To ilines.Count - 1
                    Dim ibuf As Single = buffer
                    Dim p As Polygon
                    ' Halves the offset until the polygon no longer self-intersects. If 30
                    ' self-intersects and 15 does not, the 15 polygon is kept.
                    Do
                        p = ilines(j).GetOffsetPolygon(ibuf)
                        ibuf /= 2.0!
                    Loop While p.SelfIntersects()
                    ilayer.Add(p)
                    ielevs.Add(iElevs2(j))
                Next
            Next

            If deleteOtherPolygons Then
                _layer.DeleteAllFeatures()
            End If

            ' Counted after any deletion. Elevations below are assigned by position, assuming the
            ' new features take FIDs fc to fc + count - 1 in list order.
            Dim fc As Integer = _layer.FeatureCount
            ' Without this flag, adding into an empty layer would fire the first-feature prompt
            ' and import again.
            _noPrompt = True
            _layer.AddFeatureRange(ilayer)
            _noPrompt = False
            For i = fc To ielevs.Count + fc - 1
                _layer.SetElevation(i, ielevs(i - fc))
            Next
        End Sub

        ''' <summary>
        ''' After the base move succeeds, each moved feature is recomputed without forcing its
        ''' elevation, then the map is replotted once.
        ''' </summary>
        Protected Overrides Function MoveEntireFeatures(raster As RasterM, delta As PointM, selFts As SelectedFeatureCollection, Optional allowToleranceRejections As Boolean = True) As Boolean
            If Not MyBase.MoveEntireFeatures(raster, delta, selFts, allowToleranceRejections) Then Return False
            For Each sfid In selFts
                UpdateObstructionArea(sfid.FID, False)
            Next
            SharedData.RASMapperReplot(Nothing)
            Return True
        End Function

        ''' <summary>
        ''' One-shot flag set by FinishAddingPoints.
        ''' </summary>
        Private _forceElevUpdate As Boolean = False
        ''' <summary>
        ''' Each closing feature is recomputed, forcing the elevation only right after a new polygon
        ''' got its dialog values.
        ''' </summary>
        Protected Overrides Function OnFeatureClosing(fid As Integer) As Boolean
            If Not MyBase.OnFeatureClosing(fid) Then Return False
            UpdateObstructionArea(fid, _forceElevUpdate)
            If _forceElevUpdate Then _forceElevUpdate = False
            Return True
        End Function

        Protected Overrides Sub OnFeatureChanged(ev As FeatureChangedEventArgs)
            MyBase.OnFeatureChanged(ev)
            ' The condition holds only for the first feature added to a layer by the user, not
            ' during the bulk add done by the import.
            If ev.ChangeType = FeatureChangedType.FeatureAdded AndAlso
               Not _noPrompt AndAlso
               _layer.FeatureCount = 1 Then
                If AnyXSHasBlocks() Then
                    Dim ittl = "Ineffective Area Polygons to be Created"
                    Dim imsg = "Ineffective Flow Areas were found on existing Cross Sections!"
                    imsg &= vbCrLf & vbCrLf & "HEC-RAS will create individual Ineffective Flow Area polygons based on those defined on the cross sections."
                    imsg &= vbCrLf & vbCrLf & "The Ineffective Areas Layer will be used from this point forward to assign ineffective flow areas."
                    If _BlockType = BlockType.BlockedObstruction Then
                        ittl = "Blocked Obstruction Polygons to be Created"
                        imsg = "Blocked Obstructions were found on existing Cross Sections!"
                        imsg &= vbCrLf & vbCrLf & "HEC-RAS will create individual Blocked Obstruction polygons based on those defined on the cross sections."
                        imsg &= vbCrLf & vbCrLf & "The Blocked Obstructions Layer will be used from this point forward to assign blocked obstructions."
                    End If
                    MessageBox.Show(imsg, ittl, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    ' Passing False keeps the polygon the user just drew alongside the imported
                    ' ones; all areas are then recomputed.
                    ImportObstructionBlocksAsPolygons(False)
                    ComputeAllObstructionAreas()
                End If
            End If
        End Sub

        Protected Overrides Sub AfterImportingFeaturesFromShape(newFids As List(Of Integer))
            MyBase.AfterImportingFeaturesFromShape(newFids)
            ' The per-feature updates run inside a PlotLayerConsolidator scope that is disposed
            ' when the loop ends.
            Using New PlotLayerConsolidator(SharedData.RasMapper)
                For i = 0 To newFids.Count - 1
                    Dim fid As Integer = newFids(i)
                    ' Imported shapes force an elevation update, since no dialog set their values.
                    UpdateObstructionArea(fid, True)
                Next
            End Using
        End Sub

        Public Overrides Sub PasteFeaturesFromSharedData()
            Dim fids1 As List(Of Integer)
            Dim ignoredFeatures As List(Of Feature) = Nothing
            ' The pasted features' FIDs are returned; ignoredFeatures collects any that were not
            ' added.
            fids1 = AddFeaturesFromSharedData(ignoredFeatures, True, Nothing, Nothing, Nothing)
            For i = 0 To fids1.Count - 1
                ' Pasted features also force an elevation update.
                UpdateObstructionArea(fids1(i), True)
            Next
        End Sub

        Protected MustOverride Function AnyXSHasBlocks() As Boolean

        Protected MustOverride Sub UpdateObstructionArea(fid As Integer, forceElevUpdate As Boolean)

        Protected MustOverride Sub ComputeAllObstructionAreas()

        Public Enum BlockType
            IneffectiveaArea = 0
            BlockedObstruction = 1
        End Enum

    End Class

    Public Class PierElevationFeatureEditor
        Inherits PierFeatureEditor

        ''' <summary>
        ''' Value stamped on new piers until the user sets another through the context menu.
        ''' </summary>
        Const DefaultElevationValue As Single = 0

        Private _CurrentElevationValue As Single
        Property CurrentElevationValue As Single
            Get
                Return _CurrentElevationValue
            End Get
            Set(value As Single)
                _CurrentElevationValue = value
            End Set
        End Property

        ''' <summary>
        ''' Mode stamped on new piers until the user chooses another through the context menu.
        ''' </summary>
        Const DefaultElevationMode As ElevationModificationType = ElevationModificationType.SetValue

        Private _CurrentElevationMode As ElevationModificationType
        Property CurrentElevationMode As ElevationModificationType
            Get
                Return _CurrentElevationMode
            End Get
            Set(value As ElevationModificationType)
                _CurrentElevationMode = value
            End Set
        End Property

        Private _pierLayer As PierElevationModificationLayer

        Public Sub New(pft As PierElevationModificationLayer)
            MyBase.New(pft)
            CurrentElevationValue = DefaultElevationValue
            CurrentElevationMode = DefaultElevationMode
            _pierLayer = pft
        End Sub

        ''' <summary>
        ''' Each pier added in this change gets the editor's current mode and value, so new piers
        ''' inherit the last settings used.
        ''' </summary>
        Protected Overrides Sub OnFeatureChanged(ev As FeatureChangedEventArgs)
            MyBase.OnFeatureChanged(ev)

            If ev.ChangeType = FeatureChangedType.FeatureAdded Then
                For Each ftAdded In ev.FeatureIndicesChanged
                    _pierLayer.SetElevationModificationType(ftAdded, CurrentElevationMode)
                    _pierLayer.SetElevationModificationValue(ftAdded, CurrentElevationValue)
                Next
            End If
        End Sub

        ''' <summary>
        ''' Adds pier commands just below the base menu's title item for this layer, then ends them
        ''' with a separator.
        ''' </summary>
        Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)

            'Now add more items to it
            If _pierLayer.SelectedFeatures.Count = 0 Then Return
            ' FIDs are copied when the menu is built, so the commands act on the pieces selected
            ' at right-click time.
            Dim SelFIDs = _pierLayer.SelectedFeatures.CopyFIDs

            Dim commandString = _pierLayer.SimpleFeatureTypeName & ":"

            Dim indexToInsertLast As Integer = 0
            For i = 0 To cms.Items.Count - 1
                ' If no item text contains the title, the index stays 0 and the commands start at
                ' position 1.
                If cms.Items(i).Text.Contains(ActiveLayer.GetCMSTitle(fid)) Then indexToInsertLast = i : Exit For
            Next
            indexToInsertLast += 1

            Dim editTableCommand As New ToolStripMenuItem("  Edit Pier Modification", My.Resources.Resources.Edit_table_16,
                                               Sub(ob As Object, ev As EventArgs)
                                                   ' Opens the pier editor for the right-clicked
                                                   ' feature only, not the whole selection.
                                                   Dim pef As New PierEditor(Me, _pierLayer, fid, False, False)
                                                   pef.ShowDialog()
                                               End Sub)
            cms.Items.Insert(indexToInsertLast, editTableCommand)
            indexToInsertLast += 1

            Dim setElevCaption As String = "  Set Elevation for Selected"
            Dim setElevByTypingCommand As New ToolStripMenuItem(setElevCaption, Nothing,
                                               Sub(ob As Object, ev As EventArgs)
                                                   Dim editVal As New ShowGetInput("Set Elevation Value", "Enter an Elevation Value:", CurrentElevationValue.ToString, ShowGetInput.TextOrNumber.RealNumber, Nothing, 0)
                                                   editVal.ShowDialog()
                                                   If editVal.Success Then
                                                       Dim txtinp As String = editVal.txtInput.Text
                                                       If String.IsNullOrEmpty(txtinp) Then Exit Sub
                                                       ' The word nodata is stored as -9999.
                                                       If txtinp.RoughlyEquals("nodata") Then txtinp = (-9999.0F).ToString
                                                       Dim elevValue As Single = 0
                                                       ' Text that does not parse is ignored silently and
                                                       ' changes nothing.
                                                       If Single.TryParse(txtinp, elevValue) Then
                                                           ' Also becomes the default for piers added later.
                                                           CurrentElevationValue = elevValue
                                                           For Each selFid In SelFIDs
                                                               _pierLayer.SetElevationModificationValue(selFid, elevValue)
                                                           Next
                                                       End If
                                                   End If
                                               End Sub)
            cms.Items.Insert(indexToInsertLast, setElevByTypingCommand)
            indexToInsertLast += 1


            Dim setElevModeByCaption As String = "  Set Modification Mode for Selected"
            Dim setElevModeByChoosingCommand As New ToolStripMenuItem(setElevModeByCaption, Nothing,
                                               Sub(ob As Object, ev As EventArgs)
                                                   ' The dropdown lists the mode descriptions,
                                                   ' preselecting the first one; the choice is mapped
                                                   ' back to an enum value.
                                                   Dim editmod As New SelectFromDropdown(Of String)(ElevationStringToModtype.GetDescriptions, 0)
                                                   editmod.ShowDialog()
                                                   If editmod.Success Then
                                                       CurrentElevationMode = ElevationStringToModtype.GetModEnum(editmod.SelectedItem)
                                                       For Each selFid In SelFIDs
                                                           _pierLayer.SetElevationModificationType(selFid, CurrentElevationMode)
                                                       Next
                                                   End If
                                               End Sub)
            cms.Items.Insert(indexToInsertLast, setElevModeByChoosingCommand)
            indexToInsertLast += 1

            Dim mySep = New ToolStripSeparator
            cms.Items.Insert(indexToInsertLast, mySep)
        End Sub

        ''' <summary>
        ''' After the base add succeeds, opens the pier editor on the last FID, taken to be the pier
        ''' just added.
        ''' </summary>
        Protected Overrides Function AddNewFeature(raster As RasterM, mousePt As PointM, Optional allowToleranceRejections As Boolean = True) As Boolean
            If Not MyBase.AddNewFeature(raster, mousePt, allowToleranceRejections) Then Return False
            Dim pef As New PierEditor(Me, _pierLayer, _pierLayer.FeatureCount - 1, True, True)
            pef.ShowDialog()
            Return True
        End Function

    End Class

End Namespace
