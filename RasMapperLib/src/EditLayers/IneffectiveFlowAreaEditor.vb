' Edits ineffective flow area polygons and carries their effect onto the cross sections of the
' layer's geometry. Builds on the obstruction-area editor, passing it the ineffective-area block
' type and overriding the hooks that name new areas, decide when to recompute, detect existing
' cross-section ineffectives and recompute all of them. The layer context menu gains items to
' recompute every cross section and to build polygons from cross-section ineffectives. The feature
' menu gains items to recompute for the selected areas and to set one area's elevation and apply
' it at once.
Imports System.Windows.Forms
Imports Utility.ExtensionMethods

Namespace EditLayers
''' <summary>
''' Class to be the Editor of Ineffective Flow Areas
''' </summary>
''' <remarks>This is where all the mouse click events, double click, etc. are handled for an obstacle layer.  These events are kicked out to this class from the main form.
''' This class is a runtime object in that, it is not saved out to the configuration file, but gets created at runtime.</remarks>
Public Class IneffectiveFlowAreaEditor
    Inherits ObstructionAreaLayerEditor
    ''' <summary>
    ''' The same layer given to the base editor, kept with its own type for Geometry, elevation and
    ''' auto-update access.
    ''' </summary>
    Private _layer As IneffectiveFlowAreaLayer
#Region " Initialize "
    Public Sub New(ifaLayer As IneffectiveFlowAreaLayer)
        ' The block type tells the shared obstruction editor which kind of area it handles.
        MyBase.New(ifaLayer, BlockType.IneffectiveaArea)
        _layer = ifaLayer
    End Sub
#End Region 'Initialize
#Region "User Interaction"
    Public Overrides Sub OnTreeviewLayerRightClicked(cms As ContextMenuStrip)
        MyBase.OnTreeviewLayerRightClicked(cms)
        Dim stopEditingText As String = "Stop Editing"
        Dim indx As Integer = -1
        For i As Integer = 0 To cms.Items.Count - 1
            If cms.Items(i).Text.Contains(stopEditingText) Then
                indx = i
                Exit For
            End If
        Next

        Dim doXSBlocksExist As Boolean = False
        If _layer.Geometry.XS.FeatureCount > 0 Then
            doXSBlocksExist = True
        End If

        Dim anyIfaPolys As Boolean = _layer.Geometry.IneffectiveFlowAreas.FeatureCount > 0

        ' If "Stop Editing" is not found, indx goes from -1 to 0 and both items are inserted at
        ' the top.
        indx += 1
        Dim computeAllIneffectiveBlocksMI = New System.Windows.Forms.ToolStripMenuItem("Update Ineffective Flow Areas on XSs", My.Resources.LightningBolt_16, Sub(ob As Object, ev As EventArgs)
                                                                                                                                                                  _layer.Geometry.ComputeAllIneffectiveAreasForXSs(False)
                                                                                                                                                                  SharedData.RASMapperReplot(Nothing)
                                                                                                                                                              End Sub)
        cms.Items.Insert(indx, computeAllIneffectiveBlocksMI)
        ' Both layer items are enabled whenever the geometry has at least one cross section,
        ' whether or not any area polygons exist.
        computeAllIneffectiveBlocksMI.Enabled = doXSBlocksExist

        indx += 1
        Dim createObstacleBlocksMI = New System.Windows.Forms.ToolStripMenuItem("Create Ineffective Area Polygons from XS Ineffective Areas", My.Resources.Wizard_16, Sub(ob As Object, ev As EventArgs)
                                                                                                                                                                          ' Polygons are first created from the ineffectives
                                                                                                                                                                          ' already on the cross sections; every cross section
                                                                                                                                                                          ' is then recomputed from the full polygon set.
                                                                                                                                                                          ImportObstructionBlocksAsPolygons(True)
                                                                                                                                                                          _layer.Geometry.ComputeAllIneffectiveAreasForXSs(False)
                                                                                                                                                                      End Sub)
        cms.Items.Insert(indx, createObstacleBlocksMI)
        createObstacleBlocksMI.Enabled = doXSBlocksExist

    End Sub

    Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)
        Dim lyrName = _layer.SimpleFeatureTypeName & ":"
        Dim startIndex As Integer = 0
        For i As Integer = 0 To cms.Items.Count - 1
            Dim cm = cms.Items(i)
            If cms.Items(i).Text.Contains(ActiveLayer.GetCMSTitle(fid)) Then
                startIndex = i
                Exit For
            End If
        Next
        ' If no item text contains the feature title, startIndex stays 0 and the group starts at
        ' position 1.
        startIndex += 1

        Dim title As String = "  Update All Ineffective Flow Areas on Intersected XSs"
        Dim computeObstaclesMI = New System.Windows.Forms.ToolStripMenuItem(title, My.Resources.LightningBolt_16, Sub(ob As Object, ev As EventArgs)
                                                                                                                      ' Acts on every selected area, not only the
                                                                                                                      ' right-clicked one.
                                                                                                                      _layer.Geometry.ComputeAllIneffectiveAreasIntersectingXS(
                                                                                                                          _layer.SelectedFeatures.FIDs.ToList(), False)
                                                                                                                  End Sub)
        cms.Items.Insert(startIndex, computeObstaclesMI)
        startIndex += 1

        title = "  Set Elevation and Apply to XSs"
        Dim setEleveationMI = New System.Windows.Forms.ToolStripMenuItem(title, My.Resources.Edit_table_16, Sub(ob As Object, ev As EventArgs)
                                                                                                                ' The prompt opens with the clicked area's current
                                                                                                                ' elevation as its text.
                                                                                                                Dim elevInpt = New ShowGetInput("Trigger Elevation", "Enter the Elevation for this Ineffective Area",
                                                                                                                                                _layer.GetElevation(fid).ToString,
                                                                                                                                                ShowGetInput.TextOrNumber.RealNumber, Nothing, 0)
                                                                                                                elevInpt.ShowDialog()
                                                                                                                If elevInpt.Success Then
                                                                                                                    ' Order matters here: the elevation is stored first,
                                                                                                                    ' then the intersected cross sections are recomputed
                                                                                                                    ' with forceElevUpdate True so they update even when
                                                                                                                    ' auto-update is off, and only then is the
                                                                                                                    ' modification announced.
                                                                                                                    _layer.SetElevation(fid, Single.Parse(elevInpt.txtInput.Text))
                                                                                                                    UpdateObstructionArea(fid, forceElevUpdate:=True)
                                                                                                                    _layer.NotifyFeatureChanged(New FeatureChangedEventArgs(fid, FeatureChangedType.FeatureModified, Nothing))
                                                                                                                End If
                                                                                                            End Sub)
        cms.Items.Insert(startIndex, setEleveationMI)
        startIndex += 1

        Dim tstrip As ToolStripSeparator = New ToolStripSeparator()
        cms.Items.Insert(startIndex, tstrip)

    End Sub

#End Region 'User Interaction
#Region "ObjectTypeSpecific Functions"
    ''' <summary>
    ''' The name field is prefilled with the layer's next sequential name using the "IFA" prefix,
    ''' and the elevation field with suggestedElev.
    ''' </summary>
    Protected Overrides Function GetShowInput2ForElevation(ByVal suggestedElev As Single) As Object
        Return New ShowGetInput2("Information Needed", "Ineffective Area Name:", "Ineffective Area Elevation:",
                                  _layer.GetSequentialFeatureName("IFA"), suggestedElev.ToString,
                                  ShowGetInput.TextOrNumber.Text, ShowGetInput.TextOrNumber.RealNumber, Nothing, Nothing, 0, 0)

    End Function
    Protected Overrides Sub UpdateObstructionArea(fid As Integer, forceElevUpdate As Boolean)
        ' Recomputes if any one of three holds: the area's own auto-update flag, the geometry-wide
        ' UpdateXSIneffectiveAreas setting, or the force flag. With all three off, the cross
        ' sections are left as they are.
        If _layer.GetAutoUpdate(fid) OrElse _layer.Geometry.EditorSettings.UpdateXSIneffectiveAreas OrElse forceElevUpdate Then
            _layer.Geometry.ComputeAllIneffectiveAreasIntersectingXS({fid}, forceElevUpdate)
        End If
    End Sub

    ''' <summary>
    ''' Returns True at the first cross section whose ineffective list is non-null and non-empty; a
    ''' Nothing list counts as none. With no cross sections, the result is False.
    ''' </summary>
    Protected Overrides Function AnyXSHasBlocks() As Boolean
        For i = 0 To _layer.Geometry.XS.FeatureCount - 1
            Dim ofas = _layer.Geometry.XS.GetIneffectives(i)
            If ofas IsNot Nothing AndAlso ofas.Count > 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Runs the same full recompute as the layer menu item, without the replot.
    ''' </summary>
    Protected Overrides Sub ComputeAllObstructionAreas()
        _layer.Geometry.ComputeAllIneffectiveAreasForXSs(False)
    End Sub

#End Region 'ObjectTypeSpecific Functions
End Class
End Namespace
