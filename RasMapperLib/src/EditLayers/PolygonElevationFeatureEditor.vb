' Edits polygon elevation-modification features. It stamps the editor's current mode, value,
' tolerance and flags onto each newly added polygon, adds right-click actions to edit, bulk-set or
' convert polygons, and can insert rectangles instead of drawn polygons. In rectangle mode, a
' hidden rectangle layer and editor supply the overlay size and rotation and host the
' RectangleEditor dialog. The dialog's result is copied into the polygon layer through undoable
' add and replace operations. The Current* properties act as defaults for new features and are
' updated whenever a bulk-set menu action succeeds, and the constructor hooks the control-point
' layer so crosses are drawn near polygon boundaries.
Imports Utility.Extensions
Imports Utility.Geometry

Namespace EditLayers
    Public Class PolygonElevationFeatureEditor
        Inherits PolygonFeatureEditor

#Region "Default Elevation Mode-Features"

        ''' <summary>
        ''' Default elevation value 
        ''' </summary>
        Private Const DefaultElevationValue As Single = 0.0!
        ''' <summary>
        ''' Value stamped onto each newly added polygon; the "Set Elevation for Selected" menu
        ''' overwrites it with the last value successfully entered.
        ''' </summary>
        Private _CurrentElevationValue As Single = DefaultElevationValue

        ''' <summary>
        ''' Gets/Sets CurrentElevationValue
        ''' </summary>
        Public Property CurrentElevationValue() As Single
            Get
                Return _CurrentElevationValue
            End Get
            Set(ByVal value As Single)
                _CurrentElevationValue = value
            End Set
        End Property


        ''' <summary>
        ''' Default elevation mode
        ''' </summary>
        Private Const DefaultElevationMode As ElevationModificationType = ElevationModificationType.SetValue
        ''' <summary>
        ''' Mode stamped onto new polygons; replaced by the mode last picked in the "Set
        ''' Modification Mode for Selected" menu.
        ''' </summary>
        Private _CurrentElevationMode As ElevationModificationType = DefaultElevationMode

        ''' <summary>
        ''' Gets/Sets CurrentElevationMode
        ''' </summary>
        Public Property CurrentElevationMode() As ElevationModificationType
            Get
                Return _CurrentElevationMode
            End Get
            Set(ByVal value As ElevationModificationType)
                _CurrentElevationMode = value
            End Set
        End Property


        ''' <summary>
        ''' Elevation point tolerance given to new polygons; seeded from the layer's
        ''' DefaultElevPtTol in the constructor.
        ''' </summary>
        Private _CurrentElevPtTol As Single

        ''' <summary>
        ''' Gets/Sets ElevationPtTolerance
        ''' </summary>
        Public Property CurrentElevPtTol() As Single
            Get
                Return _CurrentElevPtTol
            End Get
            Set(ByVal value As Single)
                _CurrentElevPtTol = value
            End Set
        End Property

        ''' <summary>
        ''' Copied to each new drawn polygon as its generate-boundary-elevations flag; rectangles
        ''' inserted in rectangle mode always get False.
        ''' </summary>
        Public Property GenerateElevPts As Boolean = True
        ''' <summary>
        ''' Applied only to new polygons whose geometry carries Z values; rectangle inserts always
        ''' get False.
        ''' </summary>
        Public Property UseShapeFileZ As Boolean = True
#End Region
        ''' <summary>
        ''' Same object passed to the base editor, kept with its concrete type to reach the
        ''' elevation-specific getters and setters.
        ''' </summary>
        Private _polyLayer As PolygonElevationModificationLayer
        ''' <summary>
        ''' Never shown as a layer; its overlay width, height and rotation size the rectangle
        ''' preview and inserts, and its layer temporarily holds the rectangle being edited.
        ''' </summary>
        Private _rectangleEditor As RectangleElevationFeatureEditor
        Public Sub New(pft As PolygonElevationModificationLayer)
            MyBase.New(pft)
            _polyLayer = pft
            ' The tolerance field has no initializer, so without this line it would start at zero.
            Me.CurrentElevPtTol = _polyLayer.DefaultElevPtTol

            Dim rectLayer = New RectangleElevationModificationLayer("")
            _rectangleEditor = New RectangleElevationFeatureEditor(rectLayer) ' This layer is hidden and does not usually render

            ' If a mouse is clicked, and its near to a cross point we need to draw the cross point
            AddHandler _polyLayer.ControlPoints.NotifyPlotCrossInEditor, AddressOf PlotCrossNearPoint
        End Sub


        ''' <summary>
        ''' For changing the current elevation for selected features.  
        ''' </summary>
        ''' <param name="ev"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub OnFeatureChanged(ev As FeatureChangedEventArgs)
            MyBase.OnFeatureChanged(ev)

            ' Only additions are stamped; edits or deletions leave per-feature attributes
            ' untouched.
            If ev.ChangeType = FeatureChangedType.FeatureAdded Then
                For Each fid In ev.FeatureIndicesChanged
                    _polyLayer.SetElevationModificationType(fid, Me.CurrentElevationMode)
                    _polyLayer.SetElevationModificationValue(fid, Me.CurrentElevationValue)
                    _polyLayer.SetElevPtTolerance(fid, Me.CurrentElevPtTol)
                    _polyLayer.SetGenerateBoundaryElevs(fid, Me.GenerateElevPts)
                    ' Polygons without Z never get the flag set here, so they keep the layer's own
                    ' value.
                    If _polyLayer.Polygon(fid).HasZ Then _polyLayer.SetUseShapeFileZ(fid, UseShapeFileZ)
                Next
            End If

        End Sub
        Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)

            ' Nothing is added when no feature is selected, even though the click hit fid.
            If _polyLayer.SelectedFeatures.Count = 0 Then Return

            'This is a polygon layer, add the polygon info only
            Dim selectedFIDs As List(Of Integer) = _polyLayer.SelectedFeatures.CopyFIDs
            Dim tableName As String = _polyLayer.SimpleFeatureTypeName & ":"

            'Find index to add menu items            
            Dim ml As Integer = 0
            ' Finds the first item whose text contains this feature's menu title, and the new
            ' items go right after it. If none matches, ml stays 0 and insertion starts at index
            ' 1; e.g. a title at index 2 puts the four items at 3 to 6 and the separator at 7.
            For itemIdx As Integer = 0 To cms.Items.Count - 1
                If cms.Items(itemIdx).Text.Contains(MyBase.ActiveLayer.GetCMSTitle(fid)) Then
                    ml = itemIdx
                    Exit For
                End If
            Next
            ml += 1

            Dim editModificationItem As New ToolStripMenuItem("  Edit Polygon Modification", My.Resources.Edit_table_16,
                                                Sub(ob As Object, ev As EventArgs)
                                                    ' Edits only the right-clicked polygon, not the
                                                    ' whole selection.
                                                    Dim pme As New PolygonEditor(Me, _polyLayer, fid, False)
                                                    pme.ShowDialog()
                                                End Sub)
            cms.Items.Insert(ml, editModificationItem)

            ml += 1
            Dim ctfpTxt = "  Create Control Points from Polygon Profile"
            Dim ctfp = New ToolStripMenuItem(ctfpTxt, Nothing,
                                             Sub(ob As Object, ev As EventArgs)
                                                 CreateControlPointsUsingPolygonProfile(fid)
                                             End Sub)
            cms.Items.Insert(ml, ctfp)

            ml += 1
            Dim setElevTxt = "  Set Elevation for Selected"
            Dim setElev As New ToolStripMenuItem(setElevTxt, Nothing,
                                                 Sub(ob As Object, ev As EventArgs)
                                                     Dim inputDialog As New ShowGetInput("Set Elevation Value", "Enter an Elevation Value:", Me.CurrentElevationValue.ToString, ShowGetInput.TextOrNumber.RealNumber, Nothing, 0)
                                                     inputDialog.ShowDialog()
                                                     If inputDialog.Success Then
                                                         Dim inputElevation As String = inputDialog.txtInput.Text
                                                         ' Empty input, like a cancelled dialog, leaves all
                                                         ' values unchanged.
                                                         If String.IsNullOrEmpty(inputElevation) Then Return
                                                         ' The word nodata is turned into -9999 before
                                                         ' parsing so it can be stored as a number.
                                                         If inputElevation.RoughlyEquals("nodata") Then
                                                             inputElevation = (-9999.0F).ToString
                                                         End If

                                                         Dim elevationValue As Single = DefaultElevationValue
                                                         ' Text that does not parse as Single is dropped
                                                         ' silently; on success the value becomes the default
                                                         ' for later polygons and is written to every polygon
                                                         ' in the snapshot.
                                                         If Single.TryParse(inputElevation, elevationValue) Then
                                                             Me.CurrentElevationValue = elevationValue
                                                             For Each selFid In selectedFIDs
                                                                 _polyLayer.SetElevationModificationValue(selFid, elevationValue)
                                                             Next
                                                         End If
                                                     End If
                                                 End Sub)
            cms.Items.Insert(ml, setElev)

            ml += 1
            Dim setTypetxt = "  Set Modification Mode for Selected"
            Dim setElevTyp As New ToolStripMenuItem(setTypetxt, Nothing,
                                                    Sub(ob As Object, ev As EventArgs)
                                                        Dim modTypes = ElevationStringToModtype.GetDescriptions
                                                        Dim ddl As New SelectFromDropdown(Of String)(modTypes, 0)
                                                        ddl.ShowDialog()
                                                        If ddl.Success Then
                                                            ' Maps the chosen description back to an
                                                            ' ElevationModificationType, stores it as the
                                                            ' default and applies it to every snapshotted
                                                            ' polygon.
                                                            Me.CurrentElevationMode = ElevationStringToModtype.GetModEnum(ddl.SelectedItem)
                                                            For Each selFid In selectedFIDs
                                                                _polyLayer.SetElevationModificationType(selFid, Me.CurrentElevationMode)
                                                            Next
                                                        End If
                                                    End Sub)
            cms.Items.Insert(ml, setElevTyp)

            ml += 1
            'insert a separator here.
            Dim elevSeparator As New ToolStripSeparator
            cms.Items.Insert(ml, elevSeparator)

        End Sub


#Region "Rectangle Selector"
        ''' <summary>
        ''' We render the rectangle again with the new properties, but we have already rendered it the last state so change the order here with regard to the base editor
        ''' </summary>
        ''' <param name="raster"></param>
        ''' <param name="g"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub RenderAddNewOverlay(ByVal raster As RasterM, ByVal g As IGraphics)
            ' Drawn polygons use the base preview; only rectangle mode draws its own.
            If Not _polyLayer.InsertAsRectangle Then
                MyBase.RenderAddNewOverlay(raster, g)
                Return
            End If

            Dim stl = ActionSymbology

            Dim initialPoint = MouseAction.InitialPoint
            ' The start point goes through the transformer, when one is set, before the preview
            ' rectangle is built at it.
            If Me.Transformer IsNot Nothing Then Me.Transformer.TransformPointM(initialPoint)

            ' If the rectangle editor is editing the feature, we don't need to draw this
            If _rectangleEditor.ActiveLayer.SelectedFeatures.GetFirstOpenFeature Is Nothing Then
                ' Uses the same overlay width, height and rotation that AddNewFeature uses, so the
                ' preview matches what a click inserts.
                Dim rf As New RectangleFeature(initialPoint, _rectangleEditor.OverlayWidth, _rectangleEditor.OverlayHeight, _rectangleEditor.OverlayAngleRotation)
                rf.PlotFeature(raster, g, stl, Nothing)
            End If

        End Sub

        ''' <summary>
        ''' Adds new rectangle and then opens editor to allow setting of parameters of the polygon
        ''' </summary>
        ''' <returns></returns>
        Protected Overrides Function AddNewFeature(raster As RasterM, mousePt As PointM, Optional allowToleranceRejections As Boolean = True) As Boolean
            If _polyLayer.InsertAsRectangle Then
                ' Rectangle mode builds the rectangle at the click point and discretizes it to a
                ' polygon before adding.
                Dim newRectangle = New RectangleFeature(mousePt, _rectangleEditor.OverlayWidth, _rectangleEditor.OverlayHeight, _rectangleEditor.OverlayAngleRotation)
                Dim newPoly = newRectangle.DiscretizeToPolygon
                ' The new feature lands at index FeatureCount, so fid is captured before the add;
                ' the cancel path below undoes until the count drops back to it.
                Dim fid = _polyLayer.FeatureCount
                Dim sf As New SelectedFeature(fid)

                Dim add As New EditOperations.AddFeature(Me, fid, newPoly)
                ' The add goes onto the undo stack first. Cancelling the dialog later undoes it.
                ExecutePushUndo(add, False)
                ' Leaves only the new polygon selected.
                _polyLayer.SelectedFeatures.ClearSelection()
                _polyLayer.SelectedFeatures.Add(sf)
                ' Now open up the editor:
                Dim rectLayer = CType(_rectangleEditor.ActiveLayer, RectangleElevationModificationLayer)
                Dim RectEditor As RectangleEditor
                ' Temporary copy that the RectangleEditor dialog works on; it is removed from
                ' rectLayer once the dialog is accepted.
                rectLayer.AddFeature(newRectangle)
                ' If the rectangle actually got edited, transfer the rectangle into the poly and add in all the attributes
                Dim UpdatePolygon = Sub()
                                        ' Reads the edited rectangle back from index 0 and builds
                                        ' a closed ring from bounding-box entries 0, 2, 4 and 6,
                                        ' repeating entry 0 to close it.
                                        newRectangle = rectLayer.Rectangle(0)
                                        Dim newPotentialPoly As New PointMs
                                        newPotentialPoly.Add(newRectangle.ModificationBoundingBox(0))
                                        newPotentialPoly.Add(newRectangle.ModificationBoundingBox(2))
                                        newPotentialPoly.Add(newRectangle.ModificationBoundingBox(4))
                                        newPotentialPoly.Add(newRectangle.ModificationBoundingBox(6))
                                        newPotentialPoly.Add(newRectangle.ModificationBoundingBox(0))
                                        ' A replace is pushed only when the ring differs point by
                                        ' point from the polygon already added, so an unchanged
                                        ' rectangle adds no extra undo step.
                                        If Not (newPoly.CopyPoints.SequenceEqual(newPotentialPoly)) Then
                                            Dim poly = New Polygon(newPotentialPoly)
                                            Dim replaceFeature = New EditOperations.ReplaceFeature(Me, fid, poly)
                                            ExecutePushUndo(replaceFeature, False)

                                        End If
                                        ' Pass in all attributes
                                        _polyLayer.SetElevationModificationType(_polyLayer.FeatureCount - 1, rectLayer.GetElevationModificationType(0))
                                        ' Attributes go to the last feature, which relies on the
                                        ' new polygon still being at the end of the layer;
                                        ' generated boundary elevations and shapefile Z are forced
                                        ' off for rectangles.
                                        _polyLayer.SetElevationModificationValue(_polyLayer.FeatureCount - 1, rectLayer.GetElevationModificationValue(0))
                                        _polyLayer.SetFeatureName(_polyLayer.FeatureCount - 1, rectLayer.GetFeatureName(0))
                                        _polyLayer.SetGenerateBoundaryElevs(_polyLayer.FeatureCount - 1, False)
                                        _polyLayer.SetUseShapeFileZ(_polyLayer.FeatureCount - 1, False)
                                        ' Force RasMap to draw the polygon
                                        ForceFeatureChangeOnLayer(True, -1)
                                    End Sub
                ' UpdatePolygon is also handed to the dialog, so it can run before the dialog
                ' closes; it runs again on OK.
                RectEditor = New RectangleEditor(_rectangleEditor, rectLayer, rectLayer.FeatureCount - 1, True, True, UpdatePolygon)
                RectEditor.ShowDialog()

                If RectEditor.Result Then
                    UpdatePolygon.Invoke
                    ' Remove the temporary rectangle from the rectangle layer
                    If rectLayer.FeatureCount > 0 Then
                        ' Emptying the temporary layer lets the next insert again find its
                        ' rectangle at index 0.
                        rectLayer.DeleteFeature(0)
                    End If
                Else
                    ' On cancel, the add above (and any replace from Apply) is undone and taken
                    ' off the undo stack, so the layer returns to its earlier state.
                    Do While _polyLayer.FeatureCount > fid AndAlso Me.TryUndoWithoutRedo()
                    Loop
                End If

                ' True is returned whether the dialog was accepted or cancelled.
                Return True
            Else
                ' Drawn-polygon mode falls back to the base click-to-add behaviour.
                Return MyBase.AddNewFeature(raster, mousePt, allowToleranceRejections)
            End If
        End Function

        ''' <summary>
        ''' Adds new polygon and then opens editor to allow setting of parameters of the polygon
        ''' </summary>
        ''' <returns></returns>
        Protected Overrides Function FinishAddingPoints() As Boolean
            ' The base adds the drawn polygon; if that fails no dialog is shown.
            If MyBase.FinishAddingPoints() = False Then Return False
            ' Instead of automatically setting the values use the popup
            Dim PolyEditor As New PolygonEditor(Me, _polyLayer, _polyLayer.FeatureCount - 1, True)
            PolyEditor.ShowDialog()

            ' Redraws only on success; True is returned either way.
            If PolyEditor.Success Then ForceFeatureChangeOnLayer(True, -1)

            Return True
        End Function
#End Region


        ''' <summary>
        ''' Plots a cross at the nearest point on each polygon boundary that lies within the polygon's elevation point tolerance
        ''' </summary>
        ''' <param name="raster"></param>
        ''' <param name="g"></param>
        ''' <param name="pt"></param>
        ''' <remarks></remarks>
        Private Sub PlotCrossNearPoint(raster As RasterM, g As IGraphics, pt As PointM)
            ' Every polygon is checked, so one point may produce several crosses.
            For i = 0 To _polyLayer.FeatureCount - 1
                ' A point inside a polygon gets no cross for that polygon.
                If _polyLayer(i).Contains(pt) Then Continue For
                Dim nearPt = _polyLayer.NearestPointOnPolyline(i, pt)
                Dim criteria = _polyLayer.GetElevPtTolerance(i)
                ' Strict comparison against each polygon's own tolerance: with tolerance 5, a
                ' nearest point 3 away is crossed and one exactly 5 away is not.
                If nearPt.PointM.DistanceTo(pt) < criteria Then
                    nearPt.PointM.PlotGraphic(raster, g, DefaultSettings.Symbologies.ElevationControlPointsCross.GetActionSymbology)
                End If
            Next
        End Sub

        Public Overrides Sub MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs)
            MyBase.MouseWheel(sender, e)
            ' In rectangle mode the wheel also goes to the hidden rectangle editor, which holds
            ' the overlay sizes.
            If _polyLayer.InsertAsRectangle Then _rectangleEditor.MouseWheel(sender, e)
        End Sub

        Private Sub CreateControlPointsUsingPolygonProfile(fid As Integer)
            ' Uses the stored profile when present; otherwise one is computed from the perimeter.
            Dim polyProfile = _polyLayer.GetProfile(fid)
            If polyProfile Is Nothing Then
                ' try to compute profile.
                polyProfile = _polyLayer.ComputePerimeterProfile(fid, Nothing)
            End If
            ' Turns the profile into points along the perimeter, each of which becomes one control
            ' point.
            Dim perimeter = PolygonElevationModificationLayer.ComputePerimeterPointsFromPerimeterProfile(_polyLayer, fid, polyProfile)

            Dim newFeatures = New List(Of Feature)
            Using plc As New PlotLayerConsolidator(SharedData.RasMapper)
                SimpleComputeWindow.Compute(Sub(reporter As Global.Utility.Progress.ProgressReporter)
                                                Dim feno As Integer = 0

                                                Dim addedFIDs As New List(Of Integer)
                                                For Each pt In perimeter
                                                    If reporter.CancelRequested Then
                                                        ' On cancel, the points added so far are removed by
                                                        ' their recorded indices, so a cancelled run leaves
                                                        ' no partial set.
                                                        _polyLayer.ControlPoints.DeleteFeatureRange(addedFIDs)
                                                        Return
                                                    End If
                                                    ' feno counts finished points, so the message shows
                                                    ' the 1-based point being worked on.
                                                    reporter.ReportMessage("Working on point " & (feno + 1).ToString & "/" & perimeter.Count.ToString)
                                                    _polyLayer.ControlPoints.AddFeature(New Point(pt))
                                                    ' Each new control point is the last feature, so its
                                                    ' index is FeatureCount - 1 right after adding.
                                                    addedFIDs.Add(_polyLayer.ControlPoints.FeatureCount - 1)
                                                    feno += 1
                                                    ' Percent done; e.g. 10 of 40 points gives 25.
                                                    reporter.ReportProgress(CInt(feno / perimeter.Count * 100))
                                                Next
                                            End Sub, "Creating Control Points", SharedData.RasMapper, True)
                ' expand the new nodes
                _polyLayer.ControlPoints.CheckAllTheWayUp

                ' The tree selection moves to the control-point layer only when the main window
                ' exists.
                If SharedData.RasMapper IsNot Nothing Then
                    SharedData.RasMapper.tvw.SelectedNode = _polyLayer.ControlPoints
                End If
            End Using
        End Sub
    End Class
End Namespace
