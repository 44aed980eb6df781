Imports System.Windows.Forms

Namespace EditLayers
''' <summary>
''' Class to be the Editor of Adjustment Line Layers
''' </summary>
''' <remarks>This is where all the mouse click events, double click, etc. are handled for an adjustment line layer.  These events are kicked out to this class from the main form.
''' This class is a runtime object in that, it is not saved out to the configuration file, but gets created at runtime.</remarks>
Public Class ICPointsEditor
    Inherits PointFeatureEditor
    Private _icPtsLayer As RASInitialConditionsPoints

    Public Sub New(icPtsLayer As RASInitialConditionsPoints)
        MyBase.New(icPtsLayer)
        _icPtsLayer = icPtsLayer
    End Sub

#Region "User Interaction"

    ''' <summary>
    ''' Only X and Y of the mouse point are passed on. Every new point must be named; cancelling the
    ''' name prompt removes the point just added. Always returns True, whether or not a point was
    ''' added.
    ''' </summary>
    Protected Overrides Function AddNewFeature(ByVal raster As RasterM, ByVal mousePt As PointM, ByVal Optional allowToleranceRejections As Boolean = True) As Boolean
        Dim pt As New PointM(mousePt.X, mousePt.Y)
        If MyBase.AddNewFeature(raster, pt, allowToleranceRejections) Then
            Dim fid = _icPtsLayer.FeatureCount - 1
            Dim gotName As Boolean = PromptSetFeatureName(fid, "")
            If Not gotName Then
                CancelLastFeatureAdded()
            End If
        End If
        Return True
    End Function

#End Region

    Public Overrides Sub OnFeatureRightClicked(ByVal fid As Integer, ByVal hitPt As PointM, ByVal cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)
        Dim lyrName = _icPtsLayer.SimpleFeatureTypeName & ":"
        Dim startIndex As Integer = 0
        For i As Integer = 0 To cms.Items.Count() - 1
            Dim cm = cms.Items(i)
            If cms.Items(i).Text.Contains(ActiveLayer.GetCMSTitle(fid)) Then
                startIndex = i
                Exit For
            End If
        Next

        ' Rename is offered only for a single selection. The index is advanced first so the item
        ' lands directly after the feature title.
        If _icPtsLayer.SelectedFeatures.Count = 1 Then
            Dim renameCM As New System.Windows.Forms.ToolStripMenuItem("  Rename Initial Conditions Point", My.Resources.Rename_16,
                                               Sub(ob As Object, ev As EventArgs)
                                                   PromptSetFeatureName(fid, "")
                                               End Sub)
            startIndex += 1
            cms.Items.Insert(startIndex, renameCM)
        End If


        ' The separator closes the inserted group. If no rename was added, it sits directly under
        ' the title.
        startIndex += 1
        Dim tstrip As ToolStripSeparator = New System.Windows.Forms.ToolStripSeparator
        cms.Items.Insert(startIndex, tstrip)

    End Sub

End Class
End Namespace
