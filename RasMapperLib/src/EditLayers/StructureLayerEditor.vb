Imports System.ComponentModel
Imports RasMapperLib.EditLayers.EditOperations
Imports RasMapperLib.Mapping
Imports Utility.Extensions

Namespace EditLayers
''' <summary>
''' Editor for bridge, inline, lateral and 2D connection structures. The structure type is fixed at
''' construction from the active layer. River stations, US/DS ends, distances and profiles are
''' re-derived after adds, pastes, imports, moves, closes and saves.
''' </summary>
Public Class StructureLayerEditor
  Inherits PolylineFeatureEditor

#Region "Class Members"

  Protected ReadOnly Property RiverMap As RiverMap
    Get
      ' The map is rebuilt lazily on first use after any XS or river change, because the handlers
      ' only mark it stale.
      If _riverMap Is Nothing OrElse Not _riverMapUpToDate Then
        _riverMap = _structLayer.Geometry.CreateRiverMapWithWaitCursor(True)
        _riverMapUpToDate = True
      End If
      Return _riverMap
    End Get
  End Property

  Private _riverMap As RiverMap
  Private _riverMapUpToDate As Boolean = False

  ''' <summary>
  ''' Dictionary allows the known cross section bounds for a structure to be tracked so that when the user updates/ moves one end of a structure.
  ''' We can still use the actual cross sections and know which of the other cross sections dont need to be moved.
  ''' </summary>
  Private _structToXSPolyline As New Dictionary(Of DataRow, Polyline)
  Private _structLayer As StructureLayer
  Private ReadOnly _editingStructureType As StructureLayer.StructureType
  Private _errorMessage As String
  Public ReadOnly Property StructureTypeWeAreEditing As StructureLayer.StructureType
    Get
      Return _editingStructureType
    End Get
  End Property
#End Region

#Region "Construction"
  ''' <param name="structLayer"></param>
  ''' <param name="derivedStructLayer">Will be the structure derived polyline layer created from LayerTypeToEdit()</param>
  Public Sub New(structLayer As StructureLayer, derivedStructLayer As PolylineFeatureLayer)
    MyBase.New(derivedStructLayer)
    'Stash the structure type were editing
    If TypeOf ActiveLayer Is BridgesCulvertsLayer Then
      _editingStructureType = StructureLayer.StructureType.Bridge
    ElseIf TypeOf ActiveLayer Is InlineStructureLayer Then
      _editingStructureType = StructureLayer.StructureType.Inline
    ElseIf TypeOf ActiveLayer Is LateralStructureLayer Then
      _editingStructureType = StructureLayer.StructureType.Lateral
    ElseIf TypeOf ActiveLayer Is SA2DStructureLayer Then
      _editingStructureType = StructureLayer.StructureType.Connection
    Else
      ' Any other layer type gets None, which SetUpdateRiverStations handles in its Case Else
      ' branch.
      _editingStructureType = StructureLayer.StructureType.None
    End If
    _structLayer = structLayer
    If structLayer.Geometry IsNot Nothing Then

      'add event handlers to the XS and the River so that changes to the XS or reach cascade down to any structures that are on those features
      AddHandler _structLayer.Geometry.XS.FeatureChanged, AddressOf HandleLayerChanged
      AddHandler _structLayer.Geometry.River.FeatureChanged, AddressOf HandleLayerChanged
      _structLayer.Geometry.XS.RegisterAttributeChangedAction("River", AddressOf HandleAttributeChanged)
      _structLayer.Geometry.XS.RegisterAttributeChangedAction("Reach", AddressOf HandleAttributeChanged)
      _structLayer.Geometry.XS.RegisterAttributeChangedAction("River Station", AddressOf HandleAttributeChanged)
      _structLayer.Geometry.River.RegisterAttributeChangedAction("River", AddressOf HandleAttributeChanged)
      _structLayer.Geometry.River.RegisterAttributeChangedAction("Reach", AddressOf HandleAttributeChanged)

    End If

    'Cache the XS each structure intersects so we can use it to know if a move takes place on the other side of the downstream XS
    For i As Integer = 0 To _structLayer.FeatureCount - 1
      If Me.ActiveLayer.FeatureRowFilter(Me.ActiveLayer.FeatureRow(i)) Then
        Select Case _editingStructureType
          Case StructureLayer.StructureType.Inline, StructureLayer.StructureType.Bridge
            ' The cache holds each bridge or inline structure's upstream XS shape when editing
            ' starts, and OnFeatureEditorSaving compares against it. Keys are DataRows, and
            ' Dictionary.Add throws on a repeated key, so each row must be added once.
            Dim theXS = RiverMap.GetCrossSectionsOnReach(_structLayer.GetUSRiverName(i), _structLayer.GetUSReachName(i)).Find(Function(xs) xs.Name = _structLayer.GetUSRiverStationName(i))
            If theXS IsNot Nothing Then
              _structToXSPolyline.Add(Me.ActiveLayer.FeatureRow(i), _structLayer.Geometry.XS.GetPolyline(theXS.ID))
            End If
        End Select
      End If
    Next


  End Sub

  Public Sub HandleLayerChanged(sender As Object, args As FeatureChangedEventArgs)
    _riverMapUpToDate = False
  End Sub

  Public Sub HandleAttributeChanged(row As DataRow)
    _riverMapUpToDate = False
  End Sub

  Protected Overrides Sub OnFeatureClosed(fid As Integer)
    MyBase.OnFeatureClosed(fid)
    ' 2D connections feed mesh generation, so closing or changing one marks mesh inputs as
    ' changed.
    If _editingStructureType = StructureLayer.StructureType.Connection Then
      InvalidatePartialMesh()
    End If
  End Sub

  Protected Overrides Sub OnFeatureChanged(ev As FeatureChangedEventArgs)
    MyBase.OnFeatureChanged(ev)
    If _editingStructureType = StructureLayer.StructureType.Connection Then
      InvalidatePartialMesh()
    End If

  End Sub

  Private Sub InvalidatePartialMesh(Optional ev As FeatureChangedEventArgs = Nothing)

    _structLayer.Geometry.D2FlowArea.NotifyMeshInputsChanged()

  End Sub

#End Region

#Region "Editing Operations"

  Private Sub EditStructureBreaklines(fid As Integer)
    Dim Columns As New List(Of String)
    Dim fieldName As String
    If _editingStructureType = StructureLayer.StructureType.Connection Then
      fieldName = "Connection Name"
    Else
      fieldName = "Node Name"
    End If

    Columns.Add(fieldName)
    Columns.Add(_structLayer.NearRepeatsColumnName)
    Columns.Add(_structLayer.NearSpacingColumnName)
    Columns.Add(_structLayer.FarSpacingColumnName)
    Columns.Add("Enforce 1 Cell Protection Radius")
    ' fieldName is passed both as a displayed column and as a separate argument to the table.
    Dim polylineEditorTable As New PolylineEditorTable(Me, fid, Columns, fieldName)
    polylineEditorTable.ShowDialog()
  End Sub

  Protected Overrides Sub OnUserTryDelete(operation As DeleteFeatures)
    MyBase.OnUserTryDelete(operation)

    'Remove all the structers associated with these structures that are being deleted
    Dim deletedChildrenIDs As New List(Of Integer)
    For Each fid As Integer In operation.CopySelectedFeatures.FIDs
      'Delete Culvert Barrells
      For i As Integer = 0 To _structLayer.Geometry.CulvertBarrels.FeatureCount - 1
        If _structLayer.Geometry.CulvertBarrels.TryGetStructureIndex(i) = fid Then
          deletedChildrenIDs.Add(i)
        End If
      Next
      _structLayer.Geometry.CulvertBarrels.DeleteFeatureRange(deletedChildrenIDs)
      ' The list is cleared after each table because its entries are row indices of that table
      ' only.
      deletedChildrenIDs.Clear()

      'Delete Gates Openings
      For i As Integer = 0 To _structLayer.Geometry.GateOpenings.FeatureCount - 1
        If _structLayer.Geometry.GateOpenings.TryGetStructureIndex(i) = fid Then
          deletedChildrenIDs.Add(i)
        End If
      Next
      _structLayer.Geometry.GateOpenings.DeleteFeatureRange(deletedChildrenIDs)
      deletedChildrenIDs.Clear()

      'Delete Culvert Groups
      For i As Integer = 0 To _structLayer.Geometry.CulvertGroups.FeatureCount - 1
        If _structLayer.Geometry.CulvertGroups.TryGetStructureIndex(i) = fid Then
          deletedChildrenIDs.Add(i)
        End If
      Next
      _structLayer.Geometry.CulvertGroups.DeleteFeatureRange(deletedChildrenIDs)
      deletedChildrenIDs.Clear()

      'Delete Gate Groups
      For i As Integer = 0 To _structLayer.Geometry.GateGroups.FeatureCount - 1
        If _structLayer.Geometry.GateGroups.TryGetStructureIndex(i) = fid Then
          deletedChildrenIDs.Add(i)
        End If
      Next
      _structLayer.Geometry.GateGroups.DeleteFeatureRange(deletedChildrenIDs)
      deletedChildrenIDs.Clear()

      'Delete Time Series
      For i As Integer = 0 To _structLayer.Geometry.StructureTimeSeries.FeatureCount - 1
        If _structLayer.Geometry.StructureTimeSeries.TryGetStructureIndex(i) = fid Then
          deletedChildrenIDs.Add(i)
        End If
      Next
      _structLayer.Geometry.StructureTimeSeries.DeleteFeatureRange(deletedChildrenIDs)
      deletedChildrenIDs.Clear()

      'Delete Rating Curves
      For i As Integer = 0 To _structLayer.Geometry.StructureRatingCurves.FeatureCount - 1
        If _structLayer.Geometry.StructureRatingCurves.TryGetStructureIndex(i) = fid Then
          deletedChildrenIDs.Add(i)
        End If
      Next
      _structLayer.Geometry.StructureRatingCurves.DeleteFeatureRange(deletedChildrenIDs)
      deletedChildrenIDs.Clear()
    Next

  End Sub

  ''' <summary>
  ''' Only culvert groups, gate groups, time series and rating curves trigger the prompt. Culvert
  ''' barrels and gate openings are removed in OnUserTryDelete without asking. Each later table is
  ''' searched only when no earlier table held a child.
  ''' </summary>
  Protected Overrides Function ConfirmDeletion(ByRef operation As DeleteFeatures) As Boolean
    Dim confirmedDeletionList As New List(Of Integer)
    Dim confirmed As Boolean = False
    For Each fid As Integer In operation.CopySelectedFeatures.FIDs
      'Delete Outlets and openings without asking
      Dim hasChildren As Boolean = False
      For i As Integer = 0 To _structLayer.Geometry.CulvertGroups.FeatureCount - 1
        If _structLayer.Geometry.CulvertGroups.TryGetStructureIndex(i) = fid Then
          hasChildren = True
          confirmed = True
          Exit For
        End If
      Next
      If Not hasChildren Then
        For i As Integer = 0 To _structLayer.Geometry.GateGroups.FeatureCount - 1
          If _structLayer.Geometry.GateGroups.TryGetStructureIndex(i) = fid Then
            hasChildren = True
            confirmed = True
            Exit For
          End If
        Next
      End If
      If Not hasChildren Then
        For i As Integer = 0 To _structLayer.Geometry.StructureTimeSeries.FeatureCount - 1
          If _structLayer.Geometry.StructureTimeSeries.TryGetStructureIndex(i) = fid Then
            hasChildren = True
            confirmed = True
            Exit For
          End If
        Next
      End If
      If Not hasChildren Then
        For i As Integer = 0 To _structLayer.Geometry.StructureRatingCurves.FeatureCount - 1
          If _structLayer.Geometry.StructureRatingCurves.TryGetStructureIndex(i) = fid Then
            hasChildren = True
            confirmed = True
            Exit For
          End If
        Next
      End If

      ' Yes keeps the structure for deletion, No leaves it out and moves on, and Cancel stops the
      ' whole deletion.
      If hasChildren Then
        Select Case MessageBox.Show("If you delete " + _structLayer.GetCMSTitle(fid) _
                        + ", the outlets, groups and openings associated with the structure will be deleted as well." _
                        + "  This cannot be undone." & vbCrLf & "Proceed?", "Warning: Deleting Outlets, Groups And Openings", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Warning)
          Case DialogResult.Yes
            confirmedDeletionList.Add(fid)
          Case DialogResult.Cancel
            ' The count shown is the number of structures kept for deletion before Cancel.
            If confirmedDeletionList.Count > 0 Then
              MessageBox.Show(confirmedDeletionList.Count.ToString & " of the structures you said you wanted to delete were not deleted because you cancelled.", "Deletion Cancelled", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            Return False
        End Select
      Else
        confirmedDeletionList.Add(fid)
      End If
    Next

    ' confirmed is set whenever any structure had children. If every prompt was answered No and
    ' every structure had children, this returns False and nothing in the selection is deleted.
    If confirmedDeletionList.Count = 0 Then
      If confirmed Then
        Return False 'Return false because we had kids and deleted the structures no problem
      Else
        Return True 'Return true because didnt need to ask and the selected features in op are correct
      End If
    ElseIf confirmedDeletionList.SequenceEqual(operation.CopySelectedFeatures.FIDs) Then
      Return True 'Return true because all the selected features we were asked to delete were confirmed
    Else
      'create a new operation because some of the deletions were cancelled
      Dim temp As New SelectedFeatureCollection
      For Each newFid As Integer In confirmedDeletionList
        temp.Add(newFid)
      Next
      ' operation is ByRef, so the caller continues with this narrowed operation, which holds only
      ' the confirmed FIDs.
      operation = New EditOperations.DeleteFeatures(Me, temp)
      Return True
    End If

  End Function

  Protected Overrides Function FinishAddingPoints() As Boolean
    If Not MyBase.FinishAddingPoints Then Return False
    ' The last FID in the layer is taken as the structure just finished.
    Dim fidOfNewStruct As Integer = _structLayer.FeatureCount - 1

    ' If placement fails, the new feature is removed and the add is reported as failed, so a
    ' structure that could not be placed is not kept.
    If Not UpdateStructure(fidOfNewStruct, True) Then
      CancelLastFeatureAdded()
      Return False
    End If

    Dim usEditor As New StructureEditor(Me, _structLayer, fidOfNewStruct, True, -1)
    usEditor.ShowDialog()

    Return True
  End Function

  ''' <summary>
  ''' Only bridges and inline structures are reoriented, and the flip is pushed on the undo stack.
  ''' Connections and lateral structures are left as drawn.
  ''' </summary>
  Public Sub EnsureStructureOrientation(structType As StructureLayer.StructureType, fid As Integer)
    Select Case structType
      Case StructureLayer.StructureType.Inline, StructureLayer.StructureType.Bridge
        If RASXS.IsBackwards(_structLayer, fid) Then
          ExecutePushUndo(New EditOperations.ReverseFeature(Me, fid, True), False)
        End If
      Case StructureLayer.StructureType.Connection
    End Select
  End Sub

  Public Sub ComputeSetRRRS(fID As Integer, Optional ByRef rivMap As RiverMap = Nothing)
    RASXS.ComputeSetRRRSInternal(_structLayer, fID, False, Nothing, rivMap)
  End Sub

#End Region

#Region "Import Pasting and Moving"

  Protected Overrides Sub AfterImportingFeaturesFromShape(newFids As List(Of Integer))
    MyBase.AfterImportingFeaturesFromShape(newFids)
    Using New PlotLayerConsolidator(SharedData.RasMapper)
      For i As Integer = 0 To newFids.Count - 1
        Dim fidOfNewStruct As Integer = newFids(i)
        If UpdateStructure(fidOfNewStruct, False) Then
          Dim usEditor As New StructureEditor(Me, _structLayer, fidOfNewStruct, True, -1)
        End If
      Next
    End Using
  End Sub

  Public Overrides Sub PasteFeaturesFromSharedData()

    Dim rs As List(Of Feature) = Nothing
    Dim addedFids = AddFeaturesFromSharedData(rs, True, Nothing, Nothing, Nothing)

    Dim errorsFlag As Boolean = False
    Dim errorMessage As String = "Could not paste some " + ActiveLayer.SimpleFeatureTypeName + "(s) because: "
    Dim deletedFids As New List(Of Integer)
    For i As Integer = 0 To rs.Count - 1
      Dim foundMatch As Boolean = False
      ' Only features that existed before the paste are searched, since the added FIDs are
      ' excluded from the end of the range. A pasted line matching an existing one passes that
      ' feature's index j to StructureEditor; otherwise -1 is passed.
      For j As Integer = 0 To _structLayer.FeatureCount - 1 - addedFids.Count
        If CType(rs(i), Polyline).EqualXY(_structLayer.Feature(j)) Then
          Dim fid As Integer = addedFids(i)

          If UpdateStructure(fid, False) Then
            Dim usEditor As New StructureEditor(Me, _structLayer, fid, True, j)
          Else
            deletedFids.Add(fid)

            ' Each failure appends the reason left in _errorMessage by UpdateStructure.
            errorMessage = errorMessage + vbCrLf + _errorMessage
            errorsFlag = True

          End If
          foundMatch = True
          Exit For
        End If
      Next

      If Not foundMatch Then
        Dim fid As Integer = addedFids(i)

        If UpdateStructure(fid, False) Then
          Dim usEditor As New StructureEditor(Me, _structLayer, fid, True, -1)
        Else
          deletedFids.Add(fid)

          errorMessage = errorMessage + vbCrLf + _errorMessage
          errorsFlag = True

        End If

      End If
    Next

    'If there was an error updating, delete the errored
    For index = deletedFids.Count - 1 To 0 Step -1
      DeleteFeature(deletedFids(index))
    Next


    'Show message
    If errorsFlag Then
      MessageBox.Show(errorMessage, "Could not paste some features", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End If
  End Sub

  Protected Overrides Function MoveEntireFeatures(raster As RasterM, delta As PointM, selFts As SelectedFeatureCollection, Optional allowToleranceRejections As Boolean = True) As Boolean
    ' Each moved structure is re-derived without prompts, and a failed update does not undo the
    ' move.
    If Not MyBase.MoveEntireFeatures(raster, delta, selFts, allowToleranceRejections) Then Return False
    For Each sf As SelectedFeature In selFts
      UpdateStructure(sf.FID, False)
    Next
    SharedData.RASMapperReplot()
    Return True
  End Function

  Protected Overrides Function OnFeatureClosing(fid As Integer) As Boolean
    If Not MyBase.OnFeatureClosing(fid) Then Return False
    ' The update result is ignored, so closing is never blocked by it.
    UpdateStructure(fid, False)
    Return True
  End Function


#End Region

#Region "Commiting Changes for Structure Feature"

  ''' <summary>
  ''' Level 1 of the ApplyAllEdits event chain.  This event is created as part of a SINGLE structure commit.  We do NOT have the
  ''' entire list of edited structure at the time we are doing this, but we do know which specific one.  We can update tied
  ''' layers such as XS if required because some values on the struct are derived from that XS, but if XS is ALSO being edited
  ''' some of those edits may not have been done yet.  Example, allow XS river station (or even river/reach) to be edited by the user
  ''' so that once edited, the values for US/DS XN etc can be looked up.  Until the XS edits are done, those values cannot be computed,
  ''' and so must be done in later stage after all edited XS have been committed.  In this case, the river stations MAY need to be
  ''' updated as part of THIS event, but if they change, those structs updated in this event will NOT see the changes.  Instead, the
  ''' XS will be updated with the new river stations and when the XS commited, then the event will be raised indirectly here because
  ''' the XS edits will flag the structure as edited, but if that subsequent edit of the structure corrects the XS, then updating the
  ''' values will still fail.
  ''' </summary>
  Protected Overrides Sub OnFeatureEditorSaving()
    MyBase.OnFeatureEditorSaving()

    For fid As Integer = 0 To _structLayer.FeatureCount - 1
      If Me.ActiveLayer.FeatureRowFilter(Me.ActiveLayer.FeatureRow(fid)) Then
        Select Case _editingStructureType
          Case StructureLayer.StructureType.Inline, StructureLayer.StructureType.Bridge

            'Since Undoing and redoing a moved XS messes with the reference between the feature and the structures feature we need to double check this
            Dim osRiverName = _structLayer.GetUSRiverName(fid)
            Dim osReachName = _structLayer.GetUSReachName(fid)
            Dim osrsName = _structLayer.GetUSRiverStationName(fid)
            Dim xsFT = RiverMap.GetCrossSectionsOnReach(osRiverName, osReachName).Find(Function(xs) xs.Name = osrsName)
            Dim needToCompUSDist = False
            ' Recompute is forced when the upstream XS named on the structure no longer exists on
            ' its reach, or when its cached polyline no longer matches its current shape. The
            ' cache is filled only in the constructor, so this compares against the XS shape from
            ' when editing started.
            If xsFT Is Nothing OrElse (_structToXSPolyline.ContainsKey(Me.ActiveLayer.FeatureRow(fid)) AndAlso Not _structToXSPolyline(Me.ActiveLayer.FeatureRow(fid)).EqualXY(_structLayer.Geometry.XS.GetPolyline(xsFT.ID))) Then
              'If XS cache shows that we thought it was on the other side of the downstream XS, let's assume that the XS has been moved
              'Scenario must be that the XS described in the structure moved, an edit to the XS string was processed and even if an edit to restore the XS 
              'to its previous state is processed, the change to the topology might not be restored until the Edit is redone.  If we change the US 
              'XS as a result of that UNDO the USDS change hasn't been applied yet and may not come unless the user Redos in a subsequent propogation, and so
              'This change will not be in play during the bnd update in the subsequent propogation unless another user change also then also propogates.
              'Normally you would hope that the enclosing XS update would propogate a new event on the struct but if the struct has already been updated it wont.
              'so, just to be safe we need to compute USDist and send back
              needToCompUSDist = True
            End If
            'This will update the US bnd to the upstream XS, but the XS String has not been updated by the XS edit bin update yet
            'So the end of the bnd will be at the old XS (at least for moving upstream it will) so we have to do another fix up later once the updates are there
            ComputeAndSetUSDSXS(fid)

            'If the XS are in a different river now then the distance from XS will be unreliable, we have to update that here below as well
            'because the node wont move but the XS it references will, so a later round of updates will not find that the XS has moved and wont invoke this update
            '(at least not for the river reach change case and the US change case, the DS change case will.  mainly for moving upstream)
            If (osRiverName = _structLayer.GetUSRiverName(fid) AndAlso osReachName = _structLayer.GetUSReachName(fid) AndAlso
                osrsName = _structLayer.GetUSRiverStationName(fid) AndAlso
                needToCompUSDist) OrElse
               Not (osRiverName = _structLayer.GetUSRiverName(fid) AndAlso osReachName = _structLayer.GetUSReachName(fid) AndAlso
                    osrsName = _structLayer.GetUSRiverStationName(fid)) Then
              ComputeAndSetUSDistance(fid)
            End If

        End Select
      End If
    Next
  End Sub
#End Region

#Region "Misc Methods"
  Private Function UpdateStructure(fid As Integer, showMessageBoxes As Boolean) As Boolean


    ' The type is set before anything reads it, because ComputeUSXSDistance and
    ' ComputeAndSetDSDistance test GetStructureType. It is set only when empty, so an existing
    ' type is never overwritten.
    Dim editType As StructureLayer.StructureType = _editingStructureType
    Dim autoUpdate As Boolean = _structLayer.GetAutoUpdate(fid)
    'Set the correct structure type on the feature
    If String.IsNullOrEmpty(_structLayer.GetStructureType(fid)) Then
      _structLayer.SetStructureType(fid, editType.ToString)
    End If

    Dim dsstr As String = Nothing
    Dim tsstr As String = Nothing
    ' Last-edited is stored as the HEC date string and time string joined by one space.
    Hec.Dss.Time.DateTimeToHecDateTime(Date.Now, dsstr, tsstr)
    _structLayer.SetLastEdited(fid, dsstr + " " + tsstr)

    'Set betas
    If Not SetUpdateRiverStations(fid, _errorMessage, showMessageBoxes, False) Then Return False

    ' The last argument is the prompt flag. Bridges and inline structures get their profile from
    ' terrain without being asked, while other types are asked when auto-update is off.
    SetElevationUpdate(fid, False, editType <> StructureLayer.StructureType.Inline AndAlso editType <> StructureLayer.StructureType.Bridge)

    If autoUpdate Then
      Return True
    End If

    If editType = StructureLayer.StructureType.Inline OrElse editType = StructureLayer.StructureType.Bridge Then
      ' The original river, reach and station are saved so they can be restored if the user
      ' declines the new station.
      Dim ordRS As Double = _structLayer.GetRiverStationComputed(fid)
      Dim ordREN As String = _structLayer.GetRiverStationName(fid)
      Dim orRivN As String = _structLayer.GetRiverName(fid)
      Dim orReaN As String = _structLayer.GetReachName(fid)
      ComputeSetRRRS(fid, RiverMap)
      Dim widthDist As Single = ComputeUSXSDistance(fid, _structLayer.GetWidth(fid))
      ' Auto-update structures have already returned, so autoUpdate is False here. alwaysAsk
      ' therefore equals the UpdateStructureRiverStations setting, and doNotAsk is False.
      Dim alwaysAsk As Boolean = autoUpdate OrElse _structLayer.Geometry.EditorSettings.UpdateStructureRiverStations
      Dim doNotAsk As Boolean = autoUpdate

      Dim promptForm = New PromptInlineBridgeUpdate(_structLayer.GetRiverStationName(fid), ordREN, widthDist, _structLayer.GetUSWeirDistance(fid), Not alwaysAsk, Not doNotAsk)
      Dim res = promptForm.ShowDialog
      ' Cancel, or OK without UseNewRS, restores all four values. The profile and US distance
      ' choices below apply only on OK.
      If res = DialogResult.Cancel OrElse (res = DialogResult.OK AndAlso Not promptForm.UseNewRS) Then
        'Hand back value to original if requested by user
        _structLayer.SetRiverStationComputed(fid, ordRS)
        _structLayer.SetRiverStationName(fid, ordREN)
        _structLayer.SetRiverName(fid, orRivN)
        _structLayer.SetReachName(fid, orReaN)
      End If


      If res = DialogResult.OK Then
        If promptForm.UseNewProfile Then
          SetElevationUpdate(fid, True, False)
        End If
        ' A NaN width means no width is set, so the US distance is kept.
        If promptForm.UseNewUSDist AndAlso Not Double.IsNaN(_structLayer.GetWidth(fid)) Then
          _structLayer.SetUSWeirDistance(fid, widthDist)
        End If
      End If
    End If
    Return True
  End Function

  Private Function UpdateStructures(fids As IList(Of Integer), ByRef errors As List(Of String)) As List(Of Boolean)
    Dim successful As New List(Of Boolean)
    errors = New List(Of String)
    For i As Integer = 0 To fids.Count - 1
      successful.Add(UpdateStructure(fids(i), False))
      errors.Add(_errorMessage)
    Next
    Return successful
  End Function

  ''' <summary>
  ''' doUpdate is true for auto-update structures or when force is set. The context-menu "River
  ''' Stations" actions pass force, so they recompute regardless of the editor setting. Returns
  ''' False when the structure cannot be placed.
  ''' </summary>
  Public Function SetUpdateRiverStations(fid As Integer, ByRef errorMessage As String, showMessageBoxes As Boolean, force As Boolean) As Boolean
    Dim usXSFID As Integer, ignore As Integer
    errorMessage = "This structure is invalid for the following reasons:"
    Dim doUpdate As Boolean = _structLayer.GetAutoUpdate(fid) OrElse force
    Select Case _editingStructureType
      Case StructureLayer.StructureType.Lateral
        EnsureStructureOrientation(_editingStructureType, fid)
        If doUpdate OrElse _structLayer.Geometry.EditorSettings.UpdateStructureRiverStations Then
          Dim newRiverStation = _structLayer.FindBoundingRiverStationWithPoint(fid, _structLayer.GetPolyline(fid).PointM(0), usXSFID, ignore, _errorMessage, Nothing)
          ' A result of -1 means no bounding cross section was found for the first point.
          If newRiverStation = -1 Then
            If showMessageBoxes Then
              errorMessage = "To add a Lateral Structure, add Cross Sections to the geometry first. "
              MessageBox.Show(errorMessage, "Error Placing Structure", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            Return False
          End If
          ' The first point's upstream bounding XS sets both the structure's own river, reach and
          ' station and its US end. The station name is the computed number as text.
          _structLayer.SetRiverName(fid, _structLayer.Geometry.XS.GetRiverName(usXSFID))
          _structLayer.SetReachName(fid, _structLayer.Geometry.XS.GetReachName(usXSFID))
          _structLayer.SetRiverStationComputed(fid, newRiverStation)
          _structLayer.SetRiverStationName(fid, newRiverStation.ToString)

          _structLayer.SetUSRiverName(fid, _structLayer.Geometry.XS.GetRiverName(usXSFID))
          _structLayer.SetUSReachName(fid, _structLayer.Geometry.XS.GetReachName(usXSFID))
          _structLayer.SetUSRiverStationName(fid, _structLayer.Geometry.XS.GetRiverStationName(usXSFID))
          _structLayer.SetUSType(fid, "XS")
          If doUpdate OrElse _structLayer.Geometry.EditorSettings.UpdateStructureRiverStations Then
            'XS must go first because the ComputeLateralDistanceToXS relies on upstream name being set
            ComputeConnectionEnds(fid, False, True, True)
            ComputeAndSetUSDistance(fid)
            ComputeAndSetDSDistance(fid)
          End If

        End If

      Case StructureLayer.StructureType.Connection
        If doUpdate OrElse _structLayer.Geometry.EditorSettings.UpdateStructureRiverStations Then

          ComputeConnectionEnds(fid, True, True, False)

          If String.IsNullOrEmpty(_structLayer.GetConnectionName(fid)) Then
            _structLayer.SetConnectionName(fid, _structLayer.GetDSSA2DName(fid) + " To " + _structLayer.GetUSSA2DName(fid))
          End If
        End If

      ' This branch also covers StructureType.None, so any unrecognised layer is handled like a
      ' bridge.
      Case Else
        ' Bridges and inline structures need at least two cross sections.
        If _structLayer.Geometry.XS.FeatureCount < 2 Then
          errorMessage = "To add a 1D Bridge/Culvert centerline, add Cross Sections to the geometry first. " + vbCrLf + vbCrLf + "To add a 2D Bridge centerline in a 2D Flow Area, use the SA/2D Connection and select the 'Bridge' Structure Type."
          If showMessageBoxes Then
            MessageBox.Show(errorMessage, "Error Placing Structure", MessageBoxButtons.OK, MessageBoxIcon.Error)
          End If

          Return False
        End If
        If doUpdate OrElse _structLayer.Geometry.EditorSettings.UpdateStructureRiverStations Then
          ComputeSetRRRS(fid, RiverMap)

          ' The message assumes these stay blank when the centerline does not cross a reach
          ' exactly once.
          If _structLayer.GetRiverName(fid) = "" OrElse _structLayer.GetReachName(fid) = "" OrElse _structLayer.GetRiverStationName(fid) = "" Then
            errorMessage = errorMessage + " The structure does Not intersect a River Reach Or it intersects multiple times.  It must intersect a River Reach only once."
            If showMessageBoxes Then
              MessageBox.Show(errorMessage, "Error Placing Structure", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            Return False
          End If
        End If
        ' Orientation is checked after the station is computed, and a reversed line is flipped
        ' through an undoable operation.
        EnsureStructureOrientation(_editingStructureType, fid)

        If doUpdate Then

          ComputeAndSetUSDSXS(fid)
          If _structLayer.GetDSRiverName(fid) = "" OrElse _structLayer.GetDSReachName(fid) = "" OrElse _structLayer.GetDSRiverStationName(fid) = "" OrElse
             _structLayer.GetUSRiverName(fid) = "" OrElse _structLayer.GetUSReachName(fid) = "" OrElse _structLayer.GetUSRiverStationName(fid) = "" Then
            If _structLayer.GetDSRiverName(fid) = "" OrElse _structLayer.GetDSReachName(fid) = "" OrElse _structLayer.GetDSRiverStationName(fid) = "" Then
              errorMessage = errorMessage + " The structure Is missing a downstream cross section.  It must have a downstream cross section."
            Else
              errorMessage = errorMessage + " The structure Is missing an upstream cross section.  It must have an upstream cross section."
            End If

            If showMessageBoxes Then
              MessageBox.Show(errorMessage, "Error Placing Structure", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
          End If

          If Not Double.IsNaN(_structLayer.GetWidth(fid)) Then
            Dim widthToUSCLDist As Single = ComputeUSXSDistance(fid, _structLayer.GetWidth(fid))
            _structLayer.SetUSWeirDistance(fid, widthToUSCLDist)

          End If

        End If
    End Select

    Return True
  End Function

  ''' <summary>
  ''' The US weir distance and the LW HW distance get the same value. Nothing is written when width
  ''' is NaN.
  ''' </summary>
  Private Sub ComputeAndSetUSDistance(fid As Integer)
    If Not Double.IsNaN(_structLayer.GetWidth(fid)) Then
      Dim widthToUSCLDist As Single = ComputeUSXSDistance(fid, _structLayer.GetWidth(fid))
      _structLayer.SetUSWeirDistance(fid, widthToUSCLDist)
      _structLayer.SetLWHWDistance(fid, widthToUSCLDist)
    End If
  End Sub

  ''' <summary>
  ''' Only lateral structures whose DS end is an XS get a tail-water distance.
  ''' </summary>
  Private Sub ComputeAndSetDSDistance(fid As Integer)
    If _structLayer.GetStructureType(fid) = "Lateral" _
       AndAlso _structLayer.GetDSType(fid) = "XS" Then
      Dim dsXSFID As Integer = _structLayer.Geometry.XS.GetFeatureByName(RASXS.FormNameUsingRRRS(_structLayer.GetDSRiverName(fid),
                                                                                                 _structLayer.GetDSReachName(fid),
                                                                                                 _structLayer.GetDSRiverStationName(fid), ""))

      Dim widthToDSCLDist As Single = ComputeLateralDistanceToXS(fid, dsXSFID)
      _structLayer.SetLWTWDistance(fid, widthToDSCLDist)
    End If
  End Sub

  Private Sub ComputeAndSetUSDSXS(fid As Integer)

    'Set US and DS XS values for the structure

    Dim XsList As List(Of RiverMap.CrossSection) = RiverMap.GetCrossSectionsOnReach(_structLayer.GetRiverName(fid),
                                                                             _structLayer.GetReachName(fid))
    Dim prevXS As RiverMap.CrossSection = Nothing
    For index As Integer = 0 To XsList.Count - 1

      ' Stations are compared as numbers after keeping only digits and '.', so a name such as
      ' "105.2*" compares as 105.2. The first XS below the structure's station becomes downstream
      ' and the one before it becomes upstream. This pairing holds only when XsList runs from high
      ' to low station. Example: stations 500, 400, 300 and a structure at 350 give US 400 and DS
      ' 300.
      If Double.Parse(New String(_structLayer.Geometry.XS.GetRiverStationName(XsList(index).ID).Where(Function(c) Char.IsDigit(c) OrElse c = ".").ToArray)) <
         Double.Parse(New String(_structLayer.GetRiverStationName(fid).Where(Function(c) Char.IsDigit(c) OrElse c = ".").ToArray)) Then

        ' If the first XS is already below the structure there is no upstream XS, and the US and
        ' DS attributes are left unchanged. The same happens when no XS lies below the structure.
        If prevXS Is Nothing Then Exit For
        _structLayer.SetUSRiverName(fid, prevXS.Reach.River.Name)
        _structLayer.SetUSReachName(fid, prevXS.Reach.Name)
        _structLayer.SetUSRiverStationName(fid, prevXS.Name)
        _structLayer.SetUSType(fid, "XS")

        _structLayer.SetDSRiverName(fid, XsList(index).Reach.River.Name)
        _structLayer.SetDSReachName(fid, XsList(index).Reach.Name)
        _structLayer.SetDSRiverStationName(fid, XsList(index).Name)
        _structLayer.SetDSType(fid, "XS")
        Return
      End If
      prevXS = XsList(index)

    Next
  End Sub

  Public Function ComputeUSXSDistance(fid As Integer, width As Single) As Single

    Dim upXSFID As Integer = _structLayer.Geometry.XS.GetFeatureByName(RASXS.FormNameUsingRRRS(_structLayer.GetUSRiverName(fid),
                                                                                _structLayer.GetUSReachName(fid),
                                                                                _structLayer.GetUSRiverStationName(fid), ""))
    ' Lateral structures use the bank projection instead of the offset line, so the width argument
    ' has no effect for them.
    If _structLayer.GetStructureType(fid) = "Lateral" Then
      Return ComputeLateralDistanceToXS(fid, upXSFID)
    End If

    'Calc US XS
    Dim pl As Polyline = _structLayer.GetPolyline(fid)
    Dim w = width
    Dim lln As PointMs = Nothing
    Dim lln1 As PointMs = Nothing
    ' The structure line is offset by width, and only lln1, one of the two offset lines, is
    ' intersected with the river centerline.
    pl.GetOffsetPolygon(w, lln, lln1)
    Dim l1 As New Polyline(lln1)

    ' River features are looked up by the name "River - Reach", built from the upstream names.
    Dim nearestRiver As Integer = _structLayer.Geometry.River.GetFeatureByName(_structLayer.GetUSRiverName(fid) + " - " + _structLayer.GetUSReachName(fid))
    Dim thisStream = _structLayer.Geometry.River.GetPolyline(nearestRiver)
    Dim streamWidthInt = thisStream.GetLineIntersection(l1)
    Dim distAlong2 As Double = 0
    If streamWidthInt IsNot Nothing Then
      Dim pAlong = streamWidthInt.APointOnPolyline
      distAlong2 = thisStream.DistanceAlong(pAlong)
    Else
      Console.WriteLine()
    End If

    Dim pAlong1a = thisStream.GetLineIntersection(_structLayer.Geometry.XS.GetPolyline(upXSFID)).APointOnPolyline
    Dim distAlong1 As Double = thisStream.DistanceAlong(pAlong1a)


    ' The result is the along-river distance from the upstream XS crossing to where the
    ' width-offset line crosses the river. For example, 1250 minus 1200 gives 50. If the offset
    ' line does not cross the river, distAlong2 stays 0 and the result is minus distAlong1.
    Return distAlong2 - distAlong1
  End Function

  ''' <summary>
  ''' Non-lateral structures get NaN.
  ''' </summary>
  Private Function ComputeLateralDistanceToXS(fid As Integer, usXSFID As Integer) As Single
    If _structLayer.GetStructureType(fid) <> "Lateral" Then
      Return Single.NaN
    End If
    'This makes the assumption that the downstream river station has been computed and the distance along the bank from US XS to DS XS is proportional to distance to XS

    'project onto bank
    'point on the structure
    Dim dist As Double
    Dim param As PointOnPolyline = _structLayer.Geometry.XS.GetPolyline(usXSFID).NearestPointOnPolyline(
      _structLayer.GetPolyline(fid).FirstPointM, dist)

    Dim xsSeg As SegmentM = _structLayer.Geometry.XS.GetPolyline(usXSFID).Segment(param.SegmentIndex)
    Dim extensionLength As Double = dist
    Dim lastLen As Double = Double.MaxValue
    Dim newDist As Double
    Do While (Math.Abs(lastLen - newDist) > 0.001)
      lastLen = newDist
      extensionLength *= 2
      xsSeg.Extend(extensionLength)
      Dim temp As New PointMs
      temp.Add(xsSeg.A)
      temp.Add(xsSeg.B)
      Dim newPL As New Polyline(temp)
      newPL.NearestPointOnPolyline(_structLayer.GetPolyline(fid).FirstPointM, newDist)
    Loop


    Return newDist

  End Function

  Public Sub SetElevationUpdate(fid As Integer, force As Boolean, promptMsg As Boolean)
    Dim autoUpdate As Boolean = _structLayer.GetAutoUpdate(fid)
    Dim willUpdate As Boolean = True
    If Not autoUpdate AndAlso Not force Then
      If promptMsg AndAlso MessageBox.Show("Would you Like to update this structure's profile using the terrain?",
                                    "Update Profile?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
        willUpdate = False
      End If
    End If
    If willUpdate Then
      _structLayer.SetProfileTrackTerrain(fid)
    End If
  End Sub

  'This function should create seperate routines one for determining thing and another for updating attributes once determined
  'then this can be modified to take into account the form weights and track ends as long as the downstream changes didnt cause
  'the ends to change.
  Public Sub ComputeConnectionEnds(fid As Integer, setUS As Boolean, setDS As Boolean, Optional compareXS As Boolean = False)
    Dim tmpPolyline = _structLayer.GetPolyline(fid)
    Dim startP As PointOnPolyline = tmpPolyline.PointAtFraction(0)

    'for points at start and end of the line
    'If start is with a storage area then start connects at storage area
    'If start is inside a 2d flow area then start connects at 2dflowarea
    '  priority given to SA if in both
    For i = 0 To _structLayer.Geometry.StorageArea.FeatureCount - 1
      If _structLayer.Geometry.StorageArea(i).Contains(startP.PointM) Then
        If setUS Then
          _structLayer.SetUSType(fid, "SA")
          _structLayer.SetUSSA2DName(fid, _structLayer.Geometry.StorageArea.GetFeatureName(i))
        End If

        If setDS Then
          _structLayer.SetDSType(fid, "SA")
          _structLayer.SetDSSA2DName(fid, _structLayer.Geometry.StorageArea.GetFeatureName(i))
        End If
        Return
      End If
    Next
    For i = 0 To _structLayer.Geometry.MeshPerimeters.FeatureCount - 1
      If _structLayer.Geometry.MeshPerimeters(i).Contains(startP.PointM) Then
        If setUS Then
          _structLayer.SetUSType(fid, "2D")
          _structLayer.SetUSSA2DName(fid, _structLayer.Geometry.D2FlowArea.GetFeatureName(i))
        End If

        If setDS Then
          _structLayer.SetDSType(fid, "2D")
          _structLayer.SetDSSA2DName(fid, _structLayer.Geometry.D2FlowArea.GetFeatureName(i))
        End If
        Return
      End If
    Next

    'If the Structure start/end point doesnt lie in an SA/2D then
    '  Draw a right/left seems that crosses the start point buffered along the line by 0.5 ft (width of the line) with the SA2D
    '    Never hurts to see which one is closest to being on both sides of the line if it crosses
    '  keep track of which things were on both sides (hit the line) and which ones werent (which end we want)
    '  if there was one on both sides (spanned a line) then choose that and if there were more than one choose the one where the crossing point is closest
    '  if there was NOT on that spanned a line then choose on the DS end that crossEachSeg the XS (if a simple straight line then this should end at the bank)

    Dim bestUSSA2DName As String = ""
    Dim bestDSSA2DName As String = ""
    Dim bestUSFID = -1
    Dim bestDSFID = -1
    Dim bestUSDist As Double = Double.MaxValue
    Dim bestDSDist As Double = Double.MaxValue

    ' When the start point is inside no area, each storage area and mesh perimeter is assigned to
    ' the US or DS side by the sign of the cross product. A negative value goes to US, and on each
    ' side the boundary nearest the start point wins.
    For i = 0 To _structLayer.Geometry.StorageArea.FeatureCount - 1
      Dim distToPoly As Double

      Dim nearestPt = _structLayer.Geometry.StorageArea(i).NearestPointOnPolyline(startP.PointM, distToPoly)

      If Utilities.Vector.CrossProduct(CType(tmpPolyline.Segment(startP.SegmentIndex).A, PointM),
                                       CType(tmpPolyline.Segment(startP.SegmentIndex).B, PointM),
                                       CType(nearestPt.PointM, PointM)) < 0 Then
        If distToPoly < bestUSDist Then
          bestUSDist = distToPoly
          bestUSFID = i
          bestUSSA2DName = "SA"
        End If
      Else
        If distToPoly < bestDSDist Then
          bestDSDist = distToPoly
          bestDSFID = i
          bestDSSA2DName = "SA"
        End If


      End If
    Next
    ' The strict '<' means that on equal distances a storage area found in the loop above is kept
    ' over a mesh perimeter.
    For i = 0 To _structLayer.Geometry.MeshPerimeters.FeatureCount - 1
      Dim distToPoly As Double
      Dim nearestPt = _structLayer.Geometry.MeshPerimeters(i).NearestPointOnPolyline(startP.PointM, distToPoly)

      If Utilities.Vector.CrossProduct(CType(tmpPolyline.Segment(startP.SegmentIndex).A, PointM),
                                       CType(tmpPolyline.Segment(startP.SegmentIndex).B, PointM),
                                       CType(nearestPt.PointM, PointM)) < 0 Then
        If distToPoly < bestUSDist Then
          bestUSDist = distToPoly
          bestUSFID = i
          bestUSSA2DName = "2D"
        End If
      Else
        If distToPoly < bestDSDist Then
          bestDSDist = distToPoly
          bestDSFID = i
          bestDSSA2DName = "2D"
        End If


      End If
    Next

    ' With compareXS, the bounding cross sections compete with the areas on distance, so an end
    ' can be set to an XS rather than an SA or 2D area.
    If compareXS Then
      Dim usRiverStaion As Integer
      Dim dsRiverStation As Integer
      Dim dsEndRiverStation As Integer
      _structLayer.FindBoundingRiverStationWithPoint(fid, _structLayer.GetPolyline(fid).PointM(0), usRiverStaion, dsRiverStation, _errorMessage, Nothing)
      _structLayer.FindBoundingRiverStationWithPoint(fid, _structLayer.GetPolyline(fid).PointM(_structLayer.GetPolyline(fid).PointMCount - 1), dsRiverStation, dsEndRiverStation, _errorMessage, Nothing)
      Dim distToPoly As Double

      _structLayer.Geometry.XS(usRiverStaion).NearestPointOnPolyline(_structLayer.GetPolyline(fid).PointM(0), distToPoly)

      If distToPoly < bestUSDist Then
        bestUSDist = distToPoly
        bestUSFID = usRiverStaion
        bestUSSA2DName = "XS"
      End If

      'If we want the DS then we cant use the usRiverstation to find the first upstream point because then
      'the result would always be the same river station.
      'this, for now, is good enough, just gets the next closest XS (have to test some situations to see which downstream crosses and if that is what we want (intuitively it should be))

      'This basically works for now, but could be smarter, if you change the strucutre from a downstream to an upstream then the FindBoundingRS will computer the same thing first time and loop forever
      'The ignore set below is only populated when the DS river station is backtracked to, i.e. only when the strucutre end is moved over the DS XS.
      'The ONLY weird case left is when moving downstream we ask for river stations covering small portions of the structure or very short structures with sharp angles
      'i.e basically tiny little pieces each of which is upstream of one XS.  Even in this case as long as some of the DOWNSTREAM structure is the same, one of the
      'points going downstream, then the search will move on.  Only when the upstream side of ONE section of the structure is greater than the DS side for ALL
      'the sections in a weird path will it loop.
      '
      'If somehow a path is enabled such that a structure has to be backtracked over every XS upstream of the structure, before we can get to the DS XS then
      'this will fail/ get caught in a loop when the structure is still inside the NSDC region.

      'Walk downstream until we get to the DS XS, dont ignore the first XS if it was the one we started from, but do ignore
      'the subsequent ones.  Once we backtrack to the DS XS then we can stop and add it.
      Dim ignoreThese As HashSet(Of Integer) = New HashSet(Of Integer)
      Dim usCrossSection As RiverMap.CrossSection = RiverMap.GetCrossSection(usRiverStaion)
      Dim currentCS = usCrossSection
      Do Until currentCS Is Nothing OrElse currentCS.ID = dsEndRiverStation
        ignoreThese.Add(currentCS.ID)
        currentCS = currentCS.DownstreamCrossSection()
      Loop

      currentCS = usCrossSection.UpstreamCrossSection()
      Do Until currentCS Is Nothing
        ignoreThese.Add(currentCS.ID)
        currentCS = currentCS.UpstreamCrossSection()
      Loop


      Dim dsBoundRiverStation As Integer
      _structLayer.FindBoundingRiverStationWithPoint(fid, _structLayer.GetPolyline(fid).PointM(0), usRiverStaion, dsBoundRiverStation, _errorMessage, ignoreThese)
      ' A result of -1 means every candidate was ignored, so dsEndRiverStation, found from the
      ' last structure point, is used instead.
      If dsBoundRiverStation = -1 Then
        'It ignored the DS XS, probably because we are moving it upstream and it started at the DS XS and walked all the way back upstream
        'This is not the actual DS XS point, its just the USPoint that defined the us cross section from the first analysis, so now we should set this to the XS
        'and see if it interesects us ALL the way up, if it does we reach the usRiverStation through the path and backtrack thereby adding it.  If not, we will discover that too.
        dsBoundRiverStation = dsEndRiverStation
      End If
      Dim distToPoly2 As Double
      _structLayer.Geometry.XS(dsBoundRiverStation).NearestPointOnPolyline(_structLayer.GetPolyline(fid).PointM(0), distToPoly2)

      If distToPoly2 < bestDSDist Then
        bestDSDist = distToPoly2
        bestDSFID = dsBoundRiverStation
        bestDSSA2DName = "XS"
      End If
    End If

    ' A FID of -1 means nothing was found on that side, and that end's attributes are left
    ' unchanged. The type string chosen decides which name attributes are written.
    If bestUSFID <> -1 AndAlso setUS Then
      _structLayer.SetUSType(fid, bestUSSA2DName)
      If bestUSSA2DName = "SA" Then
        _structLayer.SetUSSA2DName(fid, _structLayer.Geometry.StorageArea.GetFeatureName(bestUSFID))
      ElseIf bestUSSA2DName = "2D" Then
        _structLayer.SetUSSA2DName(fid, _structLayer.Geometry.D2FlowArea.GetFeatureName(bestUSFID))
      ElseIf bestUSSA2DName = "XS" Then
        _structLayer.SetUSRiverName(fid, _structLayer.Geometry.XS.GetRiverName(bestUSFID))
        _structLayer.SetUSReachName(fid, _structLayer.Geometry.XS.GetReachName(bestUSFID))
        _structLayer.SetUSRiverStationName(fid, _structLayer.Geometry.XS.GetRiverStationName(bestUSFID))
      End If
    End If

    If bestDSFID <> -1 AndAlso setDS Then
      _structLayer.SetDSType(fid, bestDSSA2DName)
      If bestDSSA2DName = "SA" Then
        _structLayer.SetDSSA2DName(fid, _structLayer.Geometry.StorageArea.GetFeatureName(bestDSFID))
      ElseIf bestDSSA2DName = "2D" Then
        _structLayer.SetDSSA2DName(fid, _structLayer.Geometry.D2FlowArea.GetFeatureName(bestDSFID))
      ElseIf bestDSSA2DName = "XS" Then
        _structLayer.SetDSRiverName(fid, _structLayer.Geometry.XS.GetRiverName(bestDSFID))
        _structLayer.SetDSReachName(fid, _structLayer.Geometry.XS.GetReachName(bestDSFID))
        _structLayer.SetDSRiverStationName(fid, _structLayer.Geometry.XS.GetRiverStationName(bestDSFID))
      End If
    End If
  End Sub

#End Region

#Region "ContextMenu"
  Public Overrides Sub OnTreeviewLayerRightClicked(cms As ContextMenuStrip)
    MyBase.OnTreeviewLayerRightClicked(cms)

    ' add things to the context menu that pertain to editing the layer

    'Insert things after this particular entry
    Dim InsertAfter As String = "Stop Editing"

    Dim insertI As Integer = -1
    For i As Integer = 0 To cms.Items.Count - 1
      If cms.Items(i).Text.Contains(InsertAfter) Then
        insertI = i
        Exit For
      End If
    Next
    ' When "Stop Editing" is not found, insertI goes from -1 to 0 and the item is placed at the
    ' top.
    insertI += 1 'dont add after, add right after that one so beneath it


    ' Editing applies to the selected features, or if there aren't any, all polygons that can be edited. see EditableFeatures and SelectedFeatures: base class properties.
    Dim numFeaturesSelected As String = ActiveLayer.FilteredFeatureCount.ToString + " of " + ActiveLayer.FilteredFeatureCount.ToString
    Dim updateMI = New ToolStripMenuItem("Update " & ActiveLayer.LayerName & "  " & numFeaturesSelected.InParentheses, My.Resources.LightningBolt_16)
    cms.Items.Insert(insertI, updateMI)
    updateMI.Enabled = ActiveLayer.FeatureCount > 0

    If Me.StructureTypeWeAreEditing <> StructureLayer.StructureType.Connection Then
      updateMI.DropDownItems.Add("River Stations", My.Resources.RiverStation_16,
                               Sub(ob, ev)
                                 For fid As Integer = 0 To _structLayer.FeatureCount - 1
                                   If Me.ActiveLayer.FeatureRowFilter(Me.ActiveLayer.FeatureRow(fid)) Then
                                     SetUpdateRiverStations(fid, Nothing, False, True)
                                   End If
                                 Next
                               End Sub)
    End If
    Dim updElevMI = New ToolStripMenuItem("Elevation Profiles from Terrain", My.Resources.XS_StaElev_16,
                                                 Sub(ob, ev)
                                                   If _structLayer.Geometry.Terrain Is Nothing Then
                                                     MessageBox.Show("Error cutting from terrain - check Geometry/Terrain Association.")
                                                     Exit Sub
                                                   End If
                                                   For fid As Integer = 0 To _structLayer.FeatureCount - 1
                                                     If Me.ActiveLayer.FeatureRowFilter(Me.ActiveLayer.FeatureRow(fid)) Then
                                                       SetElevationUpdate(fid, True, False)
                                                     End If
                                                   Next
                                                 End Sub)
    updateMI.DropDownItems.Add(updElevMI)

    If Me.StructureTypeWeAreEditing = StructureLayer.StructureType.Connection Then
      Dim atLeastOneXSInGeometry As Boolean = Me.ActiveLayer.FilteredFeatureCount <> 0
      Dim tsAction As EventHandler = Nothing
      If atLeastOneXSInGeometry Then
        For index As Integer = 0 To ActiveLayer.FeatureCount - 1
          If ActiveLayer.FeatureRowFilter(ActiveLayer.FeatureRow(index)) Then
            ' Only the first feature passing the filter is bound, and lInd keeps its index for the
            ' handler.
            Dim lInd = index
            tsAction = Sub(ob, ev)
                         EditStructureBreaklines(lInd)
                       End Sub
            Exit For
          End If
        Next
      End If

      insertI += 1
      Dim editBreaklinesMI = New System.Windows.Forms.ToolStripMenuItem("Edit 2D Connection Breakline Properties", My.Resources.Edit_table_16, tsAction)
      cms.Items.Insert(insertI, editBreaklinesMI)
      ' When no feature passes the filter, tsAction stays Nothing and the item is disabled.
      If Not atLeastOneXSInGeometry Then
        editBreaklinesMI.Enabled = False
      End If

      Dim enforceBreaklinesMI As New ToolStripMenuItem("Enforce All 2D Connections As Breaklines", My.Resources.MeshBreakline_16,
                                                       Sub(ob, ev)
                                                         EnforceSA2DAsBreaklines(Nothing)
                                                       End Sub)
      insertI += 1
      cms.Items.Insert(insertI, enforceBreaklinesMI)
      enforceBreaklinesMI.Enabled = False
      ' Enforcing needs an enabled breakline editor and at least one mesh perimeter.
      If editBreaklinesMI.Enabled AndAlso _structLayer.Geometry.MeshPerimeters.FeatureCount > 0 Then
        enforceBreaklinesMI.Enabled = True
      End If
    End If
  End Sub

  Public Overrides Sub OnFeatureRightClicked(fid As Integer, HitPt As PointM, cms As ContextMenuStrip)
    MyBase.OnFeatureRightClicked(fid, HitPt, cms)

    ' add things to the context menu that pertain to editing this particular feature
    If Me.ActiveLayer.SelectedFeatures.Count = 0 Then Exit Sub
    'Insert to the right of the feature name and the :
    Dim insertAfter As String = ActiveLayer.SimpleFeatureTypeName + ":"
    Dim insertI As Integer = 0
    For i As Integer = 0 To cms.Items.Count - 1
      If cms.Items(i).Text.Contains(insertAfter) Then
        insertI = i
        Exit For
      End If
    Next
    ' If the header item is not found, the items go after the first entry.
    insertI += 1


    ' The FID is copied to a local so the handler edits the feature that was right-clicked.
    Dim FIDHolder As Integer = fid

    Dim propertiesMI = New ToolStripMenuItem("  Edit " + ActiveLayer.SimpleFeatureTypeName, My.Resources.Edit_table_16,
                                                    Sub(ob, ev)
                                                      'If the structure is NOT selected when we right click then we would have just edited 1 structure
                                                      'if its not selected, but there were tons of others, they arent updated here because of the underlyingthreadwork.
                                                      'so we need to make sure the right click menu is consistent with the table display.
                                                      Dim mep As New StructureEditor(Me, _structLayer, FIDHolder, False)
                                                      mep.ShowDialog()
                                                      Me.ActiveLayer.ValidateSelectedFeatures()
                                                    End Sub)
    cms.Items.Insert(insertI, propertiesMI)
    insertI += 1

    ' The selection is copied when the menu opens, so both update actions use those FIDs even if
    ' the selection changes before a click.
    Dim l_selected = Me.ActiveLayer.SelectedFeatures.FIDs.ToList
    Dim selectedCountStr = l_selected.Count.ToString & " of " & ActiveLayer.FilteredFIDS.Count.ToString
    Dim updStr = "  Update " & ActiveLayer.LayerName & "  " & selectedCountStr.InParentheses
    If l_selected.Count > 1 Then
      updStr = "  Update " & ActiveLayer.LayerName & "s  " & selectedCountStr.InParentheses
    End If

    Dim updateMI = New ToolStripMenuItem(updStr, My.Resources.LightningBolt_16)
    cms.Items.Insert(insertI, updateMI)

    If Not Me.StructureTypeWeAreEditing = StructureLayer.StructureType.Connection Then
      updateMI.DropDownItems.Add("River Stations", My.Resources.RiverStation_16,
                               Sub(ob, ev)
                                 For i = 0 To l_selected.Count - 1
                                   SetUpdateRiverStations(l_selected(i), Nothing, False, True)
                                 Next
                               End Sub)
    End If
    Dim updElevMI = New ToolStripMenuItem("Elevation Profiles from Terrain", My.Resources.XS_StaElev_16,
                                                 Sub(ob, ev)
                                                   If _structLayer.Geometry.Terrain Is Nothing Then
                                                     MessageBox.Show("Error cutting from terrain - check Geometry/Terrain Association.")
                                                     Exit Sub
                                                   End If

                                                   For i = 0 To l_selected.Count - 1
                                                     SetElevationUpdate(l_selected(i), True, False)
                                                   Next
                                                 End Sub)
    updateMI.DropDownItems.Add(updElevMI)


    If Me.StructureTypeWeAreEditing = StructureLayer.StructureType.Connection Then

      ' selectedFIDs.FIDs is read when the item is clicked, not when the menu opens.
      Dim selectedFIDs As SelectedFeatureCollection = Me.ActiveLayer.SelectedFeatures

      insertI += 1
      Dim editBreaklinesMI = New System.Windows.Forms.ToolStripMenuItem("  Edit 2D Connection Breakline Properties", My.Resources.Edit_table_16,
                                                                  Sub(ob, ev)
                                                                    EditStructureBreaklines(FIDHolder)
                                                                  End Sub)
      cms.Items.Insert(insertI, editBreaklinesMI)

      Dim enforceStr As String = ""
      If selectedFIDs.Count > 1 Then
        enforceStr = "  Enforce 2D Connections as Breaklines " + selectedFIDs.Count.ToString.InParentheses
      Else
        enforceStr = "  Enforce 2D Connection as Breakline"
      End If
      Dim enforceBreaklinesMI = New System.Windows.Forms.ToolStripMenuItem(enforceStr, My.Resources.MeshBreakline_16,
                                                                    Sub(ob, ev)
                                                                      EnforceSA2DAsBreaklines(selectedFIDs.FIDs.ToList)
                                                                    End Sub)
      insertI += 1
      cms.Items.Insert(insertI, enforceBreaklinesMI)

    End If

    insertI += 1
    Dim sep = New ToolStripSeparator
    cms.Items.Insert(insertI, sep)


  End Sub
#End Region

#Region "CustomActions"
  Public Overrides Function GetCustomActions() As List(Of CustomEditAction)
    Dim actions = MyBase.GetCustomActions
    If Me.StructureTypeWeAreEditing = StructureLayer.StructureType.Connection Then
      actions.Add(GetBreaklineEditorAction)
      actions.Add(GetEnforceALLBreaklinesAction)
      actions.Add(MeshEditor.GetRecomputeEditAction(_structLayer.Geometry))
    End If
    Return actions
  End Function

  Public Function GetBreaklineEditorAction() As CustomEditAction
    Dim tsAction = New System.Action(Sub()
                                       Dim firstFID As Integer = -1
                                       For index As Integer = 0 To ActiveLayer.FeatureCount - 1
                                         If ActiveLayer.FeatureRowFilter(ActiveLayer.FeatureRow(index)) Then
                                           firstFID = index
                                           Exit For
                                         End If
                                       Next

                                       ' A selection takes precedence over the first filtered
                                       ' feature. With neither, -1 is passed.
                                       If ActiveLayer.SelectedFeatures.Count > 0 Then
                                         firstFID = ActiveLayer.SelectedFeatures.FIDs.FirstOrDefault
                                       End If
                                       EditStructureBreaklines(firstFID)
                                     End Sub)
    Return New CustomEditAction(My.Resources.Edit_table_16, "Edit 2D Connection Breakline Properties", tsAction)
  End Function

  Public Function GetEnforceBreaklineAction() As CustomEditAction
    Dim tsAction = New System.Action(Sub()
                                       EnforceSA2DAsBreaklines(ActiveLayer.SelectedFeatures.FIDs.ToList)
                                     End Sub)
    Return New CustomEditAction(My.Resources.MeshBreakline_16, "Enforce Selected 2D Connection Breaklines", tsAction)
  End Function

  Public Function GetEnforceALLBreaklinesAction() As CustomEditAction
    Dim tsAction = New System.Action(Sub()
                                       EnforceSA2DAsBreaklines(Nothing)
                                     End Sub)
    Return New CustomEditAction(My.Resources.MeshBreakline_16, "Enforce All 2D Connections as Breaklines", tsAction)
  End Function

#End Region

#Region "15. Miscellaneous, not required"

  Public Sub EnforceSA2DAsBreaklines(fids As IList(Of Integer))
    ' The "All" actions pass Nothing, and the selection actions pass a FID list.
    _structLayer.Geometry.RegenerateMeshPointsSuppressEvents(New Integer() {}, fids, New Integer() {}, Nothing, New Integer() {})
  End Sub

#End Region

End Class
End Namespace
