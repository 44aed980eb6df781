' Provides polygon-specific editing on top of the generic feature editor. It adds context-menu
' commands (clip, buffer, filter, point editing, merge), rules for opening and closing a polygon
' for vertex editing, and the drag and add-vertex overlays. Each geometry command turns its result
' into edit operations and sends them through ExecutePushUndo, so the change can be undone.
' Multi-feature commands group their operations into one MultiEditOperation, which undoes them as
' a single step. The rewrite commands delete all stored points, then reinsert new points at index
' 0, and they clear the layer selection before pushing the edit.
Imports RasMapperLib.EditLayers.EditOperations
Imports System.Drawing
Imports System.Windows.Forms

Namespace EditLayers
    Public Class PolygonFeatureEditor
        Inherits FeatureEditor

        ''' <summary>
        ''' Typed reference to the same layer handed to the base constructor, so Polygon(fid) and
        ''' the selection can be used without casting.
        ''' </summary>
        Dim _polygonLayer As PolygonFeatureLayer

        Public Overrides ReadOnly Property Type As Type
            Get
                Return GetType(Polygon)
            End Get
        End Property

        Sub New(polyLayer As PolygonFeatureLayer)
            MyBase.New(polyLayer)
            _polygonLayer = polyLayer
        End Sub

        ''' <summary>
        ''' Adds polygon commands after the base menu items. Exactly one selected feature gets clip,
        ''' buffer, filter and point-editing commands; two or more get only Merge. Both clip
        ''' commands act on the right-clicked fid, which may differ from the selected feature.
        ''' </summary>
        Public Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
            MyBase.OnFeatureRightClicked(fid, hitPt, cms)

            If _polygonLayer.SelectedFeatures.Count = 0 Then Return

            If _polygonLayer.SelectedFeatures.Count = 1 Then
                ' "Preserve" keeps the clicked polygon whole and cuts it out of its neighbours;
                ' "Discard" cuts the neighbours out of the clicked polygon.
                cms.Items.Add("  Clip - Preserve", My.Resources.Clip_PreserveSelf_16, Sub(ob, ev) ClipOtherPolygons(fid))
                cms.Items.Add("  Clip - Discard", My.Resources.Clip_DiscardSelf_16, Sub(ob, ev) ClipSelf(fid))
                cms.Items.Add("  Buffer Polygon", My.Resources.ZoomOutDouble, Sub(ob, ev)
                                                                                  ' A cancelled dialog or non-numeric text fails
                                                                                  ' TryParse, so nothing is buffered. Negative
                                                                                  ' distances are passed through unchanged.
                                                                                  Dim bufferStr = InputBox("Enter a Buffer Distance for the polygon (a negative value will shrink).", "Distance", "0")
                                                                                  Dim buffDist As Double
                                                                                  If Double.TryParse(bufferStr, buffDist) Then
                                                                                      BufferSelf(fid, buffDist)
                                                                                  End If
                                                                              End Sub)

                cms.Items.Add("  Filter Polygon", My.Resources.Filter_16, Sub(ob, ev) Call ExportFilteredPolygons.FilterPrompt(Me))
                cms.Items.Add("  View/Edit Points", My.Resources.edit_xy, Sub(ob, ev) ReplacePolygonPrompt(fid))

                ' Debug-only command. It uses the first selected feature rather than fid, and it
                ' captures pg when the menu is built. All parts are added through one
                ' AddFeatureRange, which is a single undo step.
                If SharedData.DebugMode Then
                    Dim p = _polygonLayer.SelectedFeatures.FirstOrDefault
                    If p IsNot Nothing Then
                        Dim pg = _polygonLayer.Polygon(p.FID)
                        If pg.PartsCount > 1 Then
                            cms.Items.Add("  Explode Parts (DEBUG)", My.Resources.arrow_down, Sub(ob, ev)
                                                                                                 Dim pgs = pg.ExplodeMultipartPolygon(False)
                                                                                                 Me.ExecutePushUndo(New EditOperations.AddFeatureRange(Me, pgs.Select(Function(pg2) CType(pg2, Feature)).ToList()), True)
                                                                                             End Sub)
                        End If
                    End If
                End If

            ElseIf _polygonLayer.SelectedFeatures.Count > 1 Then
                cms.Items.Add("  Merge Selected", My.Resources.MergeFeatures_16, Sub(ob, ev) MergePolygons(_polygonLayer.SelectedFeatures.FIDs))
            End If
        End Sub

        ''' <summary>
        ''' Out-of-range fids are refused silently. Invalid polygons are refused with a message.
        ''' Multipart polygons open only in debug mode, and then only after a warning.
        ''' </summary>
        Protected Overrides Function CanOpenFeature(selFt As SelectedFeature) As Boolean
            Dim fid = selFt.FID
            If fid < 0 OrElse fid >= _polygonLayer.FeatureCount Then
                Return False
            End If

            Dim poly = _polygonLayer.Polygon(fid)
            If Not Polygon.IsValidPolygon(poly) Then
                MessageBox.Show("Polygon " & fid.ToString & " is invalid - cannot open for editing.")
                Return False
            ElseIf poly.PartsCount > 1 Then
                If SharedData.DebugMode Then
                    MessageBox.Show("Warning: Polygon " & fid.ToString & " has multiple parts - this won't open for editing in release mode.")
                    Return True
                Else
                    MessageBox.Show("Polygon " & fid.ToString & " has multiple parts - cannot open for editing.")
                    Return False
                End If
            End If

            Return True
        End Function

        ''' <summary>
        ''' Keeps a polygon open while its current geometry is invalid, even if the base would allow
        ''' closing.
        ''' </summary>
        Protected Overrides Function OnFeatureClosing(fid As Integer) As Boolean
            If Not MyBase.OnFeatureClosing(fid) Then Return False

            Return Polygon.IsValidPolygon(_polygonLayer.Polygon(fid))
        End Function

        ''' <summary>
        ''' A negative Area means the ring winds the other way, so the ring is reversed. A closed
        ''' polygon therefore always ends up with non-negative Area.
        ''' </summary>
        Protected Overrides Sub OnFeatureClosed(fid As Integer)
            MyBase.OnFeatureClosed(fid)

            Dim poly = _polygonLayer.Polygon(fid)
            If poly.Area < 0 Then
                Call _polygonLayer.SetFeature(fid, poly.Reverse())
            End If
        End Sub

        Protected Overrides Sub RenderInsertionOverlay(raster As RasterM, g As Graphics)
            RenderMouseSegmentInsertion(raster, g)
        End Sub

        ''' <summary>
        ''' Only selected vertices pass through Transformer, which gives them their dragged
        ''' positions; unselected neighbours stay where they are stored. Segments therefore stretch
        ''' from fixed ends to moved ends.
        ''' </summary>
        Protected Overrides Sub RenderMovementOverlay(raster As RasterM, g As Graphics)
            Dim symb = Me.ActionSymbology
            Dim hlSymb = SelectionSymbology

            Dim selFt = _polygonLayer.SelectedFeatures.GetFirstOpenFeature()
            If selFt IsNot Nothing Then
                Dim poly = _polygonLayer.Polygon(selFt.FID)

                If MouseAction.HasControl Then
                    ' Rings store the first point again at the end. Neighbour indices therefore
                    ' wrap around that duplicate. With five stored points (four unique), index 0
                    ' has previous neighbour 3, and index 4 has next neighbour 1.
                    For Each selPtIndex In selFt.SelectedPoints
                        Dim selPt = poly.PointM(selPtIndex) : Transformer.TransformPointM(selPt)
                        Dim n = selPtIndex - 1

                        If n = -1 Then n = poly.PointMCount - 2

                        If n >= 0 Then
                            Dim prevPt = poly.PointM(n)

                            ' If both ends of a segment move, it is drawn highlighted from this
                            ' side only. The next-neighbour test below skips selected neighbours
                            ' so the segment is not drawn twice.
                            If selFt.SelectedPoints.Contains(n) Then
                                Transformer.TransformPointM(prevPt)
                                Call New SegmentM(prevPt, selPt).PlotGraphic(raster, g, hlSymb)
                            Else
                                Call New SegmentM(prevPt, selPt).PlotGraphic(raster, g, symb)
                            End If
                        End If

                        n = selPtIndex + 1
                        If n = poly.PointMCount Then n = 1

                        ' The segment to an unselected next vertex is drawn here; a selected next
                        ' vertex draws this segment later as its previous one.
                        If n < poly.PointMCount AndAlso Not selFt.SelectedPoints.Contains(n) Then
                            Call New SegmentM(poly.PointM(n), selPt).PlotGraphic(raster, g, symb)
                        End If

                        selPt.PlotGraphic(raster, g, symb)
                    Next
                ElseIf MouseAction.HoveredFeature IsNot Nothing AndAlso MouseAction.HoveredFeature.IsOpen AndAlso MouseAction.HoveredFeature.SelectedPoints.Count = 1 Then
                    ' hovering over vertex
                    Dim ptIndex = MouseAction.HoveredFeature.SelectedPoints.First
                    If poly.PointMCount > ptIndex Then
                        poly.PointM(ptIndex).PlotGraphic(raster, g, symb)
                    End If
                End If
            Else
                ' With no open feature, a control drag moves whole selected polygons. Every point
                ' is transformed, and the first-to-last segment is drawn explicitly to close each
                ' outline.
                If MouseAction.HasControl Then
                    For Each fid In _polygonLayer.SelectedFeatures.FIDs
                        Dim poly = _polygonLayer.Polygon(fid)
                        For i = 0 To poly.SegmentCount - 1
                            Dim seg = poly.Segment(i)
                            Transformer.TransformPointM(seg.A)
                            Transformer.TransformPointM(seg.B)

                            seg.PlotGraphic(raster, g, symb.Pen)
                        Next

                        Dim ptA = poly.FirstPointM, ptB = poly.LastPointM
                        Transformer.TransformPointM(ptA)
                        Transformer.TransformPointM(ptB)
                        Dim segAB = New SegmentM(ptA, ptB)
                        segAB.PlotGraphic(raster, g, symb.Pen)
                    Next
                End If
            End If
        End Sub

        ''' <summary>
        ''' Draws a rubber band from the cursor to both ends of the insertion gap: the closing point
        ''' and the point before it. This previews a new vertex placed just before the ring closes.
        ''' </summary>
        Protected Overrides Sub RenderAddNewOverlay(raster As RasterM, g As Graphics)
            Dim symb = Me.ActionSymbology

            Dim curPt = MouseAction.InitialPoint
            If Transformer IsNot Nothing Then Transformer.TransformPointM(curPt)

            Dim selFt = _polygonLayer.SelectedFeatures.GetFirstOpenFeature()
            If selFt IsNot Nothing Then
                Dim poly = _polygonLayer.Polygon(selFt.FID)
                Call New SegmentM(poly.LastPointM, curPt).PlotGraphic(raster, g, symb)
                ' The second line needs at least three stored points; with fewer, Count - 2 would
                ' not be a separate earlier vertex.
                If poly.Count > 2 Then
                    Call New SegmentM(poly.PointM(poly.Count - 2), curPt).PlotGraphic(raster, g, symb)
                End If
            End If
        End Sub

#Region "Custom Polygon Editing"
        Public Sub FilterPolygonsPrompt(fids As IEnumerable(Of Integer))
            ' An empty reply or cancel returns at once. Text that is not a number, and tolerances
            ' of zero or less, are ignored without a message.
            Dim filterDistance As String = InputBox("Select a Filter tolerance", "Filter Tolerance", ".1")
            If String.IsNullOrEmpty(filterDistance) Then Return

            Dim tolerance As Double = 0.0
            If Double.TryParse(filterDistance, tolerance) Then
                If tolerance <= 0 Then Return
                FilterPolygons(fids, tolerance)
            End If
        End Sub

        ''' <summary>
        ''' For each polygon, all stored points are deleted (oldLine.Count includes the closing
        ''' duplicate), and the FilterXY output is inserted at index 0. All polygons share one undo
        ''' step. The features are then reported closed to the base.
        ''' </summary>
        Private Sub FilterPolygons(fids As IEnumerable(Of Integer), filterTolerance As Double)
            Dim edOps As New List(Of EditOperation)()

            For Each fid In fids
                Dim oldLine = _polygonLayer.Polygon(fid)
                Dim newLine = oldLine.FilterXY(filterTolerance)

                Dim selFt As New SelectedFeature(fid)
                selFt.OpenFeature()

                selFt.SelectAllPoints(oldLine.Count)

                edOps.Add(New DeletePointsOnFeature(Me, selFt))

                edOps.Add(New InsertPointsOnFeature(Me, fid, newLine, 0))
            Next

            _polygonLayer.ClearSelection()

            Me.ExecutePushUndo(New MultiEditOperation(Me, edOps), True)
            Me.FeatureClosedInternal(fids)
        End Sub

        ''' <summary>
        ''' Reads the geometry of every fid, merges it in one GeoProcessing call, and passes the
        ''' fids and a copy of the merged points to MergeHelperInternal, which applies the result.
        ''' </summary>
        Public Sub MergePolygons(fids As IEnumerable(Of Integer))
            Dim polys = (From fid In fids Select _polygonLayer.Polygon(fid)).ToList
            Dim merged = GeoProcessing.MergePolygons(polys, 1000)
            MergeHelperInternal(fids, merged.CopyPoints)
        End Sub

        ''' <summary>
        ''' A Nothing result from the buffer leaves the feature unchanged and adds no undo entry.
        ''' </summary>
        Public Sub BufferSelf(keyFID As Integer, dist As Double)
            Dim poly = _polygonLayer.Polygon(keyFID)
            Dim buffPoly As Polygon
            buffPoly = RasMapperLib.GeoProcessing.BufferPolygon(poly, dist, 1000)
            If buffPoly IsNot Nothing Then
                Me.ExecutePushUndo(New EditOperations.ReplaceFeature(Me, keyFID, buffPoly), False)
            End If
        End Sub


        ''' <summary>
        ''' Removes from the key polygon the area of every other polygon it truly intersects. The
        ''' cheap bounding-rectangle test runs before the exact Intersects test.
        ''' </summary>
        Public Sub ClipSelf(keyFID As Integer)
            Dim clipper = _polygonLayer.Polygon(keyFID)

            Dim overlapping As New List(Of Polygon)
            For i = 0 To _polygonLayer.FeatureCount - 1
                If i = keyFID Then Continue For

                Dim ft = _polygonLayer.Polygon(i)
                If clipper.MBROverlaps(ft) AndAlso clipper.Intersects(ft) Then
                    overlapping.Add(ft)
                End If
            Next

            ' Nothing overlaps, so there is nothing to remove and no undo entry.
            If overlapping.Count = 0 Then Return

            Dim newPoly = RasMapperLib.GeoProcessing.ClipPolygon(overlapping, clipper, 1000)

            If newPoly Is Nothing Then Return

            ' Empty or invalid results are dropped, which leaves the key polygon unchanged.
            If Not Polygon.IsValidPolygon(newPoly) Then Return

            If newPoly.PartsCount = 1 Then
                ' this is a valid polygon (clipper may be clipped up so no need to undo it?)
                Me.ExecutePushUndo(New EditOperations.ReplaceFeature(Me, keyFID, newPoly), False)
            Else
                ' The first part replaces the key feature, and the other parts become new
                ' features. With FeatureCount 10 and three parts, parts two and three get ids 10
                ' and 11, all in one undo step.
                Dim parts = newPoly.ExplodeMultipartPolygon(False)
                Dim opList As New List(Of EditOperation)
                opList.Add(New ReplaceFeature(Me, keyFID, parts.First))
                Dim nextFtID = _polygonLayer.FeatureCount
                For i = 1 To parts.Count - 1
                    opList.Add(New AddFeature(Me, nextFtID, parts(i)))
                    nextFtID += 1
                Next

                Me.ExecutePushUndo(New EditOperations.MultiEditOperation(Me, opList), False)
            End If

        End Sub

        ''' <summary>
        ''' Clips and erases other polygons by the passed-in polygon.
        ''' </summary>
        ''' <param name="keyFID"></param>
        Public Sub ClipOtherPolygons(keyFID As Integer)
            ' Cuts the key polygon out of each neighbour it intersects. ClipPolygon takes the
            ' cutter first and the target second here.
            Dim clipper = _polygonLayer.Polygon(keyFID)

            Dim opList As New List(Of EditOperation)

            Dim newParts As New List(Of Polygon)
            For i = 0 To _polygonLayer.FeatureCount - 1
                If i = keyFID Then Continue For

                Dim ft = _polygonLayer.Polygon(i)
                If clipper.MBROverlaps(ft) AndAlso clipper.Intersects(ft) Then
                    ' note that clipper will only have a single polygon ring in this case (selection really avoid multipart)

                    Dim clipped = RasMapperLib.GeoProcessing.ClipPolygon(clipper, ft, 1000)
                    ' A neighbour that is clipped away to nothing, or that cannot be clipped, is
                    ' left as it was rather than deleted.
                    If clipped Is Nothing OrElse clipped.PartsCount = 0 Then Continue For

                    If clipped.PartsCount = 1 Then
                        opList.Add(New EditOperations.ReplaceFeature(Me, New SelectedFeature(i), clipped))
                    Else
                        ' Only the first part replaces the neighbour in place. The extra parts are
                        ' held back and appended after the loop.
                        Dim parts = clipped.ExplodeMultipartPolygon(False)
                        opList.Add(New EditOperations.ReplaceFeature(Me, i, parts.First))
                        parts.RemoveAt(0)
                        newParts.AddRange(parts)
                    End If
                End If
            Next

            ' New ids start at the layer count read once before any operation runs. The appended
            ' features therefore number consecutively, for example 10, 11, 12 when the layer holds
            ' 10.
            Dim nextFtID = _polygonLayer.FeatureCount
            For i = 0 To newParts.Count - 1
                opList.Add(New EditOperations.AddFeature(Me, nextFtID, newParts(i)))
                nextFtID += 1
            Next

            ' An undo entry is pushed only when at least one neighbour changed.
            If opList.Count = 0 Then Return

            Me.ExecutePushUndo(New EditOperations.MultiEditOperation(Me, opList), False)
        End Sub

        ''' <summary>
        ''' Uses the same delete-all, insert-at-0 pattern as filtering, with reversed point order.
        ''' Every listed polygon is flipped in one undo step.
        ''' </summary>
        Public Sub ReversePolygons(fids As IEnumerable(Of Integer))
            Dim edOps As New List(Of EditOperation)()

            For Each fid In fids
                Dim oldLine = _polygonLayer.Polygon(fid)
                Dim newLine = oldLine.Reverse()

                Dim selFt As New SelectedFeature(fid)
                selFt.OpenFeature()

                selFt.SelectAllPoints(oldLine.Count)

                edOps.Add(New DeletePointsOnFeature(Me, selFt))

                edOps.Add(New InsertPointsOnFeature(Me, fid, newLine.CopyPoints(), 0))
            Next

            _polygonLayer.ClearSelection()

            Me.ExecutePushUndo(New MultiEditOperation(Me, edOps), True)
            Me.FeatureClosedInternal(fids)
        End Sub

        Public Sub ReplacePolygonPrompt(fID As Integer)
            ' The duplicated closing point is dropped so the form lists each vertex once. Edit
            ' changes pts in place, and fewer than three remaining points cancels the replacement.
            Dim pts = DirectCast(ActiveLayer.Feature(fID), Polygon).CopyPoints
            pts.Remove(pts.Last) ' A polygon must have the first point as the last

            Dim frm As New EditPoints(Nothing, True)
            Dim polyName = _polygonLayer.GetFeatureName(fID)

            frm.lblName.Text = polyName

            If frm.Edit(pts) Then
                If pts.Count >= 3 Then
                    Dim newPoly As New Polygon(pts)
                    ReplacePolygon(fID, newPoly)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Replaces one feature's geometry with the same delete-all, insert-at-0 pattern in one
        ''' undo step, then reports the feature closed to the base.
        ''' </summary>
        Public Sub ReplacePolygon(fID As Integer, newPolygon As Polygon)
            Dim edOps As New List(Of EditOperation)()

            Dim oldLine = _polygonLayer.Polygon(fID)

            Dim selFt As New SelectedFeature(fID)
            selFt.OpenFeature()

            selFt.SelectAllPoints(oldLine.Count)

            edOps.Add(New DeletePointsOnFeature(Me, selFt))

            edOps.Add(New InsertPointsOnFeature(Me, fID, newPolygon.CopyPoints(), 0))

            _polygonLayer.ClearSelection()

            Me.ExecutePushUndo(New MultiEditOperation(Me, edOps), True)
            Me.FeatureClosedInternal(fID)
        End Sub

#End Region

    End Class
End Namespace
