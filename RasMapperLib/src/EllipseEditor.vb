' Edits one feature of an ellipse elevation modification layer: its name, elevation modification
' type and value, and its circle or ellipse geometry. The constructor fills the boxes from the
' layer. Each TextChanged handler sets a validity flag, and AllowApplyIfAllGood combines those
' flags into _canApply. Every write path (Apply, OK, F5, combo change, shape switch) goes through
' ApplyFields, and only when _canApply holds. Cancel, or closing without OK, deletes the layer's
' last feature when the form was opened for a new one.
Imports RasMapperLib.EditLayers
Imports RasMapperLib.Utilities
Imports Utility.Extensions

Public Class EllipseEditor
    Private _layer As EllipseElevationModificationLayer
    Private _featureEditor As EllipseElevationFeatureEditor
    Private _fid As Integer
    Private _affectEditorOverlay As Boolean
    Private _isNew As Boolean

    ''' <summary>
    ''' These flags let FormClosing tell whether OK or Cancel started the close, so that any other
    ''' close is routed through the Cancel logic.
    ''' </summary>
    Private _clickedOK As Boolean = False
    Private _clickedCancel As Boolean = False

    ''' <summary>
    ''' Each flag becomes True only after its box's TextChanged handler parses the text. The name
    ''' flag starts True because any name, including an empty one, is accepted.
    ''' </summary>
    Private _tbElevationOK As Boolean = False
    Private _tbRadiusOK As Boolean = False
    Private _tbRadiusYOK As Boolean = False
    Private _tbRotationOK As Boolean = False
    Private _tbNameOK As Boolean = True
    ''' <summary>
    ''' Cached result of AllowApplyIfAllGood. It gates every call to ApplyFields and mirrors
    ''' btnApply.Enabled.
    ''' </summary>
    Private _canApply As Boolean = False

    Public Sub New(featureEditor As EllipseElevationFeatureEditor,
                   layer As EllipseElevationModificationLayer,
                   fid As Integer,
                   affectEditorOverlay As Boolean,
                   Optional isNew As Boolean = False)
        ' This call is required by the designer.
        InitializeComponent()

        lblElevation.Text = "Elevation " & SharedData.ShortLengthUnits.InParentheses() & ":"
        lblRadius.Text = "Radius " & SharedData.ShortLengthUnits.InParentheses() & ":"
        lblRadiusY.Text = "RadiusY " & SharedData.ShortLengthUnits.InParentheses() & ":"
        cbElevationModificationType.DataSource = ElevationStringToModtype.GetDescriptions()

        _fid = fid
        _affectEditorOverlay = affectEditorOverlay
        _isNew = isNew

        _layer = layer
        _featureEditor = featureEditor
        ' An existing feature, or a new one on a layer that already holds more than one feature,
        ' shows its own values. A new feature on a layer with at most one feature takes its
        ' starting values from index 0. Assigning Text here runs the TextChanged handlers, which
        ' set the validity flags.
        If layer.FeatureCount > 1 OrElse Not isNew Then
            tbName.Text = layer.GetFeatureName(fid)
            cbElevationModificationType.SelectedItem = ElevationStringToModtype.GetDescription(layer.GetElevationModificationType(fid))
            tbElevation.Text = layer.GetElevationModificationValue(fid).ToString()
            tbRadius.Text = layer.GetRadiusX(fid).ToString()
            tbRadiusY.Text = layer.GetRadiusY(fid).ToString()
            tbRotation.Text = layer.GetAngleRotation(fid).ToString()

            ' Equal radii with zero rotation show as a circle. For example, 10/10/0 is a circle
            ' and 10/10/15 is an ellipse. Checking a radio here runs its CheckedChanged handler,
            ' which calls ApplyFields if every box has already parsed.
            If layer.GetRadiusX(fid) = layer.GetRadiusY(fid) AndAlso layer.GetAngleRotation(fid) = 0 Then
                rbCircle.Checked = True
            Else
                rbEllipse.Checked = True
            End If
        Else
            tbElevation.Text = layer.GetElevationModificationValue(0).ToString()
            cbElevationModificationType.SelectedItem = ElevationStringToModtype.GetDescription(layer.GetElevationModificationType(0))
            tbRadius.Text = layer.GetRadiusX(0).ToString()
            tbRadiusY.Text = layer.GetRadiusY(0).ToString()
            tbRotation.Text = layer.GetAngleRotation(0).ToString()

            If layer.GetRadiusX(0) = layer.GetRadiusY(0) AndAlso layer.GetAngleRotation(0) = 0 Then
                rbCircle.Checked = True
            Else
                rbEllipse.Checked = True
            End If
        End If
        ' A new feature's name always comes from the type name plus the current feature count,
        ' overriding the name set above. For example, a count of 3 gives "<type name> 3".
        If _isNew Then tbName.Text = layer.SimpleFeatureTypeName & " " & layer.FeatureCount().ToString()
    End Sub

    ''' <summary>
    ''' This runs whenever Checked changes, in either direction. circleSelected is passed as
    ''' forceRedraw, so only the run that checks the circle forces SetAll.
    ''' </summary>
    Private Sub rbCircle_CheckedChanged(sender As Object, e As EventArgs) Handles rbCircle.CheckedChanged
        lblRadiusY.Visible = False
        tbRadiusY.Visible = False

        lblRotation.Visible = False
        tbRotation.Visible = False

        lblRadius.Text = "Radius:"

        ' The repaint lets the Paint handler drop red borders from boxes that are now hidden.
        Me.Refresh()
        ' Validity is recomputed because circle mode ignores the RadiusY and rotation flags.
        AllowApplyIfAllGood()
        Dim circleSelected = rbCircle.Checked
        If _canApply Then ApplyFields(circleSelected)
    End Sub

    Private Sub rbEllipse_CheckedChanged(sender As Object, e As EventArgs) Handles rbEllipse.CheckedChanged
        lblRadiusY.Visible = True
        tbRadiusY.Visible = True

        lblRotation.Visible = True
        tbRotation.Visible = True

        lblRadius.Text = "Minor Radius (X) " & SharedData.ShortLengthUnits.InParentheses() & ":"
        lblRadiusY.Text = "Major Radius (Y) " & SharedData.ShortLengthUnits.InParentheses() & ":"

        Me.Refresh()
        AllowApplyIfAllGood()
        Dim ellipseSelected = rbEllipse.Checked
        ' Passing ellipseSelected forces a redraw when switching to an ellipse whose stored
        ' geometry already matches the boxes.
        If _canApply Then ApplyFields(ellipseSelected)
    End Sub

    Private Sub EllipseEditor_Load(sender As Object, e As EventArgs) Handles Me.Load
        CenterToParent()
    End Sub

    Private Sub EllipseEditor_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint
        ' Red borders mark invalid boxes. Hidden boxes are skipped, so circle mode shows no error
        ' for the unused Y radius or rotation.
        Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbElevationOK, tbElevation)
        Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbRadiusOK, tbRadius)
        Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbNameOK, tbName)
        If tbRadiusY.Visible Then Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbRadiusYOK, tbRadiusY)
        If tbRotation.Visible Then Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbRotationOK, tbRotation)
    End Sub

    Private Sub tbElevation_TextChanged(sender As Object, e As EventArgs) Handles tbElevation.TextChanged
        Dim value As Double
        _tbElevationOK = Double.TryParse(tbElevation.Text, value)
        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    Private Sub tbRadius_TextChanged(sender As Object, e As EventArgs) Handles tbRadius.TextChanged
        Dim value As Double
        _tbRadiusOK = Double.TryParse(tbRadius.Text, value)
        ' A negative radius parses but is rejected, so "-5" is invalid. Zero is accepted.
        If _tbRadiusOK AndAlso value < 0 Then _tbRadiusOK = False
        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    Private Sub tbRadiusY_TextChanged(sender As Object, e As EventArgs) Handles tbRadiusY.TextChanged
        Dim value As Double
        _tbRadiusYOK = Double.TryParse(tbRadiusY.Text, value)
        If _tbRadiusYOK AndAlso value < 0 Then _tbRadiusYOK = False
        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    Private Sub tbRotation_TextChanged(sender As Object, e As EventArgs) Handles tbRotation.TextChanged
        Dim value As Double
        ' Any parseable rotation is accepted, including negative values.
        _tbRotationOK = Double.TryParse(tbRotation.Text, value)
        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    Private Sub tbName_TextChanged(sender As Object, e As EventArgs) Handles tbName.TextChanged
        _tbNameOK = True
        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    Private Sub AllowApplyIfAllGood()
        If rbCircle.Checked Then
            ' In circle mode a bad RadiusY or rotation text does not block applying. ApplyFields
            ' replaces those values in circle mode anyway.
            _canApply = _tbElevationOK AndAlso _tbRadiusOK AndAlso _tbNameOK
        Else
            _canApply = _tbElevationOK AndAlso _tbRadiusOK AndAlso _tbRadiusYOK AndAlso _tbRotationOK AndAlso _tbNameOK
        End If
        btnApply.Enabled = _canApply
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' OK stays enabled while Apply is disabled, so invalid input is reported here instead of
        ' being written.
        If Not _canApply Then
            MessageBox.Show("Please correct any fields marked invalid.", "Invalid Values", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        Else
            ApplyFields()
            _clickedOK = True
            Close()
        End If
    End Sub

    Private Sub ApplyFields(Optional forceRedraw As Boolean = False)
        Dim changed As Boolean = False

        _layer.SetFeatureName(_fid, tbName.Text)

        ' The combo's DataSource is the description list, so the selected description is mapped
        ' back to the enum value.
        Dim elevationModificationType As ElevationModificationType = ElevationStringToModtype.GetModEnum(cbElevationModificationType.SelectedValue.ToString())
        ' The changed flag decides below whether SetAll runs. The type, the value, both radii and
        ' the rotation all count toward it.
        If elevationModificationType <> _layer.GetElevationModificationType(_fid) Then changed = True
        _layer.SetElevationModificationType(_fid, elevationModificationType)
        ' The feature editor's current mode and value are updated on every apply, whether or not
        ' anything changed.
        _featureEditor.CurrentElevationMode = elevationModificationType

        Dim ModificationValue As Single = Single.Parse(tbElevation.Text)
        If ModificationValue <> _layer.GetElevationModificationValue(_fid) Then changed = True
        _layer.SetElevationModificationValue(_fid, ModificationValue)
        _featureEditor.CurrentElevationValue = ModificationValue

        ' The shown code writes geometry to the layer only through SetAll. A radius edit that
        ' leaves changed False and is not forced is therefore not stored.
        Dim radii As Double = Double.Parse(tbRadius.Text)
        If radii <> _layer.GetRadiusX(_fid) Then changed = True
        If _affectEditorOverlay Then _featureEditor.OverlayRadiusX = radii

        Dim radiiY As Double
        ' In ellipse mode an unparseable Y radius also falls back to the X radius. For example, X
        ' 25 with Y "abc" gives 25/25.
        If rbCircle.Checked OrElse Not Double.TryParse(tbRadiusY.Text, radiiY) Then radiiY = radii
        If radiiY <> _layer.GetRadiusY(_fid) Then changed = True

        Dim rotation As Double
        If rbCircle.Checked OrElse Not Double.TryParse(tbRotation.Text, rotation) Then rotation = 0
        If rotation <> _layer.GetAngleRotation(_fid) Then changed = True

        ' A circle always stores the X radius for both axes and a rotation of 0, whatever the
        ' hidden boxes hold: radiiY and rotation were already set to those values above.
        If changed OrElse forceRedraw Then
            _featureEditor.SetAll(_fid, radii, radiiY, rotation)
        End If
        ' Overlay values change only when the form was opened with affectEditorOverlay set. This
        ' happens even when SetAll was skipped.
        If _affectEditorOverlay Then _featureEditor.OverlayRadiusY = radiiY
        If _affectEditorOverlay Then _featureEditor.OverlayAngleRotation = rotation

    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' The new feature is taken to be the layer's last one. Writes made earlier by Apply on an
        ' existing feature are not undone by Cancel.
        If _isNew Then _layer.DeleteFeature(_layer.FeatureCount - 1)
        _clickedCancel = True
        Close()

    End Sub

    ''' <summary>
    ''' Closing from the title bar or by any other path runs the Cancel logic, so an abandoned new
    ''' feature is removed. Both flags are reset afterward so the next close starts clear.
    ''' </summary>
    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not _clickedCancel AndAlso Not _clickedOK Then
            BtnCancel_Click(Nothing, Nothing)
        End If
        _clickedOK = False
        _clickedCancel = False
    End Sub

    ''' <summary>
    ''' F5 acts as Apply from any control on the form, and also from the form itself.
    ''' </summary>
    Private Sub EllipseEditor_KeyDown(sender As Object, e As KeyEventArgs) Handles rbCircle.KeyDown, rbEllipse.KeyDown, tbElevation.KeyDown, tbRadius.KeyDown, tbRadiusY.KeyDown, tbRotation.KeyDown, tbName.KeyDown, cbElevationModificationType.KeyDown, Me.KeyDown
        If e.KeyCode = Keys.F5 AndAlso _canApply Then ApplyFields()
    End Sub

    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        If _canApply Then
            ApplyFields()
        End If
    End Sub

    Private Sub cbElevationModificationType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbElevationModificationType.SelectedIndexChanged
        ' A type change applies immediately when all fields are valid. A selection made while the
        ' boxes are still invalid writes nothing.
        If _canApply Then ApplyFields()
    End Sub

End Class
