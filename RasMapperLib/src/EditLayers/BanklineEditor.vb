' Edits bank-line polylines and keeps them in step with cross-section bank stations. When a bank
' line is closed and the geometry's editor settings ask for it, the cross sections it crosses are
' updated from the bank lines. The layer's context menu gains two commands: one derives bank lines
' from cross-section bank stations, the other pulls existing bank lines onto those stations.
' Pulling walks the cross sections and splits each one's bank-line crossings into left and right
' of the river centerline. It then moves or adds a bank-line vertex at the matching bank-station
' point through UpdateBanklineInternal.
Imports System.Windows.Forms

Namespace EditLayers
Public Class BanklineEditor
    Inherits PolylineFeatureEditor

    Private _blineLayer As RASBankLines

    Public Sub New(ByVal blineLayer As RASBankLines)
        MyBase.New(blineLayer)
        Me._blineLayer = blineLayer
    End Sub

    Protected Overrides Sub OnFeatureClosed(ByVal fid As Integer)
        MyBase.OnFeatureClosed(fid)

        ' Each crossing's BPolylineIndex is passed on one at a time, so a cross section crossed
        ' twice by this bank line is enforced twice.
        If _blineLayer.Geometry.EditorSettings.UpdateXSBanksStations Then
            Dim BanklineIntersections = _blineLayer.Geometry.BanklinesIntersectXS(fid)
            For Each blintersect As PolylineIntersection In BanklineIntersections
                _blineLayer.Geometry.EnforceBanklinesOnCrossSection(blintersect.BPolylineIndex)
            Next
        End If
    End Sub

    Public Overrides Sub OnTreeviewLayerRightClicked(ByVal cms As ContextMenuStrip)
        MyBase.OnTreeviewLayerRightClicked(cms)
        ' Compute needs at least one cross section, while Pull needs both cross sections and bank
        ' lines.
        Dim _hasXSPolylines = False
        Dim _hasBanklines = False

        If _blineLayer.Geometry.XS.FeatureCount() > 0 Then
            _hasXSPolylines = True
        End If
        If _blineLayer.FeatureCount() > 0 Then
            _hasBanklines = True
        End If

        Dim existingBanklines As ToolStripMenuItem = New ToolStripMenuItem("Compute Bank Lines from XS Bank Stations", Nothing, Sub(ob, ev)
                                                                                                                                      _blineLayer.ComputeBankLines()
                                                                                                                                  End Sub)
        ' Positions 4 and 5 place the items inside the menu the base call built. Insert throws if
        ' that menu holds fewer than four items at this point.
        cms.Items.Insert(4,existingBanklines)
        existingBanklines.Enabled = _hasXSPolylines

        Dim pullBanklines As ToolStripMenuItem = New ToolStripMenuItem("Pull Bank Lines to Bank Stations", Nothing, Sub(ob, ev)
                                                                                                                         Me.AdjustToXSBankStations()
                                                                                                                     End Sub)

        cms.Items.Insert(5,pullBanklines)
        pullBanklines.Enabled = False
        If _hasXSPolylines Then
            If _hasBanklines Then
                pullBanklines.Enabled = True
            End If
        End If
    End Sub


    ''' <summary>
    ''' Pulls bank lines onto the bank stations of every cross section, reporting a message before
    ''' and after and replotting once at the end.
    ''' </summary>
    Public Sub AdjustToXSBankStations()
        SharedData.ReportMessage("Pulling Banklines to Cross Sections...", False, False)
        ' The edits run inside the suppressor's scope, and the single replot comes only after it
        ' is disposed.
        Using New FeatureChangedRedrawSuppressor(Me)
            AdjustToXSBankStations(Enumerable.Range(0, _blineLayer.Geometry.XS.FeatureCount()).ToList())
        End Using
        SharedData.ReportMessage("Pulling Banklines to Cross Sections... Done", True, False)
        SharedData.RASMapperReplot(Nothing)
    End Sub

    ''' <summary>
    ''' Handles the given cross-section indices in order. A cross section is skipped when no bank
    ''' line crosses it, or when it does not cross the river centerline exactly once, because the
    ''' left/right split needs a single reference position. The undo/redo stack is cleared
    ''' afterwards, so these edits cannot be undone step by step.
    ''' </summary>
    Public Sub AdjustToXSBankStations(xsids As IList(Of Integer))
        Dim geom = _blineLayer.Geometry
        Dim xslayer = geom.XS
        For i = 0 To xsids.Count - 1
            Dim xsid As Integer = xsids(i)
            Dim xsBlineIntersections As List(Of PolylineIntersection) = geom.XSIntersectBanks(xsid)
            If xsBlineIntersections.Count = 0 Then
                ' If there are no blines intersecting this xs, skip it
                Continue For
            End If

            ' (1) Find station of river centerline through riverpoints
            Dim xsIntersectCL As List(Of PolylineIntersection) = geom.XSIntersectRiver(xsid)
            If xsIntersectCL.Count <> 1 Then
                Continue For
            End If
            Dim rivIntersectPt As PolylineIntersection = xsIntersectCL.First

            ' (2) Find where BLine intersects XS leftwise of river
            Dim xsleftbankList = xsBlineIntersections.Where(Function(int) int.BPointOnPolyline.LessThan(rivIntersectPt.BPointOnPolyline))
            Dim xsLBankStation As Single = geom.XS.GetLeftBankStation(xsid)
            ' A NaN station means no left bank station is set, so left-side bank lines stay as
            ' they are. Otherwise the station is used as a distance along the cross-section
            ' polyline to find the target point.
            If Not Single.IsNaN(xsLBankStation) Then
                Dim pt2d = geom.XS.GetPolyline(xsid).PointAtDistance(xsLBankStation).PointM
                UpdateBanklineInternal(xsleftbankList, pt2d)
            End If
            ' Re-queried because the left-side edits replaced bank-line polylines, so the earlier
            ' crossings may hold stale segment indices and positions.
            xsBlineIntersections = geom.XSIntersectBanks(xsid)

            ' (3) Find where BLine intersects XS rightwise of river
            Dim xsrightbankList = xsBlineIntersections.Where(Function(int) int.BPointOnPolyline.GreaterThan(rivIntersectPt.BPointOnPolyline))
            Dim xsRBankStation As Single = geom.XS.GetRightBankStation(xsid)
            If Not Single.IsNaN(xsRBankStation) Then
                Dim pt2d = geom.XS.GetPolyline(xsid).PointAtDistance(xsRBankStation).PointM
                UpdateBanklineInternal(xsrightbankList, pt2d)
            End If
        Next

        Me.ClearUndoRedoStack()
    End Sub

    ''' <summary>
    ''' For each crossing, measures the distance from the crossing point to the bank line's nearest
    ''' vertex and chooses one of three cases. Example: a distance under 0.00001 leaves the line
    ''' alone; 0.4 moves that vertex to newPoint; 3.0 inserts newPoint after the start of the
    ''' crossed segment, so a crossing on segment 2 puts it at index 3. Each change replaces the
    ''' feature with a new polyline built from a copied point list.
    ''' </summary>
    Private Sub UpdateBanklineInternal(intersectionBucket As IEnumerable(Of PolylineIntersection), newPoint As PointM)
        For Each intersection In intersectionBucket
            Dim bline As Polyline = _blineLayer.GetPolyline(intersection.APolylineIndex)
            Dim pt As PointOnPolyline = intersection.APointOnPolyline

            Dim dist As Double = 0.0
            Dim nearestPointIndex As Integer = bline.NearestPointIndex(pt, dist)
            If dist < 0.00001 Then
                Continue For
            ElseIf dist < 1 Then
                Dim pointList = bline.CopyPoints()
                pointList(nearestPointIndex) = newPoint
                _blineLayer.SetFeature(intersection.APolylineIndex, New Polyline(pointList))
            Else
                Dim pointList = bline.CopyPoints()
                pointList.Insert(pt.SegmentIndex + 1, newPoint)
                _blineLayer.SetFeature(intersection.APolylineIndex, New Polyline(pointList))
            End If
        Next
    End Sub
End Class
End Namespace
