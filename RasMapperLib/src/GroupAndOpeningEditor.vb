' Dialog for editing the groups of culvert barrels, gate openings or pumps on one structure or
' pump station, and the line features in each group. The constructor picks the mode from the layer
' pair, lists the structures of the same kind and the groups of the current one, and selects a
' group. Selecting a group loads its width, length and elevations into the text boxes and fills
' the grid with every opening whose group index matches. Edits set OK flags that
' AllowApplyIfAllGood combines into _canApply and that the paint handlers draw as red borders.
' Group fields reach the layer only through ApplyFields, while valid grid names and accepted point
' edits are written to the opening layer at once, and the row-to-FID lists are rebuilt whenever
' features are added, deleted or regrouped, because FIDs shift.
Imports System.Linq
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Windows.Forms
Imports RasMapperLib.EditLayers
Imports RasMapperLib.EditLayers.EditOperations
Imports RasMapperLib.Structures
Imports RasMapperLib.Utilities
Imports RasMapperLib.Utilities.Form
Imports RasMapperLib.Terrain
Imports Utility.Extensions

''' <summary>
''' OpeningLayer must be a polyline layer with opening behavior and GroupLayer a feature layer with
''' group behavior. The constructor accepts only three pairs, culvert barrels with culvert groups,
''' gate openings with gate groups, and pumps with pump groups, and throws for any other
''' combination.
''' </summary>
Public Class GroupAndOpeningEditor(Of OpeningLayer As {PolylineFeatureLayer, IOpeningLayer},
        GroupLayer As {FeatureLayer, IGroupLayer})

    Private _openingLayer As OpeningLayer
    Private _groupLayer As GroupLayer
    Private _featEditor As EditLayers.FeatureEditor
    Private _geom As RASGeometry

    ''' <summary>
    ''' The incoming features' polylines, index-aligned with _groupedFids. btnDelete_Click uses them
    ''' to find each feature again by geometry after deletions renumber the layer.
    ''' </summary>
    Private _groupedPolylines As List(Of Polyline)
    ''' <summary>
    ''' FIDs passed in by the caller, the features being added or edited. btnDelete_Click replaces
    ''' this list with their FIDs after a deletion.
    ''' </summary>
    Private _groupedFids As List(Of Integer)

    ''' <summary>
    ''' _originalStructFid stays at the structure passed in, while _structFid follows the structure
    ''' combo box. AddNewGroup moves the incoming new features into a new group only while the two
    ''' are equal.
    ''' </summary>
    Private _originalStructFid As Integer

    Private _structFid As Integer
    Private _startingGroupFID As Integer
    Private _structID As StructureIdentifier


    Private _isNew As Boolean
    Private _uncommittedChanges As Boolean = False
    ''' <summary>
    ''' Combo index of the group whose fields and openings are shown, or -1 for none. Handlers
    ''' compare the combo's index against it to tell a real group switch from a repeated event, and
    ''' ApplyFields writes to this group.
    ''' </summary>
    Private _prevSelectedIndexCBGroup As Integer = -1
    Private _prevSelectedIndexCBStructures As Integer = -1
    Private _prevCBText As String = ""
    Private _prevChangeGroupSelIDx As Integer = -1

    Private _type As String = "Culvert"
    Private _lineType As String = "Barrel"


    ''' <summary>
    ''' Index maps from combo index to structure or group FID, and from grid row to opening FID and
    ''' to that row's pending points. The points can differ from the layer until an edit in the
    ''' point dialog is accepted.
    ''' </summary>
    Private _structureFIDFromCBIdx As List(Of Integer)
    Private _groupFIDFromCBIdx As List(Of Integer)
    Private _groupedFIDFromRowIdx As List(Of Integer)
    Private _groupedPtsFromRowIdx As List(Of PointMs)

    Private _hasLoaded As Boolean = False
    Private _toolTip As New ToolTip()

    Private _freezeCBGroupNamesText As Boolean = False
    ''' <summary>
    ''' Validity flags for the group fields. gbGroupType_Paint draws them and AllowApplyIfAllGood
    ''' combines them, forcing the flag of any hidden field to True.
    ''' </summary>
    Private _cbGroupNameOK As Boolean = True
    Private _tbUSElevOK As Boolean = False
    Private _tbDSElevOK As Boolean = False
    Private _tbLengthOK As Boolean = False
    Private _tbWidthOK As Boolean = False

    Private _canApply As Boolean = False
    ''' <summary>
    ''' Validity of each grid cell, indexed as (row)(column). ResetOKArray sizes it to the current
    ''' rows and columns, so it has to be rebuilt whenever the grid's rows change.
    ''' </summary>
    Private _dgvCellOK As Boolean()() = Nothing

    ''' <summary>
    ''' These flags let Me_FormClosing tell a close started by a button from a close through the
    ''' title bar.
    ''' </summary>
    Private _clickedOK As Boolean = False
    Private _clickedCancel As Boolean = False
    ''' <summary>
    ''' Only the cancel path sets this to False.
    ''' </summary>
    Public Result As Boolean = True

    ''' <summary>
    ''' Width, in the current length units, that AddNewGroup gives every new group.
    ''' </summary>
    Private Const CULVERTGATEWIDTH As Double = 10


    ''' <summary>
    ''' Callers pass the FIDs being added or edited, the structure or pump station those features
    ''' intersect, and the group to start in. With isNew the features count as just created: they
    ''' cannot be deleted in this dialog and they are removed again on cancel.
    ''' </summary>
    Public Sub New(geom As RASGeometry, layer As OpeningLayer,
                   groupLayer As GroupLayer, editor As EditLayers.FeatureEditor,
                   fids As List(Of Integer), intersectingStructFID As Integer,
                   startingGroupID As Integer, Optional isNew As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()
        Utilities.Form.MakeDataGridViewPaintRowNumbers(dgvGrouped)
        _groupedFids = fids
        ' With a single feature, focus starts in the width box.
        If fids.Count = 1 Then
            Me.ActiveControl = tbWidth
        End If
        _originalStructFid = intersectingStructFID
        _structFid = intersectingStructFID
        ' Add any initialization after the InitializeComponent() call.
        _startingGroupFID = startingGroupID

        _geom = geom
        _openingLayer = layer
        ' MakeStructureIDFromCurrentStructureFID and PopulateStructures read _geom and _structFid,
        ' so those are set first. _groupLayer is still Nothing at this point, so the
        ' SelectedIndexChanged events raised while cbStructure is filled and selected return at
        ' their first guard instead of loading groups.
        MakeStructureIDFromCurrentStructureFID(geom, layer)
        PopulateStructures()
        ' IndexOf gives -1 when the structure is not in the list, which leaves the combo with no
        ' selection.
        cbStructure.SelectedIndex = _structureFIDFromCBIdx.IndexOf(intersectingStructFID)


        _isNew = isNew

        'We have to keep the polylines because row numbers are changing based on the groups
        _groupedPolylines = New List(Of Polyline)
        ' The polylines are read before any edit so that btnDelete_Click can later match them by
        ' geometry.
        For Each fid As Integer In _groupedFids
            _groupedPolylines.Add(_openingLayer.GetPolyline(fid))
        Next
        _groupLayer = groupLayer
        _featEditor = editor

        If _isNew Then
            ' For pumps this sets the station's outlet from each new pump line; for other layers
            ' it does nothing.
            SetOpeningPropertiesForNew(fids)
        End If


        lblWidth.Text = "Width (" & SharedData.ShortLengthUnits & "):"
        lblUSElev.Text = "Inlet Elev (" & SharedData.ShortLengthUnits & "):"
        lblDSElev.Text = "Outlet Elev (" & SharedData.ShortLengthUnits & "):"
        lblLength.Text = "Length (" & SharedData.ShortLengthUnits & "):"

        ' The type checks choose the mode. Each branch hides the fields its group layer does not
        ' store and marks them valid, so those fields cannot block Apply.
        If TypeOf layer Is CulvertBarrelLayer AndAlso TypeOf groupLayer Is CulvertGroupLayer Then
            _type = "Culvert"
            _lineType = "Barrel"
            If _isNew Then
                Me.Text = "New Culvert Barrel"
            Else
                Me.Text = "Editing Culvert Barrel"
            End If
            gbGroupType.Text = "Culvert Group"
            gbLineType.Text = "Barrels"
        ElseIf TypeOf layer Is GateOpeningLayer AndAlso TypeOf groupLayer Is GateGroupLayer Then
            _type = "Gate"
            _lineType = "Opening"
            If _isNew Then
                Me.Text = "New Gate Opening"
            Else
                Me.Text = "Editing Gate Opening"
            End If
            gbGroupType.Text = "Gate Group"
            gbLineType.Text = "Openings"

            lblUSElev.Text = "Invert Elev (" & SharedData.ShortLengthUnits & "):"

            'hide unused fields and declare them ok
            tbDSElev.Visible = False
            lblDSElev.Visible = False
            lblDSTerrain.Visible = False
            tbLength.Visible = False
            lblLength.Visible = False
            _tbDSElevOK = True
            _tbLengthOK = True
        ElseIf TypeOf layer Is PumpLayer AndAlso TypeOf groupLayer Is PumpGroupLayer Then
            _type = "Pump"
            _lineType = "Pump"
            If _isNew Then
                Me.Text = "New Pump"
            Else
                Me.Text = "Editing Pump"
            End If
            gbGroupType.Text = "Pump Group"
            gbLineType.Text = "Pumps"
            lblStructure.Text = "Station:"
            ' The name column takes over the width of the two hidden terrain columns.
            colName.Width += colUSTerrainElev.Width + colDSTerrainElev.Width
            colUSTerrainElev.Visible = False
            colDSTerrainElev.Visible = False
            tbUSElev.Visible = False
            tbDSElev.Visible = False
            lblUSElev.Visible = False
            lblDSElev.Visible = False
            lblUSTerrain.Visible = False
            lblDSTerrain.Visible = False

            tbLength.Visible = False
            lblLength.Visible = False

            btnCopy.Enabled = True ' btnCopy_Click copies the pump's line as it is, whatever its points
            _tbUSElevOK = True
            _tbDSElevOK = True
            _tbLengthOK = True
        Else
            Throw New ArgumentException("The combination of editor, layer and group layer is invalid")
        End If


        ' The PlotLayerConsolidator is held on the map for the duration of the group setup below.
        Using RefreshLock = New PlotLayerConsolidator(SharedData.RasMapper)
            ' A structure without groups gets a new one. Otherwise the starting group is selected,
            ' which loads its fields and grid through cbGroupName_SelectedIndexChanged, and new
            ' features are moved into it.
            If _groupLayer Is Nothing OrElse (_groupLayer.FindElementsWithinStructure(_structFid).Count = 0) Then
                AddNewGroup()
            Else
                PopulateGroupNames()
                cbGroupName.SelectedIndex = _groupFIDFromCBIdx.IndexOf(startingGroupID)
                If _isNew Then
                    ' New features get their pump outlet again here. They are then assigned to the
                    ' starting group, and the grid is reloaded so they appear.
                    SetOpeningPropertiesForNew(fids)
                    Dim errorMessage As String = ""
                    If Not MoveOpeningToGroup(_groupedFids, startingGroupID, errorMessage) Then
                        Throw New NotImplementedException("Don't know how to deal with the new grouped object not being able to be put in the current group.")
                    End If
                    PopulateGroupedNames()
                End If
            End If

            'We're not going to let them cancel.. live with what you did here, at the last elev
            If _canApply Then
                Dim errorMessage As String = Nothing
                ApplyFields(errorMessage)
            End If
        End Using


    End Sub

    ''' <summary>
    ''' Runs when the form is shown. It centers the form, styles the read-only terrain columns and
    ''' loads icons. Only then does it set _hasLoaded, so dgvGrouped_SelectionChanged starts zooming
    ''' and highlighting, and then it selects the rows of the incoming features.
    ''' </summary>
    Private Sub GroupAndOpeningEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.CenterToParent()
        If _isNew Then dgvGrouped.ClearSelection()
        colDSTerrainElev.DefaultCellStyle.BackColor = SystemColors.Control
        colUSTerrainElev.DefaultCellStyle.BackColor = SystemColors.Control
        ' A NullValue of Nothing keeps the image column from drawing a placeholder image on the
        ' new-entry row.
        colEdit.DefaultCellStyle.NullValue = Nothing
        InitializeButtonImages()

        _hasLoaded = True
        SelectRowsGivenFIDs()
        ToolTips()
    End Sub

    ''' <summary>
    ''' Several tool tip texts use _lineType, so they can only be set after the constructor has
    ''' chosen the mode.
    ''' </summary>
    Private Sub ToolTips()
        _toolTip.ShowAlways = True
        _toolTip.SetToolTip(lblUSTerrain, "Elevation from Terrain")
        _toolTip.SetToolTip(lblDSTerrain, "Elevation from Terrain")
        _toolTip.SetToolTip(tbUSElev, "Group Elevation")
        _toolTip.SetToolTip(tbDSElev, "Group Elevation")

        _toolTip.SetToolTip(btnNewGroup, "Add New Group")
        _toolTip.SetToolTip(btnDeleteGroup, "Delete Group")
        _toolTip.SetToolTip(btnDelete, "Delete " & _lineType)
        _toolTip.SetToolTip(btnCopy, "Copy " & _lineType)
        _toolTip.SetToolTip(btnChangeGroup, "Move " & _lineType & " to another Group")
        _toolTip.SetToolTip(btnChangeStructure, "Move group to another Structure")
    End Sub

    Private Sub InitializeButtonImages()
        btnNewGroup.Image = My.Resources.new_16
        btnDeleteGroup.Image = My.Resources.Delete_16
        btnDelete.Image = My.Resources.Delete_16
        btnCopy.Image = My.Resources.Copy_16
        btnChangeGroup.Image = My.Resources.Move_16
        colEdit.Image = My.Resources.edit_xy
        btnChangeStructure.Image = My.Resources.Move_16

    End Sub

    ''' <summary>
    ''' Only pumps need per-feature setup; for other layers the loop has no effect.
    ''' </summary>
    Private Sub SetOpeningPropertiesForNew(fids As List(Of Integer))
        For i As Integer = 0 To fids.Count - 1
            Dim fid As Integer = fids(i)
            If TypeOf _openingLayer Is PumpLayer Then
                ApplyInletsAndOutlets(fid)
            End If
        Next
    End Sub


#Region "Name Editing and Validation"

    ''' <summary>
    ''' Validates the typed group name and writes it straight into the combo's data source so the
    ''' list shows it. Typing can drop SelectedIndex to -1, and then _prevSelectedIndexCBGroup tells
    ''' which entry is being renamed. The body runs only for text that belongs to the shown group or
    ''' when nothing is selected. cbStructure_SelectedIndexChanged also calls it directly with
    ''' Nothing arguments.
    ''' </summary>
    Private Sub cbGroupName_TextUpdate(sender As Object, e As EventArgs) Handles _
        cbGroupName.TextUpdate

        If _freezeCBGroupNamesText Then Exit Sub
        ' A text change on the same entry marks the group fields as unsaved.
        If _prevSelectedIndexCBGroup = cbGroupName.SelectedIndex AndAlso
            _prevCBText <> cbGroupName.Text Then _uncommittedChanges = True
        If cbGroupName.SelectedIndex = -1 OrElse
            _prevSelectedIndexCBGroup = cbGroupName.SelectedIndex Then

            Dim duplicateExists = False
            ' The typed text is compared with every other entry. Example: with entries {A, B} and
            ' B being edited, typing "A" matches index 0, so the name is rejected as already in
            ' use.
            For i As Integer = 0 To cbGroupName.Items.Count - 1
                If cbGroupName.SelectedIndex = -1 Then
                    If i <> _prevSelectedIndexCBGroup Then
                        If cbGroupName.Text = cbGroupName.Items(i).ToString Then
                            duplicateExists = True
                            Exit For
                        End If
                    End If
                Else
                    If i <> cbGroupName.SelectedIndex Then
                        If cbGroupName.Text = cbGroupName.Items(i).ToString Then
                            duplicateExists = True
                            Exit For
                        End If
                    End If
                End If

            Next

            _cbGroupNameOK = True
            _toolTip.SetToolTip(cbGroupName, "")

            ' A disabled combo, as for a structure with no groups, is never marked invalid.
            If cbGroupName.Enabled Then
                If String.IsNullOrEmpty(cbGroupName.Text) Then
                    _cbGroupNameOK = False
                    _toolTip.SetToolTip(cbGroupName, "Group name cannot be empty")
                ElseIf duplicateExists Then
                    _cbGroupNameOK = False
                    _toolTip.SetToolTip(cbGroupName, "Group name already in use")
                ElseIf (cbGroupName.Text.Length > _groupLayer.GetGroupNameCharacterLimit) Then
                    _cbGroupNameOK = False
                    _toolTip.SetToolTip(cbGroupName, "Group name exceeds " &
                                        _groupLayer.GetGroupNameCharacterLimit.ToString & " character limit")
                End If
            End If


            If _cbGroupNameOK AndAlso cbGroupName.Enabled Then
                ' The data source list is where ApplyFields reads the group name from, so the new
                ' name is stored there and not only in the combo text.
                Dim dataSource As List(Of String) = CType(cbGroupName.DataSource, List(Of String))
                If cbGroupName.SelectedIndex = -1 Then
                    dataSource(_prevSelectedIndexCBGroup) = cbGroupName.Text
                Else
                    dataSource(cbGroupName.SelectedIndex) = cbGroupName.Text
                End If
                ' The caret is kept as a distance from the end of the text. With "Group12" and the
                ' caret after "Group", the distance is 7 - 5 = 2, and after the refresh the caret
                ' goes back to 7 - 2 = 5.
                Dim selectionStart As Integer = cbGroupName.Text.Length - cbGroupName.SelectionStart
                ' The handlers are detached so that refreshing the items and rewriting Text
                ' neither re-enter this method nor look like a group switch.
                RemoveHandler Me.cbGroupName.TextChanged, AddressOf cbGroupName_TextUpdate
                RemoveHandler Me.cbGroupName.SelectedIndexChanged, AddressOf cbGroupName_SelectedIndexChanged
                RefreshItems(cbGroupName)
                If cbGroupName.SelectedIndex = -1 Then
                    cbGroupName.Text = dataSource(_prevSelectedIndexCBGroup)
                Else
                    cbGroupName.Text = dataSource(cbGroupName.SelectedIndex)
                End If
                cbGroupName.SelectionStart = cbGroupName.Text.Length - selectionStart

                AddHandler Me.cbGroupName.TextChanged, AddressOf cbGroupName_TextUpdate
                AddHandler Me.cbGroupName.SelectedIndexChanged, AddressOf cbGroupName_SelectedIndexChanged
            End If
            ' The next call uses _prevCBText to tell a real edit from a repeated event.
            _prevCBText = cbGroupName.Text

            Me.Refresh()
            AllowApplyIfAllGood()
        End If
    End Sub

    ''' <summary>
    ''' Switching groups offers to save the fields of the group being left, then shows the
    ''' selected group's properties and its openings. btnOK_Click and btnCancel_Click walk the
    ''' groups through this handler. SelectedIndex -1 leaves the fields as they are and empties
    ''' the grid.
    ''' </summary>
    Private Sub cbGroupName_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbGroupName.SelectedIndexChanged
        If _groupLayer Is Nothing Then Return
        ' Repeated events for the group already shown are ignored. This also stops a reload when
        ' the handler is called directly for the same index.
        If _prevSelectedIndexCBGroup = cbGroupName.SelectedIndex Then Return

        ' The save prompt appears only for a real group that is edited and valid. It runs before
        ' _prevSelectedIndexCBGroup moves, so ApplyFields still writes to the group being left.
        If _uncommittedChanges AndAlso _prevSelectedIndexCBGroup <> -1 AndAlso _canApply AndAlso
            MessageBox.Show("Would you like to save the current group properties?", "Save Changes?",
                            MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
            Dim message As String = Nothing
            ApplyFields(message)
        End If

        _prevSelectedIndexCBGroup = cbGroupName.SelectedIndex
        If _prevSelectedIndexCBGroup <> -1 Then
            Dim groupFID As Integer = _groupFIDFromCBIdx(_prevSelectedIndexCBGroup)
            ' NaN values from the layer show as empty boxes, which the TextChanged handlers then
            ' mark invalid.
            Dim asText As Func(Of Single, String) = Function(v) If(Single.IsNaN(v), "", v.ToString)
            cbGroupName.Enabled = True
            tbWidth.Text = asText(_groupLayer.GetWidth(groupFID))
            ' Going through Object lets the generic group layer be converted to the concrete layer
            ' class.
            Dim groupLayerAsGenericFeatureLayer As Object = _groupLayer
            If TypeOf _groupLayer Is CulvertGroupLayer Then
                Dim culvertGroupLayer As CulvertGroupLayer = CType(groupLayerAsGenericFeatureLayer, CulvertGroupLayer)
                tbLength.Text = asText(culvertGroupLayer.GetLength(groupFID))
                tbUSElev.Text = asText(culvertGroupLayer.GetInvertUS(groupFID))
                tbDSElev.Text = asText(culvertGroupLayer.GetInvertDS(groupFID))
            ElseIf TypeOf _groupLayer Is GateGroupLayer Then
                tbUSElev.Text = asText(CType(groupLayerAsGenericFeatureLayer, GateGroupLayer).GetInvert(groupFID))
            End If
            _cbGroupNameOK = True
            _toolTip.SetToolTip(cbGroupName, "")
        End If
        _prevCBText = cbGroupName.Text
        ' Loading the fields fired the TextChanged handlers, which set _uncommittedChanges.
        ' Clearing the flag afterwards keeps a freshly loaded group from counting as edited.
        _uncommittedChanges = False

        PopulateGroupedNames()
        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    ''' <summary>
    ''' Only rows whose name cell is currently valid count as holding a name. ResetOKArray starts
    ''' with every flag False and validates rows in order, so for two rows both named "A" the first
    ''' stays valid and the second is flagged as the duplicate.
    ''' </summary>
    Private Function DuplicateNamesDgvGroupedExists(name As String, Optional skipRowIdx As Integer = -1) As Boolean
        Dim duplicateExists As Boolean = False
        For rowIndex = 0 To dgvGrouped.Rows.Count - 1
            If rowIndex <> skipRowIdx Then
                If dgvGrouped.Rows(rowIndex).Cells(colName.Index).Value IsNot Nothing AndAlso
                    Not String.IsNullOrEmpty(dgvGrouped.Rows(rowIndex).Cells(colName.Index).Value.ToString) Then
                    If dgvGrouped.Rows(rowIndex).Cells(colName.Index).Value.ToString = name AndAlso
                        _dgvCellOK(rowIndex)(colName.Index) Then
                        duplicateExists = True
                        Exit For
                    End If
                End If
            End If
        Next
        Return duplicateExists
    End Function

    ''' <summary>
    ''' Accepts any text that parses as a non-negative Double: "12.5" and "0" pass, while "-1",
    ''' "abc" and "" fail. A disabled box is always valid. Every change marks the group unsaved,
    ''' including text loaded from the layer.
    ''' </summary>
    Private Sub tbUSElev_TextChanged(sender As Object, e As EventArgs) Handles tbUSElev.TextChanged

        _uncommittedChanges = True

        _toolTip.SetToolTip(tbUSElev, "")
        Dim dbl As Double
        _tbUSElevOK = Double.TryParse(tbUSElev.Text, dbl)
        If Not _tbUSElevOK Then
            _toolTip.SetToolTip(tbUSElev, "Must be 0 or a positive real number")
        End If
        If _tbUSElevOK AndAlso dbl < 0 Then
            _tbUSElevOK = False
            _toolTip.SetToolTip(tbUSElev, "Must be 0 or a positive real number")
        End If
        If Not tbUSElev.Enabled Then
            _tbUSElevOK = True
            _toolTip.SetToolTip(tbUSElev, "")
        End If


        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    ''' <summary>
    ''' Same non-negative rule for the outlet elevation, which only culverts use.
    ''' </summary>
    Private Sub tbDSElev_TextChanged(sender As Object, e As EventArgs) Handles tbDSElev.TextChanged

        _uncommittedChanges = True
        _toolTip.SetToolTip(tbDSElev, "")
        Dim dbl As Double
        _tbDSElevOK = Double.TryParse(tbDSElev.Text, dbl)
        If Not _tbDSElevOK Then
            _toolTip.SetToolTip(tbDSElev, "Must be 0 or a positive real number")
        End If
        If _tbDSElevOK AndAlso dbl < 0 Then
            _tbDSElevOK = False
            _toolTip.SetToolTip(tbDSElev, "Must be 0 or a positive real number")
        End If
        If Not tbDSElev.Enabled Then
            _tbDSElevOK = True
            _toolTip.SetToolTip(tbDSElev, "")
        End If


        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    ''' <summary>
    ''' Same rule for the length, which only culverts use; for gates and pumps the box is hidden.
    ''' </summary>
    Private Sub tbLength_TextChanged(sender As Object, e As EventArgs) Handles tbLength.TextChanged

        _uncommittedChanges = True
        _toolTip.SetToolTip(tbLength, "")
        Dim dbl As Double
        _tbLengthOK = Double.TryParse(tbLength.Text, dbl)
        If Not _tbLengthOK Then
            _toolTip.SetToolTip(tbLength, "Must be 0 or a positive real number")
        End If
        If _tbLengthOK AndAlso dbl < 0 Then
            _tbLengthOK = False
            _toolTip.SetToolTip(tbLength, "Must be 0 or a positive real number")
        End If
        If Not tbLength.Enabled Then
            _tbLengthOK = True
            _toolTip.SetToolTip(tbLength, "")
        End If

        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    ''' <summary>
    ''' Width is the one field checked for every group type.
    ''' </summary>
    Private Sub tbWidth_TextChanged(sender As Object, e As EventArgs) Handles tbWidth.TextChanged

        _uncommittedChanges = True
        _toolTip.SetToolTip(tbWidth, "")
        Dim dbl As Double
        _tbWidthOK = Double.TryParse(tbWidth.Text, dbl)
        If Not _tbWidthOK Then
            _toolTip.SetToolTip(tbWidth, "Must be 0 or a positive real number")
        End If
        If _tbWidthOK AndAlso dbl < 0 Then
            _tbWidthOK = False
            _toolTip.SetToolTip(tbWidth, "Must be 0 or a positive real number")
        End If
        If Not tbWidth.Enabled Then
            _tbWidthOK = True
            _toolTip.SetToolTip(tbWidth, "")
        End If

        Me.Refresh()
        AllowApplyIfAllGood()

    End Sub

    ''' <summary>
    ''' Recomputes _canApply from the field flags for the current group type, counting hidden fields
    ''' as valid. If the group layer is none of the three types, _canApply keeps its previous value.
    ''' </summary>
    Private Sub AllowApplyIfAllGood()

        If Not tbUSElev.Visible Then
            _tbUSElevOK = True
        End If
        If Not tbDSElev.Visible Then
            _tbDSElevOK = True
        End If
        If Not tbLength.Visible Then
            _tbLengthOK = True
        End If
        If Not cbGroupName.Visible Then
            _cbGroupNameOK = True
        End If
        If Not tbWidth.Visible Then
            _tbWidthOK = True
        End If
        ' Culverts need all five fields, gates need the invert, name and width, and pumps need
        ' only the name and width.
        If TypeOf _groupLayer Is CulvertGroupLayer Then
            _canApply = _tbUSElevOK AndAlso
                        _tbDSElevOK AndAlso
                        _tbLengthOK AndAlso
                        _cbGroupNameOK AndAlso
                        _tbWidthOK
        ElseIf TypeOf _groupLayer Is GateGroupLayer Then
            _canApply = _tbUSElevOK AndAlso
                        _cbGroupNameOK AndAlso
                        _tbWidthOK
        ElseIf TypeOf _groupLayer Is PumpGroupLayer Then
            _canApply = _cbGroupNameOK AndAlso
                        _tbWidthOK
        End If

    End Sub

    ''' <summary>
    ''' Writes the shown fields to the group at _prevSelectedIndexCBGroup; with no group shown it
    ''' only clears the unsaved flag. The numbers are read with Single.Parse, so callers check
    ''' _canApply first. The name comes from the combo's data source, which cbGroupName_TextUpdate
    ''' keeps current even while the combo has no selected index.
    ''' </summary>
    Private Function ApplyFields(ByRef errorMessage As String) As Boolean
        If _prevSelectedIndexCBGroup = -1 Then
            _uncommittedChanges = False
            Return True
        End If

        Dim groupName As String =
             CType(cbGroupName.DataSource, List(Of String))(_prevSelectedIndexCBGroup)
        Dim groupLayerAsGenericFeatureLayer As Object = _groupLayer

        Using RefreshLock = New PlotLayerConsolidator(SharedData.RasMapper)
            Dim groupFID As Integer = _groupFIDFromCBIdx(_prevSelectedIndexCBGroup)

            Dim width As Single = Single.Parse(tbWidth.Text)
            ' Width and name are stored for every group type; the remaining values depend on the
            ' layer.
            _groupLayer.SetWidth(groupFID, width)
            _groupLayer.SetFeatureName(groupFID, groupName)

            If TypeOf _groupLayer Is CulvertGroupLayer Then
                Dim culvertGroupLayer As CulvertGroupLayer = CType(groupLayerAsGenericFeatureLayer, CulvertGroupLayer)

                Dim length As Single = Single.Parse(tbLength.Text)
                culvertGroupLayer.SetLength(groupFID, length)


                Dim usElev As Single = Single.Parse(tbUSElev.Text)
                culvertGroupLayer.SetInvertUS(groupFID, usElev)

                Dim ds As Single = Single.Parse(tbDSElev.Text)
                culvertGroupLayer.SetInvertDS(groupFID, ds)
            ElseIf TypeOf _groupLayer Is GateGroupLayer Then
                Dim gateGroupLayer As GateGroupLayer = CType(groupLayerAsGenericFeatureLayer, GateGroupLayer)
                Dim usElev As Single = Single.Parse(tbUSElev.Text)
                gateGroupLayer.SetInvert(groupFID, usElev)

            ElseIf TypeOf _groupLayer Is PumpGroupLayer Then
                Dim pumpGroupLayer As PumpGroupLayer = CType(groupLayerAsGenericFeatureLayer, PumpGroupLayer)
                ' For pumps the group is tied to the station now shown in cbStructure, which is
                ' how a pump group follows a change of structure.
                pumpGroupLayer.SetAssociatedStructure(groupFID, _structFid)
            End If
            _uncommittedChanges = False

        End Using
        Return True
    End Function

    Private Sub btnApplyProperties_Click(sender As Object, e As EventArgs) Handles btnApplyProperties.Click
        ApplyCurrentGroup()
    End Sub


    ''' <summary>
    ''' Returns False after telling the user when any field is invalid or ApplyFields fails. Callers
    ''' stop on False.
    ''' </summary>
    Private Function ApplyCurrentGroup() As Boolean
        If Not _canApply Then
            MessageBox.Show("Please correct any fields marked invalid.", "Cannot Apply", MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return False
        End If
        If _canApply Then
            Dim errorMessage As String = ""
            If Not ApplyFields(errorMessage) Then
                MessageBox.Show(errorMessage, "Cannot Apply", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Saves the shown group, then selects each group in turn so cbGroupName_SelectedIndexChanged
    ''' loads its fields, which are then checked and applied. Exit Try jumps to Finally, which
    ''' restores drawing and shows the message for the first group that fails. The form closes only
    ''' when every group applied.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If ApplyCurrentGroup() Then
            Dim message As String = "Please correct any fields marked invalid."
            Dim invalidEncountered As Boolean = False
            SuspendDrawing(Me)
            Try
                For i As Integer = 0 To cbGroupName.Items.Count - 1
                    cbGroupName.SelectedIndex = i
                    AllowApplyIfAllGood()
                    If Not _canApply Then
                        invalidEncountered = True
                        Exit Try
                    End If
                    If _canApply AndAlso Not ApplyFields(message) Then
                        invalidEncountered = True
                        Exit Try
                    End If
                Next
            Finally
                ResumeDrawing(Me)
                If invalidEncountered Then
                    MessageBox.Show(message, "Cannot Apply", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
            End Try
            If Not invalidEncountered Then
                _clickedOK = True
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Offers to save the shown group, then visits every group so that ResolveDuplicateNamesInDGV
    ''' can give rows with invalid names a valid name in the layer. Finally it undoes the incoming
    ''' new features and closes with Result False.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        If _uncommittedChanges Then
            If _canApply AndAlso
                MessageBox.Show("Would you like to save the current group properties before you close?",
                                "Save Changes?",
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Dim message As String = Nothing
                ApplyFields(message)
            End If
        End If


        Dim uncommitedNameChangesOccured As Boolean = False 'We don't want the changing of indexes to trigger unseen changes 
        SuspendDrawing(Me)
        For i As Integer = 0 To cbGroupName.Items.Count - 1 'to pile up
            ' Clearing the flag before each selection keeps cbGroupName_SelectedIndexChanged from
            ' asking to save while the groups are walked.
            _uncommittedChanges = False
            cbGroupName.SelectedIndex = i
            If ResolveDuplicateNamesInDGV() Then
                uncommitedNameChangesOccured = True
            End If
        Next
        If uncommitedNameChangesOccured Then
            MessageBox.Show("Some " & _lineType & " names were invalid when you cancelled, so we made them valid for you.",
                            "Names Changed",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Information)
        End If

        Result = False
        If _isNew Then
            ' Each incoming new feature is undone through the feature editor, one call per FID.
            For Each fid As Integer In _groupedFids
                _featEditor.CancelLastFeatureAdded()
            Next
        End If

        _clickedCancel = True
        Me.Close()

    End Sub

    ''' <summary>
    ''' A close not started by OK or Cancel goes through the cancel path, so new features are
    ''' removed and names are resolved. The flags are reset afterwards so that a later close of the
    ''' same form is checked the same way.
    ''' </summary>
    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not _clickedCancel AndAlso
                Not _clickedOK Then
            btnCancel_Click(Nothing, Nothing)
        End If
        _clickedOK = False
        _clickedCancel = False
    End Sub

    ''' <summary>
    ''' Invalid cells that are only invalid because of names, we change the names
    ''' </summary>
    Private Function ResolveDuplicateNamesInDGV() As Boolean
        Dim uncommittedNameChanges As Boolean = False
        For rowIdx As Integer = 0 To _dgvCellOK.Length - 1
            If Not _dgvCellOK(rowIdx)(colName.Index) Then
                ' An empty cell gets a unique name straight from the opening layer.
                If dgvGrouped.Rows(rowIdx).Cells(colName.Index).Value Is Nothing Then
                    _openingLayer.SetUniqueFeatureName(_groupedFIDFromRowIdx(rowIdx))
                    uncommittedNameChanges = True
                    Continue For
                End If
                ' Otherwise the trimmed name goes through AssignNameADuplicateNumber and is
                ' validated again. A result that is still invalid but within the length limit is
                ' not written, and any other result is written to the layer.
                Dim validName As String = dgvGrouped.Rows(rowIdx).Cells(colName.Index).Value.ToString.Trim
                validName = validName.AssignNameADuplicateNumber
                dgvGrouped.Rows(rowIdx).Cells(colName.Index).Value = validName
                ValidateCell(rowIdx, colName.Index, False)
                If Not _dgvCellOK(rowIdx)(colName.Index) Then
                    If dgvGrouped.Rows(rowIdx).Cells(colName.Index).Value.ToString.Length <=
                        _openingLayer.GetOpeningNameCharacterLimit Then
                        Continue For
                    End If
                End If
                _openingLayer.SetFeatureName(_groupedFIDFromRowIdx(rowIdx), dgvGrouped.Rows(rowIdx).Cells(colName.Index).Value.ToString)
                uncommittedNameChanges = True
            End If
        Next
        Return uncommittedNameChanges
    End Function

    ''' <summary>
    ''' If the shown group has unsaved edits, the user can save them, and a failed save cancels the
    ''' new group, or drop them. Dropping them clears the flag so that the selection change inside
    ''' AddNewGroup does not ask again.
    ''' </summary>
    Private Sub btnNewGroup_Click(sender As Object, e As EventArgs) Handles btnNewGroup.Click
        If _uncommittedChanges Then
            If MessageBox.Show("Would you like to save the current group properties?",
                        "Save Changes?",
                        MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                If Not ApplyCurrentGroup() Then
                    Exit Sub
                End If
            Else
                _uncommittedChanges = False
            End If
        End If
        AddNewGroup()

    End Sub

    ''' <summary>
    ''' Creates a group with an empty name on the current structure and selects it, relying on
    ''' FindElementsWithinStructure to list the new group last. Incoming new features join it only
    ''' while the current structure is the one they were created on. The defaults come from the
    ''' first incoming feature: the terrain elevations at its two ends and its length rounded to two
    ''' places, plus the fixed width. They are applied at once when valid.
    ''' </summary>
    Private Sub AddNewGroup()

        Using New WaitCursor(Me)
            _groupLayer.AddNewGroup(_structFid, "")
            PopulateGroupNames()
            cbGroupName.SelectedIndex = _groupLayer.FindElementsWithinStructure(_structFid).Count - 1

            'Add the initial grouped object and add it to the group
            If _isNew AndAlso _structFid = _originalStructFid Then
                Dim errorMessage As String = ""
                ' The new group is taken to be the last feature of the group layer, so its FID is
                ' FeatureCount - 1.
                If Not MoveOpeningToGroup(_groupedFids, _groupLayer.FeatureCount() - 1, errorMessage) Then
                    Throw New NotImplementedException("Don't know how to deal with the new grouped object not being able to be put in the current group.")
                End If
                PopulateGroupedNames()
            End If

            Dim openingLayerAsGenericPolylineFeatureLayer As PolylineFeatureLayer = CType(_openingLayer, PolylineFeatureLayer)

            ' A -1 in the first position means there is no feature to read defaults from, so only
            ' the width is filled.
            If _groupedFids.Count > 0 AndAlso _groupedFids(0) <> -1 Then
                Dim elevs() As Single = GetTerrainElevsForOpening(_groupedFids(0))
                tbUSElev.Text = elevs(0).ToString()
                tbDSElev.Text = elevs(1).ToString()

                tbLength.Text = Math.Round(openingLayerAsGenericPolylineFeatureLayer.GetPolyline(_groupedFids(0)).Length, 2).ToString()
            End If
            tbWidth.Text = CULVERTGATEWIDTH.ToString

            'We're not going to let them cancel.. live with what you did here, at the last elev
            If _canApply Then
                Dim errorMessage As String = Nothing
                ApplyFields(errorMessage)
            End If
        End Using


    End Sub

    ''' <summary>
    ''' Deletes the selected group. Its openings first move to another group of the structure that
    ''' the user picks, so no opening keeps pointing at the removed group. The last group of a
    ''' structure cannot be deleted (PopulateGroupNames disables the button).
    ''' </summary>
    Private Sub btnDeleteGroup_Click(sender As Object, e As EventArgs) Handles btnDeleteGroup.Click
        If _prevSelectedIndexCBGroup = -1 OrElse _groupFIDFromCBIdx.Count <= 1 Then Return
        Dim groupFID As Integer = _groupFIDFromCBIdx(_prevSelectedIndexCBGroup)

        Dim otherNames As New List(Of String)
        Dim otherFIDs As New List(Of Integer)
        For i As Integer = 0 To _groupFIDFromCBIdx.Count - 1
            If i = _prevSelectedIndexCBGroup Then Continue For
            otherNames.Add(cbGroupName.Items(i).ToString)
            otherFIDs.Add(_groupFIDFromCBIdx(i))
        Next
        Dim selectFromDropdown As New SelectFromDropdown(Of String)(otherNames, 0)
        selectFromDropdown.Text = "Select a new group for the " & _lineType & "s of " & cbGroupName.Text
        selectFromDropdown.ShowDialog()
        If Not selectFromDropdown.Success Then Return
        Dim toGroupFID As Integer = otherFIDs(selectFromDropdown.SelectedIndex)

        Using RefreshLock As New PlotLayerConsolidator(SharedData.RasMapper)
            MoveOpeningToGroup(_openingLayer.FindElementsWithinGroup(groupFID), toGroupFID, Nothing)
            _groupLayer.DeleteFeature(groupFID)
        End Using
        ' Deleting the group shifts every later group down by one.
        If toGroupFID > groupFID Then toGroupFID -= 1

        ' The deleted group's fields are not offered for saving.
        _uncommittedChanges = False
        _prevSelectedIndexCBGroup = -1
        PopulateGroupNames()
        cbGroupName.SelectedIndex = _groupFIDFromCBIdx.IndexOf(toGroupFID)
    End Sub

    ''' <summary>
    ''' Returns the terrain elevations at the first and last points of the opening line, rounded to
    ''' SharedData.VerticalDecimalPlaces; with 2 places, 101.2376 becomes 101.24. It returns two NaN
    ''' values when there is no terrain, when the FID is past the end of the layer or when the line
    ''' is empty, and the grid then shows "NaN". Without a terrain the label tool tips also say why.
    ''' </summary>
    Private Function GetTerrainElevsForOpening(fid As Integer) As Single()
        Dim pts() As PointM = New PointM(1) {}

        Dim elevs() As Single = New Single() {Single.NaN, Single.NaN}
        If CType(_openingLayer, IGeometryLayer).Geometry.Terrain Is Nothing Then
            _toolTip.SetToolTip(lblUSTerrain, "Geometry has no associated Terrain.  Cannot get elevation without a Terrain")
            _toolTip.SetToolTip(lblDSTerrain, "Geometry has no associated Terrain.  Cannot get elevation without a Terrain")
            Return elevs
        End If

        If _openingLayer.FeatureCount <= fid OrElse _openingLayer.GetPolyline(fid).Count = 0 Then
            Return elevs
        End If
        pts(0) = _openingLayer.GetPolyline(fid)(0)
        pts(1) = _openingLayer.GetPolyline(fid)(_openingLayer.GetPolyline(fid).PointMCount - 1)
        elevs = CType(_openingLayer, IGeometryLayer).Geometry.Terrain.ComputePointElevations(pts, False)
        elevs(0) = CSng(Math.Round(elevs(0), SharedData.VerticalDecimalPlaces))
        elevs(1) = CSng(Math.Round(elevs(1), SharedData.VerticalDecimalPlaces))

        Return elevs
    End Function

    ''' <summary>
    ''' Reassigns each opening to groupFID. A grid name is written first when its cell is valid, so
    ''' a rename pending in the grid is kept. A name that is then empty or contains the layer prefix
    ''' is replaced by a name unique within the new group. The new and old group polygons are both
    ''' marked stale and change events are raised so the map redraws them.
    ''' </summary>
    Private Function MoveOpeningToGroup(openingFIDs As List(Of Integer),
                                    groupFID As Integer, ByRef errorMessage As String) As Boolean
        'Update the opening index in the group file, and update any other associated variable.
        Dim groupName As String = _groupLayer.GetGroupIdentifier(groupFID).GroupName

        errorMessage = "Could not move some " & _lineType & "s to a new group: "
        Dim dgvRow As Integer = -1
        Dim successful As Boolean = True
        Using RefreshLock As New PlotLayerConsolidator(SharedData.RasMapper)
            For i As Integer = 0 To openingFIDs.Count - 1

                Dim openingFID As Integer = openingFIDs(i)
                dgvRow = -1
                'Find the grid row, I doubt we will loop enough to make it worth it to make an index array and then use IndexOf
                For rowIdx As Integer = 0 To dgvGrouped.Rows.Count - 1
                    If dgvGrouped.Rows(rowIdx).IsNewRow Then Continue For
                    If _groupedFIDFromRowIdx(rowIdx) = openingFID Then dgvRow = rowIdx
                Next

                'Make NO changes if we don't have the name, this way what is saved is what is displayed and we avoid any errors
                If Not successful Then Continue For


                ' The old group is read before SetGroup so that its polygon can be refreshed
                ' afterwards.
                Dim groupFIDOld As Integer = _openingLayer.TryGetGroupIndex(openingFID)

                _openingLayer.SetGroup(openingFID, groupFID)
                If dgvRow <> -1 Then
                    ValidateCell(dgvRow, colName.Index, False)
                    If _dgvCellOK(dgvRow)(colName.Index) Then
                        _openingLayer.SetFeatureName(openingFID, dgvGrouped.Rows(dgvRow).Cells(colName.Index).Value.ToString)
                    End If
                End If
                If _openingLayer.GetFeatureName(openingFID).Contains(_openingLayer.GetPrefix) _
                    OrElse String.IsNullOrEmpty(_openingLayer.GetFeatureName(openingFID)) Then
                    Dim openingName As String = _openingLayer.GetUniqueNameWithinGroup(_openingLayer.TryGetGroupIndex(openingFID))
                    _openingLayer.SetFeatureName(openingFID, openingName)
                End If


                _openingLayer.ForceFeatureChange(New FeatureChangedEventArgs(openingFID, FeatureChangedType.FeatureModified, Nothing), False)
                DirectCast(CObj(_groupLayer), DependentPolygonFeatureLayer).SetCachedPolygonValid(groupFID, False)
                _groupLayer.ForceFeatureChange(New FeatureChangedEventArgs(groupFID, FeatureChangedType.FeatureModified, Nothing), True)
                ' The old group is refreshed only if there was one, it is still within the group
                ' layer, and it differs from the new group.
                If groupFIDOld <> -1 AndAlso groupFIDOld < _groupLayer.FeatureCount AndAlso
                    groupFIDOld <> _openingLayer.TryGetGroupIndex(openingFID) Then
                    DirectCast(CObj(_groupLayer), DependentPolygonFeatureLayer).SetCachedPolygonValid(groupFIDOld, False)
                    _groupLayer.ForceFeatureChange(New FeatureChangedEventArgs(groupFIDOld, FeatureChangedType.FeatureModified, Nothing), True)
                End If

            Next
        End Using

        Return successful
    End Function

    ''' <summary>
    ''' Fills cbStructure with every pump station for pumps, and otherwise with the structures of
    ''' the same type as the current one. Each entry's FID goes into _structureFIDFromCBIdx at the
    ''' same index, and the current entry is then selected by its title.
    ''' </summary>
    Private Sub PopulateStructures()
        Dim structures As List(Of String) = New List(Of String)
        _structureFIDFromCBIdx = New List(Of Integer)

        If TypeOf _openingLayer Is PumpLayer Then
            For fid As Integer = 0 To _geom.PumpStations.FeatureCount - 1
                structures.Add(_geom.PumpStations.GetFeatureName(fid))
                _structureFIDFromCBIdx.Add(fid)
            Next

        Else
            Dim type As String = _geom.Structures.GetStructureType(_structFid)

            For fid As Integer = 0 To _geom.Structures.FeatureCount - 1
                If _geom.Structures.GetStructureType(fid) = type Then
                    structures.Add(_geom.Structures.GetCMSTitle(fid))
                    _structureFIDFromCBIdx.Add(fid)
                End If
            Next
        End If

        cbStructure.DataSource = structures
        If TypeOf _openingLayer Is PumpLayer Then
            cbStructure.SelectedItem = _geom.PumpStations.GetFeatureName(_structFid)
        Else
            cbStructure.SelectedItem = _geom.Structures.GetCMSTitle(_structFid)
        End If
    End Sub

    ''' <summary>
    ''' Lists the groups of _structFid and records their FIDs in combo order. With one group or
    ''' none, moving openings and deleting groups are disabled because there is no other group to
    ''' move the openings into.
    ''' </summary>
    Private Sub PopulateGroupNames()
        Dim toAdd As List(Of String) = New List(Of String)
        _groupFIDFromCBIdx = New List(Of Integer)

        For Each groupFID As Integer In _groupLayer.FindElementsWithinStructure(_structFid)
            toAdd.Add(_groupLayer.GetGroupIdentifier(groupFID).GroupName)
            _groupFIDFromCBIdx.Add(groupFID)
        Next

        cbGroupName.DataSource = toAdd
        If cbGroupName.Items.Count <= 1 Then
            btnChangeGroup.Enabled = False
            btnDeleteGroup.Enabled = False
        Else
            btnChangeGroup.Enabled = True
            btnDeleteGroup.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from the opening layer: every feature whose group index equals the shown
    ''' group's FID becomes a row, in FID order, and both row maps are rebuilt with it.
    ''' CellValueChanged is detached while rows are added so that loading names does not write them
    ''' back. Terrain elevations are computed only once the form is visible; before that the two
    ''' columns show 0.
    ''' </summary>
    Private Sub PopulateGroupedNames()
        'Reset row to grouped ID and grouped ID to row
        _groupedFIDFromRowIdx = New List(Of Integer)
        _groupedPtsFromRowIdx = New List(Of PointMs)

        dgvGrouped.Rows.Clear()
        If _prevSelectedIndexCBGroup = -1 Then
            ResetOKArray()
            dgvGrouped.Refresh()

            ' Rows.Count - 1 leaves out the grid's new-entry row.
            lblNum.Text = "# " & _lineType & "s: " & (dgvGrouped.Rows.Count - 1).ToString
            Exit Sub
        End If
        Dim currGroupFID As Integer = _groupFIDFromCBIdx(_prevSelectedIndexCBGroup)
        RemoveHandler dgvGrouped.CellValueChanged, AddressOf dgvGrouped_CellValueChanged
        For rowIdx = 0 To _openingLayer.FeatureCount - 1
            If _openingLayer.TryGetGroupIndex(rowIdx) = currGroupFID Then
                _groupedFIDFromRowIdx.Add(rowIdx)
                _groupedPtsFromRowIdx.Add(_openingLayer.GetPolyline(rowIdx).CopyPoints)
                Dim terrainElevs() As Single = New Single(1) {}
                If Me.Visible Then
                    terrainElevs = GetTerrainElevsForOpening(rowIdx)
                End If

                Dim name As String = _openingLayer.GetFeatureName(rowIdx)
                Dim values() As Object = New Object() {name,
                                             terrainElevs(0).ToString,
                                             terrainElevs(1).ToString, Nothing}
                dgvGrouped.Rows.Add(values)
            End If
        Next
        AddHandler dgvGrouped.CellValueChanged, AddressOf dgvGrouped_CellValueChanged
        ResetOKArray()
        dgvGrouped.Refresh()

        lblNum.Text = "# " & _lineType & "s: " & (dgvGrouped.Rows.Count - 1).ToString
    End Sub

    ''' <summary>
    ''' All rows are sized before any cell is validated, because ValidateCell reads the old flag and
    ''' DuplicateNamesDgvGroupedExists reads the flags of other rows. Validation runs in row order,
    ''' so the earlier row wins a name conflict.
    ''' </summary>
    Private Sub ResetOKArray()
        ReDim _dgvCellOK(dgvGrouped.Rows.Count - 1)
        For r As Integer = 0 To dgvGrouped.Rows.Count - 1
            ReDim _dgvCellOK(r)(dgvGrouped.Columns.Count - 1)
        Next
        For rowIdx As Integer = 0 To dgvGrouped.Rows.Count - 1
            For colIdx As Integer = 0 To _dgvCellOK(rowIdx).Length - 1
                'This means we're to mark it valid, it will be invalidated when validated if anything is wrong
                If dgvGrouped.Rows(rowIdx).IsNewRow Then
                    _dgvCellOK(rowIdx)(colIdx) = True
                Else
                    ValidateCell(rowIdx, colIdx, False)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Selects the rows of the incoming features, but only those still on the current structure and
    ''' in the starting group, since the others are not in the grid.
    ''' </summary>
    Private Sub SelectRowsGivenFIDs()
        dgvGrouped.ClearSelection()
        For fidIdx As Integer = 0 To _groupedFids.Count - 1
            Dim fid As Integer = _groupedFids(fidIdx)
            If _openingLayer.TryGetStructureIndex(fid) <> _structFid Then Continue For
            If _openingLayer.TryGetGroupIndex(fid) <> _startingGroupFID Then Continue For

            For rowIdx As Integer = 0 To dgvGrouped.Rows.Count - 1
                If dgvGrouped.Rows(rowIdx).IsNewRow Then Continue For
                If _groupedFIDFromRowIdx(rowIdx) = fid Then
                    dgvGrouped.Rows(rowIdx).Selected = True
                    Exit For
                End If
            Next
        Next

    End Sub

#End Region

#Region "Cell Validation Methods"

    Private Sub dgvGrouped_SelectionChanged(sender As Object, e As EventArgs) Handles dgvGrouped.SelectionChanged
        ' The edit column acts as a button, so its cell is never left selected.
        If dgvGrouped.CurrentCell?.ColumnIndex = colEdit.Index Then
            dgvGrouped.CurrentCell.Selected = False
        End If

        ' Until Load finishes, selection changes caused by filling the grid are ignored.
        If _hasLoaded Then
            'Select Corresponding Polyline in the map window and zoom
            Dim lines As List(Of Polyline) = New List(Of Polyline)
            Dim ext As New Extent

            ' Every selected cell adds its row's line, so a row selected in several cells is added
            ' more than once. The zoom extent is the union of all their extents.
            For Each cell As DataGridViewCell In dgvGrouped.SelectedCells
                If dgvGrouped.Rows(cell.RowIndex).IsNewRow Then Continue For
                Dim fid As Integer = _groupedFIDFromRowIdx(cell.RowIndex)
                lines.Add(_openingLayer.GetPolyline(fid))
                ext.UnionXY(_openingLayer.GetPolyline(fid).ComputeExtent())
            Next

            SharedData.RASMapperZoom(ext, 2)
            SharedData.RASMapperHighlight(lines)

            If dgvGrouped.SelectedCells.Count > 0 OrElse
                dgvGrouped.SelectedRows.Count > 0 Then
                Dim selRowIdx As Integer
                ' When both whole rows and single cells are selected, the first selected row
                ' decides which terrain values show.
                If dgvGrouped.SelectedCells.Count > 0 Then
                    selRowIdx = dgvGrouped.SelectedCells.Item(0).RowIndex
                End If
                If dgvGrouped.SelectedRows.Count > 0 Then
                    selRowIdx = dgvGrouped.SelectedRows.Item(0).Index
                End If

                If Not dgvGrouped.Rows(selRowIdx).IsNewRow Then
                    ' CType turns the text stored by PopulateGroupedNames back into a Single.
                    Dim upstreamElev As Single =
                    CType(dgvGrouped.Rows(selRowIdx).Cells(colUSTerrainElev.Index).Value, Single)
                    Dim downstreamElev As Single =
                        CType(dgvGrouped.Rows(selRowIdx).Cells(colDSTerrainElev.Index).Value, Single)

                    upstreamElev = CSng(Math.Round(upstreamElev, SharedData.VerticalDecimalPlaces))
                    downstreamElev = CSng(Math.Round(downstreamElev, SharedData.VerticalDecimalPlaces))
                    lblUSTerrain.Text = upstreamElev.ToString.InParentheses()
                    lblDSTerrain.Text = downstreamElev.ToString.InParentheses()
                End If
            Else
                lblUSTerrain.Text = ""
                lblDSTerrain.Text = ""
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws a red border around each group field whose flag is False. Handlers call Me.Refresh
    ''' after changing a flag so this runs again.
    ''' </summary>
    Private Sub gbGroupType_Paint(sender As Object, e As PaintEventArgs) Handles gbGroupType.Paint
        DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _cbGroupNameOK, cbGroupName)
        DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbUSElevOK, tbUSElev)
        DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbDSElevOK, tbDSElev)
        DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbLengthOK, tbLength)
        DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbWidthOK, tbWidth)
    End Sub

    Private Sub dgvGrouped_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles _
        dgvGrouped.CellPainting
        ' The new-entry row is skipped even though ResetOKArray marks it valid.
        If e.RowIndex <> -1 AndAlso e.ColumnIndex <> -1 Then
            If dgvGrouped.Rows(e.RowIndex).IsNewRow Then
                Return
            End If
            DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _dgvCellOK(e.RowIndex)(e.ColumnIndex), e.CellBounds, 2)
        End If
    End Sub

    ''' <summary>
    ''' Draws the borders again for every real row after the whole grid has painted.
    ''' </summary>
    Private Sub dgvGrouped_Paint(sender As Object, e As PaintEventArgs) Handles dgvGrouped.Paint
        For rowIdx = 0 To dgvGrouped.Rows.Count - 1
            If dgvGrouped.Rows(rowIdx).IsNewRow Then Continue For
            For colIdx = 0 To dgvGrouped.Columns.Count - 1
                'Paint Cells
                Dim rect As Rectangle = dgvGrouped.GetCellDisplayRectangle(colIdx, rowIdx, True)
                DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _dgvCellOK(rowIdx)(colIdx), rect, 2)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Writes a right-aligned "(New)" over the name cell of each row that belongs to an incoming
    ''' new feature.
    ''' </summary>
    Private Sub dgvGrouped_RowPostPaint(sender As Object, e As DataGridViewRowPostPaintEventArgs) Handles _
        dgvGrouped.RowPostPaint
        If e.RowIndex = -1 OrElse dgvGrouped.Rows(e.RowIndex).IsNewRow Then
            Return
        End If
        If _isNew AndAlso e.RowIndex < _groupedFIDFromRowIdx.Count AndAlso
           _groupedFids.Contains(_groupedFIDFromRowIdx(e.RowIndex)) Then
            Dim cell As DataGridViewCell = dgvGrouped.Rows(e.RowIndex).Cells(colName.Index)
            Dim newMsg As String = "(New)"
            Dim sf As New StringFormat
            sf.Alignment = StringAlignment.Far
            sf.LineAlignment = StringAlignment.Center
            Dim rect As Rectangle = dgvGrouped.GetCellDisplayRectangle(colName.Index, e.RowIndex, False)
            TextRenderer.DrawText(e.Graphics, newMsg, dgvGrouped.Font, rect, SystemColors.ControlText,
                                  TextFormatFlags.Right Or TextFormatFlags.NoPrefix Or TextFormatFlags.VerticalCenter)
        End If
    End Sub

    ''' <summary>
    ''' Cell validation follows the grid's own end-of-edit event.
    ''' </summary>
    Private Sub dgvGrouped_CellValidated(sender As Object, e As DataGridViewCellEventArgs) Handles _
        dgvGrouped.CellValidated
        ValidateCell(e.RowIndex, e.ColumnIndex)
    End Sub

    ''' <summary>
    ''' Sets _dgvCellOK for one cell. A name must be present, within the opening layer's limit and
    ''' not held by another valid row. An edit cell is valid when the row's pending points form a
    ''' line that crosses the structure line, and pumps always pass. Other columns are always valid.
    ''' The grid repaints only when refresh is True and the flag has changed.
    ''' </summary>
    Private Sub ValidateCell(rowIdx As Integer, colIdx As Integer, Optional refresh As Boolean = True)
        If rowIdx = -1 OrElse colIdx = -1 OrElse dgvGrouped.Rows(rowIdx).IsNewRow Then
            Exit Sub
        End If
        Dim oldCellOK As Boolean = _dgvCellOK(rowIdx)(colIdx)
        If dgvGrouped.Rows(rowIdx).Cells(colName.Index).ColumnIndex = colIdx Then
            Dim cellOK As Boolean = True

            dgvGrouped.Rows(rowIdx).Cells(colIdx).ToolTipText = ""
            If dgvGrouped.Rows(rowIdx).Cells(colIdx).Value Is Nothing Then
                cellOK = False
                dgvGrouped.Rows(rowIdx).Cells(colIdx).ToolTipText = "Must have a name"
            ElseIf String.IsNullOrEmpty(dgvGrouped.Rows(rowIdx).Cells(colIdx).Value.ToString) Then
                cellOK = False
                dgvGrouped.Rows(rowIdx).Cells(colIdx).ToolTipText = "Must have a name"
            ElseIf dgvGrouped.Rows(rowIdx).Cells(colIdx).Value.ToString.Length >
                _openingLayer.GetOpeningNameCharacterLimit Then
                cellOK = False
                dgvGrouped.Rows(rowIdx).Cells(colIdx).ToolTipText = "Opening name exceeds " &
                                    _openingLayer.GetOpeningNameCharacterLimit.ToString & " character limit"
            End If
            _dgvCellOK(rowIdx)(colIdx) = cellOK


            If cellOK Then
                Dim duplicateFound As Boolean =
                    DuplicateNamesDgvGroupedExists(dgvGrouped.Rows(rowIdx).Cells(colIdx).Value.ToString, rowIdx)
                If duplicateFound Then
                    dgvGrouped.Rows(rowIdx).Cells(colIdx).ToolTipText = "Opening name already in use"
                End If
                _dgvCellOK(rowIdx)(colIdx) = Not duplicateFound
            End If
        ElseIf dgvGrouped.Rows(rowIdx).Cells(colEdit.Index).ColumnIndex = colIdx AndAlso
            rowIdx < _groupedPtsFromRowIdx.Count Then
            Dim pts As PointMs = _groupedPtsFromRowIdx(rowIdx)
            Dim tempLine As New Polyline(pts)
            dgvGrouped.Rows(rowIdx).Cells(colEdit.Index).ToolTipText = "Edit X, Y Coordinates"
            If Not TypeOf _openingLayer Is PumpLayer Then
                ' The check uses the pending points and not the layer's line, so an edit not yet
                ' accepted is what gets judged.
                If Not tempLine.Intersects(_geom.Structures.GetPolyline(_structFid)) Then
                    _dgvCellOK(rowIdx)(colIdx) = False
                    dgvGrouped.Rows(rowIdx).Cells(colEdit.Index).ToolTipText =
                        "Edit X, Y Coordinates (" & CType(_openingLayer, PolylineFeatureLayer).SimpleFeatureTypeName & " does not intersect the structure)"
                Else
                    _dgvCellOK(rowIdx)(colIdx) = True
                End If
            Else
                _dgvCellOK(rowIdx)(colIdx) = True
            End If
        Else
            _dgvCellOK(rowIdx)(colIdx) = True
        End If

        If refresh AndAlso _dgvCellOK(rowIdx)(colIdx) <> oldCellOK Then
            dgvGrouped.Refresh()
            dgvGrouped.InvalidateCell(dgvGrouped.Rows(rowIdx).Cells(colIdx))
        End If
        AllowApplyIfAllGood()
    End Sub

#End Region

#Region "Change Group, Delete Group and Delete Barrel"

    Private Sub btnChangeGroup_Click(sender As Object, e As EventArgs) Handles btnChangeGroup.Click
        ' FIDs come from both selected cells and selected rows. The HashSet drops repeats when
        ' several cells of one row are selected.
        Dim rowFIDsToMove As New HashSet(Of Integer)
        For Each cell As DataGridViewCell In dgvGrouped.SelectedCells
            If dgvGrouped.Rows(cell.RowIndex).IsNewRow Then Continue For
            rowFIDsToMove.Add(_groupedFIDFromRowIdx(cell.RowIndex))
        Next

        For Each row As DataGridViewRow In dgvGrouped.SelectedRows
            If dgvGrouped.Rows(row.Index).IsNewRow Then Continue For
            rowFIDsToMove.Add(_groupedFIDFromRowIdx(row.Index))
        Next

        ' Default target in the picker: the last group, or the one before it when the last group
        ' is the one shown. Example: with three groups and group 2 shown, the last is 2, so 1 is
        ' offered. With a single group, 0 - 1 is clamped to 0. An earlier choice is kept as long
        ' as it is not the shown group.
        If _prevChangeGroupSelIDx = -1 OrElse
           _prevChangeGroupSelIDx = _prevSelectedIndexCBGroup Then
            'Set the default group to something new, unless the previous saved one that existed is still selected
            _prevChangeGroupSelIDx = cbGroupName.Items.Count - 1
            'if it is still selected, then use the last item
            If _prevChangeGroupSelIDx = _prevSelectedIndexCBGroup Then
                'The last one is selected, use one less
                _prevChangeGroupSelIDx = _prevSelectedIndexCBGroup - 1
                'Unless the only one is selected, then use what is selected
                If _prevChangeGroupSelIDx < 0 Then
                    _prevChangeGroupSelIDx = 0
                End If
            End If
        End If

        If rowFIDsToMove.Count > 0 Then
            Dim selectFromDropdown As New SelectFromDropdown(Of String)(
                DirectCast(cbGroupName.DataSource, List(Of String)), _prevChangeGroupSelIDx)
            selectFromDropdown.Text = "Select a new group for these " & _lineType & "s"
            selectFromDropdown.ShowDialog()
            If selectFromDropdown.Success Then
                Dim errorMessage As String = ""
                ' The choice is remembered as the default for the next move.
                _prevChangeGroupSelIDx = selectFromDropdown.SelectedIndex
                If Not MoveOpeningToGroup(rowFIDsToMove.ToList, _groupFIDFromCBIdx(selectFromDropdown.SelectedIndex),
                                          errorMessage) Then
                    MessageBox.Show(errorMessage, "Could Not Move Some " & _lineType & "s", MessageBoxButtons.OK,
                                    MessageBoxIcon.Error)
                End If
            End If
            ' Runs even when the picker was closed without a choice. It rebuilds the rows while
            ' keeping unsaved names.
            RefreshGroupedNamesPreservingOldNames()
        Else
            MessageBox.Show("Please select rows from the table so you may change their groups.", "Selection Needed",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
    End Sub

    ''' <summary>
    ''' When a delete, change of group, or copy/pasts occurs we have to remember the names and set them since FID doesn't change
    ''' </summary>
    Private Sub RefreshGroupedNamesPreservingOldNames(Optional modifiedOldNames As List(Of String) = Nothing,
                                                      Optional modifiedOldPts As List(Of PointMs) = Nothing)
        ' Both lists or neither: they are read together by position.
        If modifiedOldNames Is Nothing AndAlso modifiedOldPts IsNot Nothing OrElse
           modifiedOldNames IsNot Nothing AndAlso modifiedOldPts Is Nothing Then
            Throw New ArgumentException("If old names or old points is specified, then the other must be specified as well")
        End If
        SuspendDrawing(Me)
        If modifiedOldNames Is Nothing Then
            ' Holding on to the old list objects works because PopulateGroupedNames assigns new
            ' lists rather than clearing these. Each row whose FID was shown before gets its old
            ' name and points back, and rows new to this group keep the layer's values.
            Dim oldFIDs As List(Of Integer) = _groupedFIDFromRowIdx
            modifiedOldPts = _groupedPtsFromRowIdx

            modifiedOldNames = New List(Of String)
            For i As Integer = 0 To dgvGrouped.Rows.Count - 1
                If dgvGrouped.Rows(i).IsNewRow Then Continue For
                modifiedOldNames.Add(dgvGrouped.Rows(i).Cells(colName.Index).Value.ToString)
            Next
            PopulateGroupedNames()

            'Set the old names in the cells
            For i As Integer = 0 To dgvGrouped.Rows.Count - 1
                If dgvGrouped.Rows(i).IsNewRow Then Continue For
                Dim oldIdx As Integer = oldFIDs.IndexOf(_groupedFIDFromRowIdx(i))
                If oldIdx <> -1 Then
                    dgvGrouped.Rows(i).Cells(colName.Index).Value = modifiedOldNames(oldIdx)
                    _groupedPtsFromRowIdx(i) = modifiedOldPts(oldIdx)
                End If
            Next
        Else
            ' With lists given, entry i goes to row i. The caller must therefore pass one entry
            ' per row in the new row order, as btnDelete_Click does after FIDs have shifted.
            PopulateGroupedNames()
            'Set the old names in the cells
            For i As Integer = 0 To dgvGrouped.Rows.Count - 1
                If dgvGrouped.Rows(i).IsNewRow Then Continue For
                dgvGrouped.Rows(i).Cells(colName.Index).Value = modifiedOldNames(i)
                _groupedPtsFromRowIdx(i) = modifiedOldPts(i)
            Next
        End If

        ResumeDrawing(Me)
        ' Name cells are repainted so that restored names show their borders.
        For i As Integer = 0 To dgvGrouped.Rows.Count - 1
            dgvGrouped.InvalidateCell(dgvGrouped.Rows(i).Cells(colName.Index))
        Next
        AllowApplyIfAllGood()

    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        Dim deleteCellsFIDs As New HashSet(Of Integer)
        For Each cell As DataGridViewCell In dgvGrouped.SelectedCells
            If dgvGrouped.Rows(cell.RowIndex).IsNewRow Then Continue For
            deleteCellsFIDs.Add(_groupedFIDFromRowIdx(cell.RowIndex))
        Next

        For Each row As DataGridViewRow In dgvGrouped.SelectedRows
            If dgvGrouped.Rows(row.Index).IsNewRow Then Continue For
            deleteCellsFIDs.Add(_groupedFIDFromRowIdx(row.Index))
        Next

        Dim toDelete As List(Of Integer) = deleteCellsFIDs.ToList

        If deleteCellsFIDs.Count > 0 Then

            For Each fidToDel As Integer In deleteCellsFIDs
                ' Incoming new features are kept out of the deletion, with one message for each.
                If _isNew And _groupedFids.Contains(fidToDel) Then
                    MessageBox.Show("Cannot delete the newly added " & _lineType & " this way, to delete it press cancel.",
                                    "Cannot Delete Newly Added " & _lineType, MessageBoxButtons.OK,
                                    MessageBoxIcon.Exclamation)
                    toDelete.Remove(fidToDel)
                End If
            Next
            ' The surviving rows are found with the pre-deletion FIDs still held in the row map,
            ' so their order matches the rebuilt grid even though the deletion has renumbered
            ' later features.
            _openingLayer.DeleteFeatureRange(toDelete)

            Dim oldNewNames As New List(Of String)
            Dim oldNewPts As New List(Of PointMs)
            For i As Integer = 0 To dgvGrouped.Rows.Count - 1
                If dgvGrouped.Rows(i).IsNewRow Then Continue For
                If toDelete.Contains(_groupedFIDFromRowIdx(i)) Then Continue For

                oldNewNames.Add(dgvGrouped.Rows(i).Cells(colName.Index).Value.ToString)
                oldNewPts.Add(_groupedPtsFromRowIdx(i))
            Next

            RefreshGroupedNamesPreservingOldNames(oldNewNames, oldNewPts)

        Else
            MessageBox.Show("Please select rows from the table so you may delete them.", "Selection Needed",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If

        'Delete the grouped line from the group layer and update index lists
        Dim count As Integer = 0
        ' Each incoming feature's FID is found again by comparing its stored polyline with every
        ' feature; for example, a feature at FID 5 is found at 4 after FID 2 is deleted. Features
        ' that are not found drop out of _groupedFids, and while editing new features any such
        ' loss throws.
        Dim originalCount As Integer = _groupedFids.Count
        Dim updatedGroupedFIDs As New List(Of Integer)
        For i As Integer = 0 To _groupedFids.Count - 1
            For j As Integer = 0 To _openingLayer.FeatureCount - 1
                If _groupedPolylines(i).Equals(_openingLayer.GetPolyline(j)) Then
                    updatedGroupedFIDs.Add(j)
                    count += 1
                    Exit For
                End If
            Next
        Next
        _groupedFids = updatedGroupedFIDs
        If count <> originalCount AndAlso _isNew Then
            Throw New InvalidOperationException("It seems like a new grouped object got deleted, but the spec is they are undeletable.  Make sure we're not deleting new grouped objects")
        End If

    End Sub

    ''' <summary>
    ''' Adds a copy of each selected opening to the current group: same points, and a name unique
    ''' within the group given by MoveOpeningToGroup. The copies can then be moved with the edit
    ''' column. Pumps are copied the same way.
    ''' </summary>
    Private Sub btnCopy_Click(sender As Object, e As EventArgs) Handles btnCopy.Click
        ' A SortedSet holds each row once and in row order, so copies are added in table order.
        Dim rowsToCopy As New SortedSet(Of Integer)
        For Each cell As DataGridViewCell In dgvGrouped.SelectedCells
            If dgvGrouped.Rows(cell.RowIndex).IsNewRow Then Continue For
            rowsToCopy.Add(cell.RowIndex)
        Next
        For Each row As DataGridViewRow In dgvGrouped.SelectedRows
            If row.IsNewRow Then Continue For
            rowsToCopy.Add(row.Index)
        Next
        If rowsToCopy.Count = 0 OrElse _prevSelectedIndexCBGroup = -1 Then
            MessageBox.Show("Please select rows from the table so you may copy them.", "Selection Needed",
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return
        End If

        Dim newFIDs As New List(Of Integer)
        For Each rowIdx As Integer In rowsToCopy
            ' Each copy is appended to the layer, so its FID is the feature count after the add,
            ' minus one.
            _openingLayer.AddFeature(New Polyline(_openingLayer.GetPolyline(_groupedFIDFromRowIdx(rowIdx)).CopyPoints))
            newFIDs.Add(_openingLayer.FeatureCount - 1)
        Next
        Dim errorMessage As String = ""
        If Not MoveOpeningToGroup(newFIDs, _groupFIDFromCBIdx(_prevSelectedIndexCBGroup), errorMessage) Then
            MessageBox.Show(errorMessage, "Could Not Copy Some " & _lineType & "s", MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
        End If
        ' The rebuild keeps names edited in the grid and shows the new copies.
        RefreshGroupedNamesPreservingOldNames()
    End Sub

    Private Sub dgvGrouped_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvGrouped.KeyDown
        ' The Delete key deletes the same way as the button.
        If e.KeyCode = Keys.Delete Then
            btnDelete_Click(Nothing, Nothing)
        End If
    End Sub

#End Region

#Region "Grouped Name DataGridView CellClick"

    ''' <summary>
    ''' A valid name is written to the layer at once. An invalid one stays only in the grid, where a
    ''' later valid edit, MoveOpeningToGroup or btnCancel_Click deals with it.
    ''' </summary>
    Private Sub dgvGrouped_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles _
        dgvGrouped.CellValueChanged

        If e.RowIndex = -1 OrElse e.ColumnIndex = -1 OrElse dgvGrouped.Rows(e.RowIndex).IsNewRow Then
            Exit Sub
        End If

        If e.ColumnIndex = colName.Index Then
            ValidateCell(e.RowIndex, e.ColumnIndex)
            If _dgvCellOK(e.RowIndex)(e.ColumnIndex) Then
                _openingLayer.SetFeatureName(_groupedFIDFromRowIdx(e.RowIndex),
                                                 dgvGrouped.Rows(e.RowIndex).Cells(colName.Index).Value.ToString)
                _openingLayer.ForceFeatureChange(New FeatureChangedEventArgs(_groupedFIDFromRowIdx(e.RowIndex), FeatureChangedType.FeatureModified, Nothing), False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only the edit column reacts. It opens EditPoints on the row's pending points, with a check
    ''' that rejects lines missing the structure; pumps skip that check.
    ''' </summary>
    Private Sub dgvGrouped_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvGrouped.CellClick

        If e.RowIndex = -1 OrElse e.ColumnIndex = -1 OrElse dgvGrouped.Rows(e.RowIndex).IsNewRow Then
            Exit Sub
        End If

        If e.ColumnIndex = colEdit.Index Then
            Dim editPtsDialog As New EditPoints(Me, True, False)
            editPtsDialog.lblName.Text = dgvGrouped.Rows(e.RowIndex).Cells(colName.Index).Value.ToString
            Dim pts As PointMs = _groupedPtsFromRowIdx(e.RowIndex)
            pts = editPtsDialog.Edit(pts, True,
                               Function(editedPts, dgv, toolTip)
                                   Dim tempLine As New Polyline(editedPts)
                                   If Not TypeOf _openingLayer Is PumpLayer Then
                                       If Not tempLine.Intersects(_geom.Structures.GetPolyline(_structFid)) Then
                                           toolTip.SetToolTip(dgv, "The polyline formed from the points does not intersect the structure")
                                           Return False
                                       End If
                                   End If
                                   Return True
                               End Function, True, Nothing, Nothing, Nothing, Nothing, False, Nothing, Nothing, "", False, False)
            ' The returned points are stored for the row whatever the dialog result.
            _groupedPtsFromRowIdx(e.RowIndex) = pts

            If editPtsDialog.DialogResult = DialogResult.OK Then
                ValidateCell(e.RowIndex, e.ColumnIndex)
                If _dgvCellOK(e.RowIndex)(e.ColumnIndex) Then

                    Dim groupedFID As Integer = _groupedFIDFromRowIdx(e.RowIndex)
                    ' The layer line is replaced only when the points differ, through a
                    ' ReplaceFeature operation on the feature editor. For pumps the station outlet
                    ' is then derived again from the new end point.
                    If Not _groupedPtsFromRowIdx(e.RowIndex).Equals(_openingLayer.GetPolyline(groupedFID).CopyPoints) Then
                        Dim pl As New Polyline(_groupedPtsFromRowIdx(e.RowIndex))
                        Dim replaceFeat As New ReplaceFeature(_featEditor, groupedFID, pl)
                        replaceFeat.Apply()
                        ApplyInletsAndOutlets(groupedFID)
                        _openingLayer.ForceFeatureChange(New FeatureChangedEventArgs(_groupedFIDFromRowIdx(e.RowIndex), FeatureChangedType.FeatureModified, Nothing), True)
                    End If


                    ' Terrain cells are refreshed for the new end points.
                    Dim terrainElevs() As Single = GetTerrainElevsForOpening(_groupedFIDFromRowIdx(e.RowIndex))

                    dgvGrouped.Rows(e.RowIndex).Cells(colUSTerrainElev.Index).Value = terrainElevs(0).ToString
                    dgvGrouped.Rows(e.RowIndex).Cells(colDSTerrainElev.Index).Value = terrainElevs(1).ToString

                    ' _groupedPolylines has to hold the new geometry, or btnDelete_Click would not
                    ' find this feature again by its polyline.
                    If _groupedFids.Contains(groupedFID) Then
                        _groupedPolylines(_groupedFids.IndexOf(groupedFID)) = _openingLayer.GetPolyline(groupedFID)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sets a pump station's outlet from the last point of a pump line, but only when the station
    ''' has no outlet of any kind yet. It tries a storage area at that point first, then a mesh
    ''' perimeter, then a cross section whose river, reach and station fill the outlet. Empty lines
    ''' and non-pump layers are left alone.
    ''' </summary>
    Private Sub ApplyInletsAndOutlets(fid As Integer)
        If TypeOf _openingLayer Is PumpLayer Then
            Dim pumpLayer As PumpLayer = CType(CObj(_openingLayer), PumpLayer)
            If pumpLayer.GetPolyline(fid).Count > 0 Then
                Dim ptM As PointM = pumpLayer.GetPolyline(fid)(pumpLayer.GetPolyline(fid).Count - 1)
                If String.IsNullOrEmpty(_geom.PumpStations.GetOutletReachName(_structFid)) AndAlso
                    String.IsNullOrEmpty(_geom.PumpStations.GetOutletRiverName(_structFid)) AndAlso
                    String.IsNullOrEmpty(_geom.PumpStations.GetOutletRS(_structFid)) AndAlso
                    _geom.PumpStations.GetOutletMesh(_structFid) Is Nothing AndAlso
                    String.IsNullOrEmpty(_geom.PumpStations.GetOutletSA2DName(_structFid)) Then
                    ' The first match wins, so a point inside both a storage area and a mesh is
                    ' given the storage area.
                    Dim saFID As Integer = _geom.StorageArea.SpatialQueryFID(ptM, 0)
                    If saFID <> -1 Then
                        _geom.PumpStations.SetOutletSA2DName(_structFid, _geom.StorageArea.GetFeatureName(saFID))
                    Else
                        Dim meshFID As Integer = _geom.MeshPerimeters.SpatialQueryFID(ptM, 0)
                        If meshFID <> -1 Then
                            _geom.PumpStations.SetOutletSA2DName(_structFid, _geom.MeshPerimeters.GetFeatureName(meshFID))
                        Else
                            Dim xsfid As Integer = _geom.XS.SpatialQueryFID(ptM, 1000)
                            If xsfid <> -1 Then
                                _geom.PumpStations.SetOutletRiverName(_structFid, _geom.XS.GetRiverName(xsfid))
                                _geom.PumpStations.SetOutletReachName(_structFid, _geom.XS.GetReachName(xsfid))
                                _geom.PumpStations.SetOutletRS(_structFid, _geom.XS.GetRiverStationName(xsfid))
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Typing in the new-entry row creates an empty line feature at the end of the layer and maps
    ''' the row to it. The feature is then moved into the selected group, which writes the row's
    ''' name if valid and otherwise names it uniquely. Its terrain cells show "NaN" because the line
    ''' has no points, and ResetOKArray rebuilds the flags for the grown grid.
    ''' </summary>
    Private Sub dgvGrouped_UserAddedRow(sender As Object, e As DataGridViewRowEventArgs) Handles dgvGrouped.UserAddedRow
        If _openingLayer Is Nothing Then Exit Sub
        _openingLayer.AddFeature(New Polyline(New PointMs))
        Dim fid As Integer = _openingLayer.FeatureCount - 1
        _groupedFIDFromRowIdx.Add(fid)
        _groupedPtsFromRowIdx.Add(New PointMs)
        Dim terrainElevs() As Single = GetTerrainElevsForOpening(fid)

        e.Row.Cells(colUSTerrainElev.Index).Value = terrainElevs(0).ToString
        e.Row.Cells(colDSTerrainElev.Index).Value = terrainElevs(1).ToString

        SetOpeningPropertiesForNew(New List(Of Integer) From {fid})
        MoveOpeningToGroup(New List(Of Integer) From {fid}, _groupFIDFromCBIdx(cbGroupName.SelectedIndex),
                           Nothing)

        ResetOKArray()
        dgvGrouped.Refresh()

        lblNum.Text = "# " & _lineType & "s: " & (dgvGrouped.Rows.Count - 1).ToString
    End Sub

    Private Sub dgvGrouped_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles _
        dgvGrouped.CellFormatting
        ' The edit icon is shown only on real rows; the new-entry row gets none.
        If e.ColumnIndex = colEdit.Index AndAlso Not dgvGrouped.Rows(e.RowIndex).IsNewRow Then
            e.Value = My.Resources.edit_xy
        ElseIf e.ColumnIndex = colEdit.Index AndAlso dgvGrouped.Rows(e.RowIndex).IsNewRow Then
            e.Value = Nothing
        End If
    End Sub

#End Region

#Region "Structure Changing"

    ''' <summary>
    ''' Builds _structID from the current structure: a pump station by its name, any other structure
    ''' by river, reach, station and connection name.
    ''' </summary>
    Private Sub MakeStructureIDFromCurrentStructureFID(geom As RASGeometry, layer As OpeningLayer)
        If TypeOf layer Is PumpLayer Then
            _structID = StructureIdentifier.NewPumpStationID(geom.PumpStations.GetFeatureName(_structFid))
        Else
            _structID = New StructureIdentifier(geom.Structures.GetRiverName(_structFid),
                                                geom.Structures.GetReachName(_structFid),
                                                geom.Structures.GetRiverStationName(_structFid),
                                                geom.Structures.GetConnectionName(_structFid),
                                                "")
        End If
    End Sub


    ''' <summary>
    ''' Switching structure first deselects the group, which offers to save it and empties the grid,
    ''' then lists the new structure's groups and selects the first. The direct call runs the group
    ''' handler even if setting -1 raised no event; if it did, the guard returns at once. With no
    ''' groups the name box is disabled and emptied, and the direct TextUpdate call marks it valid.
    ''' </summary>
    Private Sub cbStructure_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles cbStructure.SelectedIndexChanged
        If _groupLayer Is Nothing Then Return
        If _prevSelectedIndexCBStructures = cbStructure.SelectedIndex Then Return

        cbGroupName.SelectedIndex = -1
        cbGroupName_SelectedIndexChanged(Nothing, Nothing)

        _structFid = _structureFIDFromCBIdx(cbStructure.SelectedIndex)
        MakeStructureIDFromCurrentStructureFID(_geom, _openingLayer)

        PopulateGroupNames()
        If cbGroupName.Items.Count > 0 Then
            cbGroupName.SelectedIndex = 0
        Else
            cbGroupName.SelectedIndex = -1
            cbGroupName.Enabled = False
            cbGroupName.Text = ""
            cbGroupName_TextUpdate(Nothing, Nothing)
            cbGroupName_SelectedIndexChanged(Nothing, Nothing)
        End If
        dgvGrouped.Refresh()

        _prevSelectedIndexCBStructures = cbStructure.SelectedIndex
    End Sub

    ''' <summary>
    ''' Moves a group to another structure. The combo is switched first, which through
    ''' cbStructure_SelectedIndexChanged offers to save and loads the target's groups. The group
    ''' layer then reassigns the group, possibly renaming it, and the group list is rebuilt so the
    ''' moved group can be selected and shown.
    ''' </summary>
    Private Sub ChangeStructureIdxForGroup(newStructFID As Integer, groupFID As Integer)
        cbStructure.SelectedIndex = _structureFIDFromCBIdx.IndexOf(newStructFID)
        Dim groupName As String = _groupLayer.GetFeatureName(groupFID)
        Dim nameChanged = _groupLayer.ChangeStructureIdx(groupFID, newStructFID)

        PopulateGroupNames()
        _prevSelectedIndexCBGroup = cbGroupName.SelectedIndex
        cbGroupName.SelectedIndex = _groupFIDFromCBIdx.IndexOf(groupFID)
        _prevSelectedIndexCBGroup = cbGroupName.SelectedIndex

        dgvGrouped.Refresh()

        ' The group layer reports a rename; the message shows the old and new names.
        If nameChanged Then
            MessageBox.Show("To avoid a name conflict.. we renamed your group from " &
                            groupName & " to " & _groupLayer.GetFeatureName(groupFID), "Group Name Changed",
                            MessageBoxButtons.OK)
        End If
    End Sub

    ''' <summary>
    ''' The picker always starts on the first structure, and the group that moves is the one shown.
    ''' </summary>
    Private Sub btnChangeStructure_Click(sender As Object, e As EventArgs) Handles btnChangeStructure.Click
        Dim selectFromDropdown As New SelectFromDropdown(Of String)(
            DirectCast(cbStructure.DataSource, List(Of String)), 0)
        selectFromDropdown.Text = "Select a new structure for " & cbGroupName.Text
        selectFromDropdown.ShowDialog()
        If selectFromDropdown.Success Then
            ChangeStructureIdxForGroup(_structureFIDFromCBIdx(selectFromDropdown.SelectedIndex),
                                       _groupFIDFromCBIdx(_prevSelectedIndexCBGroup))
        End If
    End Sub

#End Region

End Class
