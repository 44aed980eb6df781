' Edits pump station points: each new point gets a unique name and an inlet location, and each
' deletion is confirmed and then carried over to the pump records that depend on it. Adding a
' point goes through the base point editor, then a naming dialog, then SetPumpStationProperties,
' which stores the name and looks up what the point falls on. Pasting uses the same routine with
' sequential names. Before a delete, ConfirmDeletion may narrow the operation to the stations the
' user approved. OnUserTryDelete then removes pump and pump group rows whose structure index
' matches each deleted station.
Namespace EditLayers

    Public Class PumpStationFeatureEditor
        Inherits PointFeatureEditor

        ''' <summary>
        ''' Same object that is passed to the base constructor, kept with its pump station type so
        ''' Geometry, names and the inlet setters can be reached without a cast.
        ''' </summary>
        Private _layer As PumpStationLayer

        Public Sub New(layer As PumpStationLayer)
            MyBase.New(layer)
            _layer = layer
        End Sub

        Public Overrides Sub PasteFeaturesFromSharedData()
            ' Adds the shared features in one step and returns their new FIDs; each of them then
            ' gets a generated name and an inlet looked up from its position.
            Dim fids As List(Of Integer) = Me.AddFeaturesFromSharedData(Nothing, True, Nothing, Nothing, Nothing)
            For i As Integer = 0 To fids.Count - 1
                Me.SetPumpStationProperties(fids(i), _layer.GetSequentialFeatureName(Nothing))
            Next
        End Sub

        ''' <summary>
        ''' Runs the base deletion first. Then, for each deleted station, it collects every pump row
        ''' whose structure index equals the FID and removes them with one DeleteFeatureRange call;
        ''' pump groups are handled the same way. The list is cleared after each call so rows found
        ''' for one table or station are not deleted again from the next.
        ''' </summary>
        Protected Overrides Sub OnUserTryDelete(operation As RasMapperLib.EditLayers.EditOperations.DeleteFeatures)
            MyBase.OnUserTryDelete(operation)
            Dim IndicesToDelete As New List(Of Integer)
            For Each FID As Integer In operation.CopySelectedFeatures.FIDs
                For j As Integer = 0 To _layer.Geometry.Pumps.FeatureCount - 1
                    If _layer.Geometry.Pumps.TryGetStructureIndex(j) = FID Then
                        IndicesToDelete.Add(j)
                    End If
                Next
                _layer.Geometry.Pumps.DeleteFeatureRange(IndicesToDelete)
                IndicesToDelete.Clear()
                For j As Integer = 0 To _layer.Geometry.PumpGroups.FeatureCount - 1
                    If _layer.Geometry.PumpGroups.TryGetStructureIndex(j) = FID Then
                        IndicesToDelete.Add(j)
                    End If
                Next
                _layer.Geometry.PumpGroups.DeleteFeatureRange(IndicesToDelete)
                IndicesToDelete.Clear()
            Next
        End Sub

        ''' <summary>
        ''' Returns False to stop the whole deletion and True to go on, and may swap in a smaller
        ''' operation through ByRef. Stations without pump groups are kept without asking. For a
        ''' station with groups, Yes keeps it, No drops only that station and Cancel stops at once.
        ''' For example, if stations 1, 2 and 3 are selected, only 2 has groups and the answer is
        ''' No, the new operation deletes 1 and 3.
        ''' </summary>
        Protected Overrides Function ConfirmDeletion(ByRef operation As RasMapperLib.EditLayers.EditOperations.DeleteFeatures) As Boolean
            Dim newlist As New List(Of Integer)
            Dim anyHasGroups As Boolean = False
            For Each FID As Integer In operation.CopySelectedFeatures.FIDs
                Dim hasGroups As Boolean = False
                For j As Integer = 0 To _layer.Geometry.PumpGroups.FeatureCount - 1
                    If _layer.Geometry.PumpGroups.TryGetStructureIndex(j) = FID Then
                        hasGroups = True
                        anyHasGroups = True
                        Exit For
                    End If
                Next
                If hasGroups Then
                    Dim result As DialogResult = MessageBox.Show("If you delete " & _layer.GetFeatureName(FID) & ", the pumps and groups associated with the pump station will be deleted as well.  This cannot be undone." & vbCrLf & "Proceed?", "Warning: Deleting Groups And Pumps", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Exclamation)
                    If result = DialogResult.Yes Then
                        newlist.Add(FID)
                    ElseIf result = DialogResult.Cancel Then
                        ' Cancel deletes nothing, not even stations already approved; the message
                        ' only reports how many approvals were given before the cancel.
                        If newlist.Count > 0 Then
                            MessageBox.Show(newlist.Count.ToString & " of the pump stations you said you wanted to delete were not deleted because you cancelled.", "Deletion Cancelled", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        End If
                        Return False
                    End If
                Else
                    newlist.Add(FID)
                End If
            Next
            ' An empty list with grouped stations means every selected station had groups and each
            ' answer was No, so deletion stops. An empty list without groups can only come from an
            ' empty selection.
            If newlist.Count = 0 AndAlso anyHasGroups <> False Then
                Return False
            ElseIf newlist.Count = 0 AndAlso anyHasGroups = False Then
                Return True
            Else
                ' SequenceEqual compares order as well as content, so the operation is rebuilt
                ' only when some station was dropped.
                If Not newlist.SequenceEqual(operation.CopySelectedFeatures.FIDs) Then
                    Dim newfeatures As New SelectedFeatureCollection
                    For Each item In newlist
                        newfeatures.Add(item)
                    Next
                    operation = New EditOperations.DeleteFeatures(Me, newfeatures)
                End If
                Return True
            End If
        End Function

        Protected Overrides Function AddNewFeature(raster As RasterM, mousePt As PointM, Optional allowToleranceRejections As Boolean = True) As Boolean
            ' The base editor places the point first; if it rejects the click, no dialog is shown.
            If Not MyBase.AddNewFeature(raster, mousePt, allowToleranceRejections) Then Return False

            ' Validator for the dialog: it rejects a name equal to any existing feature name and
            ' puts the reason in the tooltip of the input box.
            Dim nameIsValid As Func(Of Control, ToolTip, Boolean) = Function(tb As Control, toolTip As ToolTip)
                                                                        For i = 0 To _layer.FeatureCount - 1
                                                                            If _layer.GetFeatureName(i) = tb.Text Then
                                                                                toolTip.SetToolTip(tb, "Name already exists, please choose another name.")
                                                                                Return False
                                                                            End If
                                                                        Next
                                                                        Return True
                                                                    End Function

            Dim okDialog As New ShowGetInput("New Pump Station",
                                                 "Enter a unique name for the pump station.",
                                                 _layer.GetSequentialFeatureName(Nothing), ShowGetInput.TextOrNumber.Text, nameIsValid, 16)
            okDialog.ShowDialog()

            ' Cancelling the dialog undoes the point just added without leaving a redo entry; the
            ' method still returns True either way.
            If Not okDialog.Success Then
                Me.TryUndoWithoutRedo()
            Else
                ' The new point is the last feature, so FeatureCount - 1 is its FID.
                SetPumpStationProperties(_layer.FeatureCount - 1, okDialog.txtInput.Text)
            End If
            okDialog.Dispose()
            Return True
        End Function

        Private Sub SetPumpStationProperties(fid As Integer, name As String)
            _layer.SetFeatureName(fid, name)
            ' Inlet lookup order: a storage area hit at the point, then a mesh perimeter, both
            ' with zero tolerance. Only if both miss is a cross section searched with a tolerance
            ' of 1000, and its river, reach and station are stored. A result of -1 means no hit;
            ' if all three miss, only the name is set.
            Dim hitIndex As Integer = _layer.Geometry.StorageArea.SpatialQueryFID(_layer.Point(fid).PointM, 0)
            If Not hitIndex = -1 Then
                _layer.SetInletSA2DName(fid, _layer.Geometry.StorageArea.GetFeatureName(hitIndex))
            Else
                Dim hitIndex2 As Integer = _layer.Geometry.MeshPerimeters.SpatialQueryFID(_layer.Point(fid).PointM, 0)
                If Not hitIndex2 = -1 Then
                    _layer.SetInletSA2DName(fid, _layer.Geometry.MeshPerimeters.GetFeatureName(hitIndex2))
                Else
                    Dim hitIndex3 As Integer = _layer.Geometry.XS.SpatialQueryFID(_layer.Point(fid).PointM, 1000)
                    If Not hitIndex3 = -1 Then
                        _layer.SetInletRiverName(fid, _layer.Geometry.XS.GetRiverName(hitIndex3))
                        _layer.SetInletReachName(fid, _layer.Geometry.XS.GetReachName(hitIndex3))
                        _layer.SetInletRS(fid, _layer.Geometry.XS.GetRiverStationName(hitIndex3))
                    End If
                End If
            End If

        End Sub

    End Class
End Namespace
