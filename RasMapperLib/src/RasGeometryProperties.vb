''' <summary>
''' A properties window for a RASGeometry that shows its source file, name, terrain and land cover
''' layers and info text, and edits its plot and auto-update options. ShowProperties must run first,
''' because it sets the geometry that every handler uses. It fills the controls while _loadingData
''' is raised, so the change handlers do not write those values back. Later checkbox changes go
''' straight into the geometry's EditorSettings or plot options. Closing the form clears the
''' geometry's frmProperties reference.
''' </summary>
Public Class RasGeometryProperties

    Public Const sNone As String = "(None)"
    Public Const sMissing As String = "(Missing)"
    ''' <summary>
    ''' True only while ShowProperties fills controls; change handlers return early while it is set.
    ''' </summary>
    Private _loadingData As Boolean = False
    Private _geometry As RASGeometry
    Private Sub RasGeometryProperties_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Public Sub ShowProperties(geometry As RASGeometry, Optional ownerForm As Form = Nothing)
        ' Raised before any Checked assignment, because setting Checked fires CheckedChanged and
        ' would otherwise write half-loaded values back into the geometry.
        _loadingData = True
        _geometry = geometry
        If ownerForm IsNot Nothing Then Me.Owner = ownerForm
        lblFilename.Text = Utility.Form.AbbreviatedPath(geometry.SourceFilename, Me, lblFilename)
        lblTitle.Text = geometry.Name
        Dim terrain As TerrainLayer = geometry.Terrain
        If terrain Is Nothing Then
            lblTerrainLayerName.Text = sNone
        Else
            lblTerrainLayerName.Text = terrain.Name
        End If
        Dim lc As LandCover = geometry.LandCover
        If lc Is Nothing Then
            ' An unloaded land cover with a stored filename shows that name followed by sMissing
            ' with no space, e.g. "lc.tif(Missing)"; with no filename it shows sNone.
            If String.IsNullOrEmpty(geometry.LandCoverFilename) Then
                lblLCLayerName.Text = sNone
            Else
                lblLCLayerName.Text = geometry.LandCoverFilename & sMissing
            End If
        Else
            lblLCLayerName.Text = lc.Name
        End If
        tbGeometryInfo.Text = _geometry.GetBasicInfo
        tbGeometryInfo.WordWrap = False
        tbGeometryInfo.ScrollBars = ScrollBars.Vertical
        tbGeometryInfo.TabStop = False
        If _geometry.SelectedPlotOptions("Plot Model Region") Then
            chkPlot.Checked = True
        Else
            chkPlot.Checked = False
        End If
        SetUpGeomUpdate()
        ' Opens on the editor tab when the geometry is in an edit session; otherwise the tab
        ' selection is left unchanged.
        If _geometry.IsEditing Then TabControl1.SelectedTab = TabControl1.TabPages("TabEditor")
        If Not SharedData.DebugMode Then btnDetailed.Visible = False
        _loadingData = False
        Me.Show()
    End Sub

    Private Sub SetUpGeomUpdate()
        cbElevations.Checked = _geometry.EditorSettings.UpdateXSElevations
        cbRiverStations.Checked = _geometry.EditorSettings.UpdateXSRiverStations
        cbReachLengths.Checked = _geometry.EditorSettings.UpdateXSReachLengths
        cbBankStations.Checked = _geometry.EditorSettings.UpdateXSBanksStations
        cbSAElevVol.Checked = _geometry.EditorSettings.UpdateSAEV
    End Sub

    ''' <summary>
    ''' One handler serves all five boxes, and SaveGeomUpdate rewrites all five settings on any
    ''' change.
    ''' </summary>
    Private Sub cb_CheckedChanged(sender As Object, e As EventArgs) Handles cbElevations.CheckedChanged, cbRiverStations.CheckedChanged, cbBankStations.CheckedChanged, cbReachLengths.CheckedChanged, cbSAElevVol.CheckedChanged
        If _loadingData Then Return
        SaveGeomUpdate()
    End Sub

    Private Sub SaveGeomUpdate()
        _geometry.EditorSettings.UpdateXSElevations = cbElevations.Checked
        _geometry.EditorSettings.UpdateXSRiverStations = cbRiverStations.Checked
        _geometry.EditorSettings.UpdateXSReachLengths = cbReachLengths.Checked
        _geometry.EditorSettings.UpdateXSBanksStations = cbBankStations.Checked
        _geometry.EditorSettings.UpdateSAEV = cbSAElevVol.Checked
    End Sub

    Private Sub chkPlot_CheckedChanged(sender As Object, e As EventArgs) Handles chkPlot.CheckedChanged
        If _loadingData Then Return
        ' Stores the new state under the same "Plot Model Region" key that ShowProperties read,
        ' then requests a full map replot.
        _geometry.SelectedPlotOptions("Plot Model Region") = chkPlot.Checked
        SharedData.RASMapperReplot(Nothing)
    End Sub

    Private Sub RasGeometryProperties_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Runs on every close path, including the title bar, so the geometry stops referring to
        ' this form.
        _geometry.frmProperties = Nothing
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' Auto-update parameters are written only through this button; closing the form another
        ' way skips this step.
        _geometry.WriteAutoUpdateParameters()
        Me.Close()
    End Sub

    Private Sub btnDetailed_Click(sender As Object, e As EventArgs) Handles btnDetailed.Click
        ' Replaces the basic info text; the basic text is not shown again until ShowProperties is
        ' called again.
        tbGeometryInfo.Text = _geometry.GetDetailedInfo
    End Sub

    Private Sub btnHelp_Click(sender As Object, e As EventArgs) Handles btnHelp.Click
        MsgBox("Select the properties to be Automatically Computed when an existing feature is changed. Data for unchecked options will not be modified." &
               vbCrLf & "(i.e. Cross Section Elevations will not be updated when a cross section is moved.)" & vbCrLf & vbCrLf &
               "***NEW Features will ALWAYS be Automatically Updated.***" & vbCrLf &
               "Data is considered NEW until the Edit Session it was created in is closed.", MsgBoxStyle.Information, "Geometric Data Updates")
    End Sub

    Private Sub btnManageAssociations_Click(sender As Object, e As EventArgs) Handles btnManageAssociations.Click
        Dim frm As New ManageGeometryTerrains
        frm.ShowAssociations(_geometry)
    End Sub
End Class
