' A Windows Forms dialog that edits one triangle feature of a TriangleElevationModificationLayer:
' its name, elevation modification type and value, width, height and rotation. The constructor
' loads the boxes from the layer. Each TextChanged handler revalidates its box, repaints the red
' borders and recomputes _canApply. ApplyFields writes the values back to the layer and the
' feature editor; OK, Apply, F5 and a type change reach it only while _canApply is true. Any close
' other than OK goes through the cancel path, which removes the layer's last feature when the
' dialog was opened for a new one.
Imports RasMapperLib.EditLayers
Imports RasMapperLib.Utilities
Imports Utility.Extensions

Public Class TriangleEditor
    Dim _layer As TriangleElevationModificationLayer
    Dim _featureEditor As TriangleElevationFeatureEditor
    Dim _fid As Integer
    Dim _affectEditorOverlay As Boolean
    Dim _isNew As Boolean
    ''' <summary>
    ''' These validity flags start False and only the TextChanged handlers set them, so Apply stays
    ''' disabled until every box has raised that event with acceptable text.
    ''' </summary>
    Dim _tbElevationOK As Boolean = False
    Dim _tbWidthOK As Boolean = False
    Dim _tbHeightOK As Boolean = False
    Dim _tbRotationOK As Boolean = False
    Dim _tbNameOK As Boolean = False
    Dim _canApply As Boolean = False
    ''' <summary>
    ''' These two flags let FormClosing tell an OK or Cancel close apart from any other close, such
    ''' as the title bar.
    ''' </summary>
    Dim _clickedOK As Boolean = False
    Dim _clickedCancel As Boolean = False

    Public Sub New(featureEditor As TriangleElevationFeatureEditor, layer As TriangleElevationModificationLayer, fid As Integer, affectEditorOverlay As Boolean, Optional isNew As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()

        lblElevation.Text = "Elevation " + SharedData.ShortLengthUnits.InParentheses + ":"
        lblWidth.Text = "Width (X) " + SharedData.ShortLengthUnits.InParentheses + ":"
        lblLength.Text = "Height (Y) " + SharedData.ShortLengthUnits.InParentheses + ":"

        ' While the constructor runs, _canApply is still False, so selection changes raised here
        ' do not apply anything.
        cbElevationModificationType.DataSource = ElevationStringToModtype.GetDescriptions()

        _fid = fid
        _affectEditorOverlay = affectEditorOverlay
        _isNew = isNew
        _layer = layer
        _featureEditor = featureEditor

        ' The fid values are loaded when the layer holds more than one feature or the feature
        ' already exists. A new feature that is the layer's only one is loaded from index 0
        ' instead, and its name comes from the line below.
        If layer.FeatureCount > 1 OrElse Not isNew Then
            tbName.Text = layer.GetFeatureName(fid)
            cbElevationModificationType.SelectedItem = ElevationStringToModtype.GetDescription(layer.GetElevationModificationType(fid))
            tbElevation.Text = layer.GetElevationModificationValue(fid).ToString
            tbWidth.Text = layer.GetWidth(fid).ToString
            tbHeight.Text = layer.GetHeight(fid).ToString
            tbRotation.Text = layer.GetAngleRotation(fid).ToString
        Else
            tbElevation.Text = layer.GetElevationModificationValue(0).ToString
            cbElevationModificationType.SelectedItem = ElevationStringToModtype.GetDescription(layer.GetElevationModificationType(0))
            tbWidth.Text = layer.GetWidth(0).ToString
            tbHeight.Text = layer.GetHeight(0).ToString
            tbRotation.Text = layer.GetAngleRotation(0).ToString
        End If

        ' New features get the type name plus the feature count, so a layer with 3 features gives
        ' a name ending in " 3".
        If _isNew Then tbName.Text = layer.SimpleFeatureTypeName + " " + layer.FeatureCount.ToString

    End Sub

    Private Sub TriangleEditor_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Me.CenterToParent()
    End Sub

    Private Sub TriangleEditor_Paint(sender As System.Object, e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbElevationOK, tbElevation)
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbWidthOK, tbWidth)
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbNameOK, tbName)
        ' Height and rotation borders are drawn only while those boxes are visible.
        If tbHeight.Visible Then Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbHeightOK, tbHeight)
        If tbRotation.Visible Then Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbRotationOK, tbRotation)
    End Sub

    Private Sub tbElevation_TextChanged(sender As Object, e As EventArgs) Handles tbElevation.TextChanged
        Dim elev As Double
        _tbElevationOK = Double.TryParse(tbElevation.Text, elev)
        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    Private Sub tbWidth_TextChanged(sender As Object, e As EventArgs) Handles tbWidth.TextChanged
        Dim width As Double
        _tbWidthOK = Double.TryParse(tbWidth.Text, width)
        ' A negative width such as "-2" parses but is still marked invalid, while zero is
        ' accepted.
        If _tbWidthOK AndAlso width < 0 Then _tbWidthOK = False
        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    Private Sub tbHeight_TextChanged(sender As Object, e As EventArgs) Handles tbHeight.TextChanged
        Dim height As Double
        _tbHeightOK = Double.TryParse(tbHeight.Text, height)
        If _tbHeightOK AndAlso height < 0 Then _tbHeightOK = False
        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    Private Sub tbRotation_TextChanged(sender As Object, e As EventArgs) Handles tbRotation.TextChanged
        Dim angle As Double
        _tbRotationOK = Double.TryParse(tbRotation.Text, angle)
        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    Private Sub tbName_TextChanged(sender As Object, e As EventArgs) Handles tbName.TextChanged
        ' Any name text, including empty, counts as valid.
        _tbNameOK = True
        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    Private Sub AllowApplyIfAllGood()
        ' All five flags must hold, including height and rotation even when those boxes are
        ' hidden.
        _canApply = (_tbElevationOK AndAlso _tbWidthOK AndAlso _tbHeightOK AndAlso _tbRotationOK AndAlso _tbNameOK)
        btnApply.Enabled = _canApply
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' The OK button is never disabled, so invalid input is refused here with a message
        ' instead.
        If Not _canApply Then
            MessageBox.Show("Please correct any fields marked invalid.", "Invalid Values", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        Me.ApplyFields()
        _clickedOK = True
        Me.Close()
    End Sub

    Private Sub ApplyFields()
        ' The name, type and value are always written. dirty only decides whether width, height
        ' and rotation go through SetAll, and a changed type or value also triggers it.
        Dim dirty As Boolean = False

        _layer.SetFeatureName(_fid, Me.tbName.Text)

        ' Each caller checks _canApply first, so the parses below run on text that already passed
        ' TryParse.
        Dim eMod = ElevationStringToModtype.GetModEnum(Me.cbElevationModificationType.SelectedValue.ToString)
        If eMod <> _layer.GetElevationModificationType(_fid) Then dirty = True
        _layer.SetElevationModificationType(_fid, eMod)
        _featureEditor.CurrentElevationMode = eMod

        ' The elevation is stored as Single and compared with the layer's stored value after that
        ' conversion.
        Dim eVal = Single.Parse(Me.tbElevation.Text)
        If eVal <> _layer.GetElevationModificationValue(_fid) Then dirty = True
        _layer.SetElevationModificationValue(_fid, eVal)
        _featureEditor.CurrentElevationValue = eVal

        Dim width As Double = Double.Parse(Me.tbWidth.Text)
        If width <> _layer.GetWidth(_fid) Then dirty = True
        Dim height As Double = Double.Parse(Me.tbHeight.Text)
        If height <> _layer.GetHeight(_fid) Then dirty = True
        Dim rotation As Double = Double.Parse(Me.tbRotation.Text)
        If rotation <> _layer.GetAngleRotation(_fid) Then dirty = True
        ' The overlay width is set before SetAll, while the overlay height and rotation are set
        ' after it.
        If _affectEditorOverlay Then _featureEditor.OverlayWidth = width
        If dirty Then _featureEditor.SetAll(_fid, width, height, rotation)
        If _affectEditorOverlay Then _featureEditor.OverlayHeight = height

        If _affectEditorOverlay Then _featureEditor.OverlayAngleRotation = rotation

    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' For a new feature, the feature at index FeatureCount - 1 is deleted, not _fid.
        If _isNew Then _layer.DeleteFeature(_layer.FeatureCount - 1)
        _clickedCancel = True
        Me.Close()
    End Sub

    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If Not _clickedCancel AndAlso Not _clickedOK Then
            ' Routing through the cancel handler means a new feature is also removed when the
            ' dialog is closed from the title bar.
            Me.BtnCancel_Click(Nothing, Nothing)
        End If
        ' The flags are cleared so a later close of the same instance is judged afresh.
        _clickedOK = False
        _clickedCancel = False
    End Sub

    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        If _canApply Then Me.ApplyFields()
    End Sub

    ''' <summary>
    ''' F5 applies from any of the listed boxes or from the form itself.
    ''' </summary>
    Private Sub TriangleEditor_KeyDown(sender As Object, e As KeyEventArgs) Handles tbHeight.KeyDown, tbWidth.KeyDown, tbElevation.KeyDown, tbRotation.KeyDown, tbName.KeyDown, cbElevationModificationType.KeyDown, Me.KeyDown
        If e.KeyCode = Keys.F5 Then
            If _canApply Then
                Me.ApplyFields()
            End If
        End If
    End Sub

    Private Sub cbElevationModificationType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbElevationModificationType.SelectedIndexChanged
        ' Changing the type applies at once, but only while every field is valid.
        If _canApply Then
            Me.ApplyFields()
        End If
    End Sub
End Class
