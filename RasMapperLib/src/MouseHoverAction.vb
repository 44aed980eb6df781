''' <summary>
''' Public fields describing the current mouse hover: its state, hovered feature, insert segment,
''' initial point and HasControl, which start empty or false.
''' </summary>
Public Class MouseHoverAction
    Public State As MouseHoverState = MouseHoverState.None
    Public HoveredFeature As SelectedFeature
    Public InsertSegment As SegmentM = Nothing
    Public InitialPoint As PointM = Nothing
    Public HasControl As Boolean

    Public Sub New()
        HoveredFeature = Nothing
        HasControl = False
    End Sub

End Class
