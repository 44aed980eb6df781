' Drives a floodplain-mapping form that links a results plan to map layers and turns its
' water-surface profiles into depth, floodplain and other variable grids. The layer and plan
' combos are filled from SharedData. Selecting a plan runs SavePlan on the outgoing plan and
' LoadPlan on the incoming one. While code fills controls, _LoadOrSave mutes the change handlers,
' and _DataChanged decides whether SavePlan writes anything. Generating layers saves on the UI
' thread and then runs GenerateLayers on a single background thread. That thread builds the
' interpolation surface, loops over profiles and variables, and returns to the UI thread through
' Invoke.
Imports System.Xml
Imports System.IO
Imports System.Threading

''' <summary>
''' Settings for the current plan live in _plan and are written back into SharedData.Plans, whose
''' order matches cboPlan's items index for index.
''' </summary>
Public Class FloodplainMapping

  '---------------------------------------------------------------------------
  ' Form load(FloodplainMapping_Load)
  '---------------------------------------------------------------------------
  Private Sub FloodplainMapping_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    utilForm.PositionForm(Me, My.Settings.RasInundationPosition, My.Settings.RasInundatiaonSize)

    lstProfiles.MultiColumn = False
    lstProfiles.CheckOnClick = True

    lstVariables.MultiColumn = False
    lstVariables.CheckOnClick = True

    ' Layer combos are filled before the plan combo because selecting a plan runs LoadPlan, which
    ' selects the plan's stored layer names in those combos.
    RefreshAvailableLayerCombos()
    RefreshPlanCombos()

    ToolTip.SetToolTip(btnTerrainCreate, "Create a new terrain layer by selecting grid (flt) files")
    ToolTip.SetToolTip(btnTerrainAddFiles, "Add grid (flt) files to an existing terrain layer")
  End Sub

  Private Sub FloodplainMapping_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
    RefreshAvailableLayerCombos()
  End Sub

  Public Sub RefreshAvailableLayerCombos()
    ' Raised while the combos are rebuilt so cboLayerChanged ignores the resulting selection
    ' events and does not mark the plan as edited.
    _LoadOrSave = True

    Dim gridLayers As List(Of Layer) = SharedData.RasMapper.Plot.LayersFind(GetType(Grid))
    FillLayerCombo(cboTerrain, gridLayers)

    Dim riverLayers As List(Of Layer) = SharedData.RasMapper.Plot.LayersFindByColName("River", "Reach")
    FillLayerCombo(cboRiver, riverLayers)

    Dim xsLayers As List(Of Layer) = SharedData.RasMapper.Plot.LayersFindByColName("River", "Reach", "RiverStation")
    FillLayerCombo(cboXS, xsLayers)

    Dim saLayers As List(Of Layer) = SharedData.RasMapper.Plot.LayersFindByColName("Name")
    ' Only the surface area, levee and transition combos get the "-- none --" entry at index 0,
    ' which SavePlan maps to an empty name for levee and transition.
    FillLayerCombo(Me.cboSA, saLayers, True)

    Dim LeveePolylineLayers As List(Of Layer) = SharedData.RasMapper.Plot.LayersFind(GetType(Polyline))
    FillLayerCombo(Me.cboLevee, LeveePolylineLayers, True)

    Dim transitionLayers As List(Of Layer) = SharedData.RasMapper.Plot.LayersFindByColName(
        "USRiver", "USReach", "USRS", "DSRiver", "DSReach", "DSRS")
    FillLayerCombo(cboTransition, transitionLayers, True)

    _LoadOrSave = False
  End Sub

  Private Sub FillLayerCombo(ByVal cbo As ComboBox, ByVal layers As List(Of Layer), Optional ByVal AddNullSelectLabel As Boolean = False)

    ' Combos are rebuilt only when their items differ from the layer names. For example, layers
    ' A,B with the label give items "-- none --",A,B (count 3 = 2+1), so nothing changes; adding
    ' layer C makes the count differ and forces a rebuild.
    Dim refresh As Boolean = False
    Dim nullSelectLabel As String = "-- none --"

    If AddNullSelectLabel Then
      If cbo.Items.Count <> layers.Count + 1 Then
        refresh = True
      Else
        If cbo.Items.Count <> 0 Then
          If cbo.Items(0) <> nullSelectLabel Then
            refresh = True
          End If
        End If
        ' Item c+1 is compared with layer c because index 0 holds the null label.
        For c As Integer = 0 To layers.Count - 1
          If cbo.Items(c + 1).ToString <> layers.Item(c).Name Then refresh = True
        Next
      End If
    Else
      If cbo.Items.Count <> layers.Count Then
        refresh = True
      Else
        For c As Integer = 0 To layers.Count - 1
          If cbo.Items(c).ToString <> layers.Item(c).Name Then refresh = True
        Next
      End If
    End If

    Dim selected As String

    If refresh Then

      ' The visible text is kept before clearing so the same layer name can be reselected after
      ' the rebuild.
      selected = cbo.Text
      cbo.Items.Clear()

      If AddNullSelectLabel Then
        cbo.Items.Add(nullSelectLabel)
      End If

      For Each layer As Layer In layers
        cbo.Items.Add(layer.Name)
      Next

      cbo.SelectedItem = selected
    End If
  End Sub


  Private Sub RefreshPlanCombos()

    Dim Refresh As Boolean = False
    ' cboPlan items must stay parallel to SharedData.Plans because plan indexes are shared between
    ' them, so any count or name mismatch triggers a full rebuild.
    If cboPlan.Items.Count <> SharedData.Plans.Count Then
      Refresh = True
    Else
      For C = 0 To cboPlan.Items.Count - 1
        If cboPlan.Items(C) <> SharedData.Plans(C).Name Then Refresh = True
      Next
    End If

    If Refresh Then
      ' The current selection is recorded before Clear, which would otherwise leave the index at
      ' -1.
      If cboPlan.SelectedIndex > -1 Then
        SharedData.PlanSelected = cboPlan.SelectedIndex
      End If
      cboPlan.Items.Clear()

      For C = 0 To SharedData.Plans.Count - 1
        cboPlan.Items.Add(SharedData.Plans(C).Name)
      Next
    End If

    ' With zero plans the bounds are 0..-1, IsInRange fails, and no selection is made, so _plan
    ' stays Nothing until a plan is added.
    SharedData.PlanSelected = utilMath.GetInRange(SharedData.PlanSelected, 0, cboPlan.Items.Count - 1)
    If utilMath.IsInRange(SharedData.PlanSelected, 0, cboPlan.Items.Count - 1) Then
      ' Setting the index raises cboPlan_SelectedIndexChanged, which saves the previous plan and
      ' loads this one.
      cboPlan.SelectedIndex = SharedData.PlanSelected
    End If

    _LoadOrSave = False
  End Sub

  '---------------------------------------------------------------------------
  ' Checking or unchecking either the variable or profile 'All' checkbox
  '---------------------------------------------------------------------------
  Private Sub checkAll(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkVariablesAll.CheckedChanged, chkProfilesAll.CheckedChanged
    ' One handler serves both "All" boxes and picks the list by comparing the sender reference.
    Dim chkAll As CheckBox = CType(sender, CheckBox)
    Dim checked As Boolean = chkAll.Checked

    Dim lst As CheckedListBox
    If chkAll Is chkVariablesAll Then
      lst = lstVariables
    Else
      lst = lstProfiles
    End If

    For i As Integer = 0 To lst.Items.Count - 1
      lst.SetItemChecked(i, checked)
    Next

    ' Set directly rather than through OptionChanged, because checking items programmatically does
    ' not change the list selection.
    _DataChanged = True
  End Sub

  Private Function BrowseForTerrainFiles() As String()
    'Execute the dialog
    Dim fdlg As New OpenFileDialog

    With fdlg
      .Title = "Terrain Files"
      Dim initialDir As String
      ' The Try covers PlanSelected being out of range or the plan path being unusable, and falls
      ' back to the Documents folder.
      Try
        initialDir = System.IO.Path.GetDirectoryName(SharedData.Plans.Item(SharedData.PlanSelected).PlanFilename)
      Catch ex As Exception
        initialDir = My.Computer.FileSystem.SpecialDirectories.MyDocuments
      End Try
      .InitialDirectory = initialDir
      .Filter = "Floating-Point Grids (*.flt)|*.flt"
      .Multiselect = True
      .FilterIndex = 1
      .RestoreDirectory = False
    End With

    Dim userOKResponse As DialogResult
    userOKResponse = fdlg.ShowDialog
    If userOKResponse = Windows.Forms.DialogResult.OK Then
      Return fdlg.FileNames
    Else
      ' Nothing signals a cancelled dialog, and both terrain handlers test for it before adding
      ' sources.
      Return Nothing
    End If
  End Function

  '---------------------------------------------------------------------------
  ' Creates a user-specified terrain layer and populates it with grid (FLT) files
  '---------------------------------------------------------------------------
  Private Sub btnTerrainCreate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTerrainCreate.Click

    Dim files() As String = BrowseForTerrainFiles()
    If files IsNot Nothing Then
      Dim Name As String = "Terrain"
      ' InputBox returns an empty string on Cancel, which aborts creation after the files were
      ' already chosen.
      Name = InputBox("Specify new terrain layer name:", "Terrain Layer Name", Name)
      If Name = "" Then Return
      Dim layer As New Layer(Name)

      For Each file As String In files
        layer.AddSource(New SourceGrid(file))
      Next

      If _plan IsNot Nothing Then _plan.TerrainName = Name
      ' Adding and selecting the name raises cboLayerChanged, so the plan is marked as edited when
      ' that happens outside a load.
      cboTerrain.Items.Add(Name)
      cboTerrain.SelectedItem = Name

      SharedData.RasMapper.Plot.LayerAdd(layer, False, True, False)
      SharedData.RasMapper.Plot.PlotFeatures()
      SharedData.RasMapper.Plot.ReplotLegend()
    End If
  End Sub

  '---------------------------------------------------------------------------
  ' Adds grid (FLT) files to the selected terrain layer
  '---------------------------------------------------------------------------
  Private Sub btnTerrainAddFiles_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTerrainAddFiles.Click
    Dim layer As Layer = SharedData.RasMapper.Plot.LayerFind(cboTerrain.SelectedItem)
    ' If no layer matches the selected terrain name, including when nothing is selected, the click
    ' falls through to the create flow.
    If layer Is Nothing Then
      btnTerrainCreate_Click(Nothing, Nothing)
    Else
      Dim files() As String = BrowseForTerrainFiles()
      If files IsNot Nothing Then
        For Each file As String In files
          layer.AddSource(New SourceGrid(file))
        Next
        SharedData.RasMapper.Plot.PlotFeatures()
      End If
    End If
  End Sub

  '---------------------------------------------------------------------------
  ' Add a GARNEMEX-RAS xml output file
  '---------------------------------------------------------------------------
  Private Sub btnBrowsePlan_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowsePlan.Click

    'Execute the dialog
    Dim fdlg As New OpenFileDialog

    With fdlg
      .Title = "Open GARNEMEX-RAS Output File"
      If _plan IsNot Nothing AndAlso File.Exists(_plan.PlanFilename) Then
        .InitialDirectory = Path.GetDirectoryName(_plan.PlanFilename)
      Else
        .InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
      End If
      .Filter = "XML files (*.xml)|*.xml"
      .FilterIndex = 1
      .RestoreDirectory = False
    End With

    Dim userOKResponse As DialogResult
    userOKResponse = fdlg.ShowDialog

    If userOKResponse = Windows.Forms.DialogResult.OK Then
      ' The plan is appended to both SharedData.Plans and cboPlan, which keeps their indexes
      ' aligned. Selecting it then switches the form to the new plan.
      Dim plan As New Plan(fdlg.FileName)
      SharedData.Plans.Add(plan)
      cboPlan.Items.Add(plan.Name)
      cboPlan.SelectedItem = plan.Name
    End If

  End Sub

  Private Sub btnBrowsOutputDirectory_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnBrowseOutputDirectory.Click

    Dim fbd As New FolderBrowserDialog
    With fbd
      .Description = "Select the Output Directory"
      Dim initialDir As String
      Try
        ' When _plan is Nothing the exception is caught and the Documents folder is used.
        initialDir = System.IO.Path.GetDirectoryName(_plan.PlanFilename)
      Catch ex As Exception
        initialDir = My.Computer.FileSystem.SpecialDirectories.MyDocuments
      End Try
      .SelectedPath = initialDir

      If .ShowDialog() = Windows.Forms.DialogResult.OK Then
        ' Setting the text raises OptionChanged, which marks the plan as edited.
        txtOutputDirectory.Text = .SelectedPath
      End If
    End With

  End Sub

  '---------------------------------------------------------------------------
  ' A new plan was selected. 
  '---------------------------------------------------------------------------
  Private Sub cboPlan_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboPlan.SelectedIndexChanged
    ' While the compute thread runs it reads _plan, so the selection stays on the current plan.
    If _ComputeThread IsNot Nothing AndAlso _ComputeThread.IsAlive Then
      ' Reverting the index re-enters this handler. There the index already equals PlanSelected,
      ' so it returns without saving or loading.
      If cboPlan.SelectedIndex <> SharedData.PlanSelected Then cboPlan.SelectedIndex = SharedData.PlanSelected
      Return
    End If
    ' SavePlan must run before PlanSelected changes, because it writes _plan back into the slot at
    ' PlanSelected. Swapping these steps would store the old plan's settings over the newly chosen
    ' one.
    SavePlan()                                  'Save settings for the current plan

    SharedData.PlanSelected = cboPlan.SelectedIndex

    _plan = SharedData.Plans.Item(SharedData.PlanSelected)                    'Get the new plan instance
    LoadPlan()                                  'And load the new plan
  End Sub

  ''' <summary>
  ''' Set by the UI change handlers and cleared at the end of LoadPlan. SavePlan does nothing while
  ''' it is False.
  ''' </summary>
  Private _DataChanged As Boolean = False
  ''' <summary>
  ''' Starts True so events raised while the form is built do not count as edits. It is cleared once
  ''' the combos are filled.
  ''' </summary>
  Private _LoadOrSave As Boolean = True
  ''' <summary>
  ''' The plan shown in the form, read by both the UI and the compute thread.
  ''' </summary>
  Private _plan As Plan

  Private Sub cboLayerChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboRiver.SelectedIndexChanged, cboXS.SelectedIndexChanged, cboSA.SelectedIndexChanged, cboLevee.SelectedIndexChanged, cboTransition.SelectedIndexChanged, cboTerrain.SelectedIndexChanged
    If _LoadOrSave Then Return

    _DataChanged = True
  End Sub

  Private Sub OptionChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lstProfiles.SelectedIndexChanged, lstVariables.SelectedIndexChanged, txtOutputDirectory.TextChanged, chkUseExisting.CheckedChanged
    If _LoadOrSave Then Return

    _DataChanged = True
  End Sub

  '---------------------------------------------------------------------------
  ' Load
  '---------------------------------------------------------------------------
  Private Sub LoadPlan()

    ' Muting change events while the controls are populated lets _DataChanged be reset cleanly at
    ' the end.
    _LoadOrSave = True

    SharedData.PlanSelected = utilMath.GetInRange(SharedData.PlanSelected, 0, SharedData.Plans.Count - 1)

    lblFilename.Text = Path.GetFileName(_plan.PlanFilename)
    ToolTip.SetToolTip(lblFilename, _plan.PlanFilename)

    ' A plan with no terrain takes the only terrain layer when exactly one exists.
    If _plan.TerrainName = "" AndAlso cboTerrain.Items.Count = 1 Then
      _plan.TerrainName = cboTerrain.Items.Item(0).ToString
    End If

    cboTerrain.SelectedItem = _plan.TerrainName
    cboRiver.SelectedItem = _plan.RiverName
    cboXS.SelectedItem = _plan.XSName
    cboSA.SelectedItem = _plan.SAName
    cboLevee.SelectedItem = _plan.LeveeName
    chkUseExisting.Checked = _plan.UseExisting
    cboTransition.SelectedItem = _plan.TransitionName

    lstProfiles.Items.Clear()
    lstVariables.Items.Clear()

    If SharedData.RasMapperCom IsNot Nothing Then

      ' Without RasMapperCom, the names are read from the plan's own XML file instead. If that
      ' file does not exist, both lists stay empty.
      Dim profileNames(0) As String, variableNames(0) As String
      SharedData.RasMapperCom.GetProfileNames(_plan.PlanFilename, profileNames, variableNames)

      For i As Integer = 0 To profileNames.Length - 1
        Dim selected As Boolean = _plan.ProfilesSelected.Contains(profileNames(i))
        If profileNames(i) <> "" Then lstProfiles.Items.Add(profileNames(i), selected)
      Next

      For i As Integer = 0 To variableNames.Length - 1
        Dim selected As Boolean = _plan.VariablesSelected.Contains(variableNames(i))
        If variableNames(i) <> "" Then lstVariables.Items.Add(variableNames(i), selected)
      Next

    Else
      If Not File.Exists(_plan.PlanFilename) Then
      Else
        Dim docResults As New XmlDocument
        ' With no resolver, external resources referenced by the document are not fetched while
        ' loading.
        docResults.XmlResolver = Nothing
        docResults.Load(_plan.PlanFilename)
        Dim docRootResults As XmlElement = docResults.DocumentElement

        Dim nodeProfileNames As XmlNode = docRootResults.SelectSingleNode("Results/ProfileNames")
        ' Names are quoted in the text, so splitting on the double-quote character and trimming
        ' works like this: "PF 1" "PF 2" gives "", PF 1, " ", PF 2, "", and only PF 1 and PF 2
        ' survive the length test.
        Dim strProfileNames() As String = nodeProfileNames.InnerText.Split(New [Char]() {Chr(34)})
        Dim strProfileName As String
        For Each strProfileName In strProfileNames
          strProfileName = strProfileName.Trim()
          Dim selected As Boolean = _plan.ProfilesSelected.Contains(strProfileName)
          If strProfileName.Length <> 0 Then lstProfiles.Items.Add(strProfileName, selected)
        Next

        Dim nodeVariableNames As XmlNode = docRootResults.SelectSingleNode("Results/VariableNames")
        Dim VariableNames() As String = nodeVariableNames.InnerText.Split(New [Char]() {Chr(34)})
        Dim VariableName As String
        For Each VariableName In VariableNames
          VariableName = VariableName.Trim()
          Dim selected As Boolean = _plan.VariablesSelected.Contains(VariableName)
          If VariableName.Length <> 0 Then lstVariables.Items.Add(VariableName, selected)
        Next
      End If
    End If
    ' Rebuilds the selected lists from the checked items, which drops previously selected names no
    ' longer present in the results.
    SavePlan_SelectedProfilesAndVariables()

    If _plan.OutputDirectory = "" Then
      ' The default output folder is the plan file's folder plus the plan name, e.g. plan P stored
      ' in folder D gives D\P.
      _plan.OutputDirectory = Path.GetDirectoryName(_plan.PlanFilename) & "\" & _plan.Name
    End If

    txtOutputDirectory.Text = _plan.OutputDirectory

    _LoadOrSave = False
    ' Cleared last so that loading a plan does not by itself cause SavePlan to write anything.
    _DataChanged = False
  End Sub

  Private Sub SavePlan()
    If Not _DataChanged Then Return
    If _plan Is Nothing Then Return

    _plan.TerrainName = cboTerrain.Text
    _plan.RiverName = cboRiver.Text
    _plan.XSName = cboXS.Text
    _plan.SAName = cboSA.Text
    ' Index 0 is the "-- none --" label, which is stored as an empty name so later lookups treat
    ' it as no layer.
    If cboLevee.SelectedIndex = 0 Then
      _plan.LeveeName = ""
    Else
      _plan.LeveeName = cboLevee.Text
    End If

    _plan.UseExisting = chkUseExisting.Checked
    If cboTransition.SelectedIndex = 0 Then
      _plan.TransitionName = ""
    Else
      _plan.TransitionName = cboTransition.Text
    End If

    SavePlan_SelectedProfilesAndVariables()

    _plan.OutputDirectory = txtOutputDirectory.Text

    ' The plan is written back only when the index is valid, guarding against an empty plan list.
    If utilMath.IsInRange(SharedData.PlanSelected, 0, SharedData.Plans.Count - 1) Then
      SharedData.Plans.Item(SharedData.PlanSelected) = _plan
    End If
  End Sub

  Private Sub SavePlan_SelectedProfilesAndVariables()
    ' New lists replace the old ones, and their order follows the list boxes, which is the order
    ' GenerateLayers processes them in.
    _plan.ProfilesSelected = New List(Of String)
    For i As Integer = 0 To lstProfiles.Items.Count - 1
      If lstProfiles.GetItemChecked(i) Then _plan.ProfilesSelected.Add(lstProfiles.Items(i))
    Next

    _plan.VariablesSelected = New List(Of String)
    For i As Integer = 0 To lstVariables.Items.Count - 1
      If lstVariables.GetItemChecked(i) Then _plan.VariablesSelected.Add(lstVariables.Items(i))
    Next
  End Sub

  Private Sub btnShowInterpolationSurface_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnShowInterpolationSurface.Click

    ' Saving first makes ComputeInterpolationSurface read the settings currently on screen.
    SavePlan()

    Dim layer As Layer = ComputeInterpolationSurface()
    If layer IsNot Nothing Then
      SharedData.RasMapper.Plot.LayerAdd(layer, False, True, True)
      SharedData.RasMapper.Plot.PlotFeatures()
    End If
    ' The rebuild can pick up a newly computed transition layer. Its selection is then restored
    ' from the plan, which marks the plan as edited because _LoadOrSave is False again.
    RefreshAvailableLayerCombos()
    cboTransition.SelectedItem = _plan.TransitionName
  End Sub

  ''' <summary>
  ''' Called from both the UI thread and the compute thread. It returns the surface layer, or
  ''' Nothing when a required layer is missing.
  ''' </summary>
  Private Function ComputeInterpolationSurface() As Layer
    Dim plot As Plot
    Dim layer As Layer = Nothing
    plot = SharedData.RasMapper.Plot
    plot.StatusMessageAddNewBlank()

    Dim riverLayer As Layer = plot.LayerFind(_plan.RiverName)
    Dim xsLayer As Layer = plot.LayerFind(_plan.XSName)

    ' Reuse is only possible with a named transition layer, so without one the transitions are
    ' recomputed.
    If _plan.UseExisting AndAlso _plan.TransitionName = "" Then
      _plan.UseExisting = False
    End If

    If riverLayer Is Nothing Then
      MsgBox("River layer not found", MsgBoxStyle.Exclamation)
      Return layer
    End If
    If xsLayer Is Nothing Then
      MsgBox("XS layer not found", MsgBoxStyle.Exclamation)
      Return layer
    End If

    Dim projectFolderName As String = xsLayer.Name
    ' The project folder is the XS layer name up to its last backslash, e.g. "Geometry\XS" gives
    ' "Geometry". A name with no backslash, or one only at position 0, is kept whole.
    Dim index As Integer = projectFolderName.LastIndexOf("\")
    If index > 0 Then projectFolderName = projectFolderName.Substring(0, index)

    Dim transitionLayer As Layer = Nothing

    If _plan.UseExisting And _plan.TransitionName <> "" Then
      transitionLayer = plot.LayerFind(_plan.TransitionName)
      ' If the named layer is missing, transitionLayer stays Nothing and no surface is computed.
      If transitionLayer Is Nothing Then
        MsgBox("'Use Existing Transition Lines' layer option was selected, but the selected layer not found", MsgBoxStyle.Exclamation)
      Else
        plot.StatusMessageAdd("Using existing transition lines", False)
      End If
    Else
      transitionLayer = ProcessGeometry.ComputeTransitions(plot, projectFolderName, _plan.GeomFilename, riverLayer, xsLayer)

      _plan.TransitionName = transitionLayer.Name

      ' Combo updates must run on the thread that owns the control, so calls from the compute
      ' thread are marshalled through Invoke.
      If cboTransition.InvokeRequired Then
        Dim d As New DelegateAddTransition(AddressOf AddTransitionWorker)
        cboTransition.Invoke(d, transitionLayer.Name)
      Else
        AddTransitionWorker(transitionLayer.Name)
      End If

      ' Later runs reuse these newly computed transition lines instead of computing them again.
      _plan.UseExisting = True
      _plan.TransitionName = transitionLayer.Name
    End If

    If Not transitionLayer Is Nothing Then layer = ProcessGeometry.ComputeSurface(plot, projectFolderName, xsLayer, transitionLayer)
    Return layer

  End Function

  Public Delegate Sub DelegateAddTransition(ByVal transitionName As String)
  ''' <summary>
  ''' Runs on the UI thread and both adds and selects the transition name in the combo.
  ''' </summary>
  Public Sub AddTransitionWorker(ByVal transitionName As String)
    cboTransition.Items.Add(transitionName)
    cboTransition.SelectedItem = transitionName
  End Sub

  ''' <summary>
  ''' The single background compute thread. While it is alive, new runs are refused and plan changes
  ''' are reverted.
  ''' </summary>
  Private _ComputeThread As Thread = Nothing

  Private Sub cmdGenerateLayers_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnGenerateLayers.Click
    ' A second click while a computation runs is ignored.
    If _ComputeThread IsNot Nothing AndAlso _ComputeThread.IsAlive Then Return

    ' Saving on the UI thread before starting means the worker reads a settled _plan.
    SavePlan()

    _ComputeThread = New Threading.Thread(AddressOf GenerateLayers)
    _ComputeThread.Name = "Computations Thread"
    _ComputeThread.Start()
  End Sub


  ''' <summary>
  ''' Runs on _ComputeThread. Each early Return skips GenerateDone, so the completion message
  ''' appears only after every profile is processed.
  ''' </summary>
  Private Sub GenerateLayers()
    Dim layers As List(Of Layer)
    Dim plot As Plot = SharedData.RasMapper.Plot

    Dim riverLayer As Layer = plot.LayerFind(_plan.RiverName)
    Dim xsLayer As Layer = plot.LayerFind(_plan.XSName)
    Dim leveeLayer As Layer = plot.LayerFind(_plan.LeveeName)
    Dim surfaceAreaLayer As Layer = plot.LayerFind(_plan.SAName)
    Dim terrainLayer As Layer = plot.LayerFind(_plan.TerrainName)
    If terrainLayer IsNot Nothing Then terrainLayer.AssureSourcesLoaded()

    Dim interpolationSurfaceLayer As Layer
    Dim ProjectFolderName As String = "Results\" & _plan.Name

    ' The surface is computed first, because it may create transition lines. The checks for
    ' terrain, output folder and selections follow it.
    interpolationSurfaceLayer = ComputeInterpolationSurface()

    If interpolationSurfaceLayer Is Nothing Then Return
    If terrainLayer Is Nothing Then
      MsgBox("Terrain layer not found", MsgBoxStyle.Exclamation)
      Return
    End If

    If _plan.OutputDirectory = "" Then
      MsgBox("Output directory was not specified", MsgBoxStyle.Exclamation)
      Return
    End If

    If _plan.ProfilesSelected.Count = 0 Then
      MsgBox("There are no Profiles selected", MsgBoxStyle.Exclamation)
      Return
    End If

    If _plan.VariablesSelected.Count = 0 Then
      MsgBox("There are no Variables selected", MsgBoxStyle.Exclamation)
      Return
    End If

    layers = New List(Of Layer)

    interpolationSurfaceLayer.AssureSourcesLoaded()

    Dim NameParts() As String = Nothing
    Dim keyParts() As String = Nothing
    Dim docResults As New XmlDocument
    docResults.XmlResolver = Nothing

    ' Without RasMapperCom, the whole plan XML is loaded once here. Otherwise a per-profile XML is
    ' fetched inside the loop.
    If SharedData.RasMapperCom Is Nothing Then
      docResults.Load(_plan.PlanFilename)
      If Not GetVariableNamesPartsKeys(docResults, NameParts, keyParts) Then Return
    End If

    '--- Loop through each profile and process selected variables
    Dim variablesSelected(_plan.VariablesSelected.Count - 1) As String
    ' Copied to an array because GetPlanXML takes the variable names as an array.
    _plan.VariablesSelected.CopyTo(variablesSelected)

    Dim results As New Results
    Dim worker As New GridWorker
    For Each profile As String In _plan.ProfilesSelected

      If SharedData.RasMapperCom IsNot Nothing Then
        'Read some XML from RasMapperCom
        Dim profilesNeeded(0) As String
        profilesNeeded(0) = profile
        Dim xmlRichInfo As String = ""
        ' Only this profile and the selected variables are requested. The name and key arrays are
        ' parsed from the first document only.
        SharedData.RasMapperCom.GetPlanXML(_plan.PlanFilename, profilesNeeded, variablesSelected, xmlRichInfo)
        If xmlRichInfo <> "" Then docResults.LoadXml(xmlRichInfo)
        'Get the variable names, parts, and keys, once
        If NameParts Is Nothing AndAlso Not GetVariableNamesPartsKeys(docResults, NameParts, keyParts) Then Return
      End If

      Dim outputDir As String = _plan.OutputDirectory & "\" & profile
      Dim floodmapLayer As Layer = Nothing
      Dim depthLayer As Layer = Nothing
      Dim encroachmentLayer As Layer = Nothing 'We're not using this layer any more
      plot.StatusMessageAdd("Processing WS Profile: " & profile, False)
      '--- Loop through each selected variable and process
      For Each variable As String In _plan.VariablesSelected
        ' NameParts and keyParts are split the same way and must line up, so the variable's
        ' position in NameParts selects its key from keyParts.
        Dim keyToFind As String = keyParts(Array.IndexOf(NameParts, variable))
        results.GetResults(docResults, profile, keyToFind, xsLayer, surfaceAreaLayer)

        Dim ProjectFolderName2 As String = "Results\" & _plan.Name & "\" & profile

        Dim startTime As Integer
        startTime = Environment.TickCount()

        ' The WSE key produces the depth grid and floodplain that the other variables need.
        If keyToFind = "WSE" Then
          'Create a new depth grid, floodmap, and GIS tools for the profile
          floodmapLayer = CreateOrClearLayer(plot, ProjectFolderName2 & " Floodplain", True)
          depthLayer = CreateOrClearLayer(plot, ProjectFolderName2 & " Depths", False)
          plot.StatusMessageAdd("    Depth Grid and Boundary ... ", False)
          results.ComputeDepthAndFloodplain(plot, outputDir, riverLayer, xsLayer, leveeLayer, surfaceAreaLayer, interpolationSurfaceLayer, terrainLayer, worker, depthLayer, floodmapLayer, encroachmentLayer)
          Dim fileNameFloodMap As String = outputDir & "\floodmap.shp"
          Dim warningMessage As String = ""
          ' After a successful export, the projection file is copied alongside. The in-memory
          ' features are then replaced by the written shapefile.
          If SourceShapefile.ExportFeatures(floodmapLayer, fileNameFloodMap, warningMessage) Then
            SourceShapefile.CopyPRJ(SharedData.SRSFilename, fileNameFloodMap)
            floodmapLayer.ClearFeatures()
            floodmapLayer.AddSource(New SourceShapefile(fileNameFloodMap))
          End If
          ' Elapsed time comes from the difference of two TickCount readings in milliseconds.
          plot.StatusMessageAdd("    Depth Grid and Boundary ... (Done " & utilForm.MillisecondsToString(Environment.TickCount - startTime) & ")", True)

        Else

          ' depthLayer is reset for each profile, so a variable listed before WSE relies on a
          ' Depths layer left by an earlier run.
          If depthLayer Is Nothing Then depthLayer = plot.LayerFind(ProjectFolderName2 & " Depths")
          If depthLayer Is Nothing Then
            MessageBox.Show("The 'Water Surface Elevation' layers must be computed before processing other variables.", "RAS Mapper", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
          End If
          depthLayer.AssureSourcesLoaded()

          Dim resultLayer As Layer = CreateOrClearLayer(plot, ProjectFolderName2 & " " & keyToFind, False)
          results.ComputeVariableGrid(plot, outputDir, variable, keyToFind, xsLayer, surfaceAreaLayer, interpolationSurfaceLayer, depthLayer, worker, resultLayer)
        End If
      Next variable
    Next profile

    Dim d As New DelegateGenerateDone(AddressOf GenerateDone)
    ' GenerateDone is marshalled onto the UI thread through cmdDone, since it shows a message box
    ' and redraws the plot.
    cmdDone.Invoke(d, layers)
  End Sub

  Private Function GetVariableNamesPartsKeys(ByVal doc As XmlDocument, ByRef NameParts() As String, ByRef keyParts() As String) As Boolean
    Dim mapperResults As XmlElement

    mapperResults = doc.DocumentElement 'we already know that we have results
    ' The root must be named RASMapper. Otherwise the caller stops processing.
    If mapperResults Is Nothing OrElse mapperResults.Name <> "RASMapper" Then
      MsgBox("Error reading XML results data - RASMapper document element not found.")
      Return False
    End If

    'get the accumulated values
    Dim nodeVariableNames As XmlNode = mapperResults.SelectSingleNode("Results/VariableNames")
    ' Splitting on the double-quote character matches how LoadPlan reads the same VariableNames
    ' node, so list names can be found in this array.
    NameParts = nodeVariableNames.InnerText.Split(New [Char]() {Chr(34)})

    'get the names for these values.
    Dim nodeVariableKeys As XmlNode = mapperResults.SelectSingleNode("Results/VariableKeys")
    keyParts = nodeVariableKeys.InnerText.Split(New [Char]() {Chr(34)})

    Return True
  End Function

  Private Function CreateOrClearLayer(ByVal plot As Plot, ByVal layername As String, ByVal checked As Boolean) As Layer
    ' Reusing an existing layer by name and clearing its features lets repeated runs overwrite
    ' their results instead of adding duplicate layers.
    Dim layer As Layer = plot.LayerFind(layername)
    If layer Is Nothing Then
      layer = New Layer(layername)
      plot.LayerAdd(layer, False, checked, True)
    Else
      layer.ClearFeatures()
    End If
    Return layer
  End Function

  Public Delegate Sub DelegateGenerateDone(ByVal layers As List(Of Layer))
  Private Sub GenerateDone(ByVal layers As List(Of Layer))
    Dim plot As Plot = SharedData.RasMapper.Plot
    ' A "Results" layer is created if none exists yet.
    If plot.LayerFind("Results") Is Nothing Then
      plot.LayerAdd(New Layer("Results"), True, True, True)
    End If
    MessageBox.Show("WS Profile results processed.", "RAS Mapper", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
    plot.PlotFeatures()
    plot.ReplotLegend()
  End Sub

  Private Sub CloseButton(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
    ' Position and size are stored only in the normal state, so minimized or maximized bounds are
    ' never saved.
    If Me.WindowState = FormWindowState.Normal Then
      My.Settings.RasInundationPosition = Me.Location
      My.Settings.RasInundatiaonSize = Me.Size
    End If
    ' The compute thread is stopped before saving, and the form is hidden rather than closed so
    ' its instance and settings remain.
    If _ComputeThread IsNot Nothing Then _ComputeThread.Abort()
    SavePlan()
    Hide()
  End Sub

  Private Sub FloodplainMapping_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
    If Me.WindowState = FormWindowState.Normal Then
      My.Settings.RasInundationPosition = Me.Location
      My.Settings.RasInundatiaonSize = Me.Size
    End If
    Me.Hide()
    ' Cancelling the close keeps the form instance alive, so it can be shown again with its plan
    ' state intact.
    e.Cancel = True
    If _ComputeThread IsNot Nothing Then _ComputeThread.Abort()
  End Sub
End Class
