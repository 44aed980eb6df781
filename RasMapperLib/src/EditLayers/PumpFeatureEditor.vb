' Edits pump features, each tied to a pump station and a pump group. After a pump polyline is
' drawn, its first point picks the station: exactly one station within 100 feet, or 30.48 in SI
' units, is chosen automatically, otherwise the user picks from a list. The chosen station index
' is kept in _intersectionFID and passed with the group ID remembered from the last pump to
' GroupAndOpeningEditor. A right-click menu adds edit and rename actions for the clicked pump.
Imports Utility
Imports Utility.Geometry

Namespace EditLayers
    Public Class PumpFeatureEditor
        Inherits StructureElementFeatureEditor(Of PumpLayer)

        Private _pumpLayer As PumpLayer
        Public Sub New(pumpLayer As PumpLayer)
            MyBase.New(pumpLayer)
            _pumpLayer = pumpLayer
        End Sub

        Protected Overrides Function FinishAddingPoints() As Boolean
            ' If the base add does not complete, no station or group is assigned.
            If MyBase.FinishAddingPoints = False Then Return True
            Dim featureId As Integer = _pumpLayer.FeatureCount - 1
            Dim selectedPumpStationID = -1
            ' A cancelled station pick comes back True with the ID still -1, so AssignProperties
            ' is skipped.
            If AssignPumpStation(featureId, selectedPumpStationID) Then
                ' Do not prompt user for pump group, just automatically assign the next group

                If selectedPumpStationID <> -1 Then
                    AssignProperties(New List(Of Integer) From {featureId}, True)
                End If

                Return True
            Else
                ' _errorMessage holds the reasons collected by AssignPumpStation.
                System.Windows.Forms.MessageBox.Show(_errorMessage, "Error Adding Pump", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                Return False
            End If
        End Function

        Protected Overrides Function UpdateStructureElement(fid As Integer) As Boolean
            ' Pumps need no extra per-element update; success is always reported.
            Return True
        End Function
        Private Function AssignPumpStation(fid As Integer, ByRef selectedPumpStationID As Integer) As Boolean
            selectedPumpStationID = -1
            ' Header for the reasons appended below; FinishAddingPoints shows it on failure.
            _errorMessage = "This pump is invalid for the following reasons:"

            Dim stationNames As New List(Of String)
            For stationIdx As Integer = 0 To _pumpLayer.Geometry.PumpStations.FeatureCount - 1
                Dim name = _pumpLayer.Geometry.PumpStations.GetFeatureName(stationIdx)
                ' Unnamed stations get a 1-based placeholder, so the list keeps one entry per
                ' station in index order and a dropdown index equals a station index.
                If name Is Nothing Then name = "(No Name) " & (stationIdx + 1).ToString
                stationNames.Add(name)
            Next
            If stationNames.Count = 0 Then
                _errorMessage &= "  There are no pump stations, add a pump station first."
                Return False
            End If

            ' Search radius in feet; in SI units it becomes 100 × 0.3048 = 30.48.
            Dim maxd = 100.0
            If SharedData.Units = SharedData.EnumUnits.SIUnits Then
                maxd *= 0.3048
            End If
            Dim closest = -1
            Dim tooCloseToTwoStations = False
            Dim startPt = _pumpLayer.GetPolyline(fid).PointM(0)
            For i = 0 To _pumpLayer.Geometry.PumpStations.FeatureCount - 1
                ' Measured from the pump's first point; closest ends as the last station in range,
                ' and any second hit flags ambiguity.
                If startPt.DistanceTo(_pumpLayer.Geometry.PumpStations.Point(i).PointM) < maxd Then
                    If closest <> -1 Then
                        tooCloseToTwoStations = True
                    End If
                    closest = i
                End If
            Next

            ' No station in range, or two or more in range, both fall back to the user choosing
            ' from the dropdown.
            If closest = -1 OrElse tooCloseToTwoStations Then
                Dim ddl = New SelectFromDropdown(Of String)(stationNames, 0) With {.Text = "Select a Pump Station"}
                If ddl.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then
                    ' Cancelling removes the just-added pump, yet True is still returned.
                    CancelLastFeatureAdded()
                    Return True
                End If

                _intersectionFID = ddl.SelectedIndex ' -1, for cancelling a creation process
            Else
                ' Exactly one station in range is used without asking.
                _intersectionFID = closest
            End If

            selectedPumpStationID = _intersectionFID
            Return True
        End Function

        Protected Overrides Function AssignProperties(groupedFids As List(Of Integer), showForm As Boolean) As Boolean
            Dim r = New GroupAndOpeningEditor(Of PumpLayer, PumpGroupLayer)(_pumpLayer.Geometry, _pumpLayer, _pumpLayer.Geometry.PumpGroups, Me, groupedFids, _intersectionFID, _lastGroupID, True)
            ' With showForm False the editor is built but not shown, and its Result is returned as
            ' is.
            If showForm Then r.ShowDialog()
            Me.ActiveLayer.ValidateSelectedFeatures()

            If _pumpLayer.FeatureCount > 0 Then
                ' The last pump's group ID becomes the starting group for the next pump added.
                _lastGroupID = _pumpLayer.GetPumpGroupID(_pumpLayer.FeatureCount - 1)
            End If
            If _lastGroupID = -1 Then _lastGroupID = 0 ' Geodata cannot handle postgres without this integer.
            Return r.Result
        End Function

        ''' <summary>
        ''' Group ID fed to the next GroupAndOpeningEditor; starts at 0.
        ''' </summary>
        Private _lastGroupID As Integer = 0

        Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)

            ' No items are added when nothing is selected.
            If Me.ActiveLayer.SelectedFeatures.Count = 0 Then Return

            Dim tableName As String = _pumpLayer.SimpleFeatureTypeName & ":"

            'Find index to add menu items            
            Dim ml As Integer = 0
            For itemIdx As Integer = 0 To cms.Items.Count - 1
                If cms.Items(itemIdx).Text.Contains(MyBase.ActiveLayer.GetCMSTitle(fid)) Then
                    ml = itemIdx
                    Exit For
                End If
            Next
            ml += 1

            Dim editPump As New System.Windows.Forms.ToolStripMenuItem("  Edit Pump", My.Resources.Edit_table_16, Sub(ob, ev)
                                                                                                                     ' Edits only the clicked pump, with its station and
                                                                                                                     ' group looked up from the layer.
                                                                                                                     Dim r = New GroupAndOpeningEditor(Of PumpLayer, PumpGroupLayer)(_pumpLayer.Geometry, _pumpLayer, _pumpLayer.Geometry.PumpGroups, Me, New List(Of Integer) From {fid}, _pumpLayer.TryGetStructureIndex(fid), _pumpLayer.TryGetGroupIndex(fid), False)
                                                                                                                     r.ShowDialog()
                                                                                                                     Me.ActiveLayer.ValidateSelectedFeatures()
                                                                                                                 End Sub)
            cms.Items.Insert(ml, editPump)

            ' Rename is offered only for a single selection; ml then advances so the separator
            ' follows it.
            If Me._pumpLayer.SelectedFeatures.Count = 1 Then
                Dim renameMenuItem = New ToolStripMenuItem("  Rename Pump Station", My.Resources.Rename_16, Sub(ob, ev)
                                                                                                                 Me.PromptSetFeatureName(fid, "")
                                                                                                             End Sub)
                ml += 1
                cms.Items.Insert(ml, renameMenuItem)
            End If

            ml += 1
            'insert a separator here.
            Dim elevSeparator As New ToolStripSeparator
            cms.Items.Insert(ml, elevSeparator)
        End Sub

    End Class
End Namespace
