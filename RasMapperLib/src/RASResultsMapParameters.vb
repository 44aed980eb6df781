''' <summary>
''' Edits a results map's parameters: map type, profile, output mode, the terrain used by the
''' "specified terrain" mode, the depth threshold of the types that need one, and the layer name.
''' OK writes them to the map.
''' </summary>
Public Class RASResultsMapParameters
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles clauses on this field and on cboOutputMode rebuild the profile list and the enabled
    ''' states whenever the user changes either selection.
    ''' </summary>
    Private WithEvents cboMapType As ComboBox
    Private cboProfile As ComboBox
    Private WithEvents cboOutputMode As ComboBox
    Private lblModeDescription As Label
    Private cboTerrain As ComboBox
    Private tbDepthThreshold As TextBox
    Private tbLayerName As TextBox
    Private WithEvents btnOK As Button
    Private btnCancel As Button

    ''' <summary>
    ''' Stays Nothing until ShowParameters runs; both selection handlers return early while it is
    ''' Nothing.
    ''' </summary>
    Private _results As RASResults
    Private _map As RASResultsMap

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>Shows the dialog for the map and, on OK, applies the choices to it.</summary>
    Public Function ShowParameters(results As RASResults, map As RASResultsMap, isExistingMap As Boolean) As DialogResult
        _results = results
        _map = map
        Text = If(isExistingMap, "Results Map Parameters - ", "New Results Map - ") & results.Name

        Dim types = results.AvailableMapTypes()
        ' Results that report no map types fall back to every known map type, so the list is never
        ' empty.
        If types Is Nothing OrElse types.Count = 0 Then types = Mapping.MapTypes.AvailableTypes
        For Each t In types
            cboMapType.Items.Add(New NamedItem(Of Mapping.MapTypes)(t.Description, t))
        Next
        For Each m In Mapping.OutputModes.AvailableTypes
            cboOutputMode.Items.Add(New NamedItem(Of Mapping.OutputModes)(m.Description, m))
        Next
        ' Without a registered main window the terrain list stays empty, and OK then refuses any
        ' output mode that needs a terrain.
        If SharedData.RasMapper IsNot Nothing Then
            For Each tl In SharedData.RasMapper.TerrainsGroup.FindAllTerrains()
                cboTerrain.Items.Add(tl.Name)
            Next
        End If

        ' Order matters: selecting the map type raises its handler, which fills profiles but skips
        ' UpdateEnabled because no output mode is selected yet.
        SelectItem(cboMapType, map.MapType)
        If cboMapType.SelectedIndex < 0 AndAlso cboMapType.Items.Count > 0 Then cboMapType.SelectedIndex = 0
        SelectItem(cboOutputMode, map.OutputMode)
        ' SelectedOutputMode casts the selected item without a check, so the first mode is chosen
        ' when the map's mode is not in the list.
        If cboOutputMode.SelectedIndex < 0 Then cboOutputMode.SelectedIndex = 0
        FillProfiles()
        SelectProfile(map.ProfileIndex)
        ' The box is a drop-down list, so setting Text selects a terrain only when one with that
        ' exact name is listed.
        If Not String.IsNullOrEmpty(map.OverwriteTerrainLayerName) Then cboTerrain.Text = map.OverwriteTerrainLayerName
        tbDepthThreshold.Text = map.DepthThreshold.ToString()
        ' A new map starts with a blank name, and a blank name on OK leaves the map's LayerName
        ' unchanged.
        tbLayerName.Text = If(isExistingMap, map.LayerName, "")
        UpdateEnabled()

        ' Passing the main window as owner lets CenterParent place the dialog over it.
        If SharedData.RasMapper IsNot Nothing Then Return ShowDialog(SharedData.RasMapper)
        Return ShowDialog()
    End Function

    ''' <summary>
    ''' ComboBox displays ToString, so the list shows Name while the code reads Value back from the
    ''' selected item.
    ''' </summary>
    Private Class NamedItem(Of T)
        Public ReadOnly Name As String
        Public ReadOnly Value As T
        Public Sub New(name As String, value As T)
            Me.Name = name
            Me.Value = value
        End Sub
        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Class

    ''' <summary>
    ''' Matches with Object.Equals; when no item matches, the current selection is left as it is.
    ''' </summary>
    Private Shared Sub SelectItem(Of T)(cbo As ComboBox, value As T)
        For i = 0 To cbo.Items.Count - 1
            If Object.Equals(CType(cbo.Items(i), NamedItem(Of T)).Value, value) Then
                cbo.SelectedIndex = i
                Return
            End If
        Next
    End Sub

    Private ReadOnly Property SelectedMapType As Mapping.MapTypes
        Get
            ' An empty map-type list reads as Depth.
            If cboMapType.SelectedItem Is Nothing Then Return Mapping.MapTypes.Depth
            Return CType(cboMapType.SelectedItem, NamedItem(Of Mapping.MapTypes)).Value
        End Get
    End Property

    Private ReadOnly Property SelectedOutputMode As Mapping.OutputModes
        Get
            Return CType(cboOutputMode.SelectedItem, NamedItem(Of Mapping.OutputModes)).Value
        End Get
    End Property

    ''' <summary>Max and Min where the map type has them, then the results' own profiles.</summary>
    Private Sub FillProfiles()
        ' The previous profile is kept by value, so if profile index 3 was chosen and the new type
        ' still lists it, index 3 is selected again after the rebuild.
        Dim previous = cboProfile.SelectedItem
        cboProfile.Items.Clear()
        Dim mt = SelectedMapType
        ' Max and Min use RASResultsMap's reserved indices and are listed ahead of the real
        ' profiles.
        If mt.SupportsStaticMinMaxProfile OrElse mt.SupportsDynamicMinMaxProfile Then
            cboProfile.Items.Add(New NamedItem(Of Integer)(RASResultsMap.MaxProfileName, RASResultsMap.MaxProfileIndex))
            cboProfile.Items.Add(New NamedItem(Of Integer)(RASResultsMap.MinProfileName, RASResultsMap.MinProfileIndex))
        End If
        If mt.HasProfile AndAlso _results.ProfileNames IsNot Nothing Then
            For i = 0 To _results.ProfileNames.Count - 1
                cboProfile.Items.Add(New NamedItem(Of Integer)(_results.ProfileNames(i), i))
            Next
        End If
        If previous IsNot Nothing Then SelectProfile(CType(previous, NamedItem(Of Integer)).Value)
        If cboProfile.SelectedIndex < 0 AndAlso cboProfile.Items.Count > 0 Then cboProfile.SelectedIndex = 0
    End Sub

    Private Sub SelectProfile(index As Integer)
        SelectItem(cboProfile, index)
    End Sub

    Private Sub UpdateEnabled()
        Dim mode = SelectedOutputMode
        lblModeDescription.Text = mode.LongDescription
        cboTerrain.Enabled = mode.UseAlternateTerrain
        tbDepthThreshold.Enabled = SelectedMapType.NeedsDepthThreshold
        ' A map type with no profiles leaves the profile box disabled rather than empty and
        ' active.
        cboProfile.Enabled = cboProfile.Items.Count > 0
    End Sub

    Private Sub InitializeComponent()
        Dim y = 12
        Dim lbl = Function(text As String, top As Integer) New Label With {.Text = text, .Location = New System.Drawing.Point(12, top + 3), .AutoSize = True}
        Dim lblType = lbl("Map type:", y)
        cboMapType = New ComboBox With {.Location = New System.Drawing.Point(130, y), .Size = New Size(260, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        y += 30
        Dim lblProfile = lbl("Profile:", y)
        cboProfile = New ComboBox With {.Location = New System.Drawing.Point(130, y), .Size = New Size(260, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        y += 30
        Dim lblMode = lbl("Output mode:", y)
        cboOutputMode = New ComboBox With {.Location = New System.Drawing.Point(130, y), .Size = New Size(260, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        y += 25
        lblModeDescription = New Label With {.Location = New System.Drawing.Point(130, y), .Size = New Size(260, 30), .ForeColor = Color.DimGray}
        y += 35
        Dim lblTerrain = lbl("Terrain:", y)
        cboTerrain = New ComboBox With {.Location = New System.Drawing.Point(130, y), .Size = New Size(260, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        y += 30
        Dim lblDepth = lbl("Depth threshold:", y)
        tbDepthThreshold = New TextBox With {.Location = New System.Drawing.Point(130, y), .Size = New Size(80, 20)}
        y += 30
        Dim lblName = lbl("Layer name:", y)
        tbLayerName = New TextBox With {.Location = New System.Drawing.Point(130, y), .Size = New Size(260, 20)}
        y += 35
        btnOK = New Button With {.Text = "OK", .Location = New System.Drawing.Point(234, y), .Size = New Size(75, 23)}
        btnCancel = New Button With {.Text = "Cancel", .Location = New System.Drawing.Point(315, y), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}
        Controls.AddRange({lblType, cboMapType, lblProfile, cboProfile, lblMode, cboOutputMode, lblModeDescription,
                           lblTerrain, cboTerrain, lblDepth, tbDepthThreshold, lblName, tbLayerName, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New Size(402, y + 35)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
    End Sub

    Private Sub cboMapType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboMapType.SelectedIndexChanged
        If _results Is Nothing Then Return
        FillProfiles()
        If cboOutputMode.SelectedItem IsNot Nothing Then UpdateEnabled()
    End Sub

    Private Sub cboOutputMode_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboOutputMode.SelectedIndexChanged
        If _results Is Nothing OrElse cboOutputMode.SelectedItem Is Nothing Then Return
        UpdateEnabled()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Starting from the map's current value means a disabled threshold box writes the old
        ' threshold back unchanged.
        Dim threshold As Single = _map.DepthThreshold
        If tbDepthThreshold.Enabled AndAlso Not Single.TryParse(tbDepthThreshold.Text, threshold) Then
            MessageBox.Show(Me, "The depth threshold must be a number.", Text)
            Return
        End If
        Dim mode = SelectedOutputMode
        ' Checked before anything is written, so a failed check leaves the map untouched and the
        ' dialog open.
        If mode.UseAlternateTerrain AndAlso cboTerrain.SelectedItem Is Nothing Then
            MessageBox.Show(Me, "Please choose the terrain for this output mode.", Text)
            Return
        End If
        _map.MapType = SelectedMapType
        _map.OutputMode = mode
        ' With no profile selected, the map keeps its current profile index.
        If cboProfile.SelectedItem IsNot Nothing Then _map.ProfileIndex = CType(cboProfile.SelectedItem, NamedItem(Of Integer)).Value
        ' Other modes keep whatever terrain name the map already had.
        If mode.UseAlternateTerrain Then _map.OverwriteTerrainLayerName = CStr(cboTerrain.SelectedItem)
        _map.DepthThreshold = threshold
        If Not String.IsNullOrWhiteSpace(tbLayerName.Text) Then _map.LayerName = tbLayerName.Text.Trim()
        ' Setting DialogResult before Close makes ShowDialog, and so ShowParameters, return OK.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
