' Edits an elevation control point layer as point features, each with a user-entered elevation.
' Adding a point asks for an elevation, prefilled from a terrain lookup that ChangeBaseLayer wires
' onto the layer; ChangeBaseLayer runs first whenever no lookup is set yet. Context menus gain
' items for editing one point's elevation, for a table editor over all points, and for picking the
' base terrain. Table edits write elevations straight to the layer, push XY moves as undoable
' translations, and collect deletions to remove them in one call after the loop. Crosses shown
' during move and add previews are drawn by handlers of PlotCrossNearPoint.
Namespace EditLayers
Public Class ControlPointFeatureEditor
    Inherits PointFeatureEditor

    ''' <summary>
    ''' The same layer given to the base constructor, kept here with its concrete type so elevation,
    ''' lookup and selection members can be reached.
    ''' </summary>
    Dim _controlPoints As ElevationControlPointLayer
    Public Overrides ReadOnly Property Type() As Type
        Get
            Return GetType(Point)
        End Get
    End Property

    'Due to the coordinate nature of this layer, we need to use special rendering to show the node when in a move operation
    Protected Overrides Sub RenderMovementOverlay(raster As RasterM, g As IGraphics)
        MyBase.RenderMovementOverlay(raster, g)

        ' Crosses are drawn only while the mouse action holds control; each selected point goes
        ' through Transformer first, so the cross sits where the current transform places it
        ' rather than at the stored position.
        If MouseAction.HasControl Then
            For Each fid In _controlPoints.SelectedFeatures.FIDs
                Dim p As PointM = _controlPoints.Point(fid).PointM
                Transformer.TransformPointM(p)
                RaiseEvent PlotCrossNearPoint(raster, g, p)
            Next
        End If

    End Sub
    Protected Overrides Sub RenderAddNewOverlay(raster As RasterM, g As IGraphics)
        ' While adding, the cross marks the point where the mouse action began; drawing is left to
        ' PlotCrossNearPoint handlers, and nothing is drawn if none are attached.
        RaiseEvent PlotCrossNearPoint(raster, g, MouseAction.InitialPoint)
    End Sub

    ''' <summary>
    ''' Raised with the raster, graphics and map point where a cross should be drawn during move and
    ''' add previews.
    ''' </summary>
    Event PlotCrossNearPoint(raster As RasterM, g As IGraphics, point As PointM)
    Sub New(controlPts As ElevationControlPointLayer)
        MyBase.New(controlPts)
        _controlPoints = controlPts

    End Sub
    Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)

        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        'Add a menu item for editing the elevation value
        Dim addItemIdx = 0
        ' Looks for the menu item carrying this feature's title; if none matches, addItemIdx stays
        ' 0 and the new item lands at index 1. Example: a title at index 3 puts the elevation item
        ' at 4 and the separator at 5.
        For i = 0 To cms.Items.Count - 1
            If cms.Items(i).Text.Contains(_controlPoints.GetCMSTitle(fid)) Then
                addItemIdx = i
                Exit For
            End If
        Next

        addItemIdx += 1
        Dim editElevationItem = New ToolStripMenuItem("  Edit Control Point Elevation", My.Resources.Edit_table_16, Sub(ob, ev)
                                                                                             ' The dialog is prefilled with the current elevation
                                                                                             ' and accepts only real numbers; cancelling leaves
                                                                                             ' the layer untouched.
                                                                                             Dim g As New ShowGetInput("Elevation Needed", "Enter the elevation for this Elevation Control Point", _controlPoints.GetElevation(fid).ToString, ShowGetInput.TextOrNumber.RealNumber, Nothing, 0)
                                                                                             g.ShowDialog()
                                                                                             If g.Success Then
                                                                                                 _controlPoints.SetElevation(fid, Single.Parse(g.txtInput.Text))
                                                                                                 ' Raises the feature-modified notification so
                                                                                                 ' listeners see the new elevation.
                                                                                                 _controlPoints.NotifyFeatureChanged(New FeatureChangedEventArgs(fid, FeatureChangedType.FeatureModified, Nothing))
                                                                                             End If
                                                                                         End Sub
                             )

        cms.Items.Insert(addItemIdx, editElevationItem)


        'Insert a separator after these tools
        addItemIdx += 1
        Dim s = New ToolStripSeparator
        cms.Items.Insert(addItemIdx, s)
    End Sub

    Protected Overrides Function AddNewFeature(raster As RasterM, mousePt As PointM, Optional allowToleranceRejections As Boolean = True) As Boolean


        'Get the number of nodes
        Dim num As Integer
        num = _controlPoints.FeatureCount()

        ' With no terrain lookup wired yet, the user is asked to pick one first; if that dialog is
        ' cancelled the lookup stays Nothing and both elevations below remain 0.
        If _controlPoints.GetValueAtPoint Is Nothing Then ChangeBaseLayer()

        'Get the terrain base elevation at that click point
        Dim terrainObstructedElev As Single
        Dim terrainUnobstructedElev As Single
        ' The second argument is the useObstructions flag that ChangeBaseLayer passes to
        ' ComputePointElevations: True gives the obstructed height used as the default answer,
        ' False gives the unobstructed height shown in the prompt.
        If _controlPoints.GetValueAtPoint IsNot Nothing Then terrainObstructedElev = _controlPoints.GetValueAtPoint.Invoke(mousePt, True)
        If _controlPoints.GetValueAtPoint IsNot Nothing Then terrainUnobstructedElev = _controlPoints.GetValueAtPoint.Invoke(mousePt, False)

        'Display a form that prompts the user for the elevation value
        Dim elevationForm = New ShowGetInput("Elevation Control Point", "Enter the Elevation for this Elevation Control Point" & vbCrLf &
                                                                        "Base Terrain Value " & SharedData.ShortLengthUnits.ToString.InParentheses & ": " & terrainUnobstructedElev.ToString, terrainObstructedElev.ToString, ShowGetInput.TextOrNumber.RealNumber, Nothing, 0)
        elevationForm.ShowDialog()
        If elevationForm.Success Then
            Dim val = Single.Parse(elevationForm.txtInput.Text)
            ' Keeps the clicked X and Y and carries the entered elevation as Z into the base
            ' editor's add.
            Dim addedPoint = New PointM(mousePt.X, mousePt.Y, val)

            Return MyBase.AddNewFeature(raster, addedPoint, allowToleranceRejections)
        End If

        ' Reached when the prompt is cancelled: no feature is added, yet True is still returned.
        Return True

    End Function


    Public Overrides Sub OnTreeviewLayerRightClicked(cms As ContextMenuStrip)
        MyBase.OnTreeviewLayerRightClicked(cms)

        'Change the edit points option to edit control points
        Dim editPointsIdx As Integer = -1
        ' Replaces the inherited "Edit/View Points" item in place with one that opens the control
        ' point table; when that item is absent, editPointsIdx stays -1 and the new item is
        ' appended instead.
        For i = 0 To cms.Items.Count - 1
            If cms.Items(i).Text = "Edit/View Points" Then
                editPointsIdx = i
                cms.Items.RemoveAt(editPointsIdx)

                Dim editControlPoints = New ToolStripMenuItem("Edit Elevation Control Points", My.Resources.Edit_table_16, Sub(ob, ev) EditPoints())
                cms.Items.Insert(editPointsIdx, editControlPoints)
                Exit For
            End If
        Next
        If editPointsIdx = -1 Then cms.Items.Add("Edit Elevation Control Points", My.Resources.Edit_table_16, Sub(ob, ev) EditPoints())

        ' The base terrain choice is offered only for layers that don't use the parent source
        ' filename, placed right after the edit item or, failing that, at the end of the menu.
        If Not _controlPoints.UsesParentSourceFilename Then
            If editPointsIdx <> -1 Then
                cms.Items.Insert(editPointsIdx + 1, New ToolStripMenuItem("Set Base Terrain Layer", Nothing, Sub(ob, ev) ChangeBaseLayer()))
            Else
                cms.Items.Add("Set Base Terrain Layer", Nothing, Sub(ob, ev) ChangeBaseLayer())
            End If
        End If

    End Sub
    ''' <summary>
    ''' Opens the table editor over all control points, each row built from the layer's X, Y and
    ''' stored elevation, and applies row changes back to the layer through the callback passed to
    ''' Edit.
    ''' </summary>
    Private Sub EditPoints()
        'Launch the form used to edit the control point's X,Y and Elevation values manually via a table
        Dim editPts = New EditPoints(SharedData.RasMapper, True, False)
        editPts.lblName.Text = "Elevation Control Points (" & _controlPoints.FeatureCount.ToString & " Points)"

        Dim existingPts = New PointMs
        For i = 0 To _controlPoints.FeatureCount - 1
            existingPts.Add(New PointM(_controlPoints(i).X, _controlPoints(i).Y, _controlPoints.GetElevation(i)))
        Next
        Dim originalPts = New PointMs : originalPts.AddRange(existingPts)

        ClearSelection()

        'Call the edit routine on the form
        existingPts = editPts.Edit(existingPts, False, Nothing, True, Nothing, _controlPoints,
                                                              Sub(oldPoints As PointMs, args As DGVChangedEventArgs)
                                                                  'Changes were made 
                                                                  Dim deletedIndices As New List(Of Integer)

                                                                  ' ChangedRowsIndices and NewValues run in parallel:
                                                                  ' entry i of NewValues is the new point for row
                                                                  ' ChangedRowsIndices(i); for deletions newPt stays
                                                                  ' an empty PointM and is never read.
                                                                  For i = 0 To args.ChangedRowsIndices.Count - 1
                                                                      Dim rowIdx = args.ChangedRowsIndices(i)
                                                                      Dim newPt As New PointM

                                                                      'Get the new value if the change type was Modify or RowAdded
                                                                      If args.ChangeType = DGVChangedType.RowModified OrElse
                                                                          args.ChangeType = DGVChangedType.RowsAdded Then
                                                                          newPt = args.NewValues(i)
                                                                      End If

                                                                      If args.ChangeType = DGVChangedType.RowModified OrElse
                                                                          args.ChangeType = DGVChangedType.RowsDeleted Then

                                                                          'One of the rows was changed. Set the value for the structure
                                                                          Select Case rowIdx
                                                                              Case -1
                                                                                  'Ignore this error for now
                                                                              Case Else
                                                                                  Dim needsTranslate As Boolean = False
                                                                                  If args.ChangeType = DGVChangedType.RowModified Then

                                                                                      'Get the old value for that row
                                                                                      Dim originalPt = oldPoints(rowIdx)
                                                                                      'Was the XY value changed?
                                                                                      If newPt.X <> originalPt.X OrElse
                                                                                              newPt.Y <> originalPt.Y Then
                                                                                          needsTranslate = True
                                                                                      End If


                                                                                      'Update the elevation value
                                                                                      If newPt.Z <> originalPt.Z Then
                                                                                          ' Elevation edits go straight to the layer and are
                                                                                          ' not pushed onto the undo stack, unlike the XY
                                                                                          ' change below.
                                                                                          _controlPoints.SetElevation(rowIdx, newPt.Z)
                                                                                          _controlPoints.ForceFeatureChange(New FeatureChangedEventArgs(rowIdx, FeatureChangedType.FeatureModified, Nothing), False)
                                                                                      End If


                                                                                      'The change in row is modifying the XY value. It will be added
                                                                                      ' back to the correct X,Y location when undoing this change
                                                                                      If needsTranslate Then
                                                                                          ' The move becomes a translation by the difference
                                                                                          ' of new and old points, e.g. (100, 200) to (105,
                                                                                          ' 190) gives Translate(5, -10), applied to this one
                                                                                          ' feature through the undo stack.
                                                                                          Dim changeVector = newPt.Subtract(originalPt)
                                                                                          Dim t = New Translate(changeVector.X, changeVector.Y)
                                                                                          Dim selectedFeature = New SelectedFeature(rowIdx)
                                                                                          Dim selectedFeatures = New SelectedFeatureCollection
                                                                                          selectedFeatures.Add(selectedFeature)
                                                                                          ExecutePushUndo(New EditOperations.TransformFeatures(Me, selectedFeatures, t), False)
                                                                                      End If
                                                                                  Else
                                                                                      ' Deleted rows are only collected here; removing
                                                                                      ' them inside the loop would shift the indices of
                                                                                      ' later rows still to be read from args.
                                                                                      deletedIndices.Add(rowIdx)
                                                                                  End If
                                                                          End Select
                                                                      Else
                                                                          'Add a new point
                                                                          Dim addedPt = New Point(newPt.X, newPt.Y, newPt.Z)
                                                                          ' The added feature is taken to be the last one, so
                                                                          ' its elevation is stored at FeatureCount - 1 right
                                                                          ' after the add.
                                                                          _controlPoints.AddFeature(addedPt)
                                                                          _controlPoints.SetElevation(_controlPoints.FeatureCount - 1, addedPt.Z)
                                                                      End If


                                                                  Next

                                                                  'Delete the deleted 
                                                                  If deletedIndices.Count > 0 Then _controlPoints.DeleteFeatureRange(deletedIndices)


                                                                  ' Redraws the map once, after every row of this
                                                                  ' change has been applied.
                                                                  SharedData.RASMapperReplot(Nothing)

                                                              End Sub,
                                                              Function(args As FeatureChangedEventArgs) As PointMs
                                                                  ' Called after a feature change to rebuild the
                                                                  ' table's rows from the layer in feature order, so
                                                                  ' the grid shows the current X, Y and elevation.
                                                                  Dim updatedPts As New PointMs
                                                                  'Recompile the points to show the correct values
                                                                  For i = 0 To _controlPoints.FeatureCount - 1
                                                                      updatedPts.Add(New PointM(_controlPoints(i).X, _controlPoints(i).Y, _controlPoints.GetElevation(i)))
                                                                  Next
                                                                  Return updatedPts
                                                              End Function, False, Nothing, Nothing, "", True, False)

    End Sub

    ''' <summary>
    ''' Lets the user pick a terrain layer or "None" and installs the matching elevation lookup on
    ''' the layer as GetValueAtPoint; cancelling the dialog leaves the current lookup as it was.
    ''' </summary>
    Public Sub ChangeBaseLayer()
        Dim terrainItems As New List(Of String) From {"None"}
        ' Hash codes are kept in a list parallel to terrainItems, so two terrain layers with the
        ' same name are still told apart by the chosen index.
        Dim terrainLayerHashCodes As New List(Of Integer) From {"None".GetHashCode}

        'Let's allow the user to select a Terrain layer to compute the elevation with. Or simply select a Value option to model all points with the same elevation
        For Each l In SharedData.RasMapper.TerrainsGroup.FindAllLayers
            If TypeOf l Is TerrainLayer Then
                terrainItems.Add(l.Name)
                terrainLayerHashCodes.Add(l.GetHashCode)
            End If
        Next

        'Display a form for the user to choose the base terrain layer 
        Dim baseTerrainForm = New SelectFromDropdown(Of String)(terrainItems, 0)
        baseTerrainForm.Text = "Select the base Terrain layer"
        baseTerrainForm.ShowDialog()
        If baseTerrainForm.Success Then

            Dim selectedIndex As Integer = baseTerrainForm.cbSelection.SelectedIndex
            Dim terrainName As String = terrainItems(selectedIndex)
            If Not String.IsNullOrEmpty(terrainName) AndAlso terrainName <> "None" Then
                For Each l In SharedData.RasMapper.TerrainsGroup.FindAllLayers
                    ' A layer matches only if both its name and its hash code equal those recorded
                    ' at the chosen index.
                    If TypeOf l Is TerrainLayer AndAlso terrainName = l.Name AndAlso terrainLayerHashCodes(selectedIndex) = l.GetHashCode Then
                        'We found the terrain layer. Wire the value at point to this function so we get a valid terrain height
                        _controlPoints.GetValueAtPoint = Function(pt As PointM, useObstructions As Boolean) CType(l, TerrainLayer).ComputePointElevations({pt}, useObstructions)(0)
                        Exit Sub
                    End If
                Next
            ElseIf Not String.IsNullOrEmpty(terrainName) AndAlso terrainName = "None" Then
                ' With "None", every lookup returns 0, so AddNewFeature stops prompting for a base
                ' layer and offers 0 as the default elevation.
                _controlPoints.GetValueAtPoint = Function(pt As PointM, useObstructions As Boolean) 0

            End If
        End If
    End Sub

End Class
End Namespace
