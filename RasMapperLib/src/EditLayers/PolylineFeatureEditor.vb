' Edits polyline features in a map layer: it rejects new lines that are too short, builds a
' right-click menu for split, reverse, merge, filter and point editing, and draws the overlays
' shown while editing. Each command is built from edit operations wrapped in a MultiEditOperation
' and passed to ExecutePushUndo, so one undo reverts it. FeatureClosedInternal then runs on the
' touched features. Merging first links the closest free endpoints in rounds through
' FindShortestEndpointPair, recording links in two dictionaries keyed by feature ID, and then
' walks that chain to join the points. Subclasses hook in through OnFeatureClosing,
' OnPolylineSplit and OnFeatureReversed.
Imports System.Drawing
Imports System.Windows.Forms

Namespace EditLayers
Public Class PolylineFeatureEditor

    Inherits FeatureEditor
    ''' <summary>
    ''' The same layer passed to the base constructor, kept with its polyline type so GetPolyline,
    ''' SelectedFeatures and naming calls need no cast.
    ''' </summary>
    Protected _polylineLayer As PolylineFeatureLayer

    Public Overrides ReadOnly Property Type() As Type
        Get
            Return GetType(Polyline)
        End Get
    End Property

    Public Sub New(polyFtLayer As PolylineFeatureLayer)
        MyBase.New(polyFtLayer)
        _polylineLayer = polyFtLayer
    End Sub


#Region "Create or close a new feature"

    'Customize the Creation of Polyline Features.  
    'The submerged classes should Override OnFeatureClosing and do their own stuff.

    Protected Overrides Function OnFeatureClosing(fid As Integer) As Boolean
        If MyBase.OnFeatureClosing(fid) = False Then Return False
        ' A line needs at least two points, so a feature with zero or one point is refused even
        ' after the base checks pass.
        If _polylineLayer.GetPolyline(fid).Count <= 1 Then Return False
        Return True
    End Function
#End Region

#Region "Context Menus"

    ''' <summary>
    ''' Nothing is added when no feature is selected. Split and View/Edit Points act on the
    ''' right-clicked fid and appear only for a single selection, and Merge appears only for two or
    ''' more. The other lambdas read SelectedFeatures.FIDs when clicked, not when the menu is built.
    ''' </summary>
    Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        If _polylineLayer.SelectedFeatures.Count = 0 Then Return
        Dim wordLines As String = "Line"
        If _polylineLayer.SelectedFeatures.Count > 1 Then wordLines = "Lines"

        ' The split happens at the point on this line nearest to hitPt, the clicked location.
        If _polylineLayer.SelectedFeatures.Count = 1 Then cms.Items.Add("  Split Selected Line", My.Resources.SplitLine_16, Sub(ob, ev) SplitLine(fid, hitPt))
        cms.Items.Add("  Reverse Selected " & wordLines, My.Resources.ReverseLine_16, Sub() ReverseLines(_polylineLayer.SelectedFeatures.FIDs))
        If _polylineLayer.SelectedFeatures.Count > 1 Then cms.Items.Add("  Merge Selected Lines", My.Resources.MergeFeatures_16, Sub() MergeLines(_polylineLayer.SelectedFeatures.FIDs))
        cms.Items.Add("  Filter Selected " & wordLines, My.Resources.Filter_16, Sub() FilterLinesPrompt(_polylineLayer.SelectedFeatures.FIDs))

        If _polylineLayer.SelectedFeatures.Count = 1 Then
            cms.Items.Add("  View/Edit Points", My.Resources.edit_xy, Sub() ReplaceLinePrompt(fid))
        End If
    End Sub

    ''' <summary>
    ''' Names one end of a feature: IsFirstPoint is True for its first vertex and False for its
    ''' last. Merging uses it both as a stored link and as a cursor while walking a chain.
    ''' </summary>
    Private Structure PolylineEndpoint
        Dim FID As Integer
        Dim IsFirstPoint As Boolean
        Public Sub New(featureId As Integer, isFirst As Boolean)
            Me.FID = featureId
            Me.IsFirstPoint = isFirst
        End Sub
    End Structure

    ''' <summary>
    ''' Tests every ordered pair of distinct features in fids and returns the two closest endpoints
    ''' that are not yet in either dictionary. It skips pairs that are already joined through
    ''' earlier links, so no chain can close into a loop. When no pair qualifies, both results keep
    ''' FID -1. Each call makes up to four distance tests per pair, and MergeLines calls it once per
    ''' link.
    ''' </summary>
    Private Function FindShortestEndpointPair(fids As IEnumerable(Of Integer),
                                              firstPointConnections As Dictionary(Of Integer, PolylineEndpoint),
                                              lastPointConnections As Dictionary(Of Integer, PolylineEndpoint)) As Tuple(Of PolylineEndpoint, PolylineEndpoint)

        Dim bestPointA As New PolylineEndpoint(-1, True) ' Initialize to dummy values here to keep VS from showing a warning about it not having a value (we know that this will be replaced with a valid value.)
        Dim bestPointB As New PolylineEndpoint(-1, True) ' Initialize to dummy values here to keep VS from showing a warning about it not having a value (we know that this will be replaced with a valid value.)
        Dim bestDistance As Double = Double.MaxValue

        ' Follows links outward from curEndpoint. From a linked end it jumps to the linked feature
        ' and continues from that feature's opposite end, returning True on reaching fidSearch and
        ' False at a free end. Example: with A.last linked to B.first, starting at (A, last) moves
        ' to (B, last) and finds B. The walk ends because chains never form a loop.
        Dim testForAttached = Function(curEndpoint As PolylineEndpoint, fidSearch As Integer) As Boolean
                                  Do
                                      If curEndpoint.FID = fidSearch Then Return True
                                      If curEndpoint.IsFirstPoint Then
                                          If firstPointConnections.ContainsKey(curEndpoint.FID) Then
                                              Dim nextPoint As PolylineEndpoint = firstPointConnections(curEndpoint.FID)
                                              curEndpoint = New PolylineEndpoint(nextPoint.FID, Not nextPoint.IsFirstPoint)
                                          Else
                                              Exit Do
                                          End If
                                      Else
                                          If lastPointConnections.ContainsKey(curEndpoint.FID) Then
                                              Dim nextPoint As PolylineEndpoint = lastPointConnections(curEndpoint.FID)
                                              curEndpoint = New PolylineEndpoint(nextPoint.FID, Not nextPoint.IsFirstPoint)
                                          Else
                                              Exit Do
                                          End If
                                      End If
                                  Loop
                                  Return False
                              End Function
        ' Both ends of fA are tried because fB may lie on either side of it in a chain.
        Dim hasEndpointsBeenCombined = Function(fA As Integer, fB As Integer) As Boolean
                                           If testForAttached(New PolylineEndpoint(fA, True), fB) Then Return True
                                           If testForAttached(New PolylineEndpoint(fA, False), fB) Then Return True
                                           Return False
                                       End Function
        ' Measures the chosen ends of two features and, when they are strictly closer than the
        ' best so far, updates the captured bestDistance and endpoints. On a tie the earlier pair
        ' is kept.
        Dim testPointOfFtPair = Sub(fA As Integer, fAFirst As Boolean, fB As Integer, fBFirst As Boolean)
                                    Dim plyA As Polyline = _polylineLayer.GetPolyline(fA)
                                    Dim plyB As Polyline = _polylineLayer.GetPolyline(fB)
                                    Dim pointA As PointM
                                    If fAFirst Then pointA = plyA.FirstPointM Else pointA = plyA.LastPointM
                                    Dim pointB As PointM
                                    If fBFirst Then pointB = plyB.FirstPointM Else pointB = plyB.LastPointM
                                    Dim dist As Double = pointA.DistanceTo(pointB)
                                    If dist < bestDistance Then
                                        bestDistance = dist
                                        bestPointA = New PolylineEndpoint(fA, fAFirst)
                                        bestPointB = New PolylineEndpoint(fB, fBFirst)
                                    End If
                                End Sub

        For Each fA As Integer In fids
            For Each fB As Integer In fids
                If fA = fB Then Continue For
                If hasEndpointsBeenCombined(fA, fB) Then Continue For
                ' Only ends without a link may be paired, so each endpoint is joined at most once
                ' and each feature gets at most two links.
                If firstPointConnections.ContainsKey(fA) = False Then
                    If firstPointConnections.ContainsKey(fB) = False Then testPointOfFtPair(fA, True, fB, True)
                    If lastPointConnections.ContainsKey(fB) = False Then testPointOfFtPair(fA, True, fB, False)
                End If
                If lastPointConnections.ContainsKey(fA) = False Then
                    If firstPointConnections.ContainsKey(fB) = False Then testPointOfFtPair(fA, False, fB, True)
                    If lastPointConnections.ContainsKey(fB) = False Then testPointOfFtPair(fA, False, fB, False)
                End If
            Next
        Next
        Return New Tuple(Of PolylineEndpoint, PolylineEndpoint)(bestPointA, bestPointB)
    End Function
#End Region


#Region "Overlay Rendering"

    Protected Overrides Sub RenderInsertionOverlay(raster As RasterM, g As Graphics)
        RenderMouseSegmentInsertion(raster, g)
    End Sub

    ''' <summary>
    ''' For an open feature that is being dragged, each selected vertex is transformed and joined to
    ''' its neighbours. For a selected feature that isn't open, every segment is transformed and
    ''' drawn. Without mouse control, only a single hovered selected vertex is highlighted.
    ''' </summary>
    Protected Overrides Sub RenderMovementOverlay(raster As RasterM, g As Graphics)
        Dim asym As Symbology = ActionSymbology
        Dim ssym As Symbology = SelectionSymbology
        For Each ft In _polylineLayer.SelectedFeatures
            ' A selection whose FID is not below FeatureCount is skipped rather than read from the
            ' layer.
            If ft.FID >= _polylineLayer.FeatureCount Then Continue For
            Dim ply As Polyline = _polylineLayer.GetPolyline(ft.FID)
            If ply Is Nothing Then Continue For
            If ft.IsOpen Then
                If MouseAction.HasControl Then
                    For Each vID In ft.SelectedPoints
                        Dim pt As PointM = ply.PointM(vID)
                        Transformer.TransformPointM(pt)
                        Dim vi As Integer = vID - 1
                        If vi >= 0 Then
                            Dim vtx As PointM = ply.PointM(vi)
                            ' When the previous vertex is also selected, it is transformed as well
                            ' and the segment is drawn in selection symbology. Otherwise the
                            ' segment joins an unmoved vertex and uses action symbology.
                            If ft.Contains(vi) Then
                                Transformer.TransformPointM(vtx)
                                Dim sm As New SegmentM(vtx, pt)
                                sm.PlotGraphic(raster, g, ssym)
                            Else
                                Dim sm As New SegmentM(vtx, pt)
                                sm.PlotGraphic(raster, g, asym)
                            End If
                        End If
                        ' The next vertex is drawn to only when it is unselected, because a
                        ' selected next vertex draws this same segment in its own pass.
                        vi = vID + 1
                        If vi < ply.PointMCount AndAlso ft.Contains(vi) = False Then
                            Dim sm As New SegmentM(ply.PointM(vi), pt)
                            sm.PlotGraphic(raster, g, asym)
                        End If
                        pt.PlotGraphic(raster, g, asym)
                    Next
                ElseIf MouseAction.HoveredFeature IsNot Nothing Then
                    If MouseAction.HoveredFeature.IsOpen AndAlso MouseAction.HoveredFeature.SelectedPoints.Count = 1 Then
                        Dim vID As Integer = MouseAction.HoveredFeature.SelectedPoints.First
                        ' Guards against a hovered vertex index that lies beyond this polyline's
                        ' point count.
                        If ply.PointMCount > vID Then
                            Dim pt As PointM = ply.PointM(vID)
                            pt.PlotGraphic(raster, g, asym)
                        End If
                    End If
                End If
            Else
                If MouseAction.HasControl Then
                    For i As Integer = 0 To ply.SegmentCount - 1
                        Dim sm As SegmentM = ply.Segment(i)
                        Transformer.TransformPointM(sm.A)
                        Transformer.TransformPointM(sm.B)
                        sm.PlotGraphic(raster, g, asym)
                    Next
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Draws the segment from the last vertex of the first open selected feature to the transformed
    ''' MouseAction.InitialPoint. An FID past the feature count throws only in debug mode and is
    ''' otherwise ignored.
    ''' </summary>
    Protected Overrides Sub RenderAddNewOverlay(raster As RasterM, g As Graphics)
        Dim pt As PointM = MouseAction.InitialPoint
        If Transformer IsNot Nothing Then Transformer.TransformPointM(pt)
        Dim ft As SelectedFeature = _polylineLayer.SelectedFeatures.GetFirstOpenFeature
        If ft Is Nothing Then Return
        If ft.FID >= _polylineLayer.FeatureCount Then
            If SharedData.DebugMode Then Throw New IndexOutOfRangeException
            Return
        End If
        Dim ply As Polyline = _polylineLayer.GetPolyline(ft.FID)
        Dim sm As New SegmentM(ply.LastPointM, pt)
        sm.PlotGraphic(raster, g, ActionSymbology)
    End Sub
#End Region
''' <summary>
''' Keeps the vertices up to the split in fid and appends a new feature that starts at the split
''' point and takes the rest, all as one undo entry. Example: a 5-point line split on segment 1
''' selects vertices 2 to 4 and deletes them, then appends the split point to the old line. The new
''' line is built from the split point plus the original vertices 2, 3 and 4.
''' </summary>
Protected Sub SplitPolylineWithUndo(fid As Integer,
                               splitPoint As PointOnPolyline,
                               ByRef splitFtIndex1 As Integer,
                               ByRef splitFtIndex2 As Integer,
                               Optional closeFeatures As Boolean = True)
        Dim ply As Polyline = _polylineLayer.GetPolyline(fid)

        Dim selFt As New SelectedFeature(fid)
        selFt.OpenFeature()

        Dim firstSelIndx As Integer = splitPoint.SegmentIndex + 1
        selFt.SelectRange(firstSelIndx, ply.Count - firstSelIndx)

        ' The new feature's ID equals the feature count before the split, so it goes at the end.
        Dim splitID As Integer = _polylineLayer.FeatureCount

        'Split step 1 - delete the final points from the old feature
        Dim edOp1 As New RasMapperLib.EditLayers.EditOperations.DeletePointsOnFeature(Me, selFt)
        'Split step 2 - add a new point to the old feature (done)
        Dim edOp2 As New RasMapperLib.EditLayers.EditOperations.InsertPointOnFeature(Me, selFt, splitPoint.PointM, firstSelIndx)
        'Split step 3 - create the new split feature
        Dim edOp3 As New RasMapperLib.EditLayers.EditOperations.AddFeature(Me, splitID, splitPoint.PointM)
        'Split step 4 - add the points to the new feature

        Dim everythingElse As New PointMs
        ' These points are read from ply before ExecutePushUndo runs the deletion.
        For i As Integer = firstSelIndx To ply.Count - 1
            everythingElse.Add(ply.PointM(i))
        Next
        Dim edOp4 As New RasMapperLib.EditLayers.EditOperations.InsertPointsOnFeature(Me, splitID, everythingElse, 1)

        Dim multiOp As New RasMapperLib.EditLayers.EditOperations.MultiEditOperation(Me, New List(Of RasMapperLib.EditLayers.EditOperations.EditOperation)({edOp1, edOp2, edOp3, edOp4}))
        ExecutePushUndo(multiOp, False)

        'Pass the Feature index to the called who must handle closing, deleting, renaming, recoloring, etc.
        splitFtIndex1 = fid
        splitFtIndex2 = _polylineLayer.FeatureCount - 1
        OnPolylineSplit(splitFtIndex1, splitFtIndex2)
        ' When closeFeatures is False, the caller must close both halves.
        If closeFeatures Then
            FeatureClosedInternal(splitFtIndex1)
            FeatureClosedInternal(splitFtIndex2)
        End If
    End Sub

    ''' <summary>
    ''' Runs after every split and before the halves are closed. It is empty here so that subclasses
    ''' can override it.
    ''' </summary>
    Public Overridable Sub OnPolylineSplit(fIDKeep As Integer, fIDNew As Integer)
    End Sub

#Region "FeatureEditor controls to the interface"
    ''' <summary>
    ''' The default tolerance is 0.1. A cancelled, empty, non-numeric, zero or negative reply ends
    ''' without any edit.
    ''' </summary>
    Public Sub FilterLinesPrompt(fids As IEnumerable(Of Integer)) 'Filter all lines in fids
        Dim reply As String = InputBox("Select a Filter tolerance", "Filter Tolerance", "0.1")
        If String.IsNullOrEmpty(reply) Then Return
        Dim dtol As Double = 0.0
        If Double.TryParse(reply, dtol) = False Then Return
        If dtol <= 0.0 Then Return
        FilterLines(fids, dtol)
    End Sub
    ''' <summary>
    ''' Replaces each line with its FilterXY result at the given tolerance in one undoable
    ''' operation, then clears the selection and closes the features.
    ''' </summary>
    Private Sub FilterLines(fids As IEnumerable(Of Integer), filterTolerance As Double)

        Dim edOps As New List(Of EditOperations.EditOperation)
        For Each fid As Integer In fids
            Dim ply As Polyline = _polylineLayer.GetPolyline(fid)
            Dim fltply As Polyline = ply.FilterXY(filterTolerance)

            Dim ft As New SelectedFeature(fid)
            ft.OpenFeature()
            ft.SelectAllPoints(ply.Count)
            edOps.Add(New RasMapperLib.EditLayers.EditOperations.ReplaceFeature(Me, fid, fltply))
        Next
        _polylineLayer.ClearSelection()
        ExecutePushUndo(New RasMapperLib.EditLayers.EditOperations.MultiEditOperation(Me, edOps), True)
        FeatureClosedInternal(fids)
    End Sub
    ''' <summary>
    ''' Reverses the vertex order of each listed line as one undo entry. OnFeatureReversed is called
    ''' only after the features are closed.
    ''' </summary>
    Public Sub ReverseLines(fids As IEnumerable(Of Integer))
        Dim edOps As New List(Of EditOperations.EditOperation)
        For Each fid As Integer In fids
            edOps.Add(New EditOperations.ReverseFeature(Me, fid, False))
        Next
        _polylineLayer.ClearSelection()
        ExecutePushUndo(New EditOperations.MultiEditOperation(Me, edOps), True)
        FeatureClosedInternal(fids)
        OnFeatureReversed(fids)
    End Sub
    Protected Overridable Sub OnFeatureReversed(fids As IEnumerable(Of Integer))
    End Sub
    ''' <summary>
    ''' Links the closest free endpoints in n-1 rounds to build one chain. It then walks the chain
    ''' from a free end, copying each line forward or reversed so all pieces run one way.
    ''' Near-coincident consecutive points are dropped before MergeHelperInternal combines the
    ''' features.
    ''' </summary>
    Public Sub MergeLines(fids As IEnumerable(Of Integer))
        ' With fewer than two lines there is nothing to merge.
        If fids.Count = 0 OrElse fids.Count = 1 Then Return
        ' First, we'll need to determine the order which the lines will be joined together.
        ' The pattern is we'll have Count-1 pairs showing which pairs get combined

        Dim connections As New List(Of Tuple(Of PolylineEndpoint, PolylineEndpoint))
        Dim firstPointConnections As New Dictionary(Of Integer, PolylineEndpoint)
        Dim lastPointConnections As New Dictionary(Of Integer, PolylineEndpoint)

        For i As Integer = 0 To fids.Count - 2
            Dim bestPtLinePair As Tuple(Of PolylineEndpoint, PolylineEndpoint) = FindShortestEndpointPair(fids, firstPointConnections, lastPointConnections)
            ' Each link is stored under both features, keyed by the feature whose end is joined,
            ' so the walk can cross it from either side.
            If bestPtLinePair.Item1.IsFirstPoint Then
                firstPointConnections(bestPtLinePair.Item1.FID) = bestPtLinePair.Item2
            Else
                lastPointConnections(bestPtLinePair.Item1.FID) = bestPtLinePair.Item2
            End If
            If bestPtLinePair.Item2.IsFirstPoint Then
                firstPointConnections(bestPtLinePair.Item2.FID) = bestPtLinePair.Item1
            Else
                lastPointConnections(bestPtLinePair.Item2.FID) = bestPtLinePair.Item1
            End If
            connections.Add(bestPtLinePair)
        Next

        ' Find the "endpoint" of the first line so we know where to start
        ' (We'll start on this points and go in this direction until we come to a dead end)
        Dim endpointsNotConnected As New List(Of PolylineEndpoint)
        ' A single chain of n lines leaves exactly two unlinked ends; any other count throws.
        For Each fid In fids
            If firstPointConnections.ContainsKey(fid) = False Then endpointsNotConnected.Add(New PolylineEndpoint(fid, True))
            If lastPointConnections.ContainsKey(fid) = False Then endpointsNotConnected.Add(New PolylineEndpoint(fid, False))
        Next
        If endpointsNotConnected.Count <> 2 Then
            Throw New Exception("Error merging lines")
        End If

        ' Figure out the order the points should be strung together
        Dim allMergedPoints As New PointMs
        ' The walk starts from an unlinked first point when one exists, and otherwise from the
        ' first unlinked end found.
        Dim curEndpoint As PolylineEndpoint = (From pm In endpointsNotConnected Where pm.IsFirstPoint).DefaultIfEmpty(endpointsNotConnected(0)).First
        For i As Integer = 0 To fids.Count - 1
            ' The cursor names the end just reached, so it is flipped to that feature's far end,
            ' which sets the copy direction. Example: starting at free (A, first), it flips to (A,
            ' last), so A copies forward and A.last's link leads to B. Arriving at a last point
            ' instead copies reversed.
            curEndpoint.IsFirstPoint = Not curEndpoint.IsFirstPoint
            If curEndpoint.IsFirstPoint Then  '##########################First Point
                Dim curFtPoints As Polyline = _polylineLayer.GetPolyline(curEndpoint.FID)
                curFtPoints.CopyToReverse(allMergedPoints)
                If firstPointConnections.ContainsKey(curEndpoint.FID) = False Then Exit For
                curEndpoint = firstPointConnections(curEndpoint.FID)
            Else  ' Until the end '##################################LastPoint
                Dim curFtPoints As Polyline = _polylineLayer.GetPolyline(curEndpoint.FID)
                curFtPoints.CopyTo(allMergedPoints)
                If lastPointConnections.ContainsKey(curEndpoint.FID) = False Then Exit For
                curEndpoint = lastPointConnections(curEndpoint.FID)
            End If
        Next
        If allMergedPoints.Count = 0 Then Exit Sub

        ' Trim out any duplicate points. We do it this way because we need the duplicates in place
        ' so when determing the location of unattached points earlier on.
        Dim fltPts As New PointMs
        fltPts.Add(allMergedPoints.First)
        Dim ptB As PointM = allMergedPoints.First
        For i = 1 To allMergedPoints.Count - 1
            Dim ptA As PointM = allMergedPoints(i)
            If PointM.DistanceXY(ptA, ptB) < 0.0001 Then Continue For
            fltPts.Add(ptA)
            ptB = ptA
        Next

        'Finally call the helper function that actually combines the features and points
        MergeHelperInternal(fids, fltPts)
    End Sub
    ''' <summary>
    ''' Snaps the click to the nearest point on the line and splits there, closing both halves; the
    ''' IDs it returns are discarded.
    ''' </summary>
    Private Sub SplitLine(fid As Integer, nearPoint As PointM)
        Dim ply As Polyline = _polylineLayer.GetPolyline(fid)
        Dim dist As Double = 0.0
        Dim nearestPoint As PointOnPolyline = ply.NearestPointOnPolyline(nearPoint, dist)
        SplitPolylineWithUndo(fid, nearestPoint, 0, 0)
    End Sub
    ''' <summary>
    ''' Opens the point editor on a copy of the vertices. The line is replaced only when the dialog
    ''' reports success and at least two points remain.
    ''' </summary>
    Public Sub ReplaceLinePrompt(fID As Integer)
        Dim pts As PointMs = DirectCast(ActiveLayer.Feature(fID), Polyline).CopyPoints
        Dim frmEditPts As New EditPoints(Nothing, True)
        Dim ftName As String = _polylineLayer.GetFeatureName(fID)
        frmEditPts.lblName.Text = ftName
        If frmEditPts.Edit(pts) AndAlso pts.Count >= 2 Then
            Dim ply As New Polyline(pts)
            ReplaceLine(fID, ply)
        End If
    End Sub
    ''' <summary>
    ''' Deletes every vertex of fID and inserts the new ones at index 0 as one undo entry, so the
    ''' feature keeps its ID.
    ''' </summary>
    Public Sub ReplaceLine(fID As Integer, newPolyline As Polyline)
        Dim edOps As New List(Of EditOperations.EditOperation)

        Dim ply As Polyline = _polylineLayer.GetPolyline(fID)
        Dim ft As New SelectedFeature(fID)
        ft.OpenFeature()
        ft.SelectAllPoints(ply.Count)
        edOps.Add(New EditOperations.DeletePointsOnFeature(Me, ft))
        edOps.Add(New EditOperations.InsertPointsOnFeature(Me, fID, newPolyline.CopyPoints, 0))

        _polylineLayer.ClearSelection()
        ExecutePushUndo(New EditOperations.MultiEditOperation(Me, edOps), True)
        FeatureClosedInternal(fID)
    End Sub

#End Region

End Class
End Namespace
