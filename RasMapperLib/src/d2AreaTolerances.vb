''' <summary>
''' A dialog for editing six filter tolerances used by the hydraulic table computations of one 2D
''' flow area. The constructor writes the area's name in bold and an instruction into the rich text
''' box. It then copies the stored values from the geometry's D2FlowArea into fields, which Load
''' shows in text boxes with unit labels. While the user types, the boxes accept only digits, one
''' decimal point and backspace. OK parses every box, writes the fields back through the matching
''' setters and closes; Cancel closes without writing; Defaults only refills the boxes, so nothing
''' is stored unless OK follows.
''' </summary>
Public Class d2AreaTolerances

    ''' <summary>
    ''' The geometry and the mesh feature ID together select the flow area that every getter and
    ''' setter below reads or writes.
    ''' </summary>
    Dim _geom As RASGeometry
    Dim _2DID As Integer

    ''' <summary>
    ''' Working copies of the six tolerances. They are filled from the geometry before the form
    ''' loads and are overwritten on save only for boxes whose text parses.
    ''' </summary>
    Dim _cellElevVolTolerance As Single
    Dim _cellMinAreaFracTolerance As Single
    Dim _faceProfileTolerance As Single
    Dim _faceElevAreaTolerance As Single
    Dim _faceConveyanceRatioTolerance As Single
    Dim _faceLaminarDepthTolerance As Single

    Public Sub New(geom As RASGeometry, meshFID As Integer)

        ' This call is required by the designer.
        InitializeComponent()

        _geom = geom
        _2DID = meshFID

        Dim name As String = _geom.MeshPerimeters.GetFeatureName(meshFID)
        rtfMsg.Clear()
        rtfMsg.AppendText(name)
        ' Selecting only the name makes the bold font apply to it alone. The font is switched back
        ' to regular below, before the instruction text is appended.
        rtfMsg.Select(0, name.Length)
        rtfMsg.SelectionFont = New Font(rtfMsg.Font.Name, rtfMsg.Font.Size + 1, Drawing.FontStyle.Bold)
        Dim newSubString As String = vbCrLf
        rtfMsg.AppendText(newSubString)
        rtfMsg.AppendText(newSubString)
        newSubString = "Set the 2D Flow Area's Cell and Face Filter Tolerances for the Hydraulic Table Computations."
        rtfMsg.SelectionFont = New Font(rtfMsg.Font.Name, rtfMsg.Font.Size, Drawing.FontStyle.Regular)
        rtfMsg.AppendText(newSubString)

        ' The values are read here, before the Load event, so Load can put them into the text
        ' boxes.
        GetValuesFromTable()

    End Sub

    Private Sub GetValuesFromTable()
        _cellElevVolTolerance = _geom.D2FlowArea.GetFilterTolCellVol(_2DID)
        _cellMinAreaFracTolerance = _geom.D2FlowArea.GetFilterCellMinAreaFrac(_2DID)
        _faceProfileTolerance = _geom.D2FlowArea.GetFilterTolFaceProfile(_2DID)
        _faceElevAreaTolerance = _geom.D2FlowArea.GetFilterTolFaceElevArea(_2DID)
        _faceConveyanceRatioTolerance = _geom.D2FlowArea.GetFaceAreaConveyanceRatioTol(_2DID)
        _faceLaminarDepthTolerance = _geom.D2FlowArea.GetFaceLaminarDepth(_2DID)
    End Sub

    Private Sub d2AreaTolerances_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.StartPosition = FormStartPosition.CenterParent

        Dim units As String = "(m)"
        ' Elevation and depth labels show feet under US customary units and metres otherwise. The
        ' ratio and area-fraction labels carry no unit.
        If SharedData.UnitsSystem = SharedData.sUSCustomaryUnits Then
            units = "(ft)"
        End If

        lblTolCellVol.Text = "Cell Elev-Vol Filter Tol " + units + ":"
        lblCellMinAreaFrac.Text = "Cell Minimum Area Fraction:"
        lblTolFaceProfile.Text = "Face Profile Filter Tol " + units + ":"
        lbltolFaceElevArea.Text = "Face Elev-Area Filter Tol " + units + ":"
        lbltolFaceConveyanceRatio.Text = "Face Conveyance Tol Ratio:"
        lblFaceLaminarDepth.Text = "Face Laminar Depth " + units + ":"

        txtTolCellVol.Text = _cellElevVolTolerance.ToString
        txtTolCellMinAreaFrac.Text = _cellMinAreaFracTolerance.ToString
        txtTolFaceProfileFilter.Text = _faceProfileTolerance.ToString
        txtTolFaceElevArea.Text = _faceElevAreaTolerance.ToString
        txtTolFaceConveyanceRatio.Text = _faceConveyanceRatioTolerance.ToString
        txtTolFaceLaminarDepth.Text = _faceLaminarDepthTolerance.ToString
    End Sub

    Private Sub NumericEntry_KeyPress(sender As Object,
                                      e As KeyPressEventArgs) _
          Handles txtTolCellVol.KeyPress, txtTolFaceProfileFilter.KeyPress,
                  txtTolFaceElevArea.KeyPress, txtTolFaceConveyanceRatio.KeyPress,
                  txtTolCellMinAreaFrac.KeyPress, txtTolFaceLaminarDepth.KeyPress
        Dim _ctrl As TextBox = CType(sender, TextBox)
        ' When the whole text is selected, a typed '.' clears the box first, so the
        ' duplicate-decimal check below does not block it. For example, "0.5" fully selected
        ' becomes "." instead of ignoring the key.
        If _ctrl.SelectionLength = _ctrl.Text.Length AndAlso e.KeyChar = "."c Then _ctrl.Text = ""
        'allow numbers, backspace, decimals
        If (Not Char.IsNumber(e.KeyChar) And Not Char.IsDigit(e.KeyChar)) Then
            If e.KeyChar = "." Then
                'disallow multiple decimals
                If _ctrl.Text.Contains(".") Then e.Handled = True
            ElseIf e.KeyChar <> ChrW(Keys.Back) Then
                e.Handled = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' A box that fails Single.TryParse, such as an empty one, leaves its field at the value read
    ''' from the geometry. A parsed MaxValue or NaN is replaced by that tolerance's default. All six
    ''' fields are written back afterwards, whether or not the user changed them.
    ''' </summary>
    Private Sub SaveValuestoTable()
        Dim val As Single
        'Check If the Entry is a floating point number and Set the Cell Min Filter Tol
        If Single.TryParse(txtTolCellVol.Text, val) Then
            If val = Single.MaxValue OrElse Single.IsNaN(val) Then val = RASD2FlowArea.DefaultCellVolFilterTol
            _cellElevVolTolerance = val
        End If

        'Check If the Entry is a floating point number and Set the Cell Min Area Fraction
        If Single.TryParse(txtTolCellMinAreaFrac.Text, val) Then
            ' This 0.01 fallback matches the literal in SetDefaultTolerances, so the two should be
            ' changed together.
            If val = Single.MaxValue OrElse Single.IsNaN(val) Then val = 0.01F
            _cellMinAreaFracTolerance = val
        End If

        'Check If the Entry is a floating point number and Set the Face Min Filter Tol
        If Single.TryParse(txtTolFaceProfileFilter.Text, val) Then
            If val = Single.MaxValue OrElse Single.IsNaN(val) Then val = RASD2FlowArea.DefaultFaceProfileFilterTol
            _faceProfileTolerance = val
        End If

        'Check If the Entry is a floating point number and Set the Face A-Z Filter Tolerance
        If Single.TryParse(txtTolFaceElevArea.Text, val) Then
            If val = Single.MaxValue OrElse Single.IsNaN(val) Then val = RASD2FlowArea.DefaultFaceAreaElevFilterTol
            _faceElevAreaTolerance = val
        End If

        'Check If the Entry is a floating point number and Set the Face Conveyance Ratio Tolerance
        If Single.TryParse(txtTolFaceConveyanceRatio.Text, val) Then
            ' This 0.02 fallback matches the literal in SetDefaultTolerances, so the two should be
            ' changed together.
            If val = Single.MaxValue OrElse Single.IsNaN(val) Then val = 0.02F
            _faceConveyanceRatioTolerance = val
        End If

        'Check If the Entry is a floating point number and Set the Face Laminar Depth
        If Single.TryParse(txtTolFaceLaminarDepth.Text, val) Then
            If val = Single.MaxValue OrElse Single.IsNaN(val) Then val = RASD2FlowArea.DefaultLaminarDepthTol
            _faceLaminarDepthTolerance = val
        End If

        _geom.D2FlowArea.SetFilterTolCellVol(_2DID, _cellElevVolTolerance)
        _geom.D2FlowArea.SetFilterCellMinAreaFrac(_2DID, _cellMinAreaFracTolerance)
        _geom.D2FlowArea.SetFilterTolFaceElevArea(_2DID, _faceElevAreaTolerance)
        _geom.D2FlowArea.SetFilterTolFaceProfile(_2DID, _faceProfileTolerance)
        _geom.D2FlowArea.SetFaceAreaConveyanceRatioTol(_2DID, _faceConveyanceRatioTolerance)
        _geom.D2FlowArea.SetFaceLaminarDepth(_2DID, _faceLaminarDepthTolerance)
    End Sub
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Values are stored before the form closes. Cancel skips this step, which leaves the
        ' geometry unchanged.
        SaveValuestoTable()
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        SetDefaultTolerances()
    End Sub

    ''' <summary>
    ''' Only the text boxes are reset here. The fields and the geometry keep their values until OK
    ''' runs SaveValuestoTable.
    ''' </summary>
    Private Sub SetDefaultTolerances()
        txtTolCellVol.Text = RASD2FlowArea.DefaultCellVolFilterTol.ToString
        txtTolCellMinAreaFrac.Text = (0.01F).ToString
        txtTolFaceProfileFilter.Text = RASD2FlowArea.DefaultFaceProfileFilterTol.ToString
        txtTolFaceElevArea.Text = RASD2FlowArea.DefaultFaceAreaElevFilterTol.ToString
        txtTolFaceConveyanceRatio.Text = (0.02F).ToString
        txtTolFaceLaminarDepth.Text = RASD2FlowArea.DefaultLaminarDepthTol().ToString
    End Sub

End Class
