' Runs a dialog that edits one ground line feature of a GroundLineModificationLayer: its name,
' elevation modification type, width, side slopes, maximum reach, control point snapping distance,
' XY vertices and station-elevation profile. The constructor loads the layer's values into the
' controls and subscribes to change events from the layer and its control point layer. The Load
' handler builds two DataTables bound to grids. Edits flow back through XYDataChanged,
' StaElevDataChanged and ApplyFields into the layer, which then asks the feature editor to
' recompute and replots the profile and cross section. Closing by any route other than OK goes
' through the cancel path, and FormClosed removes the event handlers.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Linq
Imports System.Windows.Forms
Imports Utility.Extensions
Imports RasMapperLib.Oxy

Public Class GroundLineEditor

    ''' <summary>
    ''' Column names shared by the DataTables, the grids and every lookup of a cell by name;
    ''' renaming one here renames it everywhere.
    ''' </summary>
    Private Const _nameX As String = "X"
    Private Const _nameY As String = "Y"
    Private Const _nameStation As String = "Station"
    Private Const _nameElevation As String = "Elevation"
    ''' <summary>
    ''' This hidden column holds the control point feature index for rows snapped from the control
    ''' point layer, and -1 for ordinary profile rows.
    ''' </summary>
    Private Const _nameCtrlPtFID As String = "IsCtrlPt"

    ''' <summary>
    ''' Display formats applied to non-whole numbers in the grids; BtnSetDecimal_Click rebuilds
    ''' them, and the station-elevation format also formats the polyline length label.
    ''' </summary>
    Private _formatStaElev As String = "0.00"
    Private _formatXY As String = "0.00"

    Private _layer As GroundLineModificationLayer
    Private _featureEditor As EditLayers.GroundLineFeatureEditor
    Private _fid As Integer
    ''' <summary>
    ''' Number of control point rows written first into the station-elevation table by
    ''' AddControlPointsToStaElevDGV; the XYZ paste code uses it to find the first row after them.
    ''' </summary>
    Private _numCtrlPtsAffecting As Integer
    Private _isNew As Boolean
    ''' <summary>
    ''' Cleared while an XY paste runs so each pasted cell rebuilds the line without recomputing the
    ''' TIN.
    ''' </summary>
    Private _computeTinOnCellChangeXY As Boolean = True
    ''' <summary>
    ''' Set by dgvStaElev_KeyDown around the shared grid key handler so cell changes it causes skip
    ''' the TIN recompute; one recompute follows afterwards.
    ''' </summary>
    Private _doingAPaste As Boolean = False
    ''' <summary>
    ''' Makes the slow TIN warning appear at most once for the life of this form.
    ''' </summary>
    Private _computeTinWarningGiven As Boolean = False

    Private _profilePlot As PlotV2Control
    Private _XSPlot As PlotV2Control
    Private _xsShowTerrain As CheckBox

    ''' <summary>
    ''' Validity flags for each text box; they start False, are set by the TextChanged handlers,
    ''' drive the red borders in the Paint handler and combine into _canApply.
    ''' </summary>
    Private _tbNameOK As Boolean = False
    Private _tbWidthOK As Boolean = False
    Private _tbLeftSlopeOK As Boolean = False
    Private _tbRightSlopeOK As Boolean = False
    Private _tbMaxReachOK As Boolean = False
    Private _tbElevPtTolOK As Boolean = False
    ''' <summary>
    ''' True only while every text box holds an acceptable value; it gates ApplyFields, the OK
    ''' button and the designed cross section drawing.
    ''' </summary>
    Private _canApply As Boolean = False
    ''' <summary>
    ''' These two flags let FormClosing tell OK, Cancel and any other close apart; both are reset
    ''' after each closing.
    ''' </summary>
    Private _clickedOK As Boolean = False
    Private _clickedCancel As Boolean = False

    Private _dtXY As DataTable
    Private _dtStaElev As DataTable

    ''' <summary>
    ''' Set just before the form changes the layer itself so ReactToFeatureChanged ignores the next
    ''' notification instead of treating it as an outside change.
    ''' </summary>
    Private _featureChangeCausedByForm As Boolean
    ''' <summary>
    ''' Starts True and is set False only by the cancel path, so callers can tell whether the dialog
    ''' was cancelled.
    ''' </summary>
    Public Result As Boolean = True

    ''' <summary>
    ''' Fills the controls from the layer for the given feature index, draws both plots, creates the
    ''' (still column-less) tables and subscribes to change events; FormClosed removes the same two
    ''' handlers.
    ''' </summary>
    Public Sub New(featureEditor As EditLayers.GroundLineFeatureEditor, layer As GroundLineModificationLayer, fid As Integer, isNew As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        lblWidth.Text = "Top Width " & SharedData.ShortLengthUnits.InParentheses & ":"
        lblSnapTol.Text = "Control Point Snapping Distance " & SharedData.ShortLengthUnits.InParentheses & ":"
        lblLimits.Text = "Max Extent Width " & SharedData.ShortLengthUnits.InParentheses & ":"

        ' Add any initialization after the InitializeComponent() call.
        Me.cbElevationModificationType.DataSource = ElevationStringToModtype.GetDescriptions

        _fid = fid
        _isNew = isNew
        _layer = layer
        _featureEditor = featureEditor
        ' An existing feature, or a new one when other features exist, reads its own settings; a
        ' new feature that is the only one reads them from index 0.
        If layer.FeatureCount() > 1 OrElse Not isNew Then
            tbName.Text = layer.GetFeatureName(fid)
            cbElevationModificationType.SelectedItem = ElevationStringToModtype.GetDescription(layer.GetElevationModificationType(fid))
            tbWidth.Text = layer.GetTopWidth(fid).ToString
            tbLeftSlope.Text = layer.GetLeftSlope(fid).ToString
            tbRightSlope.Text = layer.GetRightSlope(fid).ToString
            tbMaxReach.Text = layer.GetMaxReach(fid).ToString
            tbElevPtTol.Text = layer.GetElevPtTolerance(fid).ToString
        Else
            tbWidth.Text = layer.GetTopWidth(0).ToString
            tbLeftSlope.Text = layer.GetLeftSlope(0).ToString
            tbRightSlope.Text = layer.GetRightSlope(0).ToString
            tbMaxReach.Text = layer.GetMaxReach(0).ToString
            tbElevPtTol.Text = layer.GetElevPtTolerance(0).ToString
            cbElevationModificationType.SelectedItem = ElevationStringToModtype.GetDescription(layer.GetElevationModificationType(0))
        End If

        ' Any stored name wins; otherwise a default is built from the modification type and the
        ' current feature count, for example a third feature that takes the higher elevation
        ' becomes "Levee 3".
        If String.IsNullOrEmpty(layer.GetFeatureName(_fid)) Then
            If layer.GetElevationModificationType(_fid) = ElevationModificationType.TakeHigher Then
                tbName.Text = "Levee " & layer.FeatureCount.ToString
            ElseIf layer.GetElevationModificationType(_fid) = ElevationModificationType.TakeLower Then
                tbName.Text = "Channel " & layer.FeatureCount.ToString
            Else
                tbName.Text = "GroundLine " & layer.FeatureCount.ToString
            End If
        Else
            tbName.Text = layer.GetFeatureName(_fid)
        End If

        ' Both plots are drawn before the grids are bound; with no station-elevation rows yet,
        ' FillXSStaticSeries returns early and the cross section starts empty.
        PlotProfile()
        PlotXS()

        _dtXY = New DataTable
        _dtStaElev = New DataTable
        ' The same handler serves both the ground line layer and its control points; it branches
        ' on the sender's type.
        AddHandler _layer.FeatureChanged, AddressOf ReactToFeatureChanged
        AddHandler _layer.ControlPoints.FeatureChanged, AddressOf ReactToFeatureChanged
    End Sub

    ''' <summary>
    ''' Order matters here: columns must exist before the grids are bound, and the grids must be
    ''' bound before they are filled, sized, validated and plotted.
    ''' </summary>
    Private Sub GroundLineEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        CenterToParent()
        ToolTips()

        'Set Up the X,Y and Station,Elevation DataGridViews
        _dtXY.Columns.Add(New DataColumn(_nameX, GetType(Double)))
        _dtXY.Columns.Add(New DataColumn(_nameY, GetType(Double)))

        ' The station-elevation table has a third, integer column for the control point index next
        ' to station and elevation.
        _dtStaElev.Columns.Add(New DataColumn(_nameStation, GetType(Double)))
        _dtStaElev.Columns.Add(New DataColumn(_nameElevation, GetType(Double)))
        _dtStaElev.Columns.Add(New DataColumn(_nameCtrlPtFID, GetType(Integer)))

        dgvXY.DataSource = _dtXY
        dgvStaElev.DataSource = _dtStaElev

        ' Filling the station-elevation grid also writes its profile back to the layer through
        ' StaElevDataChanged.
        PopulateDGVXY()
        PopulateDGVStaElev()

        'Setting the column widths
        dgvXY.RowHeadersWidth = 40
        ' Splits the space left after the row header, one pixel per column and the scroll bar
        ' evenly among the columns; for example, width 300 with a header of 40, 2 columns and a 17
        ' pixel scroll bar leaves 241, about 120 each.
        Dim width As Double = dgvXY.Width - dgvXY.RowHeadersWidth - dgvXY.Columns.Count - SystemInformation.VerticalScrollBarWidth
        width /= dgvXY.Columns.Count

        dgvXY.Columns(0).Width = width
        dgvXY.Columns(1).Width = width

        dgvStaElev.RowHeadersWidth = 40
        ' Only the two visible columns share the width here, since the control point column is
        ' hidden below.
        width = dgvStaElev.Width - dgvStaElev.RowHeadersWidth - (dgvStaElev.Columns.Count - 1) - SystemInformation.VerticalScrollBarWidth
        width /= dgvStaElev.Columns.Count - 1

        dgvStaElev.Columns(0).Width = width
        dgvStaElev.Columns(1).Width = width
        dgvStaElev.Columns(2).Visible = False

        'Special set up for the dgvs
        Utilities.Form.DataGridViewSetupForEditing(dgvXY, True, True, False, False, New Utilities.Form.DGVKeydownRules(True, AddressOf dgvXY_CellValueChanged, False))
        ' Both grids get the shared editing setup; each is given its own CellValueChanged handler
        ' for the key rules to call.
        Utilities.Form.DataGridViewSetupForEditing(dgvStaElev, True, True, False, False, New Utilities.Form.DGVKeydownRules(True, AddressOf dgvStaElev_CellValueChanged, False))

        ' Sorts by station and locks the station cells of control point rows before the user can
        ' edit.
        ValidateStaElev()

        ' Forces one recompute of this feature on the layer so the replots below show current
        ' results.
        _featureEditor.ForceFeatureChangeOnLayer(True, _fid)
        PlotXS()
        PlotProfile()

    End Sub

    ''' <summary>
    ''' Attaches hover help to the text boxes and the copy, paste, decimal and import buttons.
    ''' </summary>
    Private Sub ToolTips()
        Dim toolTips As New ToolTip With {.ShowAlways = True}
        toolTips.SetToolTip(tbMaxReach, "Modification influence distance on either side of Ground Line.")
        toolTips.SetToolTip(tbElevPtTol, "Distance to snap Elevation Control Points to Ground Line.")
        toolTips.SetToolTip(btnCopyStaElev, "Copy selected values to clipboard.")
        toolTips.SetToolTip(btnPasteStaElev, "Paste values from clipboard.")
        toolTips.SetToolTip(btnSetDecimalStaElev, "Set number of decimal places for data table.")
        toolTips.SetToolTip(btnCopyXY, "Copy selected values to clipboard.")
        toolTips.SetToolTip(btnPasteXY, "Paste values from clipboard.")
        toolTips.SetToolTip(btnSetDecimalXY, "Set number of decimal places for data table.")
        toolTips.SetToolTip(btnImport, "Import XY or XYZ data from a Shapefile.")
    End Sub

    ''' <summary>
    ''' Adds the points of the feature's polyline to the XY tab of the editor
    ''' </summary>
    Private Sub PopulateDGVXY()

        ' Copies each polyline vertex into the XY table in vertex order; the polyline is fetched
        ' from the layer again for each value.
        For i = 0 To _layer.GetPolyline(_fid).Count - 1
            Dim row As DataRow = _dtXY.NewRow
            row(0) = _layer.GetPolyline(_fid)(i).X
            row(1) = _layer.GetPolyline(_fid)(i).Y
            _dtXY.Rows.Add(row)
        Next

        ' The length label uses the station-elevation number format, not the XY format.
        lblLineLength.Text = "Polyline Length: " & _layer.GetPolyline(_fid).Length.ToString(_formatStaElev) & " " & SharedData.ShortLengthUnits.InParentheses
    End Sub

    ''' <summary>
    ''' Adds the points of the feature's profile to the StaElev tab of the editor
    ''' </summary>
    Private Sub PopulateDGVStaElev(Optional useZ As Boolean = False, Optional zVals As List(Of Double) = Nothing)
        ' Rebuilds the station-elevation table from scratch: control point rows first, then
        ' profile rows, then writes the result back to the layer.
        Using New WaitCursor(Me)

            _dtStaElev.Rows.Clear()
            ' The entry row is taken off while the table is filled: with it, Mono's bound grid shows only the first added row.
            Dim addRows = dgvStaElev.AllowUserToAddRows
            dgvStaElev.AllowUserToAddRows = False

            ' Control point rows go in before the profile rows, which is why _numCtrlPtsAffecting
            ' marks the first profile row in table order.
            AddControlPointsToStaElevDGV()

            Dim generalProfile As Profile = _layer.GetProfile(_fid)
            ' With no stored profile, one is built from the Z values when requested; otherwise it
            ' is built from the layer values at the two line ends. The Z values are used only when
            ' the layer has no stored profile.
            If generalProfile Is Nothing OrElse generalProfile.Count = 0 Then
                generalProfile = New Profile
                If useZ AndAlso zVals IsNot Nothing Then
                    For i = 0 To _layer.GetPolyline(_fid).PointMCount - 1
                        ' Vertices whose Z is NaN or -9999 are skipped; a vertex 25 units along
                        ' the line with Z 101.3 becomes the row (25, 101.3).
                        If Not Double.IsNaN(zVals(i)) AndAlso zVals(i) <> -9999 Then
                            Dim pt As PointM = _layer.GetPolyline(_fid).PointM(i)
                            Dim nearestPt As PointOnPolyline = _layer.GetPolyline(_fid).NearestPointOnPolyline(pt)
                            generalProfile.Add(New Point2D(CSng(_layer.GetPolyline(_fid).DistanceAlong(nearestPt)), CSng(zVals(i))))
                        End If
                    Next
                Else
                    ' Two-point default: station 0 with the value at the first vertex and station
                    ' equal to the line length with the value at the last vertex.
                    generalProfile.Add(New Point2D(0, _layer.GetLayerValueAtPoint(_layer.GetPolyline(_fid)(0), False)))
                    generalProfile.Add(New Point2D(CSng(_layer.GetPolyline(_fid).Length), _layer.GetLayerValueAtPoint(_layer.GetPolyline(_fid)(_layer.GetPolyline(_fid).Count - 1), False)))
                End If

            End If

            For i = 0 To generalProfile.Count - 1
                Dim row As DataRow = _dtStaElev.NewRow
                row(0) = generalProfile(i).X
                row(1) = generalProfile(i).Y
                ' Profile rows carry -1 in the control point column, so IsRowControlPoint treats
                ' them as ordinary editable rows.
                row(2) = -1
                _dtStaElev.Rows.Add(row)
            Next
            dgvStaElev.AllowUserToAddRows = addRows

            ' Pushes the rebuilt profile to the layer and may recompute the TIN, since True is
            ' passed.
            StaElevDataChanged(True)

        End Using
    End Sub

    ''' <summary>
    ''' Associates the control points with the feature's polyline and adds them to the staElev DGV.
    ''' </summary>
    Private Sub AddControlPointsToStaElevDGV()
        ' Finds control points near the polyline and adds each as a read-only-station row at its
        ' projected distance along the line.
        Dim associatedPts As New PointMs
        Dim fidsOfAssociatedPts As New List(Of Integer)
        Dim poly As Polyline = _layer.GetPolyline(_fid)
        Dim tol As Single = _layer.GetElevPtTolerance(_fid)
        Dim ext As Extent = poly.ComputeExtent
        ' The search box is the line's extent grown by twice the tolerance; the exact distance
        ' test below decides which candidates are kept.
        ext = ext.Extend(tol * 2)
        Dim fids As List(Of Integer) = DirectCast(_layer.ControlPoints, PointFeatureLayer).SpatialQueryFIDs(ext)

        For i = 0 To fids.Count - 1
            Dim ctrlPt As PointM = _layer.ControlPoints(fids(i)).PointM
            Dim ctrlPtElev As Single = _layer.ControlPoints.GetElevation(fids(i))
            If Not Double.IsNaN(ctrlPtElev) Then
                Dim snapDist As Double = 0
                Dim snappedPoint As PointOnPolyline = poly.NearestPointOnPolyline(ctrlPt, snapDist)
                ' Points farther than the tolerance are dropped; with tolerance 5, a point 3 units
                ' off the line is kept and one 7 units off is not. Points with a NaN elevation are
                ' never considered.
                If snapDist <= tol Then
                    Dim station = poly.DistanceAlong(snappedPoint)
                    associatedPts.Add(New PointM(station, ctrlPtElev))
                    fidsOfAssociatedPts.Add(fids(i))
                End If
            End If
        Next

        For i = 0 To associatedPts.Count - 1
            Dim row As DataRow = _dtStaElev.NewRow()
            row(0) = associatedPts(i).X
            row(1) = associatedPts(i).Y
            row(2) = fidsOfAssociatedPts(i)
            _dtStaElev.Rows.Add(row)
        Next

        ' Records how many control point rows now lead the table.
        _numCtrlPtsAffecting = associatedPts.Count
    End Sub

    ''' <summary>
    ''' Shows whole numbers without decimals and other numbers with the grid's chosen format, and
    ''' adds a tooltip to control point rows.
    ''' </summary>
    Private Sub dgv_CellFormatting(sender As Object, e As DataGridViewCellFormattingEventArgs) Handles dgvStaElev.CellFormatting, dgvXY.CellFormatting
        Dim dgv As DataGridView = sender
        If dgv.Columns(e.ColumnIndex).ValueType Is GetType(Double) Then
            Dim value = dgv.GetDouble(e.RowIndex, e.ColumnIndex, Double.NaN)
            If Not Double.IsNaN(value) Then
                ' For example, 5 displays as "5", while 5.256 under "0.00" displays as "5.26".
                If value Mod 1 = 0 Then
                    e.CellStyle.Format = ""
                Else
                    If dgv.Equals(Me.dgvStaElev) Then
                        e.CellStyle.Format = _formatStaElev
                    Else
                        e.CellStyle.Format = _formatXY
                    End If
                End If
            End If
        End If

        ' The DBNull check comes first because IsRowControlPoint converts the cell to an integer;
        ' header cells with index -1 are skipped.
        If dgv.Equals(Me.dgvStaElev) Then
            If e.RowIndex <> -1 AndAlso e.ColumnIndex <> -1 Then
                If Not IsDBNull(dgvStaElev.Rows(e.RowIndex).Cells(_nameCtrlPtFID).Value) Then
                    If IsRowControlPoint(dgvStaElev.Rows(e.RowIndex)) Then
                        dgvStaElev.Rows(e.RowIndex).Cells(e.ColumnIndex).ToolTipText = _
                            "This is a control point, can only change the elevation.  " & _
                            "To change the station, move the control point outside this editor."
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Validates the sta-elev datagridview and adds additional information that is used by this form in bookkeeping.
    ''' </summary>
    Private Sub ValidateStaElev()
        ' Sorts the grid by station, fills blank control point cells with -1, sets per-row
        ' read-only state and removes empty rows through the shared helper.
        dgvStaElev.Sort(dgvStaElev.Columns(_nameStation), System.ComponentModel.ListSortDirection.Ascending)

        For Each row As DataGridViewRow In dgvStaElev.Rows
            ' A blank control point cell, as on a freshly typed row, becomes -1 so later integer
            ' conversions succeed.
            If IsDBNull(row.Cells(_nameCtrlPtFID).Value) Then
                row.Cells(_nameCtrlPtFID).Value = -1
            End If
            ' Control point rows may change elevation but not station; every other row is fully
            ' editable.
            If IsRowControlPoint(row) Then
                row.Cells(_nameStation).ReadOnly = True
                row.Cells(_nameElevation).ReadOnly = False
            Else
                row.ReadOnly = False
            End If
        Next
        Utilities.Form.RemoveEmptyRows(dgvStaElev)
    End Sub

    ''' <summary>
    ''' Determines whether or not the row is a row in the DataGridView that corresponds to a control point.  If so, the
    ''' station value is locked (read only) for that row.
    ''' </summary>
    ''' <param name="row"></param>
    ''' <returns>Boolean, True if that particular row is a control point</returns>
    Private Shared Function IsRowControlPoint(ByVal row As DataGridViewRow) As Boolean
        ' Callers must rule out DBNull first, because converting it to an integer fails; the
        ' new-entry row never counts as a control point.
        Return CInt(row.Cells(_nameCtrlPtFID).Value) <> -1 AndAlso row.IsNewRow = False
    End Function

    ''' <summary>
    ''' Each call discards the previous profile plot and creates a fresh one laid over pnlProfile's
    ''' position and size, anchored on all sides so it resizes with the form.
    ''' </summary>
    Private Sub InitializeProfilePlot()

        If Me.Controls.Contains(Me._profilePlot) Then
            Me.Controls.Remove(Me._profilePlot)
        End If
        If Me._profilePlot IsNot Nothing Then
            Me._profilePlot.Dispose()
        End If

        ' Recreating the control on each replot means no series from an earlier plot carry over.
        Me._profilePlot = New PlotV2Control("Profile Plot", True)

        Me._profilePlot.Location = Me.pnlProfile.Location
        Me._profilePlot.Size = Me.pnlProfile.Size
        Me._profilePlot.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        Me._profilePlot.Visible = True
        Me.Controls.Add(Me._profilePlot)
        Me._profilePlot.BringToFront()

    End Sub

    ''' <summary>
    ''' Replaces the cross section plot inside pnlXS and moves the ground display check box to the
    ''' panel's top right corner in front of it.
    ''' </summary>
    Private Sub InitializeXSPlot()
        If Me.pnlXS.Controls.Contains(Me._XSPlot) Then
            Me.Controls.Remove(Me._XSPlot)
        End If
        If Me._XSPlot IsNot Nothing Then
            Me._XSPlot.Dispose()
        End If
        ' The new plot fills pnlXS's size and stretches horizontally only, since it is not
        ' anchored to the bottom.
        Me._XSPlot = New PlotV2Control("XS View", False)


        Me._XSPlot.Size = Me.pnlXS.Size

        Me._XSPlot.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        Me._XSPlot.Visible = True
        pnlXS.Controls.Add(Me._XSPlot)


        ' Placed 100 pixels in from the panel's right edge and anchored there so it follows the
        ' panel as the form resizes.
        Me.chkPlotGround.Top = pnlXS.Top - 4
        Me.chkPlotGround.Left = pnlXS.Right - 100
        Me.chkPlotGround.Top = Me.pnlXS.Top
        Me.chkPlotGround.Anchor = AnchorStyles.Top Or AnchorStyles.Right
        Me.chkPlotGround.BringToFront()

    End Sub

    ''' <summary>
    ''' Responds to changes this form did not cause: deleting this feature closes the editor, and
    ''' other changes to it replot both views.
    ''' </summary>
    Public Sub ReactToFeatureChanged(ByVal sender As Object, ByVal e As FeatureChangedEventArgs)

        ' The flag covers only one notification; clearing it here means the next one is handled
        ' normally.
        If _featureChangeCausedByForm Then
            _featureChangeCausedByForm = False
            Exit Sub
        End If

        ' Changes on the ground line layer itself are filtered to this feature's index.
        If TypeOf sender Is GroundLineModificationLayer Then

            For Each fid In e.FeatureIndicesChanged
                If fid = _fid Then
                    ' Close runs FormClosing, which goes through the cancel path because neither
                    ' OK nor Cancel was clicked.
                    If e.ChangeType = FeatureChangedType.FeatureDeleted Then
                        Me.Close()
                    ElseIf Visible Then
                        PlotProfile()
                        PlotXS()
                    End If
                End If
            Next

        ElseIf Not e.ChangeType = FeatureChangedType.FeatureDeleted Then

            ' Any other sender is the control point layer; for each changed point the layer
            ' reports which ground lines it affects, and only this feature's profile is redrawn.
            For Each changedFeatureIndex In e.FeatureIndicesChanged
                ' The dictionary is keyed by ground line feature index, so membership of _fid
                ' means the moved point changes this line's elevations.
                Dim elevChangingPts As Dictionary(Of Integer, PointM) = _layer.GetElevationChangingPointOnAllPerimeters(changedFeatureIndex)
                If elevChangingPts.ContainsKey(_fid) Then
                    PlotProfile()
                End If
            Next

        End If

    End Sub

    ''' <summary>
    ''' Updates the _profilePlot with the latest profile
    ''' </summary>
    Private Sub PlotProfile()

        ' Rebuilds the profile plot and hands it the terrain series for the whole ground line.
        InitializeProfilePlot()

        Dim staticSeries As New List(Of OxyPlot.Series.Series)
        ' Fills the list only when a terrain is attached; otherwise the plot gets no static
        ' series.
        FillProfileStaticSeries(staticSeries)

        _profilePlot.InvalidatePlot()

        SetStElevSeries(_profilePlot, staticSeries)

    End Sub

    ''' <summary>
    ''' Samples the associated terrain along the ground line twice and adds each non-empty result,
    ''' rounded to the shared decimal places, as a line series.
    ''' </summary>
    Private Sub FillProfileStaticSeries(staticSeries As List(Of OxyPlot.Series.Series))

        Dim ln = _layer.GetPolyline(_fid)

        Dim terrain = _layer._associatedTerrainLayer
        ' Sampling is skipped unless the terrain exists and all its source files are present.
        If terrain IsNot Nothing AndAlso terrain.AllSourceFilesExist Then
            ' The call with False is plotted in brown under the terrain's name.
            Dim terrainProfileNoMod = terrain.ComputeProfile(ln, 0.01, False)
            If terrainProfileNoMod IsNot Nothing AndAlso terrainProfileNoMod.Count > 0 Then
                terrainProfileNoMod.RoundData(SharedData.HorizontalDecimalPlaces, SharedData.VerticalDecimalPlaces)
                staticSeries.Add(OxyMethods.GetLineSeries("'" & terrain.Name & "' Elevations", SharedData.ShortLengthUnits, SharedData.ShortLengthUnits, terrainProfileNoMod, OxyPlot.OxyColors.Brown, False))
            End If

            ' The call with True is plotted in magenta as the groundline profile.
            terrainProfileNoMod = terrain.ComputeProfile(ln, 0.01, True)
            If terrainProfileNoMod IsNot Nothing AndAlso terrainProfileNoMod.Count > 0 Then
                terrainProfileNoMod.RoundData(SharedData.HorizontalDecimalPlaces, SharedData.VerticalDecimalPlaces)
                staticSeries.Add(OxyMethods.GetLineSeries("Groundline Profile", SharedData.ShortLengthUnits, SharedData.ShortLengthUnits, terrainProfileNoMod, OxyPlot.OxyColors.Magenta, False))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Redraws the cross section at the station of grid row idx; row 0 is used unless the selection
    ''' handler passes another.
    ''' </summary>
    Private Sub PlotXS(Optional ByVal idx As Integer = 0)
        InitializeXSPlot()

        Dim staticSeries As New List(Of OxyPlot.Series.Series)
        FillXSStaticSeries(idx, staticSeries)

        _XSPlot.InvalidatePlot()


        SetStElevSeries(_XSPlot, staticSeries)

    End Sub
    ''' <summary>
    ''' Switches the cross section between sampled terrain and the designed shape.
    ''' </summary>
    Private Sub chkPlotGround_CheckedChanged(sender As Object, e As EventArgs) Handles chkPlotGround.CheckedChanged
        PlotXS()
    End Sub

    ''' <summary>
    ''' Builds the cross section for row idx: a terrain section across the line when ground display
    ''' is checked, otherwise a designed trapezoid from the text box values.
    ''' </summary>
    Private Sub FillXSStaticSeries(idx As Integer, staticSeries As List(Of OxyPlot.Series.Series))

        Dim XSPlotPoints As New PointMs
        Dim groundLine As Polyline = _layer(_fid)

        ' An unbound or empty grid leaves the list empty.
        If dgvStaElev.Rows.Count = 0 Then
            Return
        End If

        ' A blank station in the chosen row yields no series.
        Dim station As Object = dgvStaElev.Rows(idx).Cells(_nameStation).Value

        'Get Line Segment Lengths
        If Not IsDBNull(station) Then
            ' Only the segment holding the station is used, so the section is built from that
            ' segment's endpoints, not from the exact station.
            Dim segIdx As Integer = groundLine.PointAtDistance(station).SegmentIndex
            Dim osf = New OffsetStreamLinesFactory(0)
            Dim tempLeft As New PointMs
            Dim tempRight As New PointMs
            Dim lineSeg As New PointMs
            lineSeg.Add(groundLine.Segment(segIdx).A)
            lineSeg.Add(groundLine.Segment(segIdx).B)
            Dim multiplier As Single = 1

            ' Offsets the segment to each side by the full maximum reach; the first point of each
            ' offset line forms the two ends of the section line.
            OffsetStreamLinesFactory.ComputeSimpleOffset(_layer.GetMaxReach(_fid) * multiplier, lineSeg, tempLeft, tempRight)

            ' These two points give a two-vertex line that crosses the ground line, sampled below
            ' like the profile.
            XSPlotPoints.Add(tempLeft(0))
            XSPlotPoints.Add(tempRight(0))
            Dim ln As New Polyline(XSPlotPoints)


            ' The designed shape needs _canApply, because it converts and divides by the text box
            ' values.
            If chkPlotGround.Checked Then
                Dim terrain = _layer._associatedTerrainLayer
                If terrain IsNot Nothing AndAlso terrain.AllSourceFilesExist Then
                    Dim terrainProfileNoMod = terrain.ComputeProfile(ln, 0.01, False)
                    If terrainProfileNoMod IsNot Nothing AndAlso terrainProfileNoMod.Count > 0 Then
                        terrainProfileNoMod.RoundData(SharedData.HorizontalDecimalPlaces, SharedData.VerticalDecimalPlaces)
                        staticSeries.Add(OxyMethods.GetLineSeries("'" & terrain.Name & "' Elevations", SharedData.ShortLengthUnits, SharedData.ShortLengthUnits, terrainProfileNoMod, OxyPlot.OxyColors.Brown, False))
                    End If

                    terrainProfileNoMod = terrain.ComputeProfile(ln, 0.01, True)
                    If terrainProfileNoMod IsNot Nothing AndAlso terrainProfileNoMod.Count > 0 Then
                        terrainProfileNoMod.RoundData(SharedData.HorizontalDecimalPlaces, SharedData.VerticalDecimalPlaces)
                        staticSeries.Add(OxyMethods.GetLineSeries("XS Profile", SharedData.ShortLengthUnits, SharedData.ShortLengthUnits, terrainProfileNoMod, OxyPlot.OxyColors.Magenta, False))
                    End If
                End If

            ElseIf _canApply Then
                ' The text boxes passed the Double checks, and the slopes cannot be zero, so the
                ' divisions below are defined.
                Dim topWidth As Single = CSng(tbWidth.Text)
                Dim leftSlope As Single = CSng(tbLeftSlope.Text)
                Dim rightSlope As Single = CSng(tbRightSlope.Text)
                Dim maxReachLR As Single = CSng(tbMaxReach.Text)
                maxReachLR /= 2 'due to streamline generation code interpretting the reach distance as double ended

                ' The submod type may flip a slope's sign, which changes whether that side rises
                ' or falls from the edge.
                If _layer.SubmodType = GroundLineModificationLayer.GroundlineSubmodType.Channel Then
                    leftSlope = leftSlope * -1
                End If

                If _layer.SubmodType = 0 Then
                    rightSlope = rightSlope * -1
                End If

                ' A blank elevation is treated as 0.
                Dim val As Object = dgvStaElev.Rows(idx).Cells(_nameElevation).Value
                Dim groundlineValAtStationIdx As Single = 0
                If (Not IsDBNull(val)) Then
                    groundlineValAtStationIdx = CSng(val)
                End If

                ' Moves the start of the section by the side run divided by the left slope, so
                ' slopes act as horizontal run per unit of rise.
                groundlineValAtStationIdx -= (maxReachLR - (topWidth / 2)) / leftSlope

                'station is in the first section of the XS
                Dim sNS1 As Single = maxReachLR - (topWidth / 2)
                ' Example with maximum reach 40, top width 10, both slopes 2 and elevation 100:
                ' half reach 20, side run 15, rise 7.5; points (0, 92.5), (15, 100), (25, 100),
                ' (40, 107.5).
                Dim zNS1 As Single = groundlineValAtStationIdx + (maxReachLR - (topWidth / 2)) / leftSlope
                Dim sNS2 As Single = sNS1 + topWidth
                Dim zNS2 As Single = zNS1
                ' The section always ends at twice the halved reach, that is the full maximum
                ' reach.
                Dim sNS3 As Single = maxReachLR * 2
                Dim zNS3 As Single = zNS2 + (maxReachLR - (topWidth / 2)) / rightSlope

                ' Four points: outer left, left edge of the top, right edge of the top and outer
                ' right.
                Dim sampleXS As New Profile
                sampleXS.AddNew(0, groundlineValAtStationIdx)
                sampleXS.AddNew(sNS1, zNS1)
                sampleXS.AddNew(sNS2, zNS2)
                sampleXS.AddNew(sNS3, zNS3)
                staticSeries.Add(OxyMethods.GetLineSeries("XS Profile", SharedData.ShortLengthUnits, SharedData.ShortLengthUnits, sampleXS, OxyPlot.OxyColors.Magenta, False))

            End If
        End If
    End Sub

    ''' <summary>
    ''' Accepts only valid fields and a profile whose station span matches the polyline length, then
    ''' applies the fields and closes.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click

        If Not _canApply Then
            MessageBox.Show("Please correct any fields marked invalid.", "Invalid Values", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Unlike StaElevDataChanged, this profile includes control point rows; rows with a blank
        ' station or elevation are skipped.
        Dim p As New Profile
        ' A single grid row is only the new-entry row, so the profile stays empty.
        If dgvStaElev.Rows.Count > 1 Then
            For Each row As DataGridViewRow In dgvStaElev.Rows
                Dim station As Object = row.Cells(_nameStation).Value
                If Not IsDBNull(station) Then
                    Dim elev As Object = row.Cells(_nameElevation).Value
                    If Not IsDBNull(elev) Then
                        p.Add(New Point2D(CSng(station), CSng(elev)))
                    End If
                End If
            Next
        End If
        ' Sorting makes the first and last points the smallest and largest stations.
        p.SortByStation()

        Dim profileLength As Single = 0
        If p.Count > 1 Then
            profileLength = p(p.Count - 1).X - p(0).X
        End If

        ' The check allows 0.01 of difference: a 100.004 long line with stations 0 to 100 passes,
        ' while stations 0 to 99.5 fail. Profiles with fewer than two points count as span 0.
        If Math.Abs(_layer.GetPolyline(_fid).Length - profileLength) > 0.01 Then
            MessageBox.Show("The polyline length must match the last station minus the first station.", "Length Mismatch", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Setting _clickedOK before Close keeps FormClosing from running the cancel path.
        ApplyFields()
        _clickedOK = True
        Me.Close()

    End Sub

    ''' <summary>
    ''' Draws a red border around each text box whose flag is False; the TextChanged handlers call
    ''' Refresh to bring this about.
    ''' </summary>
    Private Sub GroundLineEditor_Paint(sender As Object, e As PaintEventArgs) Handles Me.Paint

        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbWidthOK, tbWidth)
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbLeftSlopeOK, tbLeftSlope)
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbRightSlopeOK, tbRightSlope)
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbMaxReachOK, tbMaxReach)
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbElevPtTolOK, tbElevPtTol)
        Utilities.Form.DrawControlBorderRedIfBad(IGraphics.ConvertGraphics(e.Graphics), _tbNameOK, tbName)

    End Sub

    ''' <summary>
    ''' Accepts any text that parses as a Double.
    ''' </summary>
    Private Sub tbWidth_TextChanged(sender As Object, e As EventArgs) Handles tbWidth.TextChanged

        Dim val As Double
        _tbWidthOK = Double.TryParse(tbWidth.Text, val)
        Refresh()
        AllowApplyIfAllGood()

    End Sub

    Private Sub tbLeftSlope_TextChanged(sender As Object, e As EventArgs) Handles tbLeftSlope.TextChanged

        Dim val As Double
        _tbLeftSlopeOK = Double.TryParse(tbLeftSlope.Text, val)
        ' A zero slope is rejected because the designed cross section divides by it.
        If _tbLeftSlopeOK Then
            _tbLeftSlopeOK = Not val = 0
        End If
        Refresh()
        AllowApplyIfAllGood()

    End Sub

    Private Sub tbRightSlope_TextChanged(sender As Object, e As EventArgs) Handles tbRightSlope.TextChanged

        Dim val As Double
        _tbRightSlopeOK = Double.TryParse(tbRightSlope.Text, val)
        If _tbRightSlopeOK Then
            _tbRightSlopeOK = Not val = 0
        End If
        Refresh()
        AllowApplyIfAllGood()

    End Sub

    Private Sub tbMaxReach_TextChanged(sender As Object, e As EventArgs) Handles tbMaxReach.TextChanged

        Dim val As Double
        _tbMaxReachOK = Double.TryParse(tbMaxReach.Text, val)
        Refresh()
        AllowApplyIfAllGood()

    End Sub

    Private Sub tbElevPtTol_TextChanged(sender As Object, e As EventArgs) Handles tbElevPtTol.TextChanged

        Dim val As Double
        _tbElevPtTolOK = Double.TryParse(tbElevPtTol.Text, val)
        Refresh()
        AllowApplyIfAllGood()

    End Sub

    ''' <summary>
    ''' Any name, even an empty one, is accepted.
    ''' </summary>
    Private Sub tbName_TextChanged(sender As Object, e As EventArgs) Handles tbName.TextChanged
        _tbNameOK = True
        Refresh()
        AllowApplyIfAllGood()
    End Sub

    ''' <summary>
    ''' _canApply becomes True only when all six flags are True.
    ''' </summary>
    Private Sub AllowApplyIfAllGood()
        If _tbWidthOK AndAlso _tbLeftSlopeOK AndAlso _tbRightSlopeOK AndAlso _tbMaxReachOK AndAlso _tbElevPtTolOK AndAlso _tbNameOK Then
            _canApply = True
        Else
            _canApply = False
        End If
    End Sub

    ''' <summary>
    ''' Relabels the width box to match the type (bottom width for take-lower, top width for
    ''' take-higher) and applies the fields at once when they are valid.
    ''' </summary>
    Private Sub cbElevationModificationType_SelectedIndexChanged(sender As Object, e As EventArgs) _
        Handles cbElevationModificationType.SelectedIndexChanged

        Dim mode = ElevationStringToModtype.GetModEnum(cbElevationModificationType.SelectedValue.ToString)
        If mode = ElevationModificationType.TakeLower Then
            lblWidth.Text = "Bottom Width " & SharedData.ShortLengthUnits.InParentheses & ":"
        ElseIf mode = ElevationModificationType.TakeHigher Then
            lblWidth.Text = "Top Width " & SharedData.ShortLengthUnits.InParentheses & ":"
        Else
            lblWidth.Text = "Width " & SharedData.ShortLengthUnits.InParentheses & ":"
        End If
        ' The new type reaches the layer only when every field is valid.
        If _canApply Then
            ApplyFields()
        End If
    End Sub

    ''' <summary>
    ''' Pressing Enter in any field, or on the form, applies the fields when they are valid; the
    ''' form stays open.
    ''' </summary>
    Private Sub GroundLineEditor_KeyDown(sender As Object, e As KeyEventArgs) Handles tbElevPtTol.KeyDown, tbName.KeyDown, tbMaxReach.KeyDown,
                tbWidth.KeyDown, tbRightSlope.KeyDown, tbLeftSlope.KeyDown, cbElevationModificationType.KeyDown, MyBase.KeyDown
        If e.KeyCode = Keys.Enter Then
            If _canApply Then
                ApplyFields()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes every field to the layer and copies it into the feature editor's current settings;
    ''' the feature is recomputed and replotted only if a value other than the name differs from the
    ''' layer.
    ''' </summary>
    Private Sub ApplyFields()
        If _layer IsNot Nothing Then
            Dim changed As Boolean = False

            ' The name is written without affecting the changed flag, so a rename alone triggers
            ' no recompute.
            _layer.SetFeatureName(_fid, tbName.Text)

            Dim [mod] As ElevationModificationType = ElevationStringToModtype.GetModEnum(cbElevationModificationType.SelectedValue.ToString)
            If [mod] <> _layer.GetElevationModificationType(_fid) Then
                changed = True
            End If
            _layer.SetElevationModificationType(_fid, [mod])
            ' The feature editor keeps each value as its current setting, so later use of the
            ' editor picks up the same settings.
            _featureEditor.CurrentElevationMode = [mod]

            Dim w As Single = Single.Parse(tbWidth.Text)
            If w <> _layer.GetTopWidth(_fid) Then
                changed = True
            End If
            _layer.SetTopWidth(_fid, w)
            _featureEditor.CurrentWidth = w

            Dim ls As Single = Single.Parse(tbLeftSlope.Text)
            If ls <> _layer.GetLeftSlope(_fid) Then
                changed = True
            End If
            _layer.SetLeftSlope(_fid, ls)
            _featureEditor.CurrentLeftSlope = ls

            Dim rs As Single = Single.Parse(tbRightSlope.Text)
            If rs <> _layer.GetRightSlope(_fid) Then
                changed = True
            End If
            _layer.SetRightSlope(_fid, rs)
            _featureEditor.CurrentRightSlope = rs

            Dim mr As Single = Single.Parse(tbMaxReach.Text)
            If mr <> _layer.GetMaxReach(_fid) Then
                changed = True
            End If
            _layer.SetMaxReach(_fid, mr)
            _featureEditor.CurrentMaxReach = mr


            If Single.Parse(tbElevPtTol.Text) <> _layer.GetElevPtTolerance(_fid) Then
                changed = True
            End If
            _layer.SetElevPtTolerance(_fid, Single.Parse(tbElevPtTol.Text))
            _featureEditor.CurrentElevPtTol = Single.Parse(tbElevPtTol.Text)

            ' Skipping the recompute when nothing changed avoids repeating the work on each Leave
            ' or Enter.
            If changed Then
                _featureEditor.ForceFeatureChangeOnLayer(True, _fid)
                PlotXS()
                PlotProfile()
            End If


        End If
    End Sub

    ''' <summary>
    ''' Leaving any field applies all fields when they are valid, so edits take effect without
    ''' pressing OK.
    ''' </summary>
    Private Sub textBoxLeave(sender As Object, e As EventArgs) Handles tbRightSlope.Leave, tbLeftSlope.Leave,
                     tbElevPtTol.Leave, tbName.Leave, tbWidth.Leave, tbMaxReach.Leave, cbElevationModificationType.Leave
        If _canApply Then
            ApplyFields()
        End If
    End Sub

    ''' <summary>
    ''' Cancelling a newly drawn feature hides the form and asks the feature editor to remove that
    ''' feature.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click

        ' Existing features are not rolled back here; values applied earlier through ApplyFields
        ' stay on the layer.
        If _isNew Then
            Me.Visible = False
            _featureEditor.CancelLastFeatureAdded()
        End If

        _clickedCancel = True
        ' Result is the only public sign that the dialog was cancelled.
        Result = False
        Me.Close()

    End Sub

    ''' <summary>
    ''' Any close that is neither OK nor Cancel, such as the window's close button or a deletion of
    ''' this feature, goes through the cancel path.
    ''' </summary>
    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Both flags are reset afterwards so a later close of the same form is judged anew.
        If Not _clickedCancel AndAlso Not _clickedOK Then
            btnCancel_Click(Nothing, Nothing)
        End If
        _clickedOK = False
        _clickedCancel = False
    End Sub

    ''' <summary>
    ''' Removes the handlers added in the constructor so the layers stop calling into this closed
    ''' form.
    ''' </summary>
    Private Sub Me_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        RemoveHandler _layer.FeatureChanged, AddressOf ReactToFeatureChanged
        RemoveHandler _layer.ControlPoints.FeatureChanged, AddressOf ReactToFeatureChanged
    End Sub

    ''' <summary>
    ''' Replaces the XY table with the vertices of the first selected feature from a shapefile
    ''' import, then offers to build the profile from its Z values.
    ''' </summary>
    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click, btnImport2.Click


        ' More than one row means real data exists beyond the new-entry row, so the user confirms
        ' the overwrite.
        If dgvXY.Rows.Count > 1 Then
            If MessageBox.Show("Importing will overwrite your current XY values.. Continue?", "XY Values Will Be Overwritten",
                        MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.No Then Exit Sub
        End If

        ' Both import buttons share this handler; the import form is disposed when the Using block
        ' ends.
        Using ImportXYFrm As New ImportShapefileFeatures(_layer._associatedTerrainLayer, ImportShapefileFeatures.SelectionMode.SingleOnly, _layer, True, False)

        ImportXYFrm.ShowDialog()

        If ImportXYFrm.Success AndAlso ImportXYFrm.FeatureLayer IsNot Nothing AndAlso ImportXYFrm.FeatureLayer.FeatureCount <> 0 Then

            Dim newLayer As FeatureLayer = ImportXYFrm.FeatureLayer
            _dtXY.Clear()
            Dim zVals = New List(Of Double)
            Dim hasZ As Boolean = False
            ' Only the first selected feature is used.
            Dim f As Feature = newLayer.Feature(newLayer.SelectedFeatures.First.FID)
            ' Line-like features give one row per vertex; a single point feature gives one row.
            If TypeOf f Is IPoints Then
                Dim ln As IPoints = f
                For i = 0 To ln.PointMCount - 1
                    Dim row As DataRow = _dtXY.NewRow
                    row(0) = ln.PointM(i).X
                    row(1) = ln.PointM(i).Y
                    If Not Double.IsNaN(ln.PointM(i).Z) AndAlso ln.PointM(i).Z <> -9999 Then
                        hasZ = True
                    End If
                    ' Every vertex's Z is kept, even NaN or -9999, so zVals stays aligned by index
                    ' with the polyline vertices that PopulateDGVStaElev walks.
                    zVals.Add(ln.PointM(i).Z)
                    _dtXY.Rows.Add(row)
                Next
            ElseIf TypeOf f Is Point Then
                Dim row As DataRow = _dtXY.NewRow
                row(0) = CType(f, Point).X
                row(1) = CType(f, Point).Y
                If Not Double.IsNaN(CType(f, Point).Z) AndAlso CType(f, Point).Z <> -9999 Then
                    hasZ = True
                End If
                zVals.Add(CType(f, Point).Z)
                _dtXY.Rows.Add(row)
            End If

            ' Rebuilds the feature's polyline from the new rows and may recompute the TIN.
            XYDataChanged(True)

            ' The offer appears only if at least one Z is neither NaN nor -9999.
            If hasZ Then
                If MessageBox.Show("The shape you imported has Z values." & vbNewLine & "Would you like to use those Z values for the Station-Elevation data?",
                    "Use Z Values for Elevations?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    PopulateDGVStaElev(True, zVals)
                End If
            End If

        End If
        End Using

    End Sub

    ''' <summary>
    ''' Each edited XY cell rebuilds the polyline; during a paste the TIN recompute is suppressed.
    ''' </summary>
    Private Sub dgvXY_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvXY.CellValueChanged
        XYDataChanged(_computeTinOnCellChangeXY)
    End Sub

    ''' <summary>
    ''' Rebuilds the polyline from the XY grid, swaps it into the layer at the same index and
    ''' optionally recomputes the TIN and replots.
    ''' </summary>
    Private Sub XYDataChanged(computeTin As Boolean)

        Dim points As New PointMs
        Dim i As Integer = 0
        ' The last grid row is taken as the new-entry row and skipped; any blank X or Y aborts
        ' before the layer is touched.
        For Each row As DataGridViewRow In dgvXY.Rows
            If i <> dgvXY.Rows.Count - 1 Then
                Dim x As Object = row.Cells("X").Value
                If IsDBNull(x) Then
                    Exit Sub
                End If
                Dim y As Object = row.Cells("Y").Value
                If IsDBNull(y) Then
                    Exit Sub
                End If
                points.Add(New PointM(CDbl(x), CDbl(y)))
                i += 1
            End If
        Next
        ' For example, rows (0,0), (3,4) and (3,10) give a line of length 5 + 6 = 11.
        Dim ln As New Polyline(points)

        lblLineLength.Text = "Polyline Length: " & ln.Length.ToString(_formatStaElev) & " " & SharedData.ShortLengthUnits.InParentheses

        ' Both the delete and the insert raise notifications; setting the flag before each keeps
        ' ReactToFeatureChanged from closing the form on the delete.
        _featureChangeCausedByForm = True
        _layer.DeleteFeature(_fid)

        _featureChangeCausedByForm = True
        _layer.InsertFeature(_fid, ln)

        ' The warning threshold here is 10000 rows plus injected points, against 1500 for the
        ' profile; crossing it unchecks the compute box instead of recomputing.
        If computeTin Then
            ' The warning fires only if computing is still enabled and no warning has yet been
            ' shown.
            If dgvStaElev.Rows.Count + _layer.ApproximateNumInjectedPts(_fid) > 10000 AndAlso
               cbComputeTin.Checked AndAlso Not _computeTinWarningGiven Then
                _computeTinWarningGiven = True
                cbComputeTin.Checked = False
                MessageBox.Show("The TIN of this groundline will take a while to compute.  If you would like to compute the TIN of this groundline, please check the " & cbComputeTin.Text & " check box",
                                "Warning, Potential Long Compute Time", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            If cbComputeTin.Checked Then
                _featureEditor.ForceFeatureChangeOnLayer(True, _fid)
                PlotXS()
                PlotProfile()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Elevation edits on control point rows are also written to the control point layer, starting
    ''' an edit session when needed.
    ''' </summary>
    Private Sub dgvStaElev_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgvStaElev.CellValueChanged
        If e.RowIndex <> -1 AndAlso e.ColumnIndex = dgvStaElev.Columns(_nameElevation).Index Then
            Dim ctlptFID As Object = dgvStaElev.Rows(e.RowIndex).Cells(_nameCtrlPtFID).Value
            ' A DBNull control point cell means an ordinary row; this check keeps
            ' IsRowControlPoint from converting DBNull.
            Dim fidIsControlPointIndex As Boolean = If(IsDBNull(ctlptFID), False, IsRowControlPoint(dgvStaElev.Rows(e.RowIndex)))
            If fidIsControlPointIndex Then
                ' The control point layer must be editing before its elevation can be set.
                If Not _layer.ControlPoints.IsEditing Then _layer.ControlPoints.StartEditing()
                Dim fid As Integer = CInt(ctlptFID)
                Dim pt = _layer.ControlPoints.Point(fid)
                _layer.ControlPoints.SetElevation(fid, CSng(dgvStaElev.Rows(e.RowIndex).Cells(e.ColumnIndex).Value))
            End If
        End If
        ' Pastes suppress the recompute here; dgvStaElev_KeyDown runs one afterwards.
        StaElevDataChanged(Not _doingAPaste)

    End Sub

    ''' <summary>
    ''' Builds the profile from the ordinary station-elevation rows, writes it to the layer,
    ''' revalidates the grid and optionally recomputes the TIN and replots.
    ''' </summary>
    Private Sub StaElevDataChanged(computeTin As Boolean)
        Dim p As New Profile
        Dim i As Integer = 0
        For Each row As DataGridViewRow In dgvStaElev.Rows
            ' The last grid row is taken as the new-entry row and skipped.
            If i <> dgvStaElev.Rows.Count - 1 Then
                Dim isControlPoint As Boolean = If(IsDBNull(row.Cells(_nameCtrlPtFID).Value),
                    False,
                    IsRowControlPoint(row))

                ' Control point rows are left out of the stored profile; they come back from the
                ' control point layer each time the table is rebuilt.
                If isControlPoint Then
                    i += 1
                    Continue For
                Else
                    ' A blank station or elevation on any ordinary row aborts without updating the
                    ' layer, so partly typed rows keep the old profile.
                    Dim station As Object = row.Cells(_nameStation).Value
                    If IsDBNull(station) Then
                        Exit Sub
                    End If
                    Dim elev As Object = row.Cells(_nameElevation).Value
                    If IsDBNull(elev) Then
                        Exit Sub
                    End If
                    p.Add(New Point2D(CSng(station), CSng(elev)))
                    i += 1
                End If
            End If
        Next
        ' The profile is stored in station order regardless of grid order.
        p.SortByStation()
        If _layer IsNot Nothing Then _layer.SetProfile(_fid, p)

        ' Revalidating re-sorts the grid and relocks the control point stations after each change.
        ValidateStaElev()

        If computeTin Then
            ' The profile threshold of 1500 rows plus injected points is far lower than the XY
            ' one.
            If dgvStaElev.Rows.Count + _layer.ApproximateNumInjectedPts(_fid) > 1500 AndAlso
                cbComputeTin.Checked AndAlso Not _computeTinWarningGiven Then
                _computeTinWarningGiven = True
                cbComputeTin.Checked = False
                MessageBox.Show("The TIN of this groundline will take a while to compute.  If you would like to compute the TIN of this groundline, please check the " & cbComputeTin.Text & " check box",
                                "Warning, Potential Long Compute Time", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
            If cbComputeTin.Checked Then
                _featureEditor.ForceFeatureChangeOnLayer(True, _fid)
                PlotXS()
                PlotProfile()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checking the box recomputes at once; unchecking does nothing beyond stopping later
    ''' recomputes.
    ''' </summary>
    Private Sub cbComputeTin_CheckedChanged(sender As Object, e As EventArgs) Handles cbComputeTin.CheckedChanged
        If cbComputeTin.Checked AndAlso _featureEditor IsNot Nothing Then
            _featureEditor.ForceFeatureChangeOnLayer(True, _fid)
        End If
    End Sub

    ''' <summary>
    ''' Ctrl+V with three-column rows can rebuild the whole profile from the pasted Z values; every
    ''' other key goes to the shared grid handler.
    ''' </summary>
    Private Sub dgvXY_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvXY.KeyDown
        If e.Control AndAlso e.KeyCode = Keys.V Then
            ' Clipboard text is split on carriage returns and blank lines are dropped.
            Dim split = {CChar(vbCr)}
            Dim lns As List(Of String) = Clipboard.GetText.Split(split, StringSplitOptions.RemoveEmptyEntries).ToList
            Dim filteredLns = (From s In lns Where Not String.IsNullOrWhiteSpace(s)).ToArray()
            Dim c0, c1, r0, r1 As Integer
            Utilities.Form.DataGridViewSelectedRange(Me.dgvXY, c0, c1, r0, r1)
            Dim zCol = False
            Dim msgResult = DialogResult.No
            Dim zData As New List(Of PointM)
            For Each ln In filteredLns
                Dim data = ln.Split(vbTab)
                ' Only tab-separated lines with exactly three fields count as XYZ; the question is
                ' asked once, at the first such line.
                If data.Length = 3 Then
                    If Not zCol Then
                        zCol = True
                        msgResult = MessageBox.Show("You may use the Z column to compute station elevation data.  Would you like to do this?  (Note: This will completely overwrite all station elevation data)",
                                                    "Compute Station Elevation?", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                    End If
                    Dim x, y, z As Double
                    ' Lines whose three fields do not all parse are left out of the Z data.
                    If Double.TryParse(data(0), x) AndAlso Double.TryParse(data(1), y) AndAlso Double.TryParse(data(2), z) Then
                        zData.Add(New PointM(x, y, z))
                    End If
                End If
            Next

            ' The paste itself runs with the TIN recompute off, so each pasted cell rebuilds the
            ' line only.
            _computeTinOnCellChangeXY = False
            Utilities.Form.dgv_KeyDown(dgvXY, e)
            _computeTinOnCellChangeXY = True

            ' Answering Yes throws away the current profile and rebuilds it from the pasted Z
            ' values matched to the new vertices.
            If msgResult = DialogResult.Yes Then
                Using New WaitCursor(Me)
                    Dim points As New PointMs
                    Dim i As Integer = 0
                    For Each row As DataGridViewRow In dgvXY.Rows
                        If i <> dgvXY.Rows.Count - 1 Then
                            points.Add(New PointM(CDbl(row.Cells("X").Value), CDbl(row.Cells("Y").Value)))
                            i += 1
                        End If
                    Next
                    Dim ln As New Polyline(points)

                    'Now re-establish the station elevations as default just station, 0 elevation, as well as add in the control points which associated with this line.
                    _dtStaElev.Rows.Clear()
                    ' Control point rows go back in first, which keeps _numCtrlPtsAffecting
                    ' pointing at the first Z row in table order.
                    AddControlPointsToStaElevDGV()

                    Dim j As Integer = 0
                    Dim zCounter As Integer = 0
                    Dim z0Added As Boolean = False
                    Dim zEndAdded As Boolean = False
                    ' Z points are matched to vertices in order and by exact XY, so a Z point that
                    ' does not match the next vertex blocks all that follow it.
                    For Each pt In ln
                        ' The station of a matched vertex is its projected distance along the new
                        ' line.
                        If j < zData.Count AndAlso pt.EqualXY(zData(j)) Then
                            Dim station As Double = ln.DistanceAlong(ln.NearestPointOnPolyline(pt))
                            Dim z As Double = zData(j).Z
                            Dim row As DataRow = _dtStaElev.NewRow
                            row(0) = station
                            row(1) = z
                            row(2) = -1
                            _dtStaElev.Rows.Add(row)
                            ' Notes whether the first and last vertices received a Z value.
                            If zCounter = 0 Then
                                z0Added = True
                            End If
                            If zCounter = ln.Count - 1 Then
                                zEndAdded = True
                            End If
                            j += 1
                        End If
                        zCounter += 1
                    Next
                    ' A missing start gets a row at station 0 with the first matched Z; if nothing
                    ' matched, neither end row is added.
                    If Not z0Added AndAlso _dtStaElev.Rows.Count - _numCtrlPtsAffecting > 0 Then
                        Dim row As DataRow = _dtStaElev.NewRow
                        row(0) = 0
                        row(1) = CDbl(_dtStaElev.Rows(_numCtrlPtsAffecting)(1))
                        row(2) = -1
                        _dtStaElev.Rows.Add(row)
                    End If
                    ' A missing end gets a row at the line length; at this point the last Z row in
                    ' table order sits at _numCtrlPtsAffecting + j - 1. For example, four vertices
                    ' with Z on vertices 1 and 2 add rows at station 0 and at the length with
                    ' those two values.
                    If Not zEndAdded AndAlso _dtStaElev.Rows.Count - _numCtrlPtsAffecting > 0 Then
                        Dim row As DataRow = _dtStaElev.NewRow
                        row(0) = ln.Length
                        row(1) = CDbl(_dtStaElev.Rows(_numCtrlPtsAffecting + j - 1)(1))
                        row(2) = -1
                        _dtStaElev.Rows.Add(row)
                    End If

                    ' The line is updated without a recompute first, so the single recompute runs
                    ' after the profile is stored.
                    ValidateStaElev()
                    XYDataChanged(False)
                    StaElevDataChanged(True)
                End Using
            End If

        Else
            Utilities.Form.dgv_KeyDown(dgvXY, e)
        End If

    End Sub

    ''' <summary>
    ''' Every key except a bare Ctrl press goes to the shared handler with pastes flagged, then,
    ''' except for Ctrl+C, one profile update runs.
    ''' </summary>
    Private Sub dgvStaElev_KeyDown(sender As Object, e As KeyEventArgs) Handles dgvStaElev.KeyDown
        If Not (e.Control AndAlso e.KeyCode = Keys.ControlKey) Then
            ' With the flag set, cell changes made by the shared handler skip the recompute in
            ' dgvStaElev_CellValueChanged.
            _doingAPaste = True
            ValidateStaElev()
            Utilities.Form.dgv_KeyDown(dgvStaElev, e)
            _doingAPaste = False
            ' Copying changes no data, so only Ctrl+C skips the update.
            If Not (e.Control AndAlso e.KeyCode = Keys.C) Then
                StaElevDataChanged(True)
            End If

        End If

    End Sub

    ''' <summary>
    ''' The copy and paste buttons send synthetic Ctrl+C and Ctrl+V key events through the grid key
    ''' handlers.
    ''' </summary>
    Private Sub BtnCopyXY_Click(sender As Object, e As EventArgs) Handles btnCopyXY.Click
        Dim newEvent As New KeyEventArgs(Keys.C Or Keys.Control)
        dgvXY_KeyDown(sender, newEvent)
    End Sub
    Private Sub BtnPasteXY_Click(sender As Object, e As EventArgs) Handles btnPasteXY.Click
        Dim newEvent As New KeyEventArgs(Keys.V Or Keys.Control)
        dgvXY_KeyDown(sender, newEvent)
    End Sub

    Private Sub BtnCopyStaElev_Click(sender As Object, e As EventArgs) Handles btnCopyStaElev.Click
        Dim newEvent As New KeyEventArgs(Keys.C Or Keys.Control)
        dgvStaElev_KeyDown(sender, newEvent)
    End Sub

    Private Sub BtnPasteStaElev_Click(sender As Object, e As EventArgs) Handles btnPasteStaElev.Click
        Dim newEvent As New KeyEventArgs(Keys.V Or Keys.Control)
        dgvStaElev_KeyDown(sender, newEvent)
    End Sub

    ''' <summary>
    ''' Asks for a number of decimal places and rebuilds the format of the grid that belongs to the
    ''' clicked button.
    ''' </summary>
    Private Sub BtnSetDecimal_Click(sender As Object, e As EventArgs) Handles btnSetDecimalXY.Click, btnSetDecimalStaElev.Click

        ' The station-elevation button does nothing unless cells are selected in its grid.
        If DirectCast(sender, Button).Equals(btnSetDecimalXY) OrElse dgvStaElev.SelectedCells.Count > 0 Then

            Dim temp As String = InputBox("Enter the number of decimal places for the data table.", "Set Value", "2")
            If Not Trim(temp) = "" Then

                Dim dec As Integer
                If Not Integer.TryParse(temp, dec) Then
                    MsgBox("Error reading user entered Value")
                    Exit Sub
                End If

                ' For example, 3 gives "0.000"; zero or a negative number adds no zeros.
                Dim formatStr = "0."
                For i = 1 To dec
                    formatStr &= "0"
                Next

                ' Only non-whole numbers use the new format; dgv_CellFormatting shows whole
                ' numbers without decimals.
                If DirectCast(sender, Button).Equals(btnSetDecimalStaElev) Then
                    _formatStaElev = formatStr
                    dgvStaElev.Refresh()
                Else
                    _formatXY = formatStr
                    dgvXY.Refresh()
                End If

            End If

        End If

    End Sub

    ''' <summary>
    ''' Bounds of the selected station-elevation cells, filled by DataGridViewSelectedRangeStaElev.
    ''' </summary>
    Private _stColSE As Integer
    Private _enColSE As Integer
    Private _stRowSE As Integer
    Private _enRowSE As Integer
    ''' <summary>
    ''' Takes the smallest and largest row and column of the selected cells; with no selection the
    ''' start values stay at Integer.MaxValue and the end values at Integer.MinValue.
    ''' </summary>
    Private Sub DataGridViewSelectedRangeStaElev()
        _stRowSE = Integer.MaxValue
        _enRowSE = Integer.MinValue
        _stColSE = Integer.MaxValue
        _enColSE = Integer.MinValue
        For Each c As DataGridViewCell In dgvStaElev.SelectedCells
            _stRowSE = Math.Min(_stRowSE, c.RowIndex)
            _enRowSE = Math.Max(_enRowSE, c.RowIndex)
            _stColSE = Math.Min(_stColSE, c.ColumnIndex)
            _enColSE = Math.Max(_enColSE, c.ColumnIndex)
        Next
    End Sub
    ''' <summary>
    ''' Each selection change redraws the cross section at the current row's station.
    ''' </summary>
    Private Sub DgvStaElev_SelectionChanged(sender As Object, e As EventArgs) Handles dgvStaElev.SelectionChanged

        If dgvStaElev.CurrentCell IsNot Nothing Then
            Dim index As Integer = dgvStaElev.CurrentCell.RowIndex
            ' The new-entry row has no values, so the row above it is used, but never an index
            ' below 0.
            If dgvStaElev.CurrentCell.RowIndex = dgvStaElev.Rows.Count - 1 Then
                index -= 1
                If index < 0 Then
                    index = 0
                End If
            End If

            PlotXS(index)
        End If

    End Sub

    ''' <summary>
    ''' Clicking the header of a column that cannot sort selects the whole column, switching to
    ''' column header selection.
    ''' </summary>
    Private Sub dgv_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvStaElev.ColumnHeaderMouseClick, dgvXY.ColumnHeaderMouseClick
        Dim dgv As DataGridView = sender
        If dgv.Columns(e.ColumnIndex).SortMode = DataGridViewColumnSortMode.NotSortable Then
            dgv.ClearSelection()
            dgv.CurrentCell = Nothing
            dgv.SelectionMode = DataGridViewSelectionMode.ColumnHeaderSelect
            dgv.Columns(e.ColumnIndex).Selected = True
        End If
    End Sub

    ''' <summary>
    ''' Clicking a row header switches back to row selection.
    ''' </summary>
    Private Sub dgv_RowHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgvStaElev.RowHeaderMouseClick, dgvXY.RowHeaderMouseClick
        Dim dgv As DataGridView = sender
        dgv.SelectionMode = DataGridViewSelectionMode.RowHeaderSelect
    End Sub

    ''' <summary>
    ''' Clicking the top-left header also returns to row selection.
    ''' </summary>
    Private Sub dgv_MouseUp(sender As Object, e As MouseEventArgs) Handles dgvStaElev.MouseUp, dgvXY.MouseUp
        Dim dgv As DataGridView = sender
        If dgv.HitTest(e.X, e.Y).Type = DataGridViewHitTestType.TopLeftHeader Then
            dgv.SelectionMode = DataGridViewSelectionMode.RowHeaderSelect
        End If
    End Sub

    ''' <summary>
    ''' Shades the station cell of control point rows to show that it is read-only, and clears the
    ''' shading on other rows.
    ''' </summary>
    Private Sub dgvStaElev_RowPostPaint(sender As Object, e As DataGridViewRowPostPaintEventArgs) Handles dgvStaElev.RowPostPaint

        Dim ctlptFID As Object = dgvStaElev.Rows(e.RowIndex).Cells(_nameCtrlPtFID).Value

        ' A row with no control point value clears the whole row's background.
        If IsDBNull(ctlptFID) Then
            dgvStaElev.Rows(e.RowIndex).DefaultCellStyle.BackColor = Color.Empty
        ElseIf IsRowControlPoint(dgvStaElev.Rows(e.RowIndex)) Then
            'a control point, fixed in the x-direction (station)
            dgvStaElev.Rows(e.RowIndex).Cells(_nameStation).Style.BackColor = SystemColors.Control
        Else
            'not a control point
            dgvStaElev.Rows(e.RowIndex).Cells(_nameStation).Style.BackColor = Color.Empty
        End If

    End Sub

    ''' <summary>
    ''' A format error while the cell is still in edit mode is not thrown; any other error, or a
    ''' format error outside edit mode, is rethrown.
    ''' </summary>
    Private Sub dgvXY_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvXY.DataError
        If e.Exception.GetType = GetType(FormatException) Then
            If dgvXY.CurrentCell.IsInEditMode = False Then
                e.ThrowException = True
            End If
        Else
            e.ThrowException = True
        End If
    End Sub

    ''' <summary>
    ''' Same rule as the XY grid: format errors during editing are not thrown, and all other errors
    ''' are rethrown.
    ''' </summary>
    Private Sub dgvStaElev_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles dgvStaElev.DataError
        If e.Exception.GetType = GetType(FormatException) Then
            If dgvStaElev.CurrentCell.IsInEditMode = False Then
                e.ThrowException = True
            End If
        Else
            e.ThrowException = True
        End If
    End Sub

End Class
