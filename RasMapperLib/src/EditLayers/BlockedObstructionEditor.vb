' Edits blocked obstruction polygons on top of the obstruction-area editor, tying them to the
' geometry's cross sections. The layer's context menu gets two commands inserted after its "Stop
' Editing" entry, and both are enabled only when the geometry has cross sections. A feature's
' context menu gets two commands and a separator inserted after the feature's title entry. Every
' command pushes results to the cross sections through the Geometry compute methods.
' UpdateObstructionArea decides when a single feature's edit is propagated, and the elevation
' dialog from the feature menu always forces it.
Namespace EditLayers
Public Class BlockedObstructionEditor
    Inherits ObstructionAreaLayerEditor


    Private _layer As BlockedObstructionLayer
    Public Sub New(boaLayer As BlockedObstructionLayer)
        MyBase.new(boaLayer, BlockType.BlockedObstruction)
        _layer = boaLayer
    End Sub
    Public Overrides Sub OnTreeviewLayerRightClicked(cms As ContextMenuStrip)
        MyBase.OnTreeviewLayerRightClicked(cms)
        Dim testName As String = "Stop Editing"
        ' If no item contains "Stop Editing", index stays -1 and the increment below puts the new
        ' items at the top. Example: with "Stop Editing" at position 3, the items go in at 4 and
        ' 5.
        Dim index As Integer = -1
        For i As Integer = 0 To cms.Items.Count - 1
            If (cms.Items(i).Text.Contains(testName)) Then
                index = i
                Exit For
            End If
        Next

        Dim bXSs As Boolean = False
        ' Cross-section counts are read when the menu is built, so the Enabled states reflect the
        ' geometry at the moment the menu opened. The ineffective-flow flag is computed but never
        ' read here.
        If (_layer.Geometry.XS.FeatureCount > 0) Then bXSs = True
        Dim bIneffectiveFlows As Boolean = False
        If (_layer.Geometry.IneffectiveFlowAreas.FeatureCount > 0) Then bIneffectiveFlows = True

        index += 1
        Dim tsmi As New ToolStripMenuItem("Update Blocked Obstructions on XSs", My.Resources.LightningBolt_16, (Sub(ob, ev)
                                                                                                                    _layer.Geometry.ComputeAllBlockedObstructionsForXSs(False)
                                                                                                                    SharedData.RASMapperReplot(Nothing)
                                                                                                                End Sub))
        cms.Items.Insert(index, tsmi)
        tsmi.Enabled = bXSs
        index += 1
        Dim tsmi2 As New ToolStripMenuItem("Create Blocked Obstruction Polygons from XS Blocked Obstructions", My.Resources.Wizard_16, (Sub(ob, ev)
                                                                                                                                              ' Polygons are first created from the cross-section
                                                                                                                                              ' obstructions, then all cross-section obstructions
                                                                                                                                              ' are recomputed from the polygons.
                                                                                                                                              ImportObstructionBlocksAsPolygons(True)
                                                                                                                                              _layer.Geometry.ComputeAllBlockedObstructionsForXSs(False)
                                                                                                                                          End Sub))
        cms.Items.Insert(index, tsmi2)
        tsmi2.Enabled = bXSs
    End Sub
    Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        Dim menuHeader = _layer.SimpleFeatureTypeName & ":"
        Dim n = 0
        ' If the feature's title entry isn't found, n stays 0, and the new items start at position
        ' 1.
        For i As Integer = 0 To cms.Items.Count - 1
            If (cms.Items(i).Text.Contains(Me.ActiveLayer.GetCMSTitle(fid))) Then
                n = i
                Exit For
            End If
        Next
        n += 1

        Dim resultsHeader As String = "  Update All Blocked Obstructions on Intersected XSs"
        Dim tsmi As New ToolStripMenuItem(resultsHeader, My.Resources.LightningBolt_16, (Sub(ob, ev)
                                                                                             ' Runs on every currently selected feature, not only
                                                                                             ' the right-clicked fid.
                                                                                             _layer.Geometry.ComputeAllBlockedObstructionsIntersectingXS(_layer.SelectedFeatures.FIDs().ToList(), False)
                                                                                         End Sub))
        cms.Items.Insert(n, tsmi)
        n += 1
        resultsHeader = "  Set Elevation and Apply to XSs"
        Dim tsmi2 As New ToolStripMenuItem(resultsHeader, My.Resources.Edit_table_16, (Sub(ob, ev)
                                                                                           ' The dialog is prefilled with the feature's current
                                                                                           ' elevation; nothing changes unless the dialog
                                                                                           ' reports success.
                                                                                           Dim gi As New ShowGetInput("Trigger Elevation", "Enter the Elevation for this Blocked Obstruction", _layer.GetElevation(fid).ToString(), ShowGetInput.TextOrNumber.RealNumber, Nothing, 0)
                                                                                           gi.ShowDialog()
                                                                                           If (gi.Success()) Then
                                                                                               _layer.SetElevation(fid, Single.Parse(gi.txtInput.Text()))
                                                                                               ' The elevation is stored first, then propagated
                                                                                               ' with a forced update, then a FeatureModified
                                                                                               ' notification is raised for this fid, so listeners
                                                                                               ' see the updated state.
                                                                                               Me.UpdateObstructionArea(fid, True)
                                                                                               _layer.NotifyFeatureChanged(New FeatureChangedEventArgs(fid, FeatureChangedType.FeatureModified, Nothing))
                                                                                           End If
                                                                                       End Sub))
        cms.Items.Insert(n, tsmi2)
        n += 1
        Dim tssp As New ToolStripSeparator()
        cms.Items.Insert(n, tssp)
    End Sub
    Protected Overrides Sub UpdateObstructionArea(ByVal fid As Integer, forceElevUpdate As Boolean)
        ' A single feature's change reaches the cross sections when any of three things holds: the
        ' feature's own auto-update flag, the geometry-wide setting, or the caller's force flag.
        ' The force flag is also passed on to the compute call.
        If (_layer.GetAutoUpdate(fid) OrElse _layer.Geometry.EditorSettings.UpdateXSBlockedObstructions OrElse forceElevUpdate) Then
            _layer.Geometry.ComputeAllBlockedObstructionsIntersectingXS({fid}, forceElevUpdate)
        End If
    End Sub
    Protected Overrides Function GetShowInput2ForElevation(suggestedElev As Single) As Object
        ' The name is prefilled with the next sequential name with prefix "BO", and the elevation
        ' with the suggested value.
        Return New ShowGetInput2("Information Needed", "Blocked Area Name:", "Blocked Area Elevation:", _layer.GetSequentialFeatureName("BO"), suggestedElev.ToString, ShowGetInput.TextOrNumber.Text, ShowGetInput.TextOrNumber.RealNumber, Nothing, Nothing, 0, 0)
    End Function

    Protected Overrides Function AnyXSHasBlocks() As Boolean
        For i As Integer = 0 To _layer.Geometry.XS.FeatureCount - 1
            ' An XS whose obstruction list is Nothing gives a null comparison, which If treats as
            ' False, so it is skipped. The loop stops at the first XS that has at least one
            ' obstruction.
            If (_layer.Geometry.XS.GetObstructions(i)?.Count > 0) Then
                Return True
            End If
        Next
        Return False
    End Function

    Protected Overrides Sub ComputeAllObstructionAreas()
        _layer.Geometry.ComputeAllBlockedObstructionsForXSs(False)
    End Sub
End Class

End Namespace
