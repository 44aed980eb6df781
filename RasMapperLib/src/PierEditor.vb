' A dialog for editing one pier feature. It loads the feature's name, elevation modification,
' rotation, and body and cap shapes from a PierElevationModificationLayer into the controls,
' checks each edit, and writes valid values back to the layer and to the feature editor. Each text
' box's change handler parses its text, stores a pass flag, repaints the red error borders and
' calls AllowApplyIfAllGood. That method combines the flags into _canApply and enables the Apply
' button. ApplyFields is reached through Apply, OK, F5 or a checkbox or combo change, and each of
' these first tests _canApply. ApplyFields does nothing while the constructor still has
' _initializing set. Cancel, or closing the window from its title bar, deletes a feature that was
' just added.
Imports System.ComponentModel
Imports Utility.Extensions
Public Class PierEditor
    ''' <summary>
    ''' The layer that holds the pier; the constructor reads it to fill the controls, and
    ''' ApplyFields writes back to it.
    ''' </summary>
    Dim _layer As PierElevationModificationLayer
    ''' <summary>
    ''' Receives the current elevation values and the overlay settings, and receives the SetAll call
    ''' when any compared value differs from the layer.
    ''' </summary>
    Dim _featureEditor As EditLayers.PierElevationFeatureEditor
    ''' <summary>
    ''' The feature index in _layer that ApplyFields reads and writes.
    ''' </summary>
    Dim _fid As Integer
    ''' <summary>
    ''' When False, ApplyFields leaves every Overlay property of _featureEditor untouched.
    ''' </summary>
    Dim _affectEditorOverlay As Boolean
    ''' <summary>
    ''' Marks a feature just added to the layer: the constructor gives it a generated name, and
    ''' Cancel deletes the layer's last feature.
    ''' </summary>
    Dim _isNew As Boolean

    ''' <summary>
    ''' Validation flags, one per text box, each set by its TextChanged handler; each starts False,
    ''' so a field counts as valid only after its text has been parsed at least once.
    ''' </summary>
    Dim _tbElevationOK As Boolean = False
    Dim _tbRotationOK As Boolean = False
    Dim _tbNameOK As Boolean = False
    Dim _tbWidthOK As Boolean = False
    Dim _tbLengthOK As Boolean = False
    Dim _tbTCRadiusYOK As Boolean = False  ' these three really apply to the length variable in triangle shape meaning
    Dim _tbBCRadiusYOK As Boolean = False
    ''' <summary>
    ''' True only when every required flag passes, where the box of an unchecked body or cap is not
    ''' required; every path into ApplyFields tests it first.
    ''' </summary>
    Dim _canApply As Boolean = False
    ''' <summary>
    ''' Set by OK and Cancel so that FormClosing can tell a button close from a title-bar close.
    ''' </summary>
    Dim _clickedOK As Boolean = False
    Dim _clickedCancel As Boolean = False
    ''' <summary>
    ''' Blocks ApplyFields until the last line of the constructor, so filling the controls never
    ''' writes back to the layer or the editor.
    ''' </summary>
    Dim _initializing As Boolean = True

    ''' <summary>
    ''' Fills the controls from feature fid, except for a new feature in a layer holding at most one
    ''' feature, where feature 0 is read instead. Every assignment raises the matching change
    ''' handler, so the validation flags and the Apply button already match the loaded values when
    ''' the form opens.
    ''' </summary>
    Public Sub New(featureEditor As EditLayers.PierElevationFeatureEditor, ByVal layer As PierElevationModificationLayer, ByVal fid As Integer, ByVal affectEditorOverlay As Boolean, Optional ByVal isNew As Boolean = False)
        InitializeComponent() ' This call is required by the designer.

        ' Add any initialization after the InitializeComponent() call.
        lblElevation.Text = $"Elevation {SharedData.ShortLengthUnits.InParentheses}:"
        lblWidth.Text = $"Width {SharedData.ShortLengthUnits.InParentheses}:"
        lblLength.Text = $"Length {SharedData.ShortLengthUnits.InParentheses}:"
        lblBCRadiusY.Text = $"Radius {SharedData.ShortLengthUnits.InParentheses}:"
        lblTCRadiusY.Text = $"Radius {SharedData.ShortLengthUnits.InParentheses}:"
        cbElevationModificationType.DataSource = [Enum].GetValues(GetType(ElevationModificationType))
        ' The combo shows description strings; ApplyFields turns the selected text back into the
        ' enum with GetModEnum.
        cbElevationModificationType.DataSource = ElevationStringToModtype.GetDescriptions
        _fid = fid
        _affectEditorOverlay = affectEditorOverlay
        _isNew = isNew
        _layer = layer
        _featureEditor = featureEditor

        ' Both cap combos list the PierCapType names, which the cap SelectedIndexChanged handlers
        ' compare against "Round" and "Sharp" to set the label text.
        cbBotCap.DataSource = [Enum].GetValues(GetType(Pier.PierCapType))
        cbTopCap.DataSource = [Enum].GetValues(GetType(Pier.PierCapType))

        ' Example: an existing pier (isNew False) always loads from fid; a new pier also loads
        ' from fid once the layer holds two or more features.
        If layer.FeatureCount() > 1 OrElse (Not isNew) Then
            tbName.Text = layer.GetFeatureName(fid)
            cbElevationModificationType.SelectedItem = ElevationStringToModtype.GetDescription(layer.GetElevationModificationType(fid))
            tbElevation.Text = layer.GetElevationModificationValue(fid).ToString()
            tbRotation.Text = layer.GetAngleRotation(fid).ToString()
            If Not layer.Pier(fid).Body Is Nothing Then
                ' Assigning controls here raises their change handlers. Once every required field
                ' validates, those handlers call ApplyFields, which writes nothing until the
                ' constructor has finished.
                chbBody.Checked = True
                tbWidth.Text = layer.Pier(fid).Body.Width.ToString()
                tbLength.Text = layer.Pier(fid).Body.Height.ToString()
            Else
                chbBody.Checked = False
                tbLength.Enabled = False
            End If
            If Not layer.Pier(fid).TopCap Is Nothing Then
                chbTopCap.Checked = True
                ' Body and caps share one width box, so the last present part in the order body,
                ' top cap, bottom cap sets tbWidth. An ellipse stores a half width, so RadiusX 1.5
                ' shows as 3.
                If TypeOf (layer.Pier(fid).TopCap) Is Ellipse Then
                    Dim topEllipse As Ellipse = layer.Pier(fid).TopCap
                    tbWidth.Text = (topEllipse.RadiusX * 2D).ToString
                    tbTCRadiusY.Text = topEllipse.RadiusY.ToString
                    ' The combo selects whichever entry sits at the index that Pier.CapTypeToInt
                    ' returns for the shape's type.
                    cbTopCap.SelectedIndex = Pier.CapTypeToInt(GetType(Ellipse))
                End If
                ' A triangle's Width and Height go into the width and cap boxes unchanged, with no
                ' doubling.
                If TypeOf (layer.Pier(fid).TopCap) Is Triangle Then
                    Dim topTriangle As Triangle = layer.Pier(fid).TopCap
                    tbWidth.Text = (topTriangle.Width).ToString
                    tbTCRadiusY.Text = (topTriangle.Height).ToString
                    cbTopCap.SelectedIndex = Pier.CapTypeToInt(GetType(Triangle))
                End If
            Else
                chbTopCap.Checked = False
                tbTCRadiusY.Enabled = False
            End If
            If Not layer.Pier(fid).BottomCap Is Nothing Then
                chbBotCap.Checked = True
                If TypeOf (layer.Pier(fid).BottomCap) Is Ellipse Then
                    Dim botEllipse As Ellipse = layer.Pier(fid).BottomCap
                    tbWidth.Text = (botEllipse.RadiusX * 2D).ToString
                    tbBCRadiusY.Text = botEllipse.RadiusY.ToString
                    cbBotCap.SelectedIndex = Pier.CapTypeToInt(GetType(Ellipse))
                End If
                If TypeOf (layer.Pier(fid).BottomCap) Is Triangle Then
                    Dim botTriangle As Triangle = layer.Pier(fid).BottomCap
                    tbWidth.Text = (botTriangle.Width).ToString
                    tbBCRadiusY.Text = (botTriangle.Height).ToString
                    cbBotCap.SelectedIndex = Pier.CapTypeToInt(GetType(Triangle))
                End If
            Else
                chbBotCap.Checked = False
                tbBCRadiusY.Enabled = False
            End If
        Else
            ' The same loading steps as above, but read from feature 0.
            tbElevation.Text = layer.GetElevationModificationValue(0).ToString()
            cbElevationModificationType.SelectedItem = ElevationStringToModtype.GetDescription(layer.GetElevationModificationType(0))
            tbRotation.Text = layer.GetAngleRotation(0).ToString()
            If Not layer.Pier(0).Body Is Nothing Then
                chbBody.Checked = True
                tbWidth.Text = layer.Pier(0).Body.Width.ToString()
                tbLength.Text = layer.Pier(0).Body.Height.ToString()
            Else
                chbBody.Checked = False
                tbLength.Enabled = False
            End If
            If Not layer.Pier(0).TopCap Is Nothing Then
                chbTopCap.Checked = True
                If TypeOf (layer.Pier(0).TopCap) Is Ellipse Then
                    Dim topEllipse As Ellipse = layer.Pier(0).TopCap
                    tbWidth.Text = (topEllipse.RadiusX * 2D).ToString
                    tbTCRadiusY.Text = topEllipse.RadiusY.ToString
                    cbTopCap.SelectedIndex = Pier.CapTypeToInt(GetType(Ellipse))
                End If
                If TypeOf (layer.Pier(0).TopCap) Is Triangle Then
                    Dim topTriangle As Triangle = layer.Pier(0).TopCap
                    tbWidth.Text = (topTriangle.Width).ToString
                    tbTCRadiusY.Text = (topTriangle.Height).ToString
                    cbTopCap.SelectedIndex = Pier.CapTypeToInt(GetType(Triangle))
                End If
            Else
                chbTopCap.Checked = False
                tbTCRadiusY.Enabled = False
            End If
            If Not layer.Pier(0).BottomCap Is Nothing Then
                chbBotCap.Checked = True
                If TypeOf (layer.Pier(0).BottomCap) Is Ellipse Then
                    Dim botEllipse As Ellipse = layer.Pier(0).BottomCap
                    tbWidth.Text = (botEllipse.RadiusX * 2D).ToString
                    tbBCRadiusY.Text = botEllipse.RadiusY.ToString
                    cbBotCap.SelectedIndex = Pier.CapTypeToInt(GetType(Ellipse))
                End If
                If TypeOf (layer.Pier(0).BottomCap) Is Triangle Then
                    Dim botTriangle As Triangle = layer.Pier(0).BottomCap
                    tbWidth.Text = (botTriangle.Width).ToString
                    tbBCRadiusY.Text = (botTriangle.Height).ToString
                    cbBotCap.SelectedIndex = Pier.CapTypeToInt(GetType(Triangle))
                End If
            Else
                chbBotCap.Checked = False
                tbBCRadiusY.Enabled = False
            End If
        End If

        ' A new feature gets the layer's type name followed by the current feature count; with
        ' three features, for example, the name ends in " 3". This assignment also sets _tbNameOK
        ' through tbName_TextChanged.
        If _isNew Then
            tbName.Text = layer.SimpleFeatureTypeName & " " & layer.FeatureCount.ToString()
        End If

        _initializing = False
    End Sub
    ''' <summary>
    ''' tbLength is enabled only while the body is checked, which also hides its red border, since
    ''' groupBox_Paint skips disabled boxes. Calling tbLength_TextChanged again refreshes
    ''' _tbLengthOK and _canApply before the apply check reads them.
    ''' </summary>
    Private Sub chbBody_CheckedChanged(sender As Object, e As EventArgs) Handles chbBody.CheckedChanged
        If chbBody.Checked Then
            tbLength.Enabled = True
        Else
            tbLength.Enabled = False
        End If
        tbLength_TextChanged(sender, e)
        If _canApply Then
            ApplyFields()
        End If
    End Sub
    ''' <summary>
    ''' The same pattern for the top cap: toggle the radius box, check it again through its
    ''' TextChanged handler, then apply if every field passes.
    ''' </summary>
    Private Sub chbTopCap_CheckedChanged(sender As Object, e As EventArgs) Handles chbTopCap.CheckedChanged
        If chbTopCap.Checked Then
            tbTCRadiusY.Enabled = True
        Else
            tbTCRadiusY.Enabled = False
        End If
        tbTCRadiusY_TextChanged(sender, e)
        If _canApply Then
            ApplyFields()
        End If
    End Sub
    ''' <summary>
    ''' The same pattern for the bottom cap, using tbBCRadiusY.
    ''' </summary>
    Private Sub chbBotCap_CheckedChanged(sender As Object, e As EventArgs) Handles chbBotCap.CheckedChanged
        If chbBotCap.Checked Then
            tbBCRadiusY.Enabled = True
        Else
            tbBCRadiusY.Enabled = False
        End If
        tbBCRadiusY_TextChanged(sender, e)
        If _canApply Then
            ApplyFields()
        End If
    End Sub
    Private Sub PierEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CenterToParent()
    End Sub

    ''' <summary>
    ''' Draws red borders around the elevation, width and name boxes when invalid, and around
    ''' rotation only while it is visible; the shape boxes inside gbPierShape are drawn by
    ''' groupBox_Paint.
    ''' </summary>
    Private Sub PierEditor_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbElevationOK, tbElevation)
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbWidthOK, tbWidth)
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbNameOK, tbName)
        If tbRotation.Visible Then
            Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbRotationOK, tbRotation)
        End If
    End Sub

    ''' <summary>
    ''' Any number passes for elevation, negatives included. Refresh repaints the borders, and then
    ''' the Apply state is recomputed.
    ''' </summary>
    Private Sub tbElevation_TextChanged(sender As Object, e As EventArgs) Handles tbElevation.TextChanged
        Dim x As Double
        _tbElevationOK = Double.TryParse(tbElevation.Text, x)
        Refresh()
        AllowApplyIfAllGood()
    End Sub
    ''' <summary>
    ''' Width must parse and be zero or more: "-2" parses but fails, while "0" passes.
    ''' </summary>
    Private Sub tbWidth_TextChanged(sender As Object, e As EventArgs) Handles tbWidth.TextChanged
        Dim x As Double
        _tbWidthOK = Double.TryParse(tbWidth.Text, x)
        If _tbWidthOK AndAlso x < 0.0 Then
            _tbWidthOK = False
        End If
        Refresh()
        AllowApplyIfAllGood()
    End Sub
    ''' <summary>
    ''' The same non-negative rule as width; the result only counts toward _canApply while the body
    ''' is checked.
    ''' </summary>
    Private Sub tbLength_TextChanged(sender As Object, e As EventArgs) Handles tbLength.TextChanged
        Dim x As Double
        _tbLengthOK = Double.TryParse(tbLength.Text, x)
        If _tbLengthOK AndAlso x < 0.0 Then
            _tbLengthOK = False
        End If
        Refresh()
        AllowApplyIfAllGood()
    End Sub
    Private Sub tbRotation_TextChanged(sender As Object, e As EventArgs) Handles tbRotation.TextChanged
        Dim x As Double
        _tbRotationOK = Double.TryParse(tbRotation.Text, x)
        Refresh()
        AllowApplyIfAllGood()
    End Sub
    ''' <summary>
    ''' Any text counts as a valid name, an empty one included; this handler only flips a flag that
    ''' starts False.
    ''' </summary>
    Private Sub tbName_TextChanged(sender As Object, e As EventArgs) Handles tbName.TextChanged
        _tbNameOK = True
        Refresh()
        AllowApplyIfAllGood()
    End Sub
    ''' <summary>
    ''' Cap radius or length boxes share the non-negative rule, and AllowApplyIfAllGood ignores them
    ''' while their cap is unchecked.
    ''' </summary>
    Private Sub tbTCRadiusY_TextChanged(sender As Object, e As EventArgs) Handles tbTCRadiusY.TextChanged
        Dim x As Double
        _tbTCRadiusYOK = Double.TryParse(tbTCRadiusY.Text, x)
        If _tbTCRadiusYOK AndAlso x < 0.0 Then
            _tbTCRadiusYOK = False
        End If
        Refresh()
        AllowApplyIfAllGood()
    End Sub
    Private Sub tbBCRadiusY_TextChanged(sender As Object, e As EventArgs) Handles tbBCRadiusY.TextChanged
        Dim x As Double
        _tbBCRadiusYOK = Double.TryParse(tbBCRadiusY.Text, x)
        If _tbBCRadiusYOK AndAlso x < 0.0 Then
            _tbBCRadiusYOK = False
        End If
        Refresh()
        AllowApplyIfAllGood()
    End Sub
    ''' <summary>
    ''' A new modification type is applied at once when every field passes.
    ''' </summary>
    Private Sub cbElevationModificationType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbElevationModificationType.SelectedIndexChanged
        If _canApply Then
            ApplyFields()
        End If
    End Sub
    ''' <summary>
    ''' Body length and cap radii count only when their checkbox is checked, so an unchecked part
    ''' passes whatever its text is. Elevation, width, rotation and name always count.
    ''' </summary>
    Private Sub AllowApplyIfAllGood()
        Dim goodLength As Boolean = True
        Dim goodTC As Boolean = True
        Dim goodBC As Boolean = True
        If chbBody.Checked Then
            goodLength = _tbLengthOK
        End If
        If chbTopCap.Checked Then
            goodTC = _tbTCRadiusYOK
        End If
        If chbBotCap.Checked Then
            goodBC = _tbBCRadiusYOK
        End If
        _canApply = If(_tbElevationOK AndAlso _tbWidthOK AndAlso _tbRotationOK AndAlso _tbNameOK AndAlso goodLength AndAlso goodTC AndAlso goodBC, True, False)
        btnApply.Enabled = _canApply
    End Sub
    ''' <summary>
    ''' OK refuses to close while any field is invalid. Otherwise it writes the fields and closes,
    ''' and _clickedOK tells FormClosing not to treat the close as a cancel.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If Not _canApply Then
            MessageBox.Show("Please correct any fields marked invalid.", "Invalid Values", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If
        ApplyFields()
        _clickedOK = True
        Close()
    End Sub
    ''' <summary>
    ''' Writes the dialog's values out. Name, modification type and elevation value go straight to
    ''' the layer, while shape values reach _featureEditor.SetAll only when some compared value
    ''' differs from the layer. Every caller has checked _canApply, so each box parsed here has
    ''' passed TryParse.
    ''' </summary>
    Private Sub ApplyFields()
        If _initializing Then Return
        Dim changed As Boolean = False
        _layer.SetFeatureName(_fid, tbName.Text)
        Dim selectedModleId As ElevationModificationType = ElevationStringToModtype.GetModEnum(cbElevationModificationType.SelectedValue.ToString)
        ' Each value is compared with the layer before it is set, so the comparison still sees the
        ' stored value.
        If Not selectedModleId = _layer.GetElevationModificationType(_fid) Then
            changed = True
        End If
        _layer.SetElevationModificationType(_fid, selectedModleId)
        _featureEditor.CurrentElevationValue = selectedModleId

        Dim selectedElevationValue As Single = Single.Parse(tbElevation.Text)
        If Not selectedElevationValue = _layer.GetElevationModificationValue(_fid) Then
            changed = True
        End If
        _layer.SetElevationModificationValue(_fid, selectedElevationValue)
        _featureEditor.CurrentElevationValue = selectedElevationValue

        ' A part that is not checked keeps 0 here, so unchecking a part whose stored value was
        ' nonzero counts as a change.
        Dim bodyHeight As Double = 0.0
        Dim topCapRadiusY As Double = 0.0
        Dim bottomCapRadiusY As Double = 0.0
        If chbBody.Checked Then
            bodyHeight = Double.Parse(tbLength.Text)
        End If
        If Not bodyHeight = _layer.GetBodyHeight(_fid) Then
            changed = True
        End If
        ' The cap type stays the layer's unless the box was checked for a missing cap or the
        ' stored type's Name differs from the combo text; in those cases it comes from the combo
        ' index. An unchecked cap still passes the layer's type to SetAll, with radius 0.
        Dim topCap As Type = _layer.GetTopCapType(_fid)
        If (topCap Is Nothing AndAlso chbTopCap.Checked) OrElse (Not topCap Is Nothing AndAlso Not topCap.Name.ToString = cbTopCap.SelectedValue.ToString) Then
            topCap = Pier.IntToCapType(cbTopCap.SelectedIndex)
            changed = True
        End If
        If chbTopCap.Checked Then
            topCapRadiusY = Double.Parse(tbTCRadiusY.Text)
            'We need to divide topCapRadiusY by 2 because we are using the ellipse function radiusY which is ellipses radius/2
            If Not topCap Is Nothing AndAlso topCap.IsAssignableFrom(GetType(Triangle)) Then
                topCapRadiusY = topCapRadiusY / 2D
            End If
        End If
        If Not topCapRadiusY = _layer.GetTopCapRadiusY(_fid) Then
            changed = True
        End If
        ' Same selection of the bottom cap type as for the top cap above.
        Dim botCap As Type = _layer.GetBotCapType(_fid)
        If (botCap Is Nothing AndAlso chbBotCap.Checked) OrElse (Not botCap Is Nothing AndAlso Not botCap.Name.ToString = cbBotCap.SelectedValue.ToString) Then
            botCap = Pier.IntToCapType(cbBotCap.SelectedIndex)
            changed = True
        End If
        If chbBotCap.Checked Then
            bottomCapRadiusY = Double.Parse(tbBCRadiusY.Text)
            'We need to divide bottomCapRadiusY by 2 because we are using the ellipse function radiusY which is ellipses radius/2
            If Not botCap Is Nothing AndAlso botCap.IsAssignableFrom(GetType(Triangle)) Then
                bottomCapRadiusY = bottomCapRadiusY / 2D
            End If
        End If
        If Not bottomCapRadiusY = _layer.GetBottomCapRadiusY(_fid) Then
            changed = True
        End If
        Dim width As Double = Double.Parse(tbWidth.Text)
        If Not width = _layer.GetWidth(_fid) Then
            changed = True
        End If
        Dim angleRotation As Double = Double.Parse(tbRotation.Text)
        If Not angleRotation = _layer.GetAngleRotation(_fid) Then
            changed = True
        End If
        ' Overlay values are pushed whether or not anything changed, so the editor overlay follows
        ' the dialog on every apply.
        If _affectEditorOverlay Then
            _featureEditor.OverlayWidth = width
        End If
        If _affectEditorOverlay Then
            _featureEditor.OverlayBodyHeight = bodyHeight
        End If
        If _affectEditorOverlay Then
            _featureEditor.OverlayTopCapRadiusY = topCapRadiusY
        End If
        If _affectEditorOverlay Then
            _featureEditor.OverlayBottomCapRadiusY = bottomCapRadiusY
        End If
        If _affectEditorOverlay Then
            _featureEditor.OverlayAngleRotation = angleRotation
        End If
        If _affectEditorOverlay Then
            _featureEditor.OverlayTopCapType = topCap
        End If
        If _affectEditorOverlay Then
            _featureEditor.OverlayBotCapType = botCap
        End If
        If _affectEditorOverlay Then
            _featureEditor.OverlayShowBody = chbBody.Checked
        End If
        If _affectEditorOverlay Then
            _featureEditor.OverlayShowTopCap = chbTopCap.Checked
        End If
        If _affectEditorOverlay Then
            _featureEditor.OverlayShowBottomCap = chbBotCap.Checked
        End If

        ' SetAll receives every shape value at once. It is skipped only when no compared value
        ' differs, including the modification type and elevation.
        If changed Then
            _featureEditor.SetAll(_fid, width, bodyHeight, topCapRadiusY, topCap, bottomCapRadiusY, botCap, angleRotation)
        End If
    End Sub

    ''' <summary>
    ''' For a new feature, cancelling removes the layer's last feature (index FeatureCount - 1);
    ''' values already applied to an existing feature stay as they are.
    ''' </summary>
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        If _isNew Then
            _layer.DeleteFeature(_layer.FeatureCount - 1)
        End If
        _clickedCancel = True
        Close()
    End Sub

    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing

        If Not _clickedCancel AndAlso Not _clickedOK Then
            ' the user closed this window via the [X] button
            'modified to cancel interaction, because it is too easy to click 'X' since the cancel and OK buttons are not pinned to the bottom.
            BtnCancel_Click(Nothing, Nothing)
        End If
        ' Both flags are cleared so that a later close of this instance is judged afresh.
        _clickedOK = False
        _clickedCancel = False
    End Sub

    ''' <summary>
    ''' Apply writes the fields but leaves the dialog open.
    ''' </summary>
    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        If _canApply Then
            ApplyFields()
        End If
    End Sub

    ''' <summary>
    ''' F5 applies the fields from the form, from any listed text box or from the modification
    ''' combo, but only while every field passes.
    ''' </summary>
    Private Sub PierEditor_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, tbElevation.KeyDown, tbWidth.KeyDown, tbLength.KeyDown, tbRotation.KeyDown, tbName.KeyDown, tbBCRadiusY.KeyDown, tbTCRadiusY.KeyDown, cbElevationModificationType.KeyDown
        If e.KeyCode = Keys.F5 Then
            If _canApply Then
                ApplyFields()
            End If
        End If
    End Sub


    ''' <summary>
    ''' "Round" labels the box as a radius and "Sharp" labels it as a length; any other value leaves
    ''' the label unchanged. A new cap type is then applied if every field passes.
    ''' </summary>
    Private Sub cbBotCap_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbBotCap.SelectedIndexChanged
        If cbBotCap.SelectedValue.ToString() = "Round" Then
            lblBCRadiusY.Text = "Radius " + SharedData.ShortLengthUnits.InParentheses + ":"
        ElseIf cbBotCap.SelectedValue.ToString() = "Sharp" Then
            lblBCRadiusY.Text = "Length " + SharedData.ShortLengthUnits.InParentheses + ":"
        End If
        If _canApply Then
            ApplyFields()
        End If
    End Sub
    ''' <summary>
    ''' Same label switch and apply for the top cap.
    ''' </summary>
    Private Sub cbTopCap_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbTopCap.SelectedIndexChanged
        If cbTopCap.SelectedValue.ToString() = "Round" Then
            lblTCRadiusY.Text = "Radius " + SharedData.ShortLengthUnits.InParentheses + ":"
        ElseIf cbTopCap.SelectedValue.ToString() = "Sharp" Then
            lblTCRadiusY.Text = "Length " + SharedData.ShortLengthUnits.InParentheses + ":"
        End If
        If _canApply Then
            ApplyFields()
        End If
    End Sub

    ''' <summary>
    ''' Only visible, enabled shape boxes get a red border, so parts that are not checked never show
    ''' as invalid.
    ''' </summary>
    Private Sub groupBox_Paint(sender As Object, e As PaintEventArgs) Handles gbPierShape.Paint
        If tbLength.Visible AndAlso tbLength.Enabled Then
            Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbLengthOK, tbLength)
        End If
        If tbTCRadiusY.Visible AndAlso tbTCRadiusY.Enabled Then
            Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbTCRadiusYOK, tbTCRadiusY)
        End If
        If tbBCRadiusY.Visible AndAlso tbBCRadiusY.Enabled Then
            Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbBCRadiusYOK, tbBCRadiusY)
        End If
    End Sub
End Class
