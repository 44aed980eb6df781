''' <summary>
''' Edits reference line polylines and makes sure they do not keep a default name. When a line is
''' closed and the base editor allows it, a line that still has its default name triggers a name
''' prompt, and the prompt's result decides whether closing succeeds. The right-click menu gets a
''' rename item only when exactly one feature is selected. The menu always gets a separator after
''' this feature's title entry, or near the top if no title matches.
''' </summary>
Public Class ReferenceLinesEditor
    Inherits EditLayers.PolylineFeatureEditor

    Private _refLineLayer As RasReferenceLines

    Public Sub New(refLinesLayer As RasReferenceLines)
        MyBase.New(refLinesLayer)
        _refLineLayer = refLinesLayer
    End Sub

    Protected Overrides Function OnFeatureClosing(fid As Integer) As Boolean
        If Not MyBase.OnFeatureClosing(fid) Then Return False

        If _refLineLayer.GetIsDefaultName(fid) Then
            Return PromptSetFeatureName(fid, "")
        End If

        Return True
    End Function

    Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        Dim validPrefix As String = String.Concat(_refLineLayer.SimpleFeatureTypeName, ":")

        Dim insertIdx As Integer = 0

        For i As Integer = 0 To cms.Items.Count - 1
            If cms.Items(i).Text.Contains(ActiveLayer.GetCMSTitle(fid)) Then
                insertIdx = i
                Exit For
            End If
        Next

        If _refLineLayer.SelectedFeatures.Count = 1 Then
            Dim renameRefLine As ToolStripItem = New ToolStripMenuItem("  Rename Reference Line", My.Resources.Rename_16, Sub(ob, ev) PromptSetFeatureName(fid, ""))
            insertIdx += 1
            cms.Items.Insert(insertIdx, renameRefLine)
        End If

        insertIdx += 1
        Dim insertSep As ToolStripItem = New ToolStripSeparator
        cms.Items.Insert(insertIdx, insertSep)
    End Sub
End Class
