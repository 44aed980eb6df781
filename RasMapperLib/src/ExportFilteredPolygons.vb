''' <summary>
''' Point filtering of polygons (FilterXY at a tolerance the user enters): in place on the selected
''' polygons of an editing layer, as one undo step, or as an export of a whole layer to a new
''' shapefile that keeps only the polygons still valid after filtering.
''' </summary>
Public Class ExportFilteredPolygons

    Private Const DefaultTolerance As String = "0.1"

    ''' <summary>
    ''' Asks for the filter tolerance. Cancel, text that doesn't parse and tolerances of zero or less
    ''' give NaN.
    ''' </summary>
    Private Shared Function PromptTolerance() As Double
        Dim reply As String = InputBox("Select a Filter tolerance", "Filter Tolerance", DefaultTolerance)
        If String.IsNullOrEmpty(reply) Then Return Double.NaN
        Dim tol As Double
        If Not Double.TryParse(reply, tol) OrElse tol <= 0.0 Then Return Double.NaN
        Return tol
    End Function

    ''' <summary>Filters the editor's selected polygons in one undoable step.</summary>
    Public Shared Sub FilterPrompt(editor As EditLayers.PolygonFeatureEditor)
        If editor Is Nothing Then Return
        Dim layer = TryCast(editor.ActiveLayer, PolygonFeatureLayer)
        If layer Is Nothing Then Return
        Dim fids = layer.SelectedFeatures.FIDs.ToList()
        If fids.Count = 0 Then Return
        Dim tol = PromptTolerance()
        If Double.IsNaN(tol) Then Return

        Dim edOps As New List(Of EditLayers.EditOperations.EditOperation)
        For Each fid In fids
            Dim pg As Polygon = layer.Polygon(fid)
            If pg Is Nothing Then Continue For
            Dim filtered As Polygon = pg.FilterXY(tol)
            If Not Polygon.IsValidPolygon(filtered) Then Continue For
            edOps.Add(New EditLayers.EditOperations.ReplaceFeature(editor, fid, filtered))
        Next
        If edOps.Count = 0 Then Return
        layer.ClearSelection()
        editor.ExecutePushUndo(New EditLayers.EditOperations.MultiEditOperation(editor, edOps), True)
        SharedData.RASMapperReplot()
    End Sub

    ''' <summary>
    ''' Writes every polygon of the layer, filtered, to a new shapefile. Polygons that are no longer
    ''' valid after filtering are left out.
    ''' </summary>
    Public Shared Sub Export(layer As PolygonFeatureLayer, outputFilename As String)
        If layer Is Nothing OrElse String.IsNullOrEmpty(outputFilename) Then Return
        Dim tol = PromptTolerance()
        If Double.IsNaN(tol) Then Return

        Dim outLayer As New PolygonFeatureLayer(IO.Path.GetFileNameWithoutExtension(outputFilename))
        Dim skipped As Integer = 0
        For fid = 0 To layer.FeatureCount() - 1
            Dim pg As Polygon = TryCast(layer.Feature(fid), Polygon)
            If pg Is Nothing Then Continue For
            Dim filtered As Polygon = pg.FilterXY(tol)
            If Polygon.IsValidPolygon(filtered) Then
                outLayer.AddFeature(filtered)
            Else
                skipped += 1
            End If
        Next
        If outLayer.FeatureCount() = 0 Then
            MessageBox.Show("No polygons remain after filtering; nothing was exported.", "Export Filtered Polygons")
            Return
        End If
        outLayer.SourceFilename = outputFilename
        outLayer.Save()
        Dim msg = Format(outLayer.FeatureCount()) & " filtered polygons written to " & outputFilename
        If skipped > 0 Then msg &= vbCrLf & Format(skipped) & " polygons were left out (invalid after filtering)."
        MessageBox.Show(msg, "Export Filtered Polygons")
    End Sub

End Class
