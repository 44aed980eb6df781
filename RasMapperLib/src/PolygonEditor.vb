' A modal form for editing one polygon's elevation-modification settings on a
' PolygonElevationModificationLayer: its name, modification type, elevation value, elevation point
' tolerance, and elevation source. The constructor fills the controls from the layer. Text-change
' handlers track whether each text box parses and enable Apply only when all are valid.
' ApplyFields writes the values to both the layer and the feature editor. Closing without OK is
' treated as Cancel, which removes a newly added feature.
Imports RasMapperLib.EditLayers
Imports Utility.Extensions

Public Class PolygonEditor
    ''' <summary>
    ''' The layer that holds the feature and is both read from and written to; _fid is that
    ''' feature's index in it.
    ''' </summary>
    Private _layer As PolygonElevationModificationLayer
    Private _featureEditor As PolygonElevationFeatureEditor
    Private _fid As Integer
    Private _isNew As Boolean
    Public ReadOnly Property Success As Boolean = False
    ''' <summary>
    ''' Validity flags for each text box, read by AllowApplyIfAllGood and by the Paint handler. The
    ''' name is always valid, so its flag starts True.
    ''' </summary>
    Private _tbElevationOK As Boolean = False
    Private _tbElevPtTolOK As Boolean = False
    Private _tbNameOK As Boolean = True
    Private _canApply As Boolean = False
    ''' <summary>
    ''' Records how the form is being closed, so that Me_FormClosing can tell a window close apart
    ''' from an OK or Cancel click.
    ''' </summary>
    Private _clickedOK As Boolean = False
    Private _clickedCancel As Boolean = False

    Sub New(featureEditor As PolygonElevationFeatureEditor, layer As PolygonElevationModificationLayer, fid As Integer, Optional isNew As Boolean = False)
        InitializeComponent()
        lblLengthUnits.Text = SharedData.ShortLengthUnits & "*"
        lblSnapTol.Text = "Snapping Tolerance " & SharedData.ShortLengthUnits.InParentheses & ":"

        Me.cbElevationModificationType.DataSource = ElevationStringToModtype.GetDescriptions
        _fid = fid
        _isNew = isNew
        _layer = layer
        _featureEditor = featureEditor
        ' Values are read from feature fid unless this is a new feature on a layer with at most
        ' one feature. In that case they come from feature 0, which is then the new feature
        ' itself.
        If layer.FeatureCount > 1 OrElse Not isNew Then
            Me.tbName.Text = layer.GetFeatureName(fid)
            Me.cbElevationModificationType.SelectedItem = ElevationStringToModtype.GetDescription(layer.GetElevationModificationType(fid))
            Me.tbElevation.Text = layer.GetElevationModificationValue(fid).ToString
            Me.tbElevPtTol.Text = layer.GetElevPtTolerance(fid).ToString
            Me.rbConstElev.Checked = Not layer.GetUseShapeFileZ(fid) AndAlso Not layer.GetGenerateBoundaryElevs(fid)
            Me.rbTerrainOrCtrlPts.Checked = layer.GetGenerateBoundaryElevs(fid)
            Me.rbUseShapeZ.Checked = layer.GetUseShapeFileZ(fid)
            Me.rbUseShapeZ.Enabled = layer.Polygon(fid).HasZ
            Me.tbElevation.Enabled = Me.rbConstElev.Checked
        Else
            Me.tbName.Text = layer.GetFeatureName(0)
            Me.tbElevation.Text = layer.GetElevationModificationValue(0).ToString
            Me.cbElevationModificationType.SelectedItem = ElevationStringToModtype.GetDescription(layer.GetElevationModificationType(0))
            Me.tbElevPtTol.Text = layer.GetElevPtTolerance(0).ToString
            Me.rbConstElev.Checked = Not layer.GetUseShapeFileZ(0) AndAlso Not layer.GetGenerateBoundaryElevs(0)
            Me.rbTerrainOrCtrlPts.Checked = layer.GetGenerateBoundaryElevs(0)
            Me.rbUseShapeZ.Enabled = layer.Polygon(0).HasZ
            ' Only in this branch does a polygon with Z values default to using them. Note that
            ' rbConstElev may already have been checked above.
            If layer.Polygon(0).HasZ Then
                Me.rbUseShapeZ.Checked = True
            End If
            Me.tbElevation.Enabled = Me.rbConstElev.Checked
        End If

        ' New features get a generated name such as "<type name> 3" when the layer holds three
        ' features, replacing whatever name was loaded.
        If _isNew Then
            tbName.Text = layer.SimpleFeatureTypeName & " " & layer.FeatureCount.ToString
        End If
    End Sub

    Private Sub PolygonEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.CenterToParent()
    End Sub

    Private Sub PolygonEditor_Paint(sender As Object, e As PaintEventArgs) Handles MyBase.Paint
        ' Any field whose flag is False gets a red border. The TextChanged handlers call Refresh
        ' so this redraws as the user types.
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbElevationOK, tbElevation)
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbElevPtTolOK, tbElevPtTol)
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbNameOK, tbName)
    End Sub

    Private Sub tbElevation_TextChanged(sender As Object, e As EventArgs) Handles tbElevation.TextChanged
        Dim d As Double
        ' Only checks that the text parses as a Double. ApplyFields later reparses it as a Single.
        _tbElevationOK = Double.TryParse(tbElevation.Text, d)
        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub
    Private Sub tbName_TextChanged(sender As Object, e As EventArgs) Handles tbName.TextChanged
        _tbNameOK = True
        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub
    Private Sub AllowApplyIfAllGood()
        ' _canApply is the single gate read by OK, Apply, F5 and the type combo box.
        If _tbElevationOK AndAlso _tbElevPtTolOK AndAlso _tbNameOK Then
            _canApply = True
            btnApply.Enabled = True
        Else
            _canApply = False
            btnApply.Enabled = False
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If Not _canApply Then
            MessageBox.Show("Please correct any fields marked invalid.", "Invalid Values", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ApplyFields()
        _clickedOK = True
        ' Success is set only on this path. Cancel and window closes leave it False.
        _Success = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Pushes every field to both the layer and the feature editor. The editor receives the values
    ''' even when nothing changed.
    ''' </summary>
    Private Sub ApplyFields()
        ' Tracks whether any elevation-related value differs from what the layer held. A change to
        ' the name alone leaves this False and does not force a layer change.
        Dim isChange As Boolean = False
        _layer.SetFeatureName(_fid, tbName.Text)
        Dim newType = ElevationStringToModtype.GetModEnum(cbElevationModificationType.SelectedValue.ToString)
        ' The comparison must run before the Set call. Otherwise the layer already holds the new
        ' value and no change is detected.
        If Not newType = _layer.GetElevationModificationType(_fid) Then isChange = True
        _layer.SetElevationModificationType(_fid, newType)
        _featureEditor.CurrentElevationMode = newType

        Dim newElev As Single = Single.Parse(tbElevation.Text)
        If Not newElev = _layer.GetElevationModificationValue(_fid) Then isChange = True
        _layer.SetElevationModificationValue(_fid, newElev)
        _featureEditor.CurrentElevationValue = newElev

        Dim newUseShapeZ As Boolean = rbUseShapeZ.Checked
        If Not newUseShapeZ = _layer.GetUseShapeFileZ(_fid) Then isChange = True
        _layer.SetUseShapeFileZ(_fid, newUseShapeZ)
        _featureEditor.UseShapeFileZ = newUseShapeZ


        Dim newGenBoundary = rbTerrainOrCtrlPts.Checked
        If Not newGenBoundary = _layer.GetGenerateBoundaryElevs(_fid) Then isChange = True
        _layer.SetGenerateBoundaryElevs(_fid, newGenBoundary)
        _featureEditor.GenerateElevPts = newGenBoundary

        If Not Single.Parse(tbElevPtTol.Text) = _layer.GetElevPtTolerance(_fid) Then isChange = True
        _layer.SetElevPtTolerance(_fid, Single.Parse(tbElevPtTol.Text))
        _featureEditor.CurrentElevPtTol = Single.Parse(tbElevPtTol.Text)

        If isChange Then
            ' Only reached when at least one of the type, value, Z, boundary or tolerance settings
            ' changed.
            _featureEditor.ForceFeatureChangeOnLayer(True, _fid)
        End If
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' A new feature is added before this form opens, so cancelling its creation removes it
        ' again through the feature editor.
        If _isNew Then
            _featureEditor.CancelLastFeatureAdded()
        End If
        _clickedCancel = True
        Me.Close()
    End Sub

    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' A close that came from neither button, such as the window's close box, runs the Cancel
        ' logic, including removing a new feature.
        If Not _clickedCancel AndAlso Not _clickedOK Then
            Me.BtnCancel_Click(Nothing, Nothing)
        End If
        ' Resetting both flags leaves the form ready for its next close.
        _clickedOK = False
        _clickedCancel = False
    End Sub

    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        If _canApply Then
            ApplyFields()
        End If
    End Sub

    Private Sub PolygonEditor_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, tbName.KeyDown, tbElevation.KeyDown, tbElevPtTol.KeyDown, cbElevationModificationType.KeyDown
        ' F5 acts as a shortcut for Apply, subject to the same validity gate.
        If e.KeyCode = Keys.F5 AndAlso _canApply Then
            ApplyFields()
        End If
    End Sub

    Private Sub cbElevationModificationType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbElevationModificationType.SelectedIndexChanged
        ' A type change applies at once, but only when every field is currently valid.
        If _canApply Then ApplyFields()
    End Sub

    Private Sub tbElevPtTol_TextChanged(sender As Object, e As EventArgs) Handles tbElevPtTol.TextChanged
        Dim d As Double
        _tbElevPtTolOK = Double.TryParse(tbElevPtTol.Text, d)
        Me.Refresh()
        AllowApplyIfAllGood()
    End Sub

    ''' <summary>
    ''' The three radio buttons each update the enabled state of tbElevation when their own check
    ''' changes. Only the constant-elevation choice leaves the box editable.
    ''' </summary>
    Private Sub rbUseShapeZ_CheckedChanged(sender As Object, e As EventArgs) Handles rbUseShapeZ.CheckedChanged
        Me.tbElevation.Enabled = Not Me.rbUseShapeZ.Checked
    End Sub

    Private Sub rbTerrainOrCtrlPts_CheckedChanged(sender As Object, e As EventArgs) Handles rbTerrainOrCtrlPts.CheckedChanged
        Me.tbElevation.Enabled = Not Me.rbTerrainOrCtrlPts.Checked
    End Sub
    Private Sub rbConstElev_CheckedChanged(sender As Object, e As EventArgs) Handles rbConstElev.CheckedChanged
        Me.tbElevation.Enabled = Me.rbConstElev.Checked
    End Sub
End Class
