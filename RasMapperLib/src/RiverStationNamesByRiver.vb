' Renumbers the river stations of cross sections one river at a time and writes the new numbers
' back to the geometry's cross-section features. The constructor builds a river map from the
' active layer's geometry and seeds _RiverStationMap with each cross section's current user
' station; that dictionary holds the working new stations while the user switches between rivers.
' Selecting a row in the river grid first saves the station grid into the map (SaveDataLocal) and
' then reloads that grid for the new river (LoadRSData). The Create, Add, Multiply, Round and
' Reset buttons change stations either in the map or in the grid's table. OK saves the grid,
' validates every river for duplicate and rising stations, then writes the map to the XS feature
' table and replots.
Imports RasMapperLib.EditLayers
Imports RasMapperLib.Mapping
Imports RasMapperLib.Utility
Public Class RiverStationNamesByRiver

    Private _ownerForm As System.Windows.Forms.Form
    Private _dtRivers As New DataTable
    Private _dtRS As New DataTable
    Private _geom As RASGeometry
    Private _riverMap As RiverMap

    ''' <summary>
    ''' River name to the starting downstream station shown in the river grid; every river starts at
    ''' 0.0, and CreateRiverStations reads the value from the grid's table, not from here.
    ''' </summary>
    Private _riversAndStartingRS As New Dictionary(Of String, Double)
    ''' <summary>
    ''' Working new station for each cross section, while the original stays in RiverStationUser; it
    ''' keeps edits for rivers not currently shown in the grid.
    ''' </summary>
    Private _RiverStationMap As New Dictionary(Of RiverMap.CrossSection, Double)

    ''' <summary>
    ''' Ordered by river name, then by computed station with the highest first, so the last row
    ''' shown for a river is its lowest computed station.
    ''' </summary>
    Private _xsByRiver As List(Of RiverMap.CrossSection) = Nothing

    Const sRiverCol As String = "River Name"
    Const sStartingRSCol As String = "Starting DS RS"
    Const sOldRSCol As String = "RS"
    Const sRSCol As String = "New RS"
    ''' <summary>
    ''' Empty until a river row is selected; LoadRSData does nothing while it is empty.
    ''' </summary>
    Private _selectedRiver As String = ""
    Private _LoadDone As Boolean = False

    Public Sub New(editor As FeatureEditor, Optional ownerForm As System.Windows.Forms.Form = Nothing)
        InitializeComponent()
        _ownerForm = ownerForm
        If _ownerForm IsNot Nothing Then
            Me.CenterOn(_ownerForm)
        Else
            Me.StartPosition = FormStartPosition.CenterParent
        End If

        ' The active layer must implement IGeometryLayer; otherwise _geom is Nothing and the next
        ' line throws.
        _geom = TryCast(editor.ActiveLayer, IGeometryLayer)?.Geometry

        _riverMap = _geom.CreateRiverMap(True)
        For Each xs In _riverMap.CrossSections
            ' Seeding with the current user station means a cross section the user never touches
            ' keeps its name when saved.
            _RiverStationMap.Add(xs, xs.RiverStationUser)
        Next

        _xsByRiver = (From kvp In _RiverStationMap
                      Select xs = kvp.Key
                      Order By xs.Reach.River.Name,
                               xs.RiverStationComputed_WithRMM Descending).ToList

        For Each riv In _riverMap.Rivers
            _riversAndStartingRS.Add(riv.Name, 0.0)
        Next

        ' Builds both grids and fills the river grid; the station grid stays empty until a river
        ' is selected.
        SetupDGVs()

        _LoadDone = True

    End Sub

    Private Sub RiverStationNamesByRiver_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim tooltip As New System.Windows.Forms.ToolTip()
        tooltip.ShowAlways = True

        tooltip.SetToolTip(btnAdd, "Add a Value to All RS Values")
        tooltip.SetToolTip(btnMultiply, "Multiply All RS Values by a Value")
        tooltip.SetToolTip(btnRound, "Round All RS Values")
        tooltip.SetToolTip(btnCreateRS, "Create New River Stations for the River, Units and Decimal Places selected below")
        tooltip.SetToolTip(btnResetRS, "Reset ALL River Stations to original values for the selected River ")

        ' Setting SelectedIndex raises cboUnits_SelectedIndexChanged, which also resets the
        ' decimal places for the chosen units.
        SetUpUnits()
        cboUnits.SelectedIndex = cboUnits.FindStringExact(SharedData.RSUnitsToString(SharedData.UnitsRiverStation))

    End Sub

    Private Sub SetUpUnits()
        ' The dictionary values are display strings; RSUnitsFromString turns the chosen text back
        ' into the enum.
        For Each item In SharedData.RSUnitDictionary
            cboUnits.Items.Add(item.Value)
        Next
        cboUnits.SelectedIndex = cboUnits.FindStringExact(SharedData.RSUnitsToString(SharedData.UnitsRiverStation))
    End Sub

    Private Sub SetupDGVs()

        SetRiverDGV()
        SetRSDGV()

        ' Columns must exist before rows are loaded, since rows are filled by column position.
        LoadRiversData()

        LoadRSData()

    End Sub

    Private Sub SetRiverDGV()

        _dtRivers.Columns.Add(New DataColumn(sRiverCol, GetType(String)))
        _dtRivers.Columns.Add(New DataColumn(sStartingRSCol, GetType(Double)))

        _dtRivers.Columns(sRiverCol).ReadOnly = True

        dgvRivers.DataSource = _dtRivers

        dgvRivers.MultiSelect = False
        dgvRivers.RowHeadersWidth = 40

        Dim columnWidths = 50
        ' The river column gets what is left after the row header, scroll bar and 50 pixels for
        ' the starting column, e.g. 400 - 40 - 17 - 50 = 293 for a 400-pixel grid with a 17-pixel
        ' scroll bar.
        Dim totalWidth As Integer = dgvRivers.Width - dgvRivers.RowHeadersWidth - SystemInformation.VerticalScrollBarWidth - columnWidths

        With dgvRivers.Columns(sRiverCol)
            .Width = totalWidth
            .ReadOnly = True
            .Frozen = True
            .DefaultCellStyle.BackColor = SystemColors.Control
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        End With

        With dgvRivers.Columns(sStartingRSCol)
            .Width = columnWidths
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        End With

        Utility.Form.DataGridViewSetupForEditing(dgvRivers, False, False)
        ' Rows cannot be removed, so grid row indices keep matching river positions used by
        ' dgvRivers_SelectionChanged.
        dgvRivers.AllowUserToDeleteRows = False

    End Sub

    Private Sub LoadRiversData()

        dgvRivers.SuspendLayout()
        ' Clear drops the rows but keeps the columns; column 0 gets the river name and column 1
        ' its starting station.
        _dtRivers.Clear()
        For Each item In _riversAndStartingRS
            Dim dr As DataRow = _dtRivers.NewRow
            dr(0) = item.Key
            dr(1) = item.Value
            _dtRivers.Rows.Add(dr)
        Next
        dgvRivers.ResumeLayout()
    End Sub

    Private Sub SetRSDGV()

        _dtRS.Columns.Add(New DataColumn(sOldRSCol, GetType(Double)))
        _dtRS.Columns.Add(New DataColumn(sRSCol, GetType(Double)))

        _dtRS.Columns(sOldRSCol).ReadOnly = True

        dgvRS.DataSource = _dtRS

        dgvRS.RowHeadersWidth = 40

        ' Space left after the row header, scroll bar and one pixel per column, split between the
        ' two columns; e.g. 300 - 40 - 17 - 2 = 241, and CInt(120.5) rounds to even, giving 120.
        Dim columnWidths As Integer = dgvRS.Width - dgvRS.RowHeadersWidth - SystemInformation.VerticalScrollBarWidth - dgvRS.Columns.Count
        columnWidths = CInt(columnWidths / 2.0)

        Dim dgvc As DataGridViewColumn = dgvRS.Columns(sOldRSCol)
        dgvc.Width = columnWidths
        dgvc.ReadOnly = True
        dgvc.Frozen = True
        dgvc.DefaultCellStyle.BackColor = SystemColors.Control
        dgvc.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
        dgvc.SortMode = DataGridViewColumnSortMode.NotSortable

        With dgvRS.Columns(sRSCol)
            .Width = columnWidths
            .AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            .SortMode = DataGridViewColumnSortMode.NotSortable
        End With

        dgvRS.Columns(sOldRSCol).Width = columnWidths

        dgvRS.ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter

        Utility.Form.DataGridViewSetupForEditing(dgvRS, False, False)
        dgvRS.AllowUserToDeleteRows = False

    End Sub

    Private Sub LoadRSData()

        ' In Visual Basic an empty string compares equal to Nothing, so this also skips an empty
        ' name.
        If _selectedRiver <> Nothing Then

            dgvRS.SuspendLayout()
            _dtRS.Clear()

            Dim river As RiverMap.River = _riverMap.GetRiver(_selectedRiver)

            For Each item In _xsByRiver
                If item.Reach.River.Equals(river) Then
                    Dim dr As DataRow = _dtRS.NewRow

                    ' The original station is the key the other handlers pass to GetXSonRiverbyRS
                    ' to find the cross section, which is why that column is read-only.
                    dr(0) = item.RiverStationUser
                    dr(1) = _RiverStationMap(item)

                    _dtRS.Rows.Add(dr)
                End If
            Next

            dgvRS.ResumeLayout()
        End If


    End Sub

    Private Sub CreateRiverStations(sender As Object, e As EventArgs) Handles btnCreateRS.Click

        ' Only the first selected river row supplies the starting station; the stations are
        ' computed for _selectedRiver, set when that row was selected.
        Dim allRivSelected As List(Of Integer) = DGVRivers_SelectedRowsByCell()
        If allRivSelected.Count > 0 Then

            Dim dblStart As Double = Utility.Form.DataRowItemToDouble(_dtRivers.Rows(allRivSelected.First), dgvRivers.Columns(sStartingRSCol).Index, 0.0)

            ' The last grid row holds the lowest computed station; its distance from the end of
            ' the river becomes the zero point, so the grid must hold at least one row.
            Dim start As Object = dgvRS.Item(sOldRSCol, dgvRS.RowCount - 1).Value

            Dim xsStart As RiverMap.CrossSection = _riverMap.GetXSonRiverbyRS(_selectedRiver, CDbl(start))

            If xsStart Is Nothing Then
                MsgBox("Could not find Cross Section: " & start.ToString & "!  Exiting.", MsgBoxStyle.OkOnly, Nothing)
                Return
            End If

            Dim toUnits As SharedData.EnumRSUnits = SharedData.RSUnitsFromString(cboUnits.Text)

            ' Converts from the geometry's length units to the units picked in the combo box.
            Dim convFactor As Double = SharedData.RSConversionFactor(SharedData.Units, toUnits)

            For i As Integer = 0 To dgvRS.RowCount - 1

                Dim RS As Double = CDbl(dgvRS.Item(sOldRSCol, i).Value)

                Dim xs As RiverMap.CrossSection = _riverMap.GetXSonRiverbyRS(_selectedRiver, RS)

                If xs IsNot Nothing Then

                    ' For example, a cross section 3000 from the end with the start section at
                    ' 1000, a factor of 0.001 and a starting station of 10 gets (3000 - 1000) *
                    ' 0.001 + 10 = 12.
                    Dim dblNewRS As Double = ((xs.DistanceFromEndOfRiver - xsStart.DistanceFromEndOfRiver) * convFactor) + dblStart

                    ' Only the map is changed here, overwriting any typed edits for this river;
                    ' the grid shows the result after LoadRSData.
                    _RiverStationMap(xs) = dblNewRS

                End If

            Next
            ' Rounding reads the computed values from the map, so it must run before the grid is
            ' reloaded.
            RoundRiverStations()

            LoadRSData()

        End If

    End Sub

    Private Sub RoundRiverStations()

        Dim rounding As Integer = CInt(numRSDecimalPlaces.Value)

        ' Snapshot of the unrounded values, so each neighbouring pair is compared on raw numbers
        ' and not on values already rounded in an earlier pass.
        Dim xsUnadjusted As New Dictionary(Of RiverMap.CrossSection, Double)

        Dim RS As Double

        For i As Integer = 0 To dgvRS.RowCount - 1

            RS = CDbl(dgvRS.Item(sOldRSCol, i).Value)

            Dim xs As RiverMap.CrossSection = _riverMap.GetXSonRiverbyRS(_selectedRiver, RS)
            If xs IsNot Nothing Then

                xsUnadjusted.Add(xs, _RiverStationMap(xs))

            End If

        Next

        Dim lastRS As Double

        ' Rows are paired as (i - 1, i); a river with one row is never rounded.
        For i As Integer = 0 To dgvRS.RowCount - 1

            If i <> 0 Then

                lastRS = CDbl(dgvRS.Item(sOldRSCol, i - 1).Value)
                Dim previousXS As RiverMap.CrossSection = _riverMap.GetXSonRiverbyRS(_selectedRiver, lastRS)

                RS = CDbl(dgvRS.Item(sOldRSCol, i).Value)
                Dim xs As RiverMap.CrossSection = _riverMap.GetXSonRiverbyRS(_selectedRiver, RS)

                If previousXS IsNot Nothing AndAlso xs IsNot Nothing Then

                    ' Starts at the chosen decimals and adds up to five more until the lower row
                    ' rounds below the upper one; e.g. with 2 decimals, 1.2342 and 1.2318 both
                    ' give 1.23, at 3 decimals they give 1.234 and 1.232, and the loop stops.
                    Dim nextRS As Double = System.Math.Round(xsUnadjusted(previousXS), rounding)
                    Dim nextNextRS As Double = System.Math.Round(xsUnadjusted(xs), rounding)

                    For j As Integer = rounding + 1 To rounding + 5
                        If nextNextRS < nextRS Then
                            Exit For
                        End If
                        'if there are multiple XSs sections with the same RS out to 2 decimals...
                        'This will continue ot increase the decimal to make something unique
                        nextRS = System.Math.Round(xsUnadjusted(previousXS), j)
                        nextNextRS = System.Math.Round(xsUnadjusted(xs), j)
                    Next

                    ' A middle cross section is written twice, as xs in one pair and as previousXS
                    ' in the next, and the later write wins.
                    _RiverStationMap(previousXS) = nextRS
                    _RiverStationMap(xs) = nextNextRS
                End If
            End If

        Next

    End Sub

    ''' <summary>
    ''' Distinct row indices of the selected cells, in the order the grid lists them.
    ''' </summary>
    Private Function DGVRivers_SelectedRowsByCell() As List(Of Integer)

        Dim allRivSelected As New List(Of Integer)
        For Each Cell In dgvRivers.SelectedCells
            Dim rowNum As Integer = CType(Cell, DataGridViewCell).RowIndex
            If allRivSelected.Contains(rowNum) = False Then
                allRivSelected.Add(rowNum)
            End If
        Next

        Return allRivSelected

    End Function

    Private Sub dgvRivers_SelectionChanged(sender As Object, e As EventArgs) Handles dgvRivers.SelectionChanged

        ' Must run before _selectedRiver changes, so the edits are saved against the river they
        ' belong to.
        SaveDataLocal()

        ' FirstOrDefault gives 0 when nothing is selected, picking the first river; the grid row
        ' index is taken as the position in _riverMap.Rivers, whose order filled the grid.
        Dim currentRow As Integer = DGVRivers_SelectedRowsByCell.FirstOrDefault

        _selectedRiver = _riverMap.Rivers.Item(currentRow).Name

        LoadRSData()

    End Sub

    ''' <summary>
    ''' Copies the New RS column into the map, finding each cross section by its original station on
    ''' the selected river; rows whose station matches no cross section are skipped.
    ''' </summary>
    Public Sub SaveDataLocal()

        Dim RS As Double

        For i As Integer = 0 To dgvRS.RowCount - 1

            RS = CDbl(dgvRS.Item(sOldRSCol, i).Value)

            Dim xs As RiverMap.CrossSection = _riverMap.GetXSonRiverbyRS(_selectedRiver, RS)

            If xs IsNot Nothing Then

                _RiverStationMap(xs) = CDbl(dgvRS.Item(sRSCol, i).Value)

            End If

        Next

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        ' The units and decimal places are stored even if validation fails and the form stays
        ' open.
        SharedData.UnitsRiverStation = SharedData.RSUnitsFromString(cboUnits.Text)
        SharedData.RiverStationDecimalPlaces = CInt(numRSDecimalPlaces.Value)


        ' Validation reads only the map, so edits in the visible grid must be copied into it
        ' first.
        SaveDataLocal()

        If DataValidate() = True Then

            SaveDataToLayer()

            SharedData.RASMapperReplot(Nothing)

            Me.Close()

        End If

    End Sub

    ''' <summary>
    ''' Per river, walks the cross sections in GetCrossSections order and flags repeats and any
    ''' station higher than the last accepted one; e.g. 10, 8, 9 flags 9, while 10, 8, 8 flags the
    ''' second 8 only as a duplicate. The duplicate set is per river, so two rivers may share a
    ''' station, and comparison is exact equality of doubles.
    ''' </summary>
    Public Function DataValidate() As Boolean

        Dim valid As Boolean = True

        Dim errorStr As String = ""

        Dim duplicateRS As Boolean = False
        Dim outOfOrderRS As Boolean = False

        Dim duplicateRString As String = "Duplicate River Stations Found.  Please Fix:"

        Dim listOfRiverDups As New List(Of String)
        Dim listOfRSDups As New List(Of String)

        Dim OutOfOrderRSString As String = "River Stations out of order.  Please Fix:"

        Dim listOfRiverOOO As New List(Of String)
        Dim listOfRSOOO As New List(Of String)

        For Each River In _riverMap.Rivers

            Dim dupList As New HashSet(Of Double)

            Dim highestRS As Double = Double.MaxValue

            For Each XS In River.GetCrossSections

                Dim cRS As Double = 0
                ' Cross sections missing from the map are skipped by both checks.
                Dim found As Boolean = _RiverStationMap.TryGetValue(XS, cRS)


                If found = True Then

                    If dupList.Contains(cRS) Then
                        duplicateRS = True
                        listOfRiverDups.Add(River.Name)
                        listOfRSDups.Add(cRS.ToString)
                    Else
                        dupList.Add(cRS)
                    End If

                    If cRS > highestRS Then
                        outOfOrderRS = True
                        listOfRiverOOO.Add(River.Name)
                        listOfRSOOO.Add(cRS.ToString)
                    Else
                        highestRS = cRS
                    End If
                End If

            Next
        Next

        If duplicateRS = True OrElse outOfOrderRS = True Then
            valid = False
        End If

        If valid = False Then

            If duplicateRS = True Then

                errorStr = duplicateRString

                For i As Integer = 0 To listOfRSDups.Count - 1
                    errorStr &= vbNewLine & "  River: " & listOfRiverDups(i) & "   RS: " & listOfRSDups(i)
                Next

            End If

            If outOfOrderRS = True Then

                ' The duplicate list and the out-of-order list are separated by a blank line.
                If duplicateRS = True Then errorStr &= vbNewLine & vbNewLine

                errorStr &= OutOfOrderRSString

                For i As Integer = 0 To listOfRSOOO.Count - 1
                    errorStr &= vbNewLine & "  River: " & listOfRiverOOO(i) & "   RS: " & listOfRSOOO(i)
                Next

            End If

            MsgBox(errorStr, MsgBoxStyle.Critical, "Error in River Station Data")

        End If

        Return valid

    End Function

    ''' <summary>
    ''' For each feature, finds the map entry whose original station and river name match that
    ''' feature and writes its new station as text; the first match ends the search. CDbl requires
    ''' every feature's station name to parse as a number.
    ''' </summary>
    Public Sub SaveDataToLayer()

        Dim featuretable As RASXS = _geom.XS

        For i As Integer = 0 To featuretable.FeatureCount - 1

            For Each kvp In _RiverStationMap
                If kvp.Key.RiverStationUser = CDbl(featuretable.GetRiverStationName(i)) AndAlso
                             kvp.Key.Reach.River.Name = featuretable.GetRiverName(i) Then

                    featuretable.SetRiverStationName(i, kvp.Value.ToString)
                    Exit For

                End If
            Next

        Next

    End Sub


    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnResetRS_Click(sender As Object, e As EventArgs) Handles btnResetRS.Click

        ' Changes only the table rows of the river shown; the map takes the original values only
        ' when SaveDataLocal next runs, on a river switch or OK.
        For i As Integer = 0 To _dtRS.Rows.Count - 1
            With _dtRS.Rows(i)
                .Item(sRSCol) = .Item(sOldRSCol)
            End With
        Next

    End Sub

    Private Sub numRSDecimalPlaces_ValueChanged(sender As Object, e As EventArgs) Handles numRSDecimalPlaces.ValueChanged
    End Sub

    ''' <summary>
    ''' Miles and kilometers get 2 decimal places; feet, meters and any other unit get 0, replacing
    ''' what the user had set.
    ''' </summary>
    Private Sub cboUnits_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboUnits.SelectedIndexChanged

        Dim newLength As Integer = 0

        Dim text As String = cboUnits.Text
        For Each item In SharedData.RSUnitDictionary
            If item.Value = text Then
                If (item.Key = SharedData.EnumRSUnits.Feet Or item.Key = SharedData.EnumRSUnits.Meters) Then
                    newLength = 0
                End If
                If (item.Key = SharedData.EnumRSUnits.Miles Or item.Key = SharedData.EnumRSUnits.Kilometers) Then
                    newLength = 2
                End If
                numRSDecimalPlaces.Value = newLength
                Exit For
            End If
        Next

    End Sub

    ''' <summary>
    ''' Selected cell range of the station grid, shared by the Add, Multiply and Round handlers and
    ''' set by DataGridViewSelectedRange.
    ''' </summary>
    Dim stRow As Integer
    Dim enRow As Integer
    Dim stCol As Integer
    Dim enCol As Integer

    Private Sub DataGridViewSelectedRange()

        ' With nothing selected the start stays above the end, so the handlers' loops run zero
        ' times; a selection of only the original column gives stCol 1 and enCol 0 and changes
        ' nothing.
        stRow = Integer.MaxValue
        enRow = Integer.MinValue
        stCol = Integer.MaxValue
        enCol = Integer.MinValue

        For Each Cell In dgvRS.SelectedCells
            Dim eCell As DataGridViewCell = CType(Cell, DataGridViewCell)
            stRow = System.Math.Min(stRow, eCell.RowIndex)
            enRow = System.Math.Max(enRow, eCell.RowIndex)
            stCol = System.Math.Min(stCol, eCell.ColumnIndex)
            enCol = System.Math.Max(enCol, eCell.ColumnIndex)
        Next
        ' The original RS column, first and read-only, is left out, so a selection that takes it in
        ' changes only the New RS column.
        If stCol <= enCol AndAlso _dtRS.Columns(stCol).ReadOnly Then stCol += 1

    End Sub
    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click

        ' These defaults are replaced by DataGridViewSelectedRange before the loop runs.
        stRow = 0
        enRow = _dtRS.Rows.Count - 1

        Dim strV As String = InputBox("Enter the Value to Add to the Selected Cells.", "Add Value", "0.0")
        If Trim(strV) = "" Then
            Exit Sub
        End If

        Dim dblV As Double
        ' TryParse uses the current culture, so the decimal separator follows the system settings.
        If Double.TryParse(strV, dblV) = False Then
            MsgBox("Error reading user entered Value")
            Exit Sub
        End If

        Using l_WaitCursor As New WaitCursor(Me)

            DataGridViewSelectedRange()

            For rowNum As Integer = stRow To enRow
                ' Selected indices past the table's last row are skipped.
                If rowNum < _dtRS.Rows.Count Then
                    Dim row As DataRow = _dtRS.Rows(rowNum)

                    For cNum As Integer = stCol To enCol
                        ' Changes go to the bound table and show in the grid, but reach the map
                        ' only when SaveDataLocal runs.
                        Dim v As Double = CDbl(row(cNum))
                        v += dblV
                        row(cNum) = v
                    Next
                End If
            Next

        End Using

    End Sub
    Private Sub btnMultiply_Click(sender As Object, e As EventArgs) Handles btnMultiply.Click

        stRow = 0
        enRow = _dtRS.Rows.Count - 1

        Dim strV As String = InputBox("Enter the Value to Multiply to the Selected Cells.", "Multiple Value", "1.0")
        If Trim(strV) = "" Then
            Exit Sub
        End If

        Dim dblV As Double
        If Double.TryParse(strV, dblV) = False Then
            MsgBox("Error reading user entered Value")
            Exit Sub
        End If

        Using l_WaitCursor As New WaitCursor(Me)

            DataGridViewSelectedRange()

            For rowNum As Integer = stRow To enRow
                If rowNum < _dtRS.Rows.Count Then
                    Dim row As DataRow = _dtRS.Rows(rowNum)

                    For cNum As Integer = stCol To enCol
                        Dim v As Double = CDbl(row(cNum))
                        v *= dblV
                        row(cNum) = v
                    Next
                End If
            Next

        End Using

    End Sub
    Private Sub btnRound_Click(sender As Object, e As EventArgs) Handles btnRound.Click

        stRow = 0
        enRow = _dtRS.Rows.Count - 1

        Dim strV As String = InputBox("Enter the number of decimal places to round to.", "Set Value", "2")
        If Trim(strV) = "" Then
            Exit Sub
        End If

        Dim intV As Integer
        If Integer.TryParse(strV, intV) = False Then
            MsgBox("Error reading user entered Value")
            Exit Sub
        End If

        Using l_WaitCursor As New WaitCursor(Me)

            DataGridViewSelectedRange()

            For rowNum As Integer = stRow To enRow
                If rowNum < _dtRS.Rows.Count Then
                    Dim row As DataRow = _dtRS.Rows(rowNum)

                    For cNum As Integer = stCol To enCol
                        Dim v As Double = CDbl(row(cNum))
                        ' Math.Round throws if intV is outside 0 to 15.
                        v = System.Math.Round(v, intV)
                        row(cNum) = v
                    Next
                End If
            Next

        End Using

    End Sub

    Private Sub dgv_RowPostPaint(sender As Object, e As DataGridViewRowPostPaintEventArgs) Handles dgvRS.RowPostPaint, dgvRivers.RowPostPaint
        'Add running row numbers.

        Dim dgv As DataGridView = TryCast(sender, DataGridView)

        ' Row numbers count from 1 and are drawn right-aligned in the row header.
        Dim strRowNumber As String = (e.RowIndex + 1).ToString()

        Dim format As New System.Drawing.StringFormat()

        format.Alignment = StringAlignment.Far
        format.LineAlignment = StringAlignment.Center

        Dim headerBounds As New Rectangle(e.RowBounds.Left, e.RowBounds.Top, dgv.RowHeadersWidth, e.RowBounds.Height)

        e.Graphics.DrawString(strRowNumber, Font, SystemBrushes.ControlText, CType(headerBounds, RectangleF), format)

    End Sub

    ''' <summary>
    ''' Every column of both grids is made unsortable as it is added, because the handlers index
    ''' _riverMap.Rivers and _dtRS with grid row indices. A bound grid rebuilds its columns when its
    ''' handle is created (under Mono), which drops the NotSortable set when the grids are set up.
    ''' </summary>
    Private Sub dgv_ColumnAdded(sender As Object, e As DataGridViewColumnEventArgs) Handles dgvRS.ColumnAdded, dgvRivers.ColumnAdded
        e.Column.SortMode = DataGridViewColumnSortMode.NotSortable
    End Sub


End Class
