Namespace EditLayers

''' <summary>
''' The editor for a cross section line layer.
''' 
''' Has routines to orient the features from left to right of the polyline,
''' get proper river/reach stations, bank lines, lengths between and extracting station elevation data as necessary.
''' </summary>
Public Class CrossSectionEditor
    Inherits PolylineFeatureEditor

    ''' <summary>
    ''' Holds the (river, reach) pairs touched by edits. Tuples compare by value, so a pair is
    ''' stored only once however often it is added. Names may be empty while data is loading.
    ''' </summary>
    Public ModifiedRivers As HashSet(Of Tuple(Of String, String)) = New HashSet(Of Tuple(Of String, String))

    Private _xsLayer As RASXS

    Public Sub New(xsLayer As RASXS)
        MyBase.New(xsLayer)
        _xsLayer = xsLayer
    End Sub

    ''' <summary>
    ''' Set only while the orientation step runs. Reversing a line raises FeatureChanged, which
    ''' would otherwise start ProcessXS again on the same feature.
    ''' </summary>
    Private skipOnFeatureChanged As Boolean = False
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)
        If Not skipOnFeatureChanged Then
            ' Only additions and point edits trigger processing. Any other change type passes
            ' through with just the base handling.
            If args.ChangeType = FeatureChangedType.FeatureAdded OrElse
               args.ChangeType = FeatureChangedType.FeatureModified Then  'points were modified on an existing feature
                If _xsLayer.SelectedFeatures.GetFirstOpenFID <> -1 Then Return  'if this is one of several selected open XSs, don't update because the user is modifying the coordinates of one... for example, during a rotate, move, etc.
                ProcessXS(args.FeatureIndicesChanged.ToList)
            End If
        End If
    End Sub

    Protected Overrides Sub OnFeatureClosed(xsid As Integer)
        MyBase.OnFeatureClosed(xsid)
        ' A line is processed once on completion, so a line still being drawn is not re-stationed
        ' on every vertex.
        ProcessXS(New Integer() {xsid})  'when a feature is created and completed, autoupdate it
    End Sub

    'This gets called from the bank editing tool after bank edits, or anytime else we want to notify that the river/reach of a XS will be modified.
    Public Sub NotifyRiverStationModified(xsid As Integer)
        ' Records the names as they are at call time. Call it before the river/reach assignment
        ' changes, or the old pair is lost.
        Dim r As String = _xsLayer.GetRiverName(xsid)
        Dim rch As String = _xsLayer.GetReachName(xsid)
        ModifiedRivers.Add(New Tuple(Of String, String)(r, rch))
    End Sub

    ''' <summary>
    ''' Processes all cross sections and updates river and reach stations, lengths between XSs, updates the profile to 
    ''' sample the new terrain elevations, orients the profile correctly, and enforces bank lines.
    ''' </summary>
    Public Sub ProcessAllXSs()
        ' Covers FIDs 0 to FeatureCount - 1. An empty layer gives an empty list, and both passes
        ' do nothing.
        ProcessXS(Enumerable.Range(0, _xsLayer.FeatureCount).ToList)
    End Sub

    ''' <summary>
    ''' Processes cross sections and updates river and reach stations, lengths between XSs, updates the profile to 
    ''' sample the new terrain elevations, orients the profile correctly, and enforces bank lines.
    ''' </summary>
    ''' <param name="xsids"></param>
    Private Sub ProcessXS(xsids As IList(Of Integer))

        '****
        ' Check the settings of the geo editor component - handle specially
        ' Helps prevent endless loops due to OnFeatureUpdated() event.
        Dim updXSRRRS As Boolean = _xsLayer.Geometry.EditorSettings.UpdateXSRiverStations
        ' The settings are read once, so every feature in this call is handled under the same
        ' settings.
        Dim updXSBanksStations As Boolean = _xsLayer.Geometry.EditorSettings.UpdateXSBanksStations
        Dim updXSReachLengths As Boolean = _xsLayer.Geometry.EditorSettings.UpdateXSReachLengths
        Dim updXSProfiles As Boolean = _xsLayer.Geometry.EditorSettings.UpdateXSElevations

        'set all river / reaches
        For Each xs In xsids
            Dim oldRiver = _xsLayer.GetRiverName(xs)
            Dim oldReach = _xsLayer.GetReachName(xs)
            ' Both the old and the new pair are recorded when the assignment changes, because the
            ' reach the line left and the reach it joined both need their stations refreshed.
            If _xsLayer.SetRiverReachGeospatially(xs, True) Then
                Dim newRiver = _xsLayer.GetRiverName(xs)
                Dim newReach = _xsLayer.GetReachName(xs)
                ModifiedRivers.Add(New Tuple(Of String, String)(oldRiver, oldReach))
                ModifiedRivers.Add(New Tuple(Of String, String)(newRiver, newReach))
            End If
        Next

        'now update all RRRS and banks
        'this won't change the river / reach names... so we won't loop on the OnFeatureUpdated event
        Dim rm As RasMapperLib.Mapping.RiverMap = Nothing
        For Each xs In xsids

            'Orient the XS line left to right.
            Dim updateThisXS As Boolean = _xsLayer.GetAutoUpdate(xs)
            skipOnFeatureChanged = True  'Avoid a loop as the OnFeatureChanged event fires.
            ' Orientation runs before the terrain profile and bank stations, so both are taken
            ' along the final line direction.
            EnsureXSOrientation(xs)
            skipOnFeatureChanged = False

            'Update the elevations from the terrain if requested.
            If updXSProfiles OrElse updateThisXS Then _xsLayer.SetProfileTrackTerrain(xs)

            'Enforce the bank lines
            If updXSBanksStations OrElse updateThisXS Then _xsLayer.Geometry.EnforceBanklinesOnCrossSection(xs)

            'Set default bank lines if we don't have valid ones already (or user zero-length bank stations... which we will force to the full extents of the XS)
            Dim bnkL As Double = _xsLayer.GetLeftBankStation(xs)
            Dim bnkR As Double = _xsLayer.GetRightBankStation(xs)
            Dim bnkProps As BankProperties = _xsLayer.GetBankProperties(xs)
            ' Bank stations count as unset when both are zero, either is NaN, or the fractions
            ' already span the whole line. These are reset to the full extent, e.g. a 250-long
            ' line gets 0 and 250. This runs regardless of the settings.
            If (bnkL = 0 AndAlso bnkR = 0) OrElse Double.IsNaN(bnkL) OrElse Double.IsNaN(bnkR) OrElse
               (bnkProps.LeftBankFraction = 0 AndAlso bnkProps.RightBankFraction = 1) Then
                _xsLayer.SetBankStations(xs, 0, _xsLayer.GetPolyline(xs).Length)  'have to call the layer.  A XS geometry doesn't know its length... because tracing operations only see it as part of the GPT.  It's length is only defined by the XS layer
            End If

            'Compute the proper river stations.
            'Only compute the river/reach if we actually have something. Setting it back up during load/geodata..
            '..blanks. Avoids accidental edits during load.
            Dim rr As String = _xsLayer.GetRiverName(xs)
            Dim rc As String = _xsLayer.GetReachName(xs)
            ' Skipping here also skips the reach-length step for this feature, not just the
            ' station step.
            If String.IsNullOrEmpty(rr) OrElse String.IsNullOrEmpty(rc) Then Continue For

            ' A blank river station is always filled in, even when station updates are turned off.
            If updXSRRRS OrElse String.IsNullOrEmpty(_xsLayer.GetRiverStationName(xs)) OrElse updateThisXS Then
                If rm Is Nothing Then rm = _xsLayer.Geometry.CreateRiverMapWithWaitCursor(True)  'Need a RiverMap, but will compute on-the-fly as-needed.
                _xsLayer.ComputeSetRRRS(xs, rm)
            End If

            'Compute reach distances to the new XS if requested.
            If updXSReachLengths OrElse updateThisXS Then
                If rm Is Nothing Then rm = _xsLayer.Geometry.CreateRiverMapWithWaitCursor(True)
                Dim xsgrf As RasMapperLib.Mapping.RiverMap.CrossSection = rm.GetCrossSection(xs)
                ' A line missing from the river map gets no reach lengths. Processing goes on with
                ' the next feature.
                If xsgrf Is Nothing Then Continue For

                'Back Up the XS distance.
                _xsLayer.Geometry.ComputeReachLengthOnXS(xsgrf)
                ' Moving one line changes the distance on both of its sides, so the upstream
                ' neighbour's length is recomputed too.
                _xsLayer.Geometry.ComputeReachLengthOnXS(xsgrf.UpstreamCrossSection)

                'For any reaches where this XS is the US XS, update the US XS .. we changed the length of the overall reach by moving the DS XS
                For Each rvr In rm.Rivers
                    For Each r In rvr.Reaches

                        ' An empty reach has no boundary lines. This check must come before the
                        ' .ID reads below.
                        If r.CrossSections.Count = 0 Then Continue For 'If we don't have any cross sections, just continue

                        'Update reach lengths for all reaches that have the modified XS as at least an upper or lower boundary
                        Dim xsUS As RasMapperLib.Mapping.RiverMap.CrossSection = r.UpstreamCrossSection
                        Dim xsDS As RasMapperLib.Mapping.RiverMap.CrossSection = r.DownstreamCrossSection
                        If xsgrf.ID = xsUS.ID OrElse xsgrf.ID = xsDS.ID Then  '(need to do the same logic here as is done in RASXS.Geometry.ComputeReachLengths(), else there are sync issues with FIDS and IDs)
                            _xsLayer.Geometry.ComputeJunctionDistanceOnReach(xsUS.ID, xsDS.ID)
                        End If
                    Next
                Next
            End If
        Next

    End Sub


#Region " Context Menus "

    Public Overrides Sub OnTreeviewLayerRightClicked(cms As ContextMenuStrip)
        MyBase.OnTreeviewLayerRightClicked(cms)

        Dim enableXSTools As Boolean = True
        ' With no features, both menus are still added but shown disabled.
        If _xsLayer.FeatureCount <= 0 Then enableXSTools = False

        Dim computeXSValuesStrip As New ToolStripMenuItem("Compute")
        ' Insert at index 4 needs the base menu to hold at least four items already; the
        ' collection throws otherwise.
        cms.Items.Insert(4, computeXSValuesStrip)

        ' This menu always acts on every feature, so the label reads e.g. "40 of 40".
        Dim btnName As String = _xsLayer.FeatureCount.ToString & " of " & _xsLayer.FeatureCount.ToString
        computeXSValuesStrip.DropDownItems.Add("All XS Attributes Below " & btnName.InParentheses,
                                     Nothing,
                                     Sub(ob As Object, ev As EventArgs)
                                         ' Stations come first, then banks, then reach lengths.
                                         ' The terrain check comes last, so a missing terrain
                                         ' still leaves the other attributes computed.
                                         _xsLayer.ComputeSetRRRSAll(Nothing)
                                         'up here, we orient the XSs and set bank stations... Or at least detect that they are already set.
                                         _xsLayer.Geometry.EnforceBanklinesOnCrossSections()
                                         _xsLayer.Geometry.ComputeAllJunctionLengths(Nothing) 'compute reach lengths... as specific XSs may have moved divergences

                                         'Cut elevation profiles from terrain.
                                         Dim btr As TerrainLayer = _xsLayer.Geometry.Terrain
                                         If btr Is Nothing OrElse Not btr.AllSourceFilesExist Then
                                             SharedData.ReportMessage("Error cutting from terrain - check Geometry/Terrain association, and make sure the terrain files exist.", False, False)
                                             Return
                                         End If
                                         ' This only marks the profiles to follow the terrain. The
                                         ' cut itself happens later, as the message says.
                                         _xsLayer.SetAllProfilesTrackTerrain()
                                         SharedData.ReportMessage("All XSs have been set to cut from the terrain " & btr.Name.InSingleQuotes &
                                             ". They will cut as-needed, or whenever you save the geometry.", False, False)
                                     End Sub)


        computeXSValuesStrip.DropDownItems.Add(New ToolStripSeparator)

        computeXSValuesStrip.DropDownItems.Add("River Stations",
                                               My.Resources.RiverStation_16,
                                               Sub(ob As Object, ev As EventArgs) _xsLayer.ComputeSetRRRSAll(Nothing))

        computeXSValuesStrip.DropDownItems.Add("Bank Stations",
                                               My.Resources.BankSta_16,
                                               Sub(ob As Object, ev As EventArgs) _xsLayer.Geometry.EnforceBanklinesOnCrossSections())

        computeXSValuesStrip.DropDownItems.Add("Reach Lengths",
                                               My.Resources.ReachLength_16,
                                               Sub(ob As Object, ev As EventArgs) _xsLayer.Geometry.ComputeAllJunctionLengths(Nothing))

        computeXSValuesStrip.DropDownItems.Add("Elevation Profiles from Terrain",
                                               My.Resources.XS_StaElev_16,
                                               Sub(ob As Object, ev As EventArgs)

                                                   'Cut live elevation profiles from terrain
                                                   Dim btr As TerrainLayer = _xsLayer.Geometry.Terrain
                                                   If btr Is Nothing OrElse Not btr.AllSourceFilesExist Then
                                                       SharedData.ReportMessage("Error cutting from terrain - check Geometry/Terrain association, and make sure the terrain files exist.", False, False)
                                                       Return
                                                   End If
                                                   _xsLayer.SetAllProfilesTrackTerrain()
                                                   SharedData.ReportMessage("All XSs have been set to cut from the terrain " & btr.Name.InSingleQuotes &
                                                                ". They will cut as-needed, or whenever you save the geometry.", False, False)
                                               End Sub)

        If SharedData.DebugMode Then
            computeXSValuesStrip.DropDownItems.Add(New ToolStripSeparator)
            computeXSValuesStrip.DropDownItems.Add("Set Manning's n (DEBUG)",
                                                   My.Resources.arrow_up,
                                                   Sub(ob As Object, ev As EventArgs)
                                                       ' InputBox returns an empty string on cancel.
                                                       ' TryParse then fails and the parse message is
                                                       ' shown.
                                                       Dim overbanksA As String = InputBox("Overbanks n Value?", "Overbanks n Value?", ".06")
                                                       Dim chanA As String = InputBox("Channel n Value?", "Channel n Value?", ".035")
                                                       Dim overbanks As Double
                                                       Dim chan As Double
                                                       If Double.TryParse(overbanksA, overbanks) AndAlso Double.TryParse(chanA, chan) Then
                                                           If overbanks < 0 OrElse chan < 0 Then
                                                               MessageBox.Show("Bad n values")
                                                               Return
                                                           End If
                                                           For i As Integer = 0 To _xsLayer.FeatureCount - 1
                                                               ' A new collection is built for each feature, so no
                                                               ' two cross sections share the same n table object.
                                                               Dim pts As New Point2DCollection
                                                               pts.Add(New Point2D(0, overbanks))
                                                               pts.Add(New Point2D(1, chan))
                                                               pts.Add(New Point2D(2, overbanks))
                                                               _xsLayer.SetManningsN(i, pts)
                                                               _xsLayer.SetFrictionMode(i, "Basic Mann n")
                                                           Next
                                                       Else
                                                           MessageBox.Show("Could not parse n values.")
                                                       End If

                                                   End Sub)
        End If

        computeXSValuesStrip.Enabled = enableXSTools

        Dim changeStationsStrip As New ToolStripMenuItem("Adjust River Stations", My.Resources.Table,
                                                         Sub(ob As Object, ev As EventArgs)
                                                             Dim r As New RiverStationNamesByRiver(_xsLayer.GetFeatureEditor, Nothing)
                                                             r.ShowDialog()
                                                         End Sub)
        ' Index 5 places this item directly after the Compute menu inserted above.
        cms.Items.Insert(5, changeStationsStrip)
        changeStationsStrip.Enabled = enableXSTools

    End Sub

    Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        ' The selection is captured when the menu opens. The handlers act on this snapshot, not on
        ' the selection at click time.
        Dim selectedfts As List(Of Integer) = _xsLayer.SelectedFeatures.FIDs.ToList()  ' All of the selected features.

        Dim computeXSValuesStrip As New ToolStripMenuItem("  Compute")
        cms.Items.Add(New ToolStripSeparator)
        cms.Items.Add(computeXSValuesStrip)

        ' For example, "3 of 40" when three of forty lines are selected.
        Dim btnName As String = selectedfts.Count.ToString & " of " & _xsLayer.FeatureCount.ToString
        computeXSValuesStrip.DropDownItems.Add("All XS Attributes Below " & btnName.InParentheses,
                                     Nothing,
                                     Sub(ob As Object, ev As EventArgs)
                                         _xsLayer.ComputeSetRRRS(selectedfts, Nothing)
                                         _xsLayer.Geometry.EnforceBanklinesOnCrossSections(selectedfts)
                                         _xsLayer.Geometry.ComputeReachLengthsForXSs(selectedfts, Nothing)

                                         'Cut live elevation profiles from terrain
                                         If _xsLayer.Geometry.Terrain Is Nothing Then
                                             MessageBox.Show("Error cutting from terrain - check Geometry/Terrain Association.")
                                             Return
                                         End If
                                         ' The terrain is checked only after stations, banks and
                                         ' lengths are done, so those still apply without a
                                         ' terrain.
                                         _xsLayer.SetProfileTrackTerrain(selectedfts)
                                     End Sub)

        computeXSValuesStrip.DropDownItems.Add(New ToolStripSeparator)

        computeXSValuesStrip.DropDownItems.Add("River Stations",
                                               My.Resources.RiverStation_16,
                                               Sub(ob As Object, ev As EventArgs) _xsLayer.ComputeSetRRRS(selectedfts, Nothing))

        computeXSValuesStrip.DropDownItems.Add("Bank Stations",
                                               My.Resources.BankSta_16,
                                               Sub(ob As Object, ev As EventArgs) _xsLayer.Geometry.EnforceBanklinesOnCrossSections(selectedfts))

        computeXSValuesStrip.DropDownItems.Add("Reach Lengths",
                                               My.Resources.ReachLength_16,
                                               Sub(ob As Object, ev As EventArgs) _xsLayer.Geometry.ComputeReachLengthsForXSs(selectedfts, Nothing))

        computeXSValuesStrip.DropDownItems.Add("Elevation Profiles from Terrain",
                                                  My.Resources.XS_StaElev_16,
                                                  Sub(ob As Object, ev As EventArgs)

                                                      'Cut live elevation profiles from terrain
                                                      If _xsLayer.Geometry.Terrain Is Nothing Then
                                                          MessageBox.Show("Error cutting from terrain - check Geometry/Terrain Association.")
                                                          Return
                                                      End If
                                                      _xsLayer.SetProfileTrackTerrain(selectedfts)
                                                  End Sub)

        cms.Items.Add("  Pull Bank Lines to Bank Stations",
                              Nothing, Sub(ob As Object, ev As EventArgs)
                                           ' Does nothing when the bank line layer's editor is not
                                           ' a BanklineEditor.
                                           Dim bankEditor As BanklineEditor = TryCast(_xsLayer.Geometry.BankLines.FeatureEditor, BanklineEditor)
                                           If bankEditor IsNot Nothing Then bankEditor.AdjustToXSBankStations(selectedfts)
                                       End Sub)

    End Sub


#End Region


    ''' <summary>
    ''' Orient feature left to right of polyline.  We want the XS line to run left (elevation) to right (elevation) - the polyline of the XS line must go left (elevation) to right (elevation).
    ''' </summary>
    ''' <param name="xsid"></param>
    Public Sub EnsureXSOrientation(xsid As Integer)
        If _xsLayer.IsBackwards(xsid) = True Then
            ' The reversal goes through the undo stack, so it can be undone together with the
            ' user's edit history.
            Me.ExecutePushUndo(New EditOperations.ReverseFeature(Me, xsid, True), False)
        End If
    End Sub

End Class

End Namespace
