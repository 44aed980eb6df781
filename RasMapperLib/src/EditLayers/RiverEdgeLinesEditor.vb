' Adds a layer menu command that recomputes river edge lines from the cross sections, disabled
' when there are fewer than two.
Namespace EditLayers
Public Class RiverEdgeLinesEditor
    Inherits PolylineFeatureEditor

    Private _edgeLinesLayer As RASEdgeLines
    Public Sub New(edgeLinesLayer As RasMapperLib.RASEdgeLines)
        MyBase.New(edgeLinesLayer)
        _edgeLinesLayer = edgeLinesLayer
    End Sub

    Public Overrides Sub OnTreeviewLayerRightClicked(cms As System.Windows.Forms.ContextMenuStrip)
        MyBase.OnTreeviewLayerRightClicked(cms)
        Dim xsenabled As Boolean = True
        If _edgeLinesLayer.Geometry.XS.FeatureCount <= 1 Then xsenabled = False
        Dim tsmi As New System.Windows.Forms.ToolStripMenuItem("Compute Edge Lines at XS Limits", Nothing, Sub(ob, ev) _edgeLinesLayer.ComputeEdgeLines)
        ' Inserting at index 4 needs at least four items already in the menu.
        cms.Items.Insert(4, tsmi)
        tsmi.Enabled = xsenabled
    End Sub

End Class
End Namespace
