' Adds reference points to a point layer and asks for a name for each one as it is placed, and
' adds a rename item to a point's right-click menu. A point whose name prompt is cancelled is
' removed again.
Imports System.Windows.Forms

Namespace EditLayers
Public Class ReferencePointsEditor
    Inherits PointFeatureEditor

    Private _refPtsLayer As RASReferencePoints

    Public Sub New(ByVal refPtsLayer As RASReferencePoints)
        MyBase.New(refPtsLayer)
        Me._refPtsLayer = refPtsLayer
    End Sub

    Protected Overrides Function AddNewFeature(ByVal raster As RasterM, ByVal mousePt As PointM, Optional allowToleranceRejections As Boolean = True) As Boolean
        Dim snappedPt As New PointM(mousePt.X, mousePt.Y)
        ' The base class appends an accepted point as the last feature, so its id is FeatureCount
        ' - 1.
        If MyBase.AddNewFeature(raster, snappedPt, allowToleranceRejections) Then
            Dim fid As Integer = Me._refPtsLayer.FeatureCount - 1
            ' Cancelling the name prompt removes the point just added.
            If Not Me.PromptSetFeatureName(fid, "") Then
                Me.CancelLastFeatureAdded()
            End If
        End If
        Return True
    End Function

    Public Overrides Sub OnFeatureRightClicked(ByVal fid As Integer, ByVal hitPt As PointM, ByVal cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)



        Dim strRGS As String = Me._refPtsLayer.SimpleFeatureTypeName & ":"

        'If we did add a menu, then we don't need to add a separator b/c the StopEditing function adds one
        Dim iInsertIndexStart As Integer = 0
        ' Finds the menu item titled for this feature. If none matches, the index stays 0 and the
        ' new items go in just below the first item.
        For i As Integer = 0 To cms.Items.Count - 1
            If cms.Items(i).Text.Contains(Me.ActiveLayer.GetCMSTitle(fid)) Then
                iInsertIndexStart = i
                Exit For
            End If
        Next

        ' Rename is offered only when exactly one point is selected.
        If Me._refPtsLayer.SelectedFeatures.Count = 1 Then
            Dim tsmiRename As New ToolStripMenuItem("  Rename Reference Point", My.Resources.Rename_16, Sub(ob, ev) Me.PromptSetFeatureName(fid, ""))
            iInsertIndexStart += 1
            cms.Items.Insert(iInsertIndexStart, tsmiRename)
        End If

        'Insert a separator between features - there are enough options here that it looks better this way.
        iInsertIndexStart += 1
        Dim tssSep As ToolStripSeparator = New ToolStripSeparator
        cms.Items.Insert(iInsertIndexStart, tssSep)
    End Sub
End Class
End Namespace
