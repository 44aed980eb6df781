' Edits flow path polylines; when a flow path is closed and the geometry's editor settings enable
' it, reach lengths are recomputed for the cross sections that path crosses.
Namespace EditLayers
    Public Class FlowpathsEditor : Inherits PolylineFeatureEditor

        Private _flowpaths As FlowPaths

        Public Sub New(fpLayer As FlowPaths)
            MyBase.New(fpLayer)
            _flowpaths = fpLayer
        End Sub

        Public Overrides Sub OnTreeviewLayerRightClicked(cms As ContextMenuStrip)
            MyBase.OnTreeviewLayerRightClicked(cms)
        End Sub

        Protected Overrides Sub OnFeatureClosed(fid As Integer)
            MyBase.OnFeatureClosed(fid)

            If _flowpaths.Geometry.EditorSettings.UpdateXSReachLengths Then

                ' Re-compute the reach lengths on all intersecting reaches/cross sections
                Dim xs = _flowpaths.Geometry.FlowPathsIntersectXS(fid)
                ' Gathers each intersection's BPolylineIndex and hands the whole list to
                ' ComputeReachLengthsForXSs in one call; an empty intersection list still makes
                ' that call.
                Dim rivIds As List(Of Integer) = New List(Of Integer)
                For Each b In xs
                    rivIds.Add(b.BPolylineIndex)
                Next

                _flowpaths.Geometry.ComputeReachLengthsForXSs(rivIds, Nothing)

            End If

        End Sub

    End Class
End Namespace
