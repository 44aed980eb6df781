' Three map editors for a river-hydraulics geometry: river reach centerlines, river station
' markers and storage area polygons. Each extends a generic polyline, point or polygon editor and
' overrides its hooks for context menus, overlay drawing and feature changes, closing and
' splitting. For rivers, closing an edited reach can trigger several steps in order: it may split
' a nearby reach and place a new junction, then re-evaluate reach connections, then optionally
' recompute cross-section reach lengths. Station markers snap to the nearest river line and ask
' for a station value. Storage areas can rebuild elevation-volume curves from terrain.
Imports System.Drawing
Imports System.Windows.Forms
Imports Utility.Geometry

Namespace EditLayers

    Public Class RiverEditor : Inherits PolylineFeatureEditor
        ''' <summary>
        ''' River layer this editor was built for. Every method reads or writes reach names,
        ''' junction links and cross sections through it and its Geometry.
        ''' </summary>
        Private ReadOnly _river As RasMapperLib.RASRiver
        Private ReadOnly _rasJxn As RASJunction

        Public Sub New(ByVal rivLayer As RasMapperLib.RASRiver)
            MyBase.New(rivLayer)
            _river = rivLayer
            _rasJxn = _river.Geometry.Junctions
        End Sub

        Public Overrides Sub OnTreeviewLayerRightClicked(ByVal cms As System.Windows.Forms.ContextMenuStrip)
            MyBase.OnTreeviewLayerRightClicked(cms)

            Dim tsiSetUpSta As New ToolStripMenuItem("Setup River Station Units", My.Resources.settings_16_sm,
                                                       Sub(ob, ev)
                                                           SetUpRiverStation()
                                                       End Sub)

            ' Index 4 places the item among the base class's layer menu entries. Insert throws if
            ' the menu has fewer than four items at this point.
            cms.Items.Insert(4, tsiSetUpSta)
        End Sub

        Private Sub SetUpRiverStation()
            Dim optionsForm As New MapperOptions(SharedData.RasMapper, MapperOptions.OptionCategory.ProjectGeneral)
            optionsForm.Show()
        End Sub

        Public Overrides Sub OnFeatureRightClicked(ByVal fid As Integer, ByVal hitPt As PointM, ByVal cms As System.Windows.Forms.ContextMenuStrip)
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)

            ' The base menu has a header item whose text contains the layer's type name and a
            ' colon. The new items go directly below it. If no such item is found, insertIdx stays
            ' 0 and they go in at positions 1 and 2.
            Dim classTypeName As String = _river.SimpleFeatureTypeName & ":"
            Dim insertIdx As Integer = 0
            For idx = 0 To cms.Items.Count - 1
                If cms.Items(idx).Text.Contains(classTypeName) Then
                    insertIdx = idx
                    Exit For
                End If
            Next
            insertIdx += 1

            Dim cmsName As New ToolStripMenuItem("  Rename River Reach", My.Resources.Rename_16,
                                                 Sub(ob, ev)
                                                     NameRiverReachPrompt(fid)
                                                 End Sub)
            cms.Items.Insert(insertIdx, cmsName)

            insertIdx += 1
            Dim cmsAutoXS As New ToolStripMenuItem("  Generate Cross Sections", My.Resources.xs_auto_16,
                                                 Sub(ob, ev)
                                                     GenerateCrossSectionsPrompt(fid)
                                                 End Sub)
            cms.Items.Insert(insertIdx, cmsAutoXS)
        End Sub

        Public Sub GenerateCrossSectionsPrompt(ByVal fid As Integer)

            ' Redraws caused by each added cross section are held back until the Using block ends,
            ' including on every early Exit Sub.
            Using suppressor As New FeatureChangedRedrawSuppressor(_river.Geometry.XS.FeatureEditor)
                Dim prompt As New ShowGetInput2
                prompt.Text = "Autogenerate XS Lines Perpendicular to River Reach"
                prompt.lblValue1.Text = "XS Spacing Distance " & SharedData.ShortLengthUnits.InParentheses & ":"
                prompt.lblValue2.Text = "XS Width " & SharedData.ShortLengthUnits.InParentheses & ":"
                prompt.Enum1 = ShowGetInput2.TextOrNumber.ePositiveNumber
                prompt.Enum2 = ShowGetInput2.TextOrNumber.ePositiveNumber
                prompt.ShowDialog()
                If Not prompt.Result Then Exit Sub
                Dim spacing As String = Trim(prompt.txtInput1.Text)
                Dim xsWidth As String = Trim(prompt.txtInput2.Text)
                ' Any blank, unparsable or non-positive entry cancels quietly, and nothing is
                ' added.
                If spacing = "" OrElse xsWidth = "" Then Exit Sub
                Dim spacingVal As Double
                If Not Double.TryParse(spacing, spacingVal) Then Exit Sub
                Dim xsWidthVal As Double
                If Not Double.TryParse(xsWidth, xsWidthVal) Then Exit Sub
                If spacingVal <= 0 OrElse xsWidthVal <= 0 Then Exit Sub

                Dim pl As Polyline = _river.GetPolyline(fid)
                Dim rivLength As Double = pl.Length
                Dim dist As New List(Of Double)

                ' Stations are measured from the polyline's first point, and the last one sits one
                ' spacing short of the end. Example: length 1000 and spacing 300 give
                ' Ceiling(700/300) = 3, so dist is 100, 400, 700. When the spacing is at least the
                ' length, the count is 0 or less and no sections are made.
                Dim numXS As Integer = CInt(Math.Ceiling((rivLength - spacingVal) / spacingVal))

                'Get the distances
                For cn = numXS - 1 To 0 Step -1
                    ' Filling from cn = numXS-1 down to 0 leaves dist in ascending order, which
                    ' PointsAtDistancesSorted is given directly.
                    dist.Add(rivLength - cn * spacingVal - spacingVal)
                Next

                Dim pts As List(Of PointOnPolyline) = pl.PointsAtDistancesSorted(dist)

                ' The local flow direction is taken from a chord running one full XS width either
                ' side of the station. It is clamped to the reach ends so that stations near an
                ' end still get a valid segment.
                Dim halfWidth As Double = xsWidthVal

                For cn = numXS - 1 To 0 Step -1

                    Dim sta As Double = dist(cn)
                    Dim pPOP As PointOnPolyline = pts(cn)

                    Dim startDist As Double = sta - halfWidth
                    Dim endDist As Double = sta + halfWidth
                    If startDist < 0 Then startDist = 0
                    If endDist > rivLength Then endDist = rivLength

                    Dim pStartPM As PointM = pl.PointAtDistance(startDist).PointM
                    Dim pEndPM As PointM = pl.PointAtDistance(endDist).PointM

                    Dim riverSeg As New SegmentM(pStartPM, pEndPM)

                    ' Each cross section is centered on the river point, with each end
                    ' xsWidthVal/2 away along the chord's unit perpendicular. Example: width 200
                    ' puts the ends 100 to either side, so the drawn line is 200 long.
                    Dim perpVec As PointM = riverSeg.PerpendicularUnitVector

                    'Establish ends of XS along the perpendicular
                    Dim pLeftEnd As PointM = New PointM(pPOP.PointM.X + perpVec.X * xsWidthVal * 0.5, pPOP.PointM.Y + perpVec.Y * xsWidthVal * 0.5)
                    Dim pRightEnd As PointM = New PointM(pPOP.PointM.X - perpVec.X * xsWidthVal * 0.5, pPOP.PointM.Y - perpVec.Y * xsWidthVal * 0.5)

                    Dim xsPolyline As New Polyline(New PointMs({pLeftEnd, pRightEnd}))
                    ' The second loop runs cn downward, so sections are added from the farthest
                    ' station back toward the start.
                    _river.Geometry.XS.AddFeature(xsPolyline)

                Next
                ' The bulk additions are dropped from undo/redo history rather than kept as
                ' individual undo steps.
                ClearUndoRedoStack()
            End Using

            ' This runs after the suppressor is disposed, so the cross-section layer is switched
            ' on once the batch is complete.
            _river.Geometry.XS.Checked = True

        End Sub
        ''' <summary>
        ''' While the user is moving vertices, this draws junction-radius circles at reach
        ''' endpoints. For the feature open for editing, a circle is drawn only at an end whose
        ''' vertex is part of the selection. Otherwise both ends of every selected reach get one.
        ''' </summary>
        Protected Overrides Sub RenderMovementOverlay(ByVal raster As RasterM, ByVal g As System.Drawing.Graphics)

            'Draw junction radius at endpoint connections
            MyBase.RenderMovementOverlay(raster, g)
            If Not MouseAction.HasControl Then Exit Sub

            Dim sf As SelectedFeature = ActiveLayer.SelectedFeatures.GetFirstOpenFeature
            If sf IsNot Nothing Then
                Dim fidNum As Integer = sf.FID
                Dim pl As RasMapperLib.Polyline = _river.GetPolyline(fidNum)
                If pl Is Nothing OrElse pl.Count < 2 Then Exit Sub
                If sf.Contains(0) Then
                    Dim pPM As PointM = pl.FirstPointM
                    ' Points go through Transformer, when one is set, before they are converted to
                    ' pixels.
                    If Transformer IsNot Nothing Then Transformer.TransformPointM(pPM)
                    DrawJunctionRadius(g, raster, pPM)
                End If
                If sf.Contains(pl.Count - 1) Then
                    Dim pPM As PointM = pl.LastPointM
                    If Transformer IsNot Nothing Then Transformer.TransformPointM(pPM)
                    DrawJunctionRadius(g, raster, pPM)
                End If
            Else
                For Each fidNum As Integer In ActiveLayer.SelectedFeatures.FIDs
                    Dim pl As RasMapperLib.Polyline = _river.GetPolyline(fidNum)
                    If pl Is Nothing OrElse pl.Count < 2 Then Exit Sub
                    Dim pPM1 As PointM = pl.FirstPointM
                    Dim pPM2 As PointM = pl.LastPointM
                    If Transformer IsNot Nothing Then
                        Transformer.TransformPointM(pPM1)
                        Transformer.TransformPointM(pPM2)
                    End If
                    DrawJunctionRadius(g, raster, pPM1)
                    DrawJunctionRadius(g, raster, pPM2)
                Next fidNum
            End If

        End Sub

        ''' <summary>
        ''' Draws junction circles at whichever end vertices are selected on each open, in-range
        ''' selected reach, so the user sees the snapping reach of a junction.
        ''' </summary>
        Public Overrides Sub RenderSelectedFeatureOptions(ByVal raster As RasterM, ByVal g As System.Drawing.Graphics)
            MyBase.RenderSelectedFeatureOptions(raster, g)
            For Each sf As SelectedFeature In _river.SelectedFeatures
                If sf.FID >= 0 AndAlso _
                   sf.FID < _river.FeatureCount AndAlso _
                   sf.IsOpen Then
                    Dim fidNum As Integer = sf.FID
                    Dim pl As RasMapperLib.Polyline = _river.GetPolyline(fidNum)
                    If pl Is Nothing OrElse pl.Count < 2 Then Exit Sub
                    If sf.Contains(0) Then
                        Dim pPM As PointM = pl.FirstPointM
                        If Transformer IsNot Nothing Then Transformer.TransformPointM(pPM)
                        DrawJunctionRadius(g, raster, pPM)
                    End If
                    If sf.Contains(pl.Count - 1) Then
                        Dim pPM As PointM = pl.LastPointM
                        If Transformer IsNot Nothing Then Transformer.TransformPointM(pPM)
                        DrawJunctionRadius(g, raster, pPM)
                    End If
                End If
            Next
        End Sub
        Private Sub DrawJunctionConnecting(ByVal g As System.Drawing.Graphics, ByVal raster As RasterM, ByVal junction As RasMapperLib.RASJunction)
        End Sub
        ''' <summary>
        ''' The radius is a fixed 30 map units converted to pixels by the cell size. Example: cell
        ''' size 5 gives 6 pixels, while cell size 20 gives 1 and nothing is drawn. The circle only
        ''' appears when it exceeds one pixel.
        ''' </summary>
        Private Sub DrawJunctionRadius(ByVal g As System.Drawing.Graphics, ByVal raster As RasterM, ByVal center As PointM)
            Dim selPen As Pen = DefaultSettings.Symbologies.Junctions.Pen
            Dim centerPt As System.Drawing.Point = raster.PixelPoint(center)
            Dim drawRadius As Integer = CInt(30 / raster.CellSize)
            If drawRadius > 1 Then
                g.DrawEllipse(selPen, centerPt.X - drawRadius, centerPt.Y - drawRadius, drawRadius * 2, drawRadius * 2)
            End If
        End Sub
        Protected Overrides Sub OnFeatureChanged(ByVal ev As RasMapperLib.FeatureChangedEventArgs)
            MyBase.OnFeatureChanged(ev)
            ' Adding or deleting a reach changes the network topology, so reach connections are
            ' evaluated again.
            If ev.ChangeType = FeatureChangedType.FeatureAdded OrElse _
               ev.ChangeType = FeatureChangedType.FeatureDeleted Then
                Dim offendingRivers As New List(Of Integer)
                _river.Geometry.EvaluateReachConnections(offendingRivers)
            End If
            ' The cross-section recompute waits until no reach is open for editing, so it does not
            ' run on every intermediate edit.
            If Not _river.SelectedFeatures.HasOpenedFeature Then
                Using New WaitCursor(SharedData.RasMapper)
                    _river.Geometry.XS.ComputeSetRRRSAllIfReachChanges(Nothing)
                End Using
            End If
        End Sub
        ''' <summary>
        ''' A reach may only close with a river name, a reach name and no default-name flag.
        ''' Otherwise the naming dialog's outcome becomes the return value, so cancelling it returns
        ''' False.
        ''' </summary>
        Protected Overrides Function OnFeatureClosing(ByVal fid As Integer) As Boolean
            If Not MyBase.OnFeatureClosing(fid) Then Return False
            If String.IsNullOrEmpty(_river.GetRiverName(fid)) OrElse _
                String.IsNullOrEmpty(_river.GetReachName(fid)) OrElse _
                _river.GetIsDefaultName(fid) Then
                Return NameRiverReachPrompt(fid)
            End If
            Return True
        End Function

        Protected Overrides Sub OnFeatureClosed(ByVal fid As Integer)
            MyBase.OnFeatureClosed(fid)

            ' Feature-changed events and redraws are suppressed while splits, junctions and
            ' lengths are updated, so the whole post-close work happens as one batch.
            Using New FeatureChangedEventFireSuppressor(Me)
                Using New FeatureChangedRedrawSuppressor(Nothing)
                    Using New WaitCursor(SharedData.RasMapper)

                        ' Potential junction splitting runs first, so that the connection
                        ' evaluation and reach lengths below see any reaches and junctions it
                        ' created.
                        ComputePromptPotentialJunction(fid)

                        Dim offendingRivers As New List(Of Integer)
                        _river.Geometry.EvaluateReachConnections(offendingRivers)

                        'Compute the XS distance along channel data
                        Dim rMap As Mapping.RiverMap = Nothing
                        If _river.Geometry.EditorSettings.UpdateXSReachLengths Then
                            If rMap Is Nothing Then rMap = _river.Geometry.CreateRiverMap(False)
                            ' Junction distances are recomputed between the reach's upstream and
                            ' downstream cross sections only when the reach has cross sections.
                            Dim r As Mapping.RiverMap.Reach = rMap.GetReach(fid)
                            If r.CrossSections.Count <> 0 Then
                                Dim common1 As Mapping.RiverMap.CrossSection = r.UpstreamCrossSection
                                Dim common2 As Mapping.RiverMap.CrossSection = r.DownstreamCrossSection
                                _river.Geometry.ComputeJunctionDistanceOnReach(common1.ID, common2.ID)
                            End If
                            ' Every cross section that intersects this reach (BPolylineIndex) gets
                            ' its reach lengths recomputed.
                            Dim xints As List(Of PolylineIntersection) = _river.Geometry.RiverXSIntersections(fid)
                            Dim xsIndicesToUpdate As New List(Of Integer)
                            For Each xint As PolylineIntersection In xints
                                xsIndicesToUpdate.Add(xint.BPolylineIndex)
                            Next
                            _river.Geometry.ComputeReachLengthsForXSs(xsIndicesToUpdate, Nothing)
                        End If

                    End Using
                End Using
            End Using

        End Sub

        Protected Overrides Sub OnFeatureReversed(ByVal fids As System.Collections.Generic.IEnumerable(Of Integer))
            MyBase.OnFeatureReversed(fids)
            ' Reversing a reach swaps which end is upstream, so all cross sections are reprocessed
            ' against the new direction.
            TryCast(_river.Geometry.XS.FeatureEditor, CrossSectionEditor).ProcessAllXSs()
        End Sub
        ''' <summary>
        ''' For each end of the closed reach that is not yet on a junction, this finds the nearest
        ''' point on any other reach. It may then offer to split that reach there and join both
        ''' through a new junction. It does nothing with one reach, or when both ends already
        ''' connect.
        ''' </summary>
        Private Sub ComputePromptPotentialJunction(ByVal fid As Integer)
            If _river.FeatureCount <= 1 Then Exit Sub
            Dim upIsJunc As Boolean = _river.UpstreamIsJunction(fid)
            Dim downIsJunc As Boolean = _river.DownstreamIsJunction(fid)
            If upIsJunc AndAlso downIsJunc Then Exit Sub

            Dim upPt As PointM = _river.GetPolyline(fid).FirstPointM
            Dim downPt As PointM = _river.GetPolyline(fid).LastPointM

            'Get nearest reach -- if dist is less than 30 feet, offer a connection point
            Dim closestUpPOP As RasMapperLib.PointOnPolyline = Nothing
            Dim closestDownPOP As RasMapperLib.PointOnPolyline = Nothing
            Dim distFromUpPointToPOP As Double = Double.MaxValue
            Dim distFromDownPointToPOP As Double = Double.MaxValue
            Dim upSplitRivIdx As Integer = -1
            Dim downSplitRivIdx As Integer = -1

            If Not upIsJunc Then

                For cn = 0 To _river.FeatureCount - 1
                    If cn = fid Then Continue For
                    Dim dist As Double = 0
                    Dim POP As RasMapperLib.PointOnPolyline = _river.GetPolyline(cn).NearestPointOnPolyline(upPt, dist)
                    If dist < distFromUpPointToPOP Then
                        distFromUpPointToPOP = dist
                        upSplitRivIdx = cn
                        closestUpPOP = POP
                    End If
                Next cn
                ' The upstream and downstream searches each keep their own best distance, starting
                ' at Double.MaxValue. The second search re-reads FeatureCount, so it also sees any
                ' reaches created by an upstream split.
                If PotentialPromptSplit(upSplitRivIdx, distFromUpPointToPOP, closestUpPOP) Then
                    SplitAddJunction(upSplitRivIdx, closestUpPOP, fid, True)
                End If

            End If

            If Not downIsJunc Then

                For cn = 0 To _river.FeatureCount - 1
                    If cn = fid Then Continue For
                    Dim dist As Double = 0
                    Dim POP As RasMapperLib.PointOnPolyline = _river.GetPolyline(cn).NearestPointOnPolyline(downPt, dist)
                    If dist < distFromDownPointToPOP Then
                        distFromDownPointToPOP = dist
                        downSplitRivIdx = cn
                        closestDownPOP = POP
                    End If
                Next cn
                If PotentialPromptSplit(downSplitRivIdx, distFromDownPointToPOP, closestDownPOP) Then
                    SplitAddJunction(downSplitRivIdx, closestDownPOP, fid, False)
                End If

            End If

        End Sub

        ''' <summary>
        ''' Returns True only when the user answers Yes. The end must lie within 30 units of the
        ''' candidate reach, and the nearest point must be more than 30 units along that reach from
        ''' both of its ends. Example: on a 500-long reach, a point 20 along gives Min(20, 480) =
        ''' 20, so there is no prompt. A point 200 along gives 200, so the user is asked.
        ''' </summary>
        Private Function PotentialPromptSplit(ByVal splitRivIdx As Integer, ByVal distFromTarget As Double, ByVal closestPoint As RasMapperLib.PointOnPolyline) As Boolean
            If splitRivIdx >= 0 AndAlso _
               distFromTarget < 30 Then
                Dim pl As RasMapperLib.Polyline = _river.GetPolyline(splitRivIdx)
                Dim dist As Double = pl.DistanceAlong(closestPoint)
                dist = Math.Min(dist, pl.Length - dist)
                If dist > 30 Then
                    Dim prompt As New ShowMessage("Would you like to split the river '" & _
                                                  _river.GetRivReachName(splitRivIdx) & _
                                                  "' and create a junction?")
                    prompt.Text = "Create a New Junction"
                    prompt.btnCancel.Text = "No"
                    prompt.btnOK.Text = "Yes"
                    prompt.ShowDialog()
                    If prompt._result Then Return True
                End If
            End If
            Return False
        End Function

        Private Sub SplitAddJunction(ByVal splitRivIdx As Integer, ByVal splitRivPoP As RasMapperLib.PointOnPolyline, ByVal connectRivIdxToJunction As Integer, ByVal connectRivIsUpstream As Boolean)
            Dim upperPart, lowerPart As Integer
            ' The split reach's indices come back in upperPart and lowerPart.
            SplitPolylineWithUndo(splitRivIdx, splitRivPoP, upperPart, lowerPart, False)
            ' The lower piece now holds the old reach's downstream end, so it takes over any
            ' downstream junction the upper piece inherited.
            If _river.DownstreamIsJunction(upperPart) Then
                Dim downstreamJxnID As String = _river.GetDownstreamJunction(upperPart)
                _river.SetDownstreamJunction(lowerPart, downstreamJxnID)
            End If
            'Add a junction, the free rivers to it, center the junction by averaging endpoints
            Dim synthesizeJunctionX As Double = 0
            Dim synthesizeJunctionY As Double = 0
            ' The junction position is a weighted average: the split point counts twice and the
            ' connecting reach's end once. Example: split at (0,0) and connecting end at (30,0)
            ' give (10,0).
            synthesizeJunctionX += (2 * _river.GetPolyline(upperPart).LastPointM.X)
            synthesizeJunctionY += (2 * _river.GetPolyline(upperPart).LastPointM.Y)

            Dim connectRiv As RasMapperLib.Polyline = _river.GetPolyline(connectRivIdxToJunction)
            If connectRivIsUpstream Then
                synthesizeJunctionX += connectRiv.FirstPointM.X
                synthesizeJunctionY += connectRiv.FirstPointM.Y
            Else
                synthesizeJunctionX += connectRiv.LastPointM.X
                synthesizeJunctionY += connectRiv.LastPointM.Y
            End If
            'Synthesize and name a junction
            With _river.Geometry.Junctions
                .AddFeature(New RasMapperLib.Point(synthesizeJunctionX / 3, synthesizeJunctionY / 3))
                Dim idstr As String = .GetFeatureName(.FeatureCount - 1)
                .SetJunctionName(idstr)
                ' The name is read again after SetJunctionName. The ID linked to the reaches is
                ' then whatever name the new junction holds after naming.
                idstr = .GetFeatureName(.FeatureCount - 1)
                _river.SetDownstreamJunction(upperPart, idstr)
                _river.SetUpstreamJunction(lowerPart, idstr)
            End With
            If connectRivIsUpstream Then
                _river.SetUpstreamJunction(connectRivIdxToJunction, _river.Geometry.Junctions.GetFeatureName(_river.Geometry.Junctions.FeatureCount - 1))
            Else
                _river.SetDownstreamJunction(connectRivIdxToJunction, _river.Geometry.Junctions.GetFeatureName(_river.Geometry.Junctions.FeatureCount - 1))
            End If
            ' Both new pieces go through close processing, and every cross section then has its
            ' river and reach reassigned from geometry, because the reach it lies on may have
            ' changed.
            FeatureClosedInternal(upperPart)
            FeatureClosedInternal(lowerPart)

            For cn = 0 To _river.Geometry.XS.FeatureCount - 1
                _river.Geometry.XS.SetRiverReachGeospatially(cn, False)
            Next cn
        End Sub

        ''' <summary>
        ''' Proposes reachName plus "-" and the given label, made valid, then keeps prompting until
        ''' the user's trimmed entry comes back from EnsureValidReachName unchanged. A name that is
        ''' too long or already taken is shown again in adjusted form. Example: "Main" proposes
        ''' "Main-Lower".
        ''' </summary>
        Private Function GetReachName(ByVal rivName As String, ByVal reachName As String, ByVal upperORlower As String) As String
            Dim reachSuffix As String = "-" & upperORlower
            Dim newReachName As String = reachName & reachSuffix
            Dim rMap As Mapping.RiverMap = _river.Geometry.CreateRiverMap(True)
            Dim r As Mapping.RiverMap.River = rMap.GetRiver(rivName)
            newReachName = EnsureValidReachName(rivName, newReachName)

            Dim sPrompt As String = "Provide a unique name for the " & _
                                    upperORlower & " Reach " & _
                                    "(16 char. max)"

            newReachName = Trim(ShowPrompt.GetUserInput("Reach Name", sPrompt, newReachName))
            Dim orig As String
            Dim done As Boolean = False
            orig = newReachName
            newReachName = EnsureValidReachName(rivName, newReachName)
            If orig = newReachName Then done = True
            While Not done
                newReachName = Trim(ShowPrompt.GetUserInput("Reach Name", sPrompt, newReachName))
                orig = newReachName
                newReachName = EnsureValidReachName(rivName, newReachName)
                If orig = newReachName Then done = True
            End While

            Return newReachName
        End Function
        ''' <summary>
        ''' Names are limited to 16 characters and must be unique within the river. A clash gets a
        ''' counter appended, and the base is cut to leave room for one digit below 10, two below
        ''' 100, and three otherwise. Example: a taken "UpperMainStemRch" becomes
        ''' "UpperMainStemRc1", or "UpperMainStemRc2" if that is also taken.
        ''' </summary>
        Private Function EnsureValidReachName(ByVal rivName As String, ByVal reachName As String) As String

            Dim out As String = reachName
            Dim rMap As Mapping.RiverMap = _river.Geometry.CreateRiverMap(True)
            Dim r As Mapping.RiverMap.River = rMap.GetRiver(rivName)
            If reachName.Length > 16 Then
                out = Trim(Left(reachName, 16))
            End If
            If Not rMap.ContainsReach(r, out) Then Return out
            Dim enough As Boolean = False
            Dim suffixNum As Integer = 0
            While Not enough
                suffixNum += 1
                Dim backoff As Integer = 3
                If suffixNum < 100 Then backoff = 2
                If suffixNum < 10 Then backoff = 1
                out = reachName
                If reachName.Length > 16 - backoff Then
                    out = Trim(Left(reachName, 16 - backoff))
                End If
                out &= suffixNum.ToString
                If Not rMap.ContainsReach(r, out) Then
                    enough = True
                End If
            End While
            Return out
        End Function

        Public Function NameRiverReachPrompt(ByVal fid As Integer) As Boolean
            'This code sets the river name if it hasn't already been named
            _river.SelectedFeatures.ClearSelection()
            _river.SelectedFeatures.Add(fid)
            SharedData.RasMapper.RefreshPlot(False)

            Dim isDefaultName As Boolean = False
            Dim rivName As String = ""
            Dim reachName As String = ""
            If Not String.IsNullOrEmpty(_river.GetRiverName(fid)) Then
                rivName = _river.GetRiverName(fid)
                ' The dialog's third argument is True only when a river name exists and the
                ' default-name flag is False.
                If Not _river.GetIsDefaultName(fid) Then isDefaultName = True
            End If
            If Not String.IsNullOrEmpty(_river.GetReachName(fid)) Then
                reachName = _river.GetReachName(fid)
            End If
            Dim renameForm As New RiverEditorReachName(_river)
            renameForm.Initialize(rivName, reachName, isDefaultName)
            renameForm.ShowDialog()

            If renameForm.RiverAndReachOK Then
                ' Trimmed names are applied, and the whole river is renamed when the checkbox is
                ' set. Returns True only when the dialog confirms the names.
                _river.Geometry.RenameRiverReach(fid, renameForm.cboRiverName.Text.Trim, _
                                                renameForm.txtReachName.Text.Trim, renameForm.cbRenameEntireRiver.Checked)
                SharedData.RasMapper.PlotLayers(Nothing)
                Return True
            End If

            Return False

        End Function

        ''' <summary>
        ''' After a split, the new piece keeps the river name and is selected, and the user names it
        ''' as the "Lower" reach. Clearing its default-name flag keeps OnFeatureClosing from asking
        ''' again.
        ''' </summary>
        Public Overrides Sub OnPolylineSplit(ByVal fIDKeep As Integer, ByVal fIDNew As Integer)
            MyBase.OnPolylineSplit(fIDKeep, fIDNew)
            _river.SetRiverName(fIDNew, _river.GetRiverName(fIDKeep))
            _river.SelectedFeatures.ClearSelection()
            _river.SelectedFeatures.Add(fIDNew)
            SharedData.RasMapper.RefreshPlot(False)
            _river.SetReachName(fIDNew, Me.GetReachName(_river.GetRiverName(fIDKeep), _
                                                           _river.GetReachName(fIDKeep), "Lower"))
            _river.SetIsDefaultName(fIDNew, False)
        End Sub

    End Class

    Public Class RiverStationEditor : Inherits PointFeatureEditor
        Private _riverStations As RiverStations
        Public Sub New(ByVal rivSta As RiverStations)
            MyBase.New(rivSta)
            _riverStations = rivSta
        End Sub
        ''' <summary>
        ''' Each added or moved marker without a user station (NaN) prompts for one.
        ''' River-station-dependent cross-section values are recomputed for every change, deletions
        ''' included.
        ''' </summary>
        Protected Overrides Sub OnFeatureChanged(ByVal ev As RasMapperLib.FeatureChangedEventArgs)
            MyBase.OnFeatureChanged(ev)
            If Not ev.ChangeType = FeatureChangedType.FeatureDeleted Then
                For Each fid As Integer In ev.FeatureIndicesChanged
                    If Single.IsNaN(_riverStations.GetUserStation(fid)) Then PromptSetUserSta(fid)
                Next
            End If
            _riverStations.Geometry.XS.ComputeSetRRRSAll(Nothing)
        End Sub

        Public Overrides Function ModifyMouseUpPosition(mousePt As PointM, raster As RasterM) As PointM
            'Snap to nearest point on river
            Dim rivLayer As RasMapperLib.RASRiver = _riverStations.Geometry.River
            Dim returnedPoint As PointM
            ' Snap tolerance is just over five cells, for example 10.02 map units at cell size 2.
            ' The point snaps to the nearest point on any river reach strictly closer than that.
            ' Otherwise the raw mouse point is returned.
            Dim tol As Double = raster.CellSize * 5.01
            Dim bestDist As Double = tol
            For cn = 0 To rivLayer.FeatureCount - 1
                Dim dist As Double
                Dim pop As PointOnPolyline = rivLayer.GetPolyline(cn).NearestPointOnPolyline(mousePt, dist)
                If dist < bestDist Then
                    returnedPoint = pop.PointM
                    bestDist = dist
                End If
            Next

            If bestDist < tol Then
                Return returnedPoint
            End If

            Return mousePt
        End Function

        Private Sub PromptSetUserSta(ByVal fid As Integer)
            Dim val As Single
            ' Cancelling or entering non-numeric text makes the parse fail, so the station stays
            ' unset and is asked for again on the next change.
            If Single.TryParse(InputBox("Set a River Station Marker Value", "River Mile Marker"), val) Then _riverStations.SetUserStation(fid, val)
        End Sub

    End Class

    Public Class StorageAreaEditor : Inherits PolygonFeatureEditor
        Private ReadOnly _storageArea As RASStorageArea
        Public Sub New(ByVal storageArea As RASStorageArea)
            MyBase.New(storageArea)
            _storageArea = storageArea
        End Sub
        Public Overrides Sub OnTreeviewLayerRightClicked(ByVal cms As System.Windows.Forms.ContextMenuStrip)
            MyBase.OnTreeviewLayerRightClicked(cms)
            Dim enableCms As Boolean = False
            If _storageArea.FeatureCount > 0 Then
                enableCms = True
            End If
            Dim menuItemComputeElevVolCurv As New ToolStripMenuItem("Compute Elevation-Volume Data", My.Resources.PlotCurve_16,
                                                                    Sub(ob, ev)
                                                                        ExtractVolElev()
                                                                    End Sub)
            ' The item goes in at index 4, the same place as on the river layer menu. It is
            ' disabled when the layer has no storage areas.
            cms.Items.Insert(4, menuItemComputeElevVolCurv)
            menuItemComputeElevVolCurv.Enabled = enableCms
        End Sub
        Public Overrides Sub OnFeatureRightClicked(ByVal fid As Integer, ByVal hitPt As PointM, ByVal cms As System.Windows.Forms.ContextMenuStrip)
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)
            cms.Items.Add("  Compute Elevation-Volume Data", My.Resources.PlotCurve_16,
                          Sub(ob, ev)
                              ' Computes curves for every selected storage area, not only the one
                              ' under the cursor.
                              ExtractVolElev(_storageArea.SelectedFeatures.FIDs)
                          End Sub)
        End Sub
        ''' <summary>
        ''' With no list, every storage area's elevation-volume curve is rebuilt from terrain.
        ''' </summary>
        Private Sub ExtractVolElev(Optional ByVal fids As IEnumerable(Of Integer) = Nothing)
            If fids Is Nothing Then
                For fid As Integer = 0 To _storageArea.FeatureCount - 1
                    _storageArea.SetVolumeElevationCurveTrackTerrain(fid)
                Next fid
            Else
                For Each fid As Integer In fids
                    _storageArea.SetVolumeElevationCurveTrackTerrain(fid)
                Next fid
            End If
        End Sub
        ''' <summary>
        ''' A storage area still flagged with a default name cannot close until the naming prompt
        ''' succeeds.
        ''' </summary>
        Protected Overrides Function OnFeatureClosing(ByVal fid As Integer) As Boolean
            If Not MyBase.OnFeatureClosing(fid) Then Return False
            If _storageArea.GetIsDefaultName(fid) Then Return _storageArea.PromptSetFeatureName(fid, "")
            Return True
        End Function
        Protected Overrides Sub OnFeatureClosed(ByVal fid As Integer)
            MyBase.OnFeatureClosed(fid)
            Dim autoEVCurvePrompt As Boolean = _storageArea.GetAutoUpdate(fid)

            Dim extractVolElev As Boolean = _storageArea.Geometry.EditorSettings.UpdateSAEV
            ' The curve is rebuilt when either the per-feature auto-update flag or the global
            ' editor setting is on. Reach connections are evaluated again in every case.
            If autoEVCurvePrompt Then extractVolElev = True

            If extractVolElev Then
                _storageArea.SetVolumeElevationCurveTrackTerrain(fid)
            End If
            _storageArea.Geometry.EvaluateReachConnections(Nothing)

        End Sub


    End Class

End Namespace
