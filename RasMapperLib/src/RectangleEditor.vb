''' <summary>
''' Dialog for one rectangle elevation modification: name, modification type and elevation, and
''' the rectangle's centre, width, height and rotation (degrees). Apply and OK write to the layer
''' (OK also sets Result) and run the optional onApplied action; values also become the feature
''' editor's defaults. A rectangle marked for removal is deleted when the dialog is cancelled.
''' </summary>
Public Class RectangleEditor
    Inherits System.Windows.Forms.Form

    Private tbName As TextBox
    Private cboType As ComboBox
    Private tbElevation As TextBox
    Private tbCenterX As TextBox
    Private tbCenterY As TextBox
    Private tbWidth As TextBox
    Private tbHeight As TextBox
    Private tbAngle As TextBox
    Private WithEvents btnApply As Button
    Private WithEvents btnOK As Button
    Private WithEvents btnCancel As Button

    ''' <summary>
    ''' May be Nothing. In that case ApplyFields skips updating the editor's current modification
    ''' type and elevation defaults.
    ''' </summary>
    Private ReadOnly _featureEditor As EditLayers.RectangleElevationFeatureEditor
    Private ReadOnly _layer As RectangleElevationModificationLayer
    ''' <summary>
    ''' Feature index in _layer. Every read and write in this dialog targets it, and FormClosing
    ''' checks it against FeatureCount before deleting.
    ''' </summary>
    Private ReadOnly _fid As Integer
    Private ReadOnly _removeOnCancel As Boolean
    Private ReadOnly _onApplied As Action
    ''' <summary>
    ''' OK sets this before Close so FormClosing does not treat the close as a cancel. It also stops
    ''' the cancel logic from running a second time.
    ''' </summary>
    Private _closingHandled As Boolean = False

    ''' <summary>True once OK has written the values.</summary>
    Public ReadOnly Property Result As Boolean = False

    ''' <summary>
    ''' isNew only changes the default name and the caption. Every other field is filled from the
    ''' layer's current values for fid.
    ''' </summary>
    Public Sub New(featureEditor As EditLayers.RectangleElevationFeatureEditor, layer As RectangleElevationModificationLayer, fid As Integer,
                   isNew As Boolean, removeOnCancel As Boolean, onApplied As Action)
        _featureEditor = featureEditor
        _layer = layer
        _fid = fid
        _removeOnCancel = removeOnCancel
        _onApplied = onApplied
        InitializeComponent()
        For Each d In ElevationStringToModtype.GetDescriptions()
            cboType.Items.Add(d)
        Next
        Dim rect = layer.Rectangle(fid)
        ' For a new feature the default name is the type name plus the current feature count. For
        ' example, a layer holding 3 features gives the type name followed by " 3".
        tbName.Text = If(isNew, layer.SimpleFeatureTypeName & " " & layer.FeatureCount.ToString(), layer.GetFeatureName(fid))
        cboType.SelectedItem = ElevationStringToModtype.GetDescription(layer.GetElevationModificationType(fid))
        tbElevation.Text = layer.GetElevationModificationValue(fid).ToString()
        ' When the layer has no rectangle for fid, the geometry boxes stay empty, and TryRead
        ' rejects them until values are typed.
        If rect IsNot Nothing Then
            tbCenterX.Text = rect.Center.X.ToString()
            tbCenterY.Text = rect.Center.Y.ToString()
            tbWidth.Text = rect.Width.ToString()
            tbHeight.Text = rect.Height.ToString()
            tbAngle.Text = rect.AngleRotation.ToString()
        End If
        Text = If(isNew, "New ", "Edit ") & layer.SimpleFeatureTypeName
    End Sub

    Private Sub InitializeComponent()
        Dim y = 12
        Dim lbls As New List(Of Control)
        Dim box = Function(caption As String) As TextBox
                      lbls.Add(New Label With {.Text = caption, .Location = New System.Drawing.Point(12, y + 3), .AutoSize = True})
                      Dim tb As New TextBox With {.Location = New System.Drawing.Point(140, y), .Size = New Size(150, 20)}
                      y += 28
                      Return tb
                  End Function
        tbName = box("Name:")
        lbls.Add(New Label With {.Text = "Modification type:", .Location = New System.Drawing.Point(12, y + 3), .AutoSize = True})
        cboType = New ComboBox With {.Location = New System.Drawing.Point(140, y), .Size = New Size(150, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        y += 28
        tbElevation = box("Elevation (" & SharedData.ShortLengthUnits & "):")
        tbCenterX = box("Center X:")
        tbCenterY = box("Center Y:")
        tbWidth = box("Width:")
        tbHeight = box("Height:")
        tbAngle = box("Rotation (degrees):")
        y += 7
        btnApply = New Button With {.Text = "Apply", .Location = New System.Drawing.Point(53, y), .Size = New Size(75, 23)}
        btnOK = New Button With {.Text = "OK", .Location = New System.Drawing.Point(134, y), .Size = New Size(75, 23)}
        btnCancel = New Button With {.Text = "Cancel", .Location = New System.Drawing.Point(215, y), .Size = New Size(75, 23)}
        Controls.AddRange(lbls.ToArray())
        Controls.AddRange({tbName, cboType, tbElevation, tbCenterX, tbCenterY, tbWidth, tbHeight, tbAngle, btnApply, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New Size(302, y + 35)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
    End Sub

    ''' <summary>Reads the fields; False (with the field focused) when one is not a valid number.</summary>
    Private Function TryRead(ByRef elev As Single, ByRef cx As Double, ByRef cy As Double, ByRef w As Double, ByRef h As Double, ByRef angle As Double) As Boolean
        ' Fields are checked in on-screen order and the chain stops at the first failure, so each
        ' attempt flags only one field.
        Dim bad As TextBox = Nothing
        If Not Single.TryParse(tbElevation.Text, elev) Then
            bad = tbElevation
        ElseIf Not Double.TryParse(tbCenterX.Text, cx) Then
            bad = tbCenterX
        ElseIf Not Double.TryParse(tbCenterY.Text, cy) Then
            bad = tbCenterY
        ElseIf Not Double.TryParse(tbWidth.Text, w) OrElse w <= 0 Then
            bad = tbWidth
        ElseIf Not Double.TryParse(tbHeight.Text, h) OrElse h <= 0 Then
            bad = tbHeight
        ElseIf Not Double.TryParse(tbAngle.Text, angle) Then
            bad = tbAngle
        End If
        If bad IsNot Nothing Then
            bad.Focus()
            bad.SelectAll()
            MessageBox.Show(Me, "Please correct the highlighted value (sizes must be greater than zero).", Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Nothing is written unless every field parses, so a bad entry leaves the layer untouched. On
    ''' success it writes geometry, name, type and value, then the editor defaults, then the
    ''' callback and a replot.
    ''' </summary>
    Private Function ApplyFields() As Boolean
        Dim elev As Single, cx, cy, w, h, angle As Double
        If Not TryRead(elev, cx, cy, w, h, angle) Then Return False
        Dim modType = ElevationStringToModtype.GetModEnum(CStr(cboType.SelectedItem))
        _layer.SetFeature(_fid, New RectangleFeature(New PointM(cx, cy), w, h, angle))
        _layer.SetFeatureName(_fid, tbName.Text)
        _layer.SetElevationModificationType(_fid, modType)
        _layer.SetElevationModificationValue(_fid, elev)
        If _featureEditor IsNot Nothing Then
            _featureEditor.CurrentElevationMode = modType
            _featureEditor.CurrentElevationValue = elev
        End If
        If _onApplied IsNot Nothing Then _onApplied.Invoke()
        SharedData.RASMapperReplot(Nothing)
        Return True
    End Function

    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        ' Apply never closes the dialog. A failed read has already shown its own message.
        ApplyFields()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' On failed validation the dialog stays open and Result stays False.
        If Not ApplyFields() Then Return
        _Result = True
        ' This must be set before Close. Otherwise FormClosing would treat the close as a cancel
        ' and could delete the feature just saved.
        _closingHandled = True
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Close raises FormClosing, where the cancel handling lives. Escape (through CancelButton)
        ' and the title-bar close go through the same path.
        Close()
    End Sub

    ''' <summary>Any close other than OK is a cancel, which removes a rectangle marked for removal.</summary>
    Private Sub RectangleEditor_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If _closingHandled Then Return
        _closingHandled = True
        ' The bounds check skips indices no longer in the layer. For example, fid 5 with
        ' FeatureCount 5 is not deleted.
        If _removeOnCancel AndAlso _fid >= 0 AndAlso _fid < _layer.FeatureCount Then
            _layer.DeleteFeature(_fid)
            SharedData.RASMapperReplot(Nothing)
        End If
    End Sub

End Class
