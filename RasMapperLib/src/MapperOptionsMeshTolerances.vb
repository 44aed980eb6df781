''' <summary>
''' Edits two mesh settings held by MeshFV2D: the minimum face-length ratio, shown to the user as a
''' whole percentage, and whether a cell's computation point must lie inside its polygon. The
''' constructor reads both values from MeshFV2D, Load copies them into the controls, and the change
''' handlers keep the fields in step with the controls. Nothing reaches MeshFV2D until Apply is
''' called, so the Defaults button only resets the form.
''' </summary>
Public Class MapperOptionsMeshTolerances

    Dim _MeshTol As Integer 'percent of face length
    Dim _checkCellPoint As Boolean
    Public Sub New()
        InitializeComponent()

        _MeshTol = ToPercentage(MeshFV2D.ActualMinFaceLengthRatio)
        _checkCellPoint = MeshFV2D.ActualValidatePolygonContainsCell
    End Sub
    Private Shared Function ToPercentage(val As Double) As Integer
        ' Scales the ratio to a whole percent, so a ratio of 0.05 becomes 5.
        Return CInt(val * 100.0)
    End Function
    Private Shared Function FromPercentage(val As Integer) As Double
        ' Reverses ToPercentage, so 5 becomes 0.05.
        Return val / 100.0
    End Function
    Private Sub MapperOptionsMeshTolerances_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ToolTips()
        ' Setting the control values here may fire the change handlers, which store the same
        ' values back into the fields.
        numFaceLengthTol.Value = _MeshTol
        cbEnsureCellCenter.Checked = _checkCellPoint
    End Sub
    Private Sub SetDefaults()

        _MeshTol = ToPercentage(0.05)
        _checkCellPoint = False

        numFaceLengthTol.Value = _MeshTol
        cbEnsureCellCenter.Checked = _checkCellPoint
        Refresh()

    End Sub

    Public Sub Apply()

        ' The ratio is passed through TrySetMinFaceLengthRatio, while the cell-point flag is
        ' assigned directly.
        MeshFV2D.TrySetMinFaceLengthRatio(FromPercentage(_MeshTol))
        MeshFV2D.ActualValidatePolygonContainsCell = _checkCellPoint

    End Sub
    Private Sub ToolTips()

        Dim tt As New ToolTip With {.ShowAlways = True}

        tt.SetToolTip(lblMeshTolerances, "Evaluates (Face Length)/(Distance Between Cell Points) and removes Faces whose length is less than this tolerance")
        tt.SetToolTip(numFaceLengthTol, "Evaluates (Face Length)/(Distance Between Cell Points) and removes Faces whose length is less than this tolerance")
        tt.SetToolTip(cbEnsureCellCenter, "Generates a Mesh error if the Computation Point is outside the Cell boundary")

    End Sub
    Private Sub numFaceLengthTol_ValueChanged(sender As Object, e As EventArgs) Handles numFaceLengthTol.ValueChanged
        ' Rounds the control's value to a whole percent, so 5.4 is stored as 5.
        _MeshTol = System.Convert.ToInt32(Math.Round(numFaceLengthTol.Value))
    End Sub

    Private Sub cbEnsureCellCenter_CheckedChanged(sender As Object, e As EventArgs) Handles cbEnsureCellCenter.CheckedChanged
        _checkCellPoint = cbEnsureCellCenter.Checked
    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        SetDefaults()
    End Sub

End Class
