' A floating find form lays out one combo box per layer filter, followed by an expression box and
' a Find button, and passes the user's choices to an IFindableLayer. The constructor records the
' designer layout, and SetFindableLayer uses it to rebuild the combos and resize the form to fit
' them. Each time a combo changes, the layer is asked which other filters need new lists. Editing
' the expression revalidates it, which sets the Find button state, the red border and the error
' tooltip. The Find button or Enter sends the filter selections and the expression text to the
' layer's Find.
Imports Geospatial.Core
Imports System.Data

Partial Public Class FindBar
    ''' <summary>
    ''' Set only through SetFindableLayer; the event handlers and ValidateExpression read it without
    ''' a null check.
    ''' </summary>
    Private _layer As IFindableLayer
    ''' <summary>
    ''' Passed unchanged to every GetFilters call, both when building the combos and when reloading
    ''' them.
    ''' </summary>
    Private _overrideFeatureRowFilter As Predicate(Of DataRow)
    ''' <summary>
    ''' _expressionOK drives the red border in Paint and the Find button state; the message is shown
    ''' as the tooltip over the expression box.
    ''' </summary>
    Private _expressionOK As Boolean = False, _expressionErrorMsg As String = ""
    ''' <summary>
    ''' Designer positions where the first combo and its label are placed; _startFilterX is also
    ''' used as the gap between adjacent combos.
    ''' </summary>
    Private _startFilterX, _startFilterY, _startFilterLblY As Integer
    ''' <summary>
    ''' Gaps that stay fixed when the width changes. For example, if the expression box spans X 10
    ''' to 210 and the button starts at 218, _findBtnOffsetX is 8.
    ''' </summary>
    Private _findBtnOffsetX, _endWindowOffsetX As Integer
    ''' <summary>
    ''' Designer sizes, restored when a layer shows the expression box after an earlier layer
    ''' collapsed it to 0 by 0.
    ''' </summary>
    Private _lblInstructionsSizeX, _lblInstructionsSizeY As Integer
    Private _tbExpressionSizeX, _tbExpressionSizeY As Integer
    ''' <summary>
    ''' Combos in creation order, with each Tag holding its filter number. A list position can
    ''' differ from the filter number when the layer returned Nothing for an earlier filter.
    ''' </summary>
    Private _filterControls As List(Of Control)
    Private _filterLabels As List(Of Label)

#Region "FindBar Setup and Set Layer"
    ''' <summary>
    ''' The layout values are read before SetFindableLayer moves any control; reading them
    ''' afterwards would record positions already shifted by the filters.
    ''' </summary>
    Public Sub New(layer As IFindableLayer, overrideFeatueRowFilter As Predicate(Of DataRow))
        InitializeComponent()

        'Borrowed idea from rasmap.  No one will realize what it's waiting for.  
        btnFind.Enabled = False

        _filterControls = New List(Of Control)()
        _filterLabels = New List(Of Label)()
        _startFilterX = Me.tbExpression.Location.X
        _startFilterY = Me.tbExpression.Location.Y
        _startFilterLblY = Me.lblInstructions.Location.Y
        _findBtnOffsetX = btnFind.Location.X - (tbExpression.Location.X + tbExpression.Size.Width)
        _endWindowOffsetX = Me.Width - (btnFind.Location.X + btnFind.Size.Width)
        _lblInstructionsSizeX = lblInstructions.Size.Width
        _lblInstructionsSizeY = lblInstructions.Size.Height
        _tbExpressionSizeX = tbExpression.Size.Width
        _tbExpressionSizeY = tbExpression.Size.Height
        SetFindableLayer(layer, overrideFeatueRowFilter)
    End Sub

    ''' <summary>
    ''' Rebuilds the bar for a new layer. A Nothing layer is stored, but the controls are left as
    ''' they were.
    ''' </summary>
    Public Sub SetFindableLayer(layer As IFindableLayer, overrideFeatueRowFilter As Predicate(Of DataRow))
        _layer = layer
        _overrideFeatureRowFilter = overrideFeatueRowFilter

        If _layer IsNot Nothing Then
            'Set-up controls
            If _layer.ShowExpressionBox Then
                btnFind.Enabled = False
                tbExpression.Size = New Size(_tbExpressionSizeX, _tbExpressionSizeY)
                tbExpression.Visible = True
                lblInstructions.Size = New Size(_lblInstructionsSizeX, _lblInstructionsSizeY)
                lblInstructions.Visible = True
            Else
                ' With no expression box there is nothing to validate. Collapsing it to zero size
                ' pulls the Find button up against the last combo.
                btnFind.Enabled = True
                tbExpression.Size = New Size(0, 0)
                tbExpression.Visible = False
                lblInstructions.Size = New Size(0, 0)
                lblInstructions.Visible = False
            End If

            ' The old combos are removed first, so FilterSelections below sees only the combos
            ' built in this pass.
            ResetFilters()

            'Add Filters
            Dim tbExpPosX As Integer
            tbExpPosX = _startFilterX
            ' Filter i is given the selections of the filters already placed (0 to i-1), so its
            ' list can depend on the filters to its left.
            For i As Integer = 0 To layer.GetNumberOfFilters - 1
                Dim currentFilters As List(Of String) = FilterSelections(i)
                Dim filters() As String = layer.GetFilters(i, currentFilters.ToArray(), _overrideFeatureRowFilter)
                ' A Nothing list skips the filter entirely; it gets no combo and sends "".
                If filters IsNot Nothing Then
                    Dim cbFilter As New ComboBox
                    ' Tag holds the filter number this combo belongs to.
                    cbFilter.Tag = i
                    RemoveHandler cbFilter.SelectedValueChanged, AddressOf cbFilter_ItemChanged
                    cbFilter.DataSource = filters
                    AddHandler cbFilter.SelectedValueChanged, AddressOf cbFilter_ItemChanged
                    ' The first item is treated as selected when asking for the label text. An
                    ' empty list adds nothing, so the array is one entry shorter.
                    If filters.Length > 0 Then
                        currentFilters.Add(filters(0))
                    End If
                    Dim filterLabelText As String = layer.GetFilterLabelText(currentFilters.ToArray(), i)
                    Dim lblFilter As New Label
                    lblFilter.Text = filterLabelText

                    'Find Max Filter Length
                    Dim maxFilterLength As Integer = 0
                    ' Measures the widest item in the combo's own font, so the closed combo can
                    ' show any item.
                    Using g As IGraphics = IGraphics.ConvertGraphics(cbFilter.CreateGraphics())
                        For x As Integer = 0 To filters.Length - 1
                            Dim filterSize As SizeF = g.MeasureString(filters(x), cbFilter.Font)
                            If filterSize.Width > maxFilterLength Then maxFilterLength = CInt(filterSize.Width)
                        Next
                    End Using


                    cbFilter.Location = New System.Drawing.Point(tbExpPosX, _startFilterY)
                    Dim lblFilterLength As SizeF
                    Using g As IGraphics = IGraphics.ConvertGraphics(lblFilter.CreateGraphics())
                        lblFilterLength = g.MeasureString(lblFilter.Text, lblFilter.Font)
                    End Using
                    ' For example, a widest item of 80 px gives 100 and a 120 px label gives 125,
                    ' so the combo is 125 wide. The label is always given the label-based width.
                    Dim maxCBFilterLengthPadding As Integer = maxFilterLength + 20
                    Dim maxTextFilterLengthPadding As Integer = CInt(lblFilterLength.Width) + 5
                    cbFilter.Size = New Size(Math.Max(maxCBFilterLengthPadding, maxTextFilterLengthPadding), Me.tbExpression.Size.Height)
                    cbFilter.DropDownStyle = ComboBoxStyle.DropDown
                    cbFilter.AutoCompleteSource = AutoCompleteSource.ListItems
                    cbFilter.AutoCompleteMode = AutoCompleteMode.Suggest

                    _filterControls.Add(cbFilter)
                    ' The handler is detached while the combo joins the form, so a selection
                    ' change raised during that step does not call the layer mid-build.
                    RemoveHandler cbFilter.SelectedValueChanged, AddressOf cbFilter_ItemChanged
                    Me.Controls.Add(cbFilter)
                    AddHandler cbFilter.SelectedValueChanged, AddressOf cbFilter_ItemChanged

                    lblFilter.Location = New System.Drawing.Point(tbExpPosX, _startFilterLblY)
                    lblFilter.Size = New Size(maxTextFilterLengthPadding, _lblInstructionsSizeY)
                    _filterLabels.Add(lblFilter)
                    Me.Controls.Add(lblFilter)
                    AddHandler cbFilter.KeyDown, AddressOf cbFilter_KeyDown
                    ' The next combo starts after this one plus a gap of _startFilterX. With a
                    ' start of 10 and a width of 125, it starts at 145.
                    tbExpPosX = tbExpPosX + cbFilter.Size.Width + _startFilterX
                End If
            Next
            ' After the last combo, the expression box, the Find button and the form width follow,
            ' keeping the designer offsets.
            Me.lblInstructions.Location = New System.Drawing.Point(tbExpPosX, _startFilterLblY)
            Me.tbExpression.Location = New System.Drawing.Point(tbExpPosX, _startFilterY)

            btnFind.Location = New System.Drawing.Point(tbExpression.Location.X + tbExpression.Size.Width + _findBtnOffsetX, tbExpression.Location.Y)

            Me.Width = btnFind.Location.X + btnFind.Size.Width + _endWindowOffsetX

            lblInstructions.Text = layer.GetInstructions
            tbExpression.Text = _layer.DefaultExpression
            ' Decides the final Find button state, overriding the values set above.
            ValidateExpression()
            tbExpression.SelectAll()
            tbExpression.Focus()

        End If

    End Sub

    ''' <summary>
    ''' Detaches the handlers from the old combos, removes them and their labels, and returns the
    ''' layout to the designer start positions.
    ''' </summary>
    Private Sub ResetFilters()
        For Each filterControl As Control In _filterControls
            RemoveHandler CType(filterControl, ComboBox).SelectedValueChanged, AddressOf cbFilter_ItemChanged
            RemoveHandler CType(filterControl, ComboBox).KeyDown, AddressOf cbFilter_KeyDown
            Me.Controls.Remove(filterControl)
        Next

        For Each filterLabel As Label In _filterLabels
            Me.Controls.Remove(filterLabel)
        Next

        _filterControls.Clear()
        _filterLabels.Clear()

        Me.lblInstructions.Location = New System.Drawing.Point(_startFilterX, _startFilterLblY)
        Me.tbExpression.Location = New System.Drawing.Point(_startFilterX, _startFilterY)

        btnFind.Location = New System.Drawing.Point(tbExpression.Location.X + tbExpression.Size.Width + _findBtnOffsetX, tbExpression.Location.Y)

        Me.Width = btnFind.Location.X + btnFind.Size.Width + _endWindowOffsetX
    End Sub

    ''' <summary>
    ''' Runs on each load and anchors the bar to the main map window.
    ''' </summary>
    Public Sub FormLoad(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Me.SetMeUp(SharedData.RasMapper)
    End Sub

    ''' <summary>
    ''' A Nothing owner keeps the current Owner. FindControlPosition converts through Owner, so an
    ''' owner must already be set.
    ''' </summary>
    Public Sub SetMeUp(ownerForm As Form)
        If ownerForm IsNot Nothing Then
            Me.Owner = ownerForm
        End If
        Dim pt As System.Drawing.Point
        pt = FindControlPosition(SharedData.RasMapper.pic, 0, 0)
        Me.Location = pt
    End Sub
#End Region

#Region "FindBar Event Handling"
    ''' <summary>
    ''' Sends the layer the full selection set and the filter number of the changed combo. The layer
    ''' answers with the filter indices whose lists must be reloaded.
    ''' </summary>
    Private Sub cbFilter_ItemChanged(sender As Object, e As EventArgs)
        ' The handler is attached only to the filter combos, whose Tag is their filter number.
        Dim selectedFilterIndex As Integer = CInt(CType(sender, ComboBox).Tag)
        ' Reads every filter number the layer reports; a filter with no combo contributes "".
        Dim currentFilters As List(Of String) = FilterSelections(_layer.GetNumberOfFilters)

        Dim changedFilterIndexes As List(Of Integer) = _layer.ReactToFilterChanged(currentFilters.ToArray(), selectedFilterIndex,
                                                          CType(sender, ComboBox).SelectedItem?.ToString())

        If changedFilterIndexes.Count > 0 Then
            ' Selections are read again after the layer has reacted, before the changed lists are
            ' fetched.
            Dim filters As List(Of String) = FilterSelections(_layer.GetNumberOfFilters)

            For i As Integer = 0 To changedFilterIndexes.Count - 1
                Dim changedFilters() As String = _layer.GetFilters(changedFilterIndexes(i), filters.ToArray(), _overrideFeatureRowFilter)
                ' Indices with no combo are ignored.
                Dim changedCombo As ComboBox = FilterComboFor(changedFilterIndexes(i))
                If (changedCombo IsNot Nothing) Then
                    ' Assigning a new DataSource while the handler is attached can run this method
                    ' again for the reloaded combo.
                    changedCombo.DataSource = changedFilters
                End If
            Next
        End If

        Me.Refresh()
    End Sub


    ''' <summary>
    ''' Linear search by Tag. Returns Nothing when the layer gave no list for that filter, so no
    ''' combo exists.
    ''' </summary>
    Private Function FilterComboFor(filterNumber As Integer) As ComboBox
        For Each filterCombo As Control In _filterControls
            If CInt(filterCombo.Tag) = filterNumber Then Return CType(filterCombo, ComboBox)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The selected text of each filter number below count, or "" where that filter has no combo
    ''' or no selection.
    ''' </summary>
    Private Function FilterSelections(count As Integer) As List(Of String)
        Dim selections As New List(Of String)
        For i As Integer = 0 To count - 1
            selections.Add(If(FilterComboFor(i)?.SelectedItem?.ToString(), ""))
        Next
        Return selections
    End Function

    Private Sub cbFilter_KeyDown(sender As Object, e As KeyEventArgs)
        FindBar_KeyDown(sender, e)
    End Sub

    ''' <summary>
    ''' Adds up the Location of each container between c and its form, then offsets c's screen
    ''' position by that total to get the bar's screen position.
    ''' </summary>
    Private Function FindControlPosition(c As Control, x As Integer, y As Integer) As System.Drawing.Point
        Dim pt As System.Drawing.Point
        Dim parent As Control

        parent = c.Parent
        While parent IsNot c.FindForm()
            x += parent.Location.X
            y += parent.Location.Y
            parent = parent.Parent
        End While


        Select Case 1
            Case 1  'Bottom left of the mapping control

                ' Aligns the bar's bottom edge with the control's bottom. For example, a 600 px
                ' control and a 40 px bar add 560 to y.
                y += c.Height - Me.Height
            Case 0  'Top right of the mapping control


                x += c.Width - Me.Width
        End Select

        pt = Owner.PointToScreen(c.Location)
        pt.Offset(x, y)
        Return pt
    End Function

    ''' <summary>
    ''' Also called from Enter with e Nothing, so it must not use e. The expression text is sent
    ''' even when the box is hidden.
    ''' </summary>
    Private Sub btnFind_Click(sender As Object, e As EventArgs) Handles btnFind.Click

        Dim currentFilters As List(Of String) = FilterSelections(_layer.GetNumberOfFilters)

        _layer.Find(currentFilters.ToArray(), tbExpression.Text)
    End Sub

#End Region

#Region "FindBar Form Behavior"

    ''' <summary>
    ''' Hides instead of closing, so the same instance can be shown again with its layer and combos
    ''' intact.
    ''' </summary>
    Private Sub FindBar_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        Me.Hide()
        e.Cancel = True
    End Sub

    Private Sub tbExpression_TextChanged(sender As Object, e As EventArgs) Handles tbExpression.TextChanged
        ValidateExpression()
    End Sub

    ''' <summary>
    ''' An empty or Nothing message from the layer means the expression is valid. Refresh makes
    ''' Paint redraw the border at once.
    ''' </summary>
    Private Sub ValidateExpression()
        Dim currentFilters As List(Of String) = FilterSelections(_layer.GetNumberOfFilters)

        _expressionErrorMsg = _layer.ValidateExpression(currentFilters.ToArray(), tbExpression.Text)
        _expressionOK = String.IsNullOrEmpty(_expressionErrorMsg)
        Me.Refresh()
        btnFind.Enabled = _expressionOK Or Not _layer.ShowExpressionBox
    End Sub

    Private Sub FindBar_Paint(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Draws the border only while the expression box is visible; a collapsed box gets no
        ' border.
        If tbExpression.Visible Then Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _expressionOK, tbExpression)
    End Sub

    Private Sub cbType_SelectedValueChanged(sender As Object, e As EventArgs)
        ValidateExpression()
    End Sub

    Private Sub tbExpression_MouseHover(sender As Object, e As EventArgs) Handles tbExpression.MouseHover
        ' The tooltip appears only while there is a validation message.
        If Not String.IsNullOrEmpty(_expressionErrorMsg) Then errorToolTip.Show(_expressionErrorMsg, tbExpression)
    End Sub

    Private Sub tbExpression_MouseLeave(sender As Object, e As EventArgs) Handles tbExpression.MouseLeave
        errorToolTip.Hide(tbExpression)
    End Sub

    Private Sub tbExpression_MouseEnter(sender As Object, e As EventArgs) Handles tbExpression.MouseEnter
        If Not String.IsNullOrEmpty(_expressionErrorMsg) Then errorToolTip.Show(_expressionErrorMsg, tbExpression)
    End Sub

    ''' <summary>
    ''' Enter runs a find whether it is pressed on the form, the expression box or any filter combo.
    ''' </summary>
    Private Sub FindBar_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If (e.KeyCode = Keys.Enter) Then
            btnFind_Click(sender, Nothing)
        End If
    End Sub

    Private Sub tbExpression_MouseDown(sender As Object, e As MouseEventArgs) Handles tbExpression.MouseDown
        ' The first click selects all the text. A click while all of it is selected clears the
        ' selection, and a partial selection is left alone.
        If tbExpression.SelectionLength = 0 Then
            tbExpression.SelectAll()
            tbExpression.Focus()
        ElseIf tbExpression.SelectionLength = tbExpression.Text.Length Then
            tbExpression.SelectionLength = 0
        End If
    End Sub

    Private Sub tbExpression_KeyDown(sender As Object, e As KeyEventArgs) Handles tbExpression.KeyDown
        FindBar_KeyDown(sender, e)
    End Sub

#End Region

End Class
