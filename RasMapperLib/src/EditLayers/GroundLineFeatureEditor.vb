' Edits a polyline layer of ground-line terrain modifications and gives each newly added line the
' editor's current elevation, mode, width, slope, reach and tolerance values. Adds ground-line
' entries to both the layer and the feature context menus. When a drawn line is finished, the
' GroundLineEditor dialog opens on the last feature, and an accepted dialog is followed by
' ForceFeatureChangeOnLayer. Shapefile imports have NaN attributes replaced with zero. The
' constructor hooks the layer's control points so they can have this editor draw crosses on nearby
' ground lines, and control points can be generated in bulk from a line's profile in a cancellable
' progress window.
Imports System.Windows.Forms

Namespace EditLayers
''' <summary>
''' Class to be the Editor of Adjustment Line Layers
''' </summary>
''' <remarks>This is where all the mouse click events, double click, etc. are handled for an adjustment line layer.  These events are kicked out to this class from the main form.
''' This class is a runtime object in that, it is not saved out to the configuration file, but gets created at runtime.</remarks>
Public Class GroundLineFeatureEditor
    Inherits PolylineFeatureEditor
    ''' <summary>
    ''' The same layer given to the base editor, kept with its own type so the ground-line getters
    ''' and setters can be reached.
    ''' </summary>
    Private _groundLineLayer As GroundLineModificationLayer
#Region "Default Values"
    ''' <summary>
    ''' Starting values for the Current* properties. They reach only lines drawn or added while
    ''' editing; imported lines get 0 for any missing value, not these defaults.
    ''' </summary>
    Private Const DefaultElevationValue As Single = 0
    Private Const DefaultWidth As Single = 20
    Private Const DefaultLeftSlope As Single = 2.0
    Private Const DefaultRightSlope As Single = 2.0
    Private Const DefaultMaxReach As Single = 100.0
#End Region
#Region "Current property values to be used when creating new Ground Lines"
    ''' <summary>Default elevation to Top User Defined points on Ground Lines and Leveees</summary>
    ''' <remarks>This effects the default value of the top elevation of user defined points for new Ground Lines and Levees
    ''' , not the values already existing in the Ground Line / Levees layer.</remarks>
    Public Property CurrentElevationValue As Single = DefaultElevationValue
    ''' <summary>
    ''' Has no constant default; the constructor copies it from the layer's DefaultModificationType.
    ''' </summary>
    Public Property CurrentElevationMode As ElevationModificationType
    ''' <summary>Current Width of Ground Line Modification Polygons.  The width is total across both sides of the Ground Line or Levee</summary>
    ''' <remarks>This effects the default value of width of new ground lines and levees.</remarks>
    Public Property CurrentWidth As Single = DefaultWidth
    ''' <summary>Default Left side slope to use when entering in new Ground Lines and Levees.  Slope is defined as width/height.</summary>
    Public Property CurrentLeftSlope As Single = DefaultLeftSlope
    ''' <summary>Default Right side slope to use when entering in new Ground Lines and Levees.  Slope is defined as width/height.</summary>
    Public Property CurrentRightSlope As Single = DefaultRightSlope
    Public Property CurrentMaxReach As Single = DefaultMaxReach
    ''' <summary>
    ''' No initializer; the constructor seeds it from the layer's DefaultElevPtTol. Per feature,
    ''' this tolerance later sets how close a point must be before PlotCrossNearPoint draws a cross.
    ''' </summary>
    Public Property CurrentElevPtTol As Single
#End Region

    Public Sub New(groundLineLayer As GroundLineModificationLayer)
        MyBase.New(groundLineLayer)
        _groundLineLayer = groundLineLayer

        ' Reads from _groundLineLayer, so these two lines must stay after the field is assigned.
        Me.CurrentElevationMode = Me._groundLineLayer.DefaultModificationType
        Me.CurrentElevPtTol = _groundLineLayer.DefaultElevPtTol

        ' The handler stays attached for the editor's lifetime; the control-point layer raises
        ' this event to have crosses drawn on ground lines near a point.
        AddHandler groundLineLayer.ControlPoints.NotifyPlotCrossInEditor, AddressOf PlotCrossNearPoint
    End Sub

#Region "User Interaction"
    ''' <summary>
    ''' This is the response in the LayersTreeview form when the layer is right clicked (as opposed to when the feature is right-clicked).
    ''' </summary>
    ''' <param name="cms"></param>
    ''' <remarks>This can be overridden in child classes.</remarks>
    Public Overrides Sub OnTreeviewLayerRightClicked(ByVal cms As System.Windows.Forms.ContextMenuStrip)
        ' The base menu is built first so the "Stop Editing" item exists and the new items can be
        ' placed right after it.
        MyBase.OnTreeviewLayerRightClicked(cms)
        Dim stopEditingText As String = "Stop Editing"
        Dim indx As Integer = -1
        For i As Integer = 0 To cms.Items.Count - 1
            If cms.Items(i).Text.Contains(stopEditingText) Then
                indx = i
                Exit For
            End If
        Next
        ' If no "Stop Editing" item is found, indx goes from -1 to 0 and the new items are
        ' inserted at the top of the menu.
        indx += 1

        Dim editTableMI = New System.Windows.Forms.ToolStripMenuItem(" Edit Ground Line Modification", My.Resources.Edit_table_16,
                                                                     Sub(ob As Object, ev As EventArgs)
                                                                         ' With nothing selected, fid stays 0. The item is
                                                                         ' disabled below when the layer has no features, so
                                                                         ' the dialog is not opened on an empty layer from
                                                                         ' here.
                                                                         Dim fid As Integer
                                                                         If _groundLineLayer.FeatureCount > 0 Then
                                                                             fid = 0
                                                                         End If
                                                                         If _groundLineLayer.SelectedFeatures.Count > 0 Then
                                                                             ' With several lines selected, only the first
                                                                             ' selected FID is opened in the dialog.
                                                                             fid = _groundLineLayer.SelectedFeatures.FIDs.First()
                                                                         End If
                                                                         Dim editor = New GroundLineEditor(Me, _groundLineLayer, fid, isNew:=False)
                                                                         editor.ShowDialog()
                                                                         If editor.Result Then
                                                                             ' The change notification is raised only when the
                                                                             ' dialog reports a result; a cancelled dialog leaves
                                                                             ' the layer unchanged.
                                                                             Me.ForceFeatureChangeOnLayer(True, -1)
                                                                         End If
                                                                     End Sub)
        cms.Items.Insert(indx, editTableMI)
        editTableMI.Enabled = (_groundLineLayer.FeatureCount > 0)
        indx += 1

        Dim modifyProfStartEndElevMI = New System.Windows.Forms.ToolStripMenuItem(" Modify Profile Start and End Elevation", Nothing,
                                                   Sub(ob As Object, ev As EventArgs)
                                                       ' The layer-level item ignores the selection and
                                                       ' passes every feature index, e.g. 0, 1, 2 for a
                                                       ' layer of three lines.
                                                       Dim startEndElevSetter As GroundLineStartAndEndStationSetter = New GroundLineStartAndEndStationSetter(_groundLineLayer, Enumerable.Range(0, _groundLineLayer.FeatureCount))
                                                       startEndElevSetter.ShowDialog()
                                                   End Sub)
        cms.Items.Insert(indx, modifyProfStartEndElevMI)
        indx += 1
    End Sub
    ''' <inheritdoc/>
    Protected Overrides Sub OnFeatureChanged(ev As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(ev)

        ' Only FeatureAdded events are handled, so modified or deleted features keep their stored
        ' attributes. One event can carry several indices, and each receives all seven values.
        If ev.ChangeType = FeatureChangedType.FeatureAdded Then
            For Each fid In ev.FeatureIndicesChanged
                ' The mode and the other values come from the editor's Current* properties.
                _groundLineLayer.SetElevationModificationType(fid, Me.CurrentElevationMode)
                _groundLineLayer.SetTopElevation(fid, Me.CurrentElevationValue)
                _groundLineLayer.SetTopWidth(fid, Me.CurrentWidth)
                _groundLineLayer.SetLeftSlope(fid, Me.CurrentLeftSlope)
                _groundLineLayer.SetRightSlope(fid, Me.CurrentRightSlope)
                _groundLineLayer.SetMaxReach(fid, Me.CurrentMaxReach)
                _groundLineLayer.SetElevPtTolerance(fid, Me.CurrentElevPtTol)
            Next
        End If
    End Sub
#End Region
#Region "Cross Sections"


    Public Overrides Sub OnFeatureRightClicked(ByVal fid As Integer, ByVal hitPt As PointM, ByVal cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)
        If _groundLineLayer.SelectedFeatures.Count = 0 Then Exit Sub ' This is causing a problem during unit tests. I think there is a problem in the unit tests.
        Dim fids As IEnumerable(Of Integer) = _groundLineLayer.SelectedFeatures.CopyFIDs()

        ' The new group goes after the entry whose text contains this feature's context-menu
        ' title. If none matches, startIndex stays 0 and the items start at position 1.
        Dim lyrName = _groundLineLayer.SimpleFeatureTypeName & ":"
        Dim startIndex As Integer = 0
        For i As Integer = 0 To cms.Items.Count - 1
            Dim cm = cms.Items(i)
            If cms.Items(i).Text.Contains(ActiveLayer.GetCMSTitle(fid)) Then
                startIndex = i
                Exit For
            End If
        Next

        startIndex += 1

        Dim editTableMI As ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("  Edit Ground Line Modification", My.Resources.Edit_table_16,
                                                                     Sub(ob As Object, ev As EventArgs)
                                                                         ' Unlike the layer-menu item, this one always opens
                                                                         ' the right-clicked feature, whatever else is
                                                                         ' selected.
                                                                         Dim editor = New GroundLineEditor(Me, _groundLineLayer, fid, isNew:=False)
                                                                         editor.ShowDialog()
                                                                         If editor.Result Then
                                                                             Me.ForceFeatureChangeOnLayer(True, -1)
                                                                         End If
                                                                     End Sub)
        cms.Items.Insert(startIndex, editTableMI)
        startIndex += 1

        Dim createControlPointsMI As ToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem("  Create Control Points from Polyline Profile", Nothing,
                                               Sub(ob As Object, ev As EventArgs)
                                                   ' Generates control points from the profile of the
                                                   ' right-clicked line only.
                                                   CreateControlPointsUsingPolylineProfile(fid)
                                               End Sub)
        cms.Items.Insert(startIndex, createControlPointsMI)
        startIndex += 1

        Dim modifyProfStartEndElevMI As ToolStripMenuItem = Nothing

        ' With more than one line selected, the dialog gets all selected FIDs. Otherwise it gets
        ' just the clicked fid, wrapped in a one-element array.
        If _groundLineLayer.SelectedFeatures.Count > 1 Then
            modifyProfStartEndElevMI = New System.Windows.Forms.ToolStripMenuItem("  Modify Profile Start and End Elevation", Nothing,
                                                   Sub(ob As Object, ev As EventArgs)
                                                       Dim startEndElevSetter As GroundLineStartAndEndStationSetter = New GroundLineStartAndEndStationSetter(_groundLineLayer, _groundLineLayer.SelectedFeatures.FIDs)
                                                       startEndElevSetter.ShowDialog()
                                                   End Sub)
        Else
            modifyProfStartEndElevMI = New System.Windows.Forms.ToolStripMenuItem("  Modify Profile Start and End Elevation", Nothing,
                                                   Sub(ob As Object, ev As EventArgs)
                                                       Dim startEndElevSetter As GroundLineStartAndEndStationSetter = New GroundLineStartAndEndStationSetter(_groundLineLayer, {fid})
                                                       startEndElevSetter.ShowDialog()
                                                   End Sub)
        End If
        cms.Items.Insert(startIndex, modifyProfStartEndElevMI)
        startIndex += 1

        Dim tstrip As ToolStripSeparator = New ToolStripSeparator()
        ' The separator closes off the ground-line group from the items below it.
        cms.Items.Insert(startIndex, tstrip)


    End Sub

    Protected Overrides Sub AfterImportingFeaturesFromShape(newFids As List(Of Integer))
        MyBase.AfterImportingFeaturesFromShape(newFids)

        Dim needToForceFeatureChanged As Boolean = False
        For Each fid In newFids
            ' Attributes missing from the shapefile come back as NaN and are set to 0, not to the
            ' default constants. An imported line with no width therefore gets width 0, not 20.
            If Single.IsNaN(_groundLineLayer.GetTopElevation(fid)) Then
                _groundLineLayer.SetTopElevation(fid, 0.0F)
                needToForceFeatureChanged = True
            End If
            If Single.IsNaN(_groundLineLayer.GetTopWidth(fid)) Then
                _groundLineLayer.SetTopWidth(fid, 0.0F)
                needToForceFeatureChanged = True
            End If
            If Single.IsNaN(_groundLineLayer.GetLeftSlope(fid)) Then
                _groundLineLayer.SetLeftSlope(fid, 0.0F)
                needToForceFeatureChanged = True
            End If
            If Single.IsNaN(_groundLineLayer.GetRightSlope(fid)) Then
                _groundLineLayer.SetRightSlope(fid, 0.0F)
                needToForceFeatureChanged = True
            End If
            If Single.IsNaN(_groundLineLayer.GetMaxReach(fid)) Then
                _groundLineLayer.SetMaxReach(fid, 0.0F)
                needToForceFeatureChanged = True
            End If
        Next
        ' A single layer-wide notification covers the whole import, and it is raised only if at
        ' least one value was replaced.
        If needToForceFeatureChanged Then Me.ForceFeatureChangeOnLayer(True, -1)
    End Sub

#Region "Drawing Modes"

    Protected Overrides Function FinishAddingPoints() As Boolean
        'Default Values are set in Layer
        If (MyBase.FinishAddingPoints = False) Then
            Return False
        End If

        ' Relies on the just-finished line being the last feature: with 5 features, the dialog
        ' opens fid 4 with isNew set. True is returned whether the dialog is accepted or
        ' cancelled.
        Dim editor = New GroundLineEditor(Me, _groundLineLayer, _groundLineLayer.FeatureCount - 1, isNew:=True)
        editor.ShowDialog()
        If (editor.Result = True) Then
            Me.ForceFeatureChangeOnLayer(True, -1)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Called through the ControlPoints event. Every ground line is tested, and a cross goes at the
    ''' nearest point on each line that lies closer to pt than that line's own tolerance, so several
    ''' crosses can appear at once. With tol 5, a distance of 3 draws a cross; a distance of exactly
    ''' 5 does not, because the test is strict.
    ''' </summary>
    Private Sub PlotCrossNearPoint(ByVal raster As RasterM, ByVal g As IGraphics, ByVal pt As PointM)
        For i As Integer = 0 To _groundLineLayer.FeatureCount - 1
            Dim nearestPoint = _groundLineLayer.NearestPointOnPolyline(i, pt)
            Dim tol As Single = _groundLineLayer.GetElevPtTolerance(i)
            If nearestPoint.PointM.DistanceTo(pt) < tol Then nearestPoint.PointM.PlotGraphic(raster, g, DefaultSettings.Symbologies.ElevationControlPointsCross.GetActionSymbology)
        Next
    End Sub

#End Region

#End Region 'cross sections
#Region "Control Points"

    ''' <summary>
    ''' Takes the line's profile, turns it into points through the polygon-layer perimeter routine,
    ''' then adds one control point per point inside a progress window.
    ''' </summary>
    Private Sub CreateControlPointsUsingPolylineProfile(ByVal fid As Integer)
        Dim polylineProfile As Profile = _groundLineLayer.GetProfile(fid)
        Dim controlPoints As PointMs = PolygonElevationModificationLayer.ComputePerimeterPointsFromPerimeterProfile(_groundLineLayer, fid, polylineProfile)
        Dim geoms As New List(Of RasMapperLib.Feature)
        Using consolid As New PlotLayerConsolidator(SharedData.RasMapper)
            SimpleComputeWindow.Compute(Sub(reporter)
                                            Dim i As Integer = 0
                                            Dim newFids As New List(Of Integer)
                                            For Each pt In controlPoints
                                                ' On cancel, only the control points added during
                                                ' this run (tracked in newFids) are deleted; control
                                                ' points that existed before are kept.
                                                If reporter.CancelRequested Then
                                                    _groundLineLayer.ControlPoints.DeleteFeatureRange(newFids)
                                                    Exit Sub
                                                End If
                                                reporter.ReportMessage("Working on point " & (i + 1).ToString & "/" & controlPoints.Count.ToString, Global.Utility.Progress.MessageType.PlainText)
                                                _groundLineLayer.ControlPoints.AddFeature(New Point(pt))
                                                ' Assumes AddFeature appends, so the new point's
                                                ' index is FeatureCount - 1.
                                                newFids.Add(_groundLineLayer.ControlPoints.FeatureCount - 1)
                                                i += 1
                                                ' After 3 of 8 points, 3 / 8 * 100 = 37.5, which
                                                ' CInt rounds to 38 percent.
                                                reporter.ReportProgress(CInt(i / controlPoints.Count * 100))
                                            Next
                                        End Sub, "Creating Control Points", SharedData.RasMapper, True)
        End Using
    End Sub

#End Region


End Class
End Namespace
