''' <summary>
''' Lets the user choose how water-surface cells are rendered and set a minimum plot tolerance. On
''' load it reads the current values from SharedData and RASResults into the controls, and Apply
''' writes them back. The three radio buttons map onto two stored render modes, and the stored
''' stencil mode tells Pretty apart from Hybrid. Apply stores the choices, then clears the caches
''' and replots so the map shows the new settings.
''' </summary>
Public Class MapperOptionWSRenderMode

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub MapperOptionWSRenderMode_Load(sender As Object, e As EventArgs) Handles Me.Load
        RenderModeLoad()
    End Sub

    Private Sub RenderModeLoad()
        tbPlotTol.Text = CStr(RASResults.MinWSPlotTolerance)
        lblUnits.Text = SharedData.LengthUnits

        ' Set the cell render mode check boxes
        LoadCellRenderMode()
        LoadFaceWSMode()
        LoadFacepointAdjustmentMode()
        LoadCellStencilMode()
        LoadFacepointComputeMode()
        LoadShallowBehaviorMode()
    End Sub
    Private Sub LoadCellRenderMode()
        ' Hybrid is stored as the Pretty render mode with a stencil other than JustFacepoints, so
        ' the stencil decides which of the two buttons is checked. Any other render mode throws.
        If SharedData.CellRenderMode = SharedData.CellRenderMethod.AsComputed Then
            rbAsComputed.Checked = True
        ElseIf SharedData.CellRenderMode = SharedData.CellRenderMethod.Pretty Then
            If SharedData.CellStencilMode = SharedData.CellStencilMethod.JustFacepoints Then
                rbPretty.Checked = True
            Else
                rbHybrid.Checked = True
            End If
        Else
            Throw New NotImplementedException
        End If
        ' This is assigned after the radio button because that button's change handler unchecks
        ' this box when As Computed is selected.
        cbFaceCentroidAdj.Checked = RASResults.UseFaceCentroidAdjustment
    End Sub
    Private Sub LoadFaceWSMode()
    End Sub
    Private Sub LoadFacepointAdjustmentMode()
    End Sub
    Private Sub LoadCellStencilMode()
    End Sub
    Private Sub LoadFacepointComputeMode()
    End Sub
    Private Sub LoadShallowBehaviorMode()
    End Sub

    Public Sub Apply()
        RenderMode_ApplyChanges()
    End Sub
    Private Sub RenderMode_ApplyChanges()

        StoreCellRenderMode()
        StoreFacepointAdjustmentMode()
        StoreCellStencilMode()
        StoreFaceWSMode()
        StoreFacepointComputeMode()
        StoreShallowBehaviorMode()

        Dim tmp As Single
        ' A tolerance that does not parse is ignored, and the previous value is kept.
        If Single.TryParse(tbPlotTol.Text, tmp) Then
            RASResults.MinWSPlotTolerance = tmp
        End If

        ' The caches are cleared before the replot so that drawing uses the new modes instead of
        ' cached results.
        Using New WaitCursor(Me)
            SharedData.ClearAllCaches()
            SharedData.RasMapper.ClearLayerCaches()
            SharedData.RASMapperReplot(Nothing)
        End Using

    End Sub
    Private Sub StoreCellRenderMode()

        If rbAsComputed.Checked Then
            SharedData.CellRenderMode = SharedData.CellRenderMethod.AsComputed
        ElseIf rbPretty.Checked Then
            SharedData.CellRenderMode = SharedData.CellRenderMethod.Pretty

            ' Pretty sets the related modes to their simplest values, and stencil JustFacepoints
            ' is how the load step recognises Pretty again.
            SharedData.FacepointAdjustmentMode = SharedData.FacepointAdjustmentMethod.None
            SharedData.CellStencilMode = SharedData.CellStencilMethod.JustFacepoints
            SharedData.ShallowBehaviorMode = SharedData.ShallowBehavior.None

        ElseIf rbHybrid.Checked Then
            SharedData.CellRenderMode = SharedData.CellRenderMethod.Pretty

            ' Hybrid's WithFaces stencil is what makes the load step check the Hybrid button.
            SharedData.FacepointAdjustmentMode = SharedData.FacepointAdjustmentMethod.DragAverage
            SharedData.CellStencilMode = SharedData.CellStencilMethod.WithFaces
            SharedData.ShallowBehaviorMode = SharedData.ShallowBehavior.ReduceToHorizontal

        End If
        RASResults.UseFaceCentroidAdjustment = cbFaceCentroidAdj.Checked
    End Sub
    Private Sub StoreFaceWSMode()
    End Sub
    Private Sub StoreFacepointComputeMode()
    End Sub
    Private Sub StoreFacepointAdjustmentMode()
    End Sub
    Private Sub StoreCellStencilMode()
    End Sub

    Private Sub StoreShallowBehaviorMode()
    End Sub

    ''' <summary>
    ''' One handler serves all three buttons. Face-centroid adjustment is offered only for Pretty or
    ''' Hybrid, and switching to As Computed also clears it.
    ''' </summary>
    Private Sub rbPretty_CheckedChanged(sender As Object, e As EventArgs) Handles rbPretty.CheckedChanged, rbHybrid.CheckedChanged, rbAsComputed.CheckedChanged
        If rbPretty.Checked OrElse rbHybrid.Checked Then
            cbFaceCentroidAdj.Enabled = True
        Else
            cbFaceCentroidAdj.Enabled = False
            cbFaceCentroidAdj.Checked = False
        End If
    End Sub

End Class
