' A dialog for editing polyline features in two grids. The upper grid shows one row per feature:
' an ID, a hidden polyline, its point count and length, and string attribute columns. The lower
' grid lists the vertices of the selected features. The constructor builds polylines from flat
' coordinate arrays. Each selection change writes edited vertices back into the polylines and then
' reloads the lower grid. SaveGISTableData flattens everything back into arrays with the same
' layout, and the _loadOrSave flag keeps the grid handlers idle during programmatic fills.
Imports System.Windows.Forms, System.Drawing
Imports System.Data
Imports System.Object, System.Math
Imports System.Collections, System.Collections.Generic, System.Collections.ObjectModel
Imports RasMapperLib.Utility

Public Class EditGISDataTable

    ''' <summary>
    ''' Fixed column indices: 0 is FID, 1 is the polyline, 2 is the count and 3 is the length.
    ''' _nFixedCols becomes 4 in the constructor, and _featureCols attribute columns follow it.
    ''' </summary>
    Private _dtFeatures As DataTable,
            _fidCol As Integer = 0,
            _nFixedCols As Integer, _featureCol As Integer = 1,
            _featureCols As Integer,
            _countCol As Integer = 2,
            _lengthCol As Integer = 3
    ''' <summary>
    ''' Holds FID, X and Y for each vertex of the currently selected features; the lower grid is
    ''' bound to it.
    ''' </summary>
    Private _dtPoints As DataTable
    ''' <summary>
    ''' While True, the selection and RowsAdded handlers do nothing, so programmatic table changes
    ''' are not treated as user edits.
    ''' </summary>
    Private _loadOrSave As Boolean = False
    ''' <summary>
    ''' Index of the feature row selected and scrolled to when the form loads; it stays 0 when no
    ''' valid selection is passed in.
    ''' </summary>
    Private _firstRow As Integer = 0

    Public Sub New(featureCols As Integer, colNames() As String, baseAttributes(,) As String,
                                    selectedFeatures() As Integer,
                                    featureRows As Integer, featurePointCount() As Integer,
                                    x() As Double, y() As Double)

        ' This call is required by the designer.
        Me.InitializeComponent()
        ' Kept True for the whole construction; it is reset to False at the end.
        _loadOrSave = True

        ' Add any initialization after the InitializeComponent() call.

        _featureCols = featureCols
        _dtFeatures = New DataTable
        _dtFeatures.Columns.Add(New DataColumn("FID", GetType(Int32)))
        _dtFeatures.Columns.Add(New DataColumn("Polyline", GetType(Polyline)))
        _dtFeatures.Columns.Add(New DataColumn("Count", GetType(Int32)))
        _dtFeatures.Columns.Add(New DataColumn("Length", GetType(Double)))

        ' Attribute columns start at this count (4), which matches the hard-coded icol + 4 offset
        ' used when filling rows.
        _nFixedCols = _dtFeatures.Columns.Count
        For i = 0 To featureCols - 1
            _dtFeatures.Columns.Add(New DataColumn(colNames(i), GetType(String)))
        Next

        ' Walks x and y across all features, and each feature consumes featurePointCount(irow)
        ' consecutive entries. Example: counts {3, 2} give feature 0 x(0..2) and feature 1
        ' x(3..4), so x and y need at least the sum of the counts.
        Dim startPointIndex As Integer = 0
        For irow = 0 To featureRows - 1
            Dim row = _dtFeatures.NewRow
            row(_fidCol) = irow
            Dim pts As New PointMs(featurePointCount(irow))
            For irowPoint = 1 To featurePointCount(irow)
                pts.Add(x(startPointIndex), y(startPointIndex))
                startPointIndex += 1
            Next
            ' Goes through AddPolyline so the Count and Length cells are filled from the same
            ' polyline.
            AddPolyline(row, New Polyline(pts))
            For icol = 0 To featureCols - 1
                row(icol + 4) = baseAttributes(irow, icol)
            Next
            _dtFeatures.Rows.Add(row)
        Next

        _dtPoints = New DataTable
        _dtPoints.Columns.Add(New DataColumn("FID", GetType(Int32)))
        _dtPoints.Columns.Add(New DataColumn("X", GetType(Double)))
        _dtPoints.Columns.Add(New DataColumn("Y", GetType(Double)))
        ' The last in-range index wins, and out-of-range indices are ignored. Example: {5, 2, 99}
        ' with 10 rows gives _firstRow = 2.
        For Each iSelect As Integer In selectedFeatures
            If iSelect >= 0 And iSelect < featureRows Then
                _firstRow = iSelect
            End If
        Next

        _loadOrSave = False
    End Sub


    Private Sub EditGISDataTable_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim colWidth As Integer
        dgvFeatures.SuspendLayout()
        dgvFeatures.DataSource = _dtFeatures
        dgvFeatures.RowHeadersWidth = 35
        dgvFeatures.Columns(0).Width = 40
        dgvFeatures.Columns(2).Width = 50
        dgvFeatures.Columns(3).Width = 70
        ' The polyline object column is hidden; the user edits its vertices through the points
        ' grid.
        dgvFeatures.Columns(1).Visible = False
        dgvFeatures.Columns(3).DefaultCellStyle.Format = "0.00"
        Utility.Form.DataGridViewSetupForEditing(dgvFeatures, True, False)
        dgvFeatures.SelectionMode = DataGridViewSelectionMode.FullRowSelect
        ' Shading the fixed columns with the form colour marks them as not editable in the grid.
        For i = 0 To _nFixedCols - 1
            dgvFeatures.Columns(i).DefaultCellStyle.BackColor = Me.BackColor
        Next
        dgvFeatures.ResumeLayout()

        dgvPoints.DataSource = _dtPoints
        dgvPoints.RowHeadersWidth = 35
        dgvPoints.Columns(0).Width = 35
        ' Removes row headers, one pixel per column and a scroll bar from the width, then shares
        ' the rest over all three columns. Example: 300 - 35 - 3 - 17 = 245, and 245 / 3 rounds to
        ' 82.
        colWidth = dgvPoints.Width - dgvPoints.RowHeadersWidth - dgvPoints.Columns.Count - SystemInformation.VerticalScrollBarWidth
        colWidth = CInt(colWidth / dgvPoints.Columns.Count)
        dgvPoints.Columns(1).Width = colWidth
        dgvPoints.Columns(2).Width = colWidth
        Utility.Form.DataGridViewSetupForEditing(dgvPoints, True, False)

        ' Skipped for an empty table, where Rows(_firstRow) would fail. Because _loadOrSave is
        ' already False, these selection changes run dgvFeatures_SelectionChanged, which fills the
        ' points grid.
        If dgvFeatures.Rows.Count <> 0 Then
            dgvFeatures.ClearSelection()
            dgvFeatures.CurrentCell = dgvFeatures.Rows(_firstRow).Cells(0)
            dgvFeatures.Rows(_firstRow).Selected = True
            dgvFeatures.FirstDisplayedScrollingRowIndex = _firstRow
        End If
    End Sub

    ''' <summary>
    ''' First commits pending vertex edits, then totals the vertices to size x and y, then flattens
    ''' each feature in row order. Arrays are only re-dimensioned for non-zero counts, so with no
    ''' rows or no points the caller's arrays come back as passed in.
    ''' </summary>
    Public Sub SaveGISTableData(ByRef editedFID() As Integer, ByRef featureRows As Integer,
                                ByRef editedAttributes(,) As String,
                                ByRef featurePointCount() As Integer,
                                ByRef x() As Double, ByRef y() As Double)

        SavePoints()
        Dim pointCount As Integer = 0
        For irow = 0 To _dtFeatures.Rows.Count - 1
            Dim row As DataRow = _dtFeatures.Rows(irow)
            If Not TypeOf row(_featureCol) Is DBNull Then pointCount += CType(row(_featureCol), Polyline).Count
        Next

        featureRows = _dtFeatures.Rows.Count
        If featureRows <> 0 Then
            ReDim editedFID(featureRows - 1)
            ReDim editedAttributes(featureRows - 1, _featureCols - 1)
            ReDim featurePointCount(featureRows - 1)
        End If
        If pointCount <> 0 Then
            ReDim x(pointCount - 1)
            ReDim y(pointCount - 1)
        End If

        pointCount = 0
        For irow = 0 To featureRows - 1
            Dim row As DataRow = _dtFeatures.Rows(irow)
            ' Rows whose FID is empty report their row index instead.
            editedFID(irow) = If(TypeOf row(_fidCol) Is DBNull, irow, CInt(row(_fidCol)))
            Dim line As Polyline = Nothing
            If Not TypeOf row(_featureCol) Is DBNull Then
                line = row(_featureCol)
                featurePointCount(irow) = line.Count
                For icol = 0 To line.Count - 1
                    x(pointCount) = line.X(icol)
                    y(pointCount) = line.Y(icol)
                    pointCount += 1
                Next
            Else
                featurePointCount(irow) = 0
            End If
            For icol = 0 To _featureCols - 1
                ' Attributes are read from offset _nFixedCols, so column icol of the output is the
                ' icol-th attribute column.
                editedAttributes(irow, icol) = Utility.Form.DataRowItemToString(row, icol + _nFixedCols)
            Next
        Next


    End Sub

    ''' <summary>
    ''' Fixed columns stay read-only so the grid cannot edit them. Code that writes them must call
    ''' FixedColumnsEditable first and this afterwards.
    ''' </summary>
    Private Sub FixedColumnsReadonly()
        _dtFeatures.Columns(0).ReadOnly = True
        _dtFeatures.Columns(1).ReadOnly = True
        _dtFeatures.Columns(2).ReadOnly = True
        _dtFeatures.Columns(3).ReadOnly = True
    End Sub

    Private Sub FixedColumnsEditable()
        _dtFeatures.Columns(0).ReadOnly = False
        _dtFeatures.Columns(1).ReadOnly = False
        _dtFeatures.Columns(2).ReadOnly = False
        _dtFeatures.Columns(3).ReadOnly = False
    End Sub

    ''' <summary>
    ''' Sets the polyline together with its derived Count and Length, which keeps the three cells
    ''' consistent. It unlocks the fixed columns only for the duration of the write.
    ''' </summary>
    Private Sub AddPolyline(row As DataRow, newLine As Polyline)
        FixedColumnsEditable()
        row(_featureCol) = newLine
        row(_countCol) = newLine.Count
        row(_lengthCol) = newLine.Length
        FixedColumnsReadonly()
    End Sub

    ''' <summary>
    ''' Hides instead of closing, so the caller can read DialogResult and still call
    ''' SaveGISTableData on this instance.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Me.DialogResult = DialogResult.OK
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Rebuilds polylines from the points table in row order. The FID cell is used as a row index
    ''' into _dtFeatures, not matched against the FID column. Points with an out-of-range feature or
    ''' a non-numeric coordinate are dropped. Only features that end up with at least one point get
    ''' a new polyline, so a feature whose points were all removed keeps its old line.
    ''' </summary>
    Private Sub SavePoints()
        Dim featurePoints(_dtFeatures.Rows.Count) As PointMs
        For Each row As DataRow In _dtPoints.Rows
            Dim ifeature As Integer = Utility.Form.DataRowItemToInteger(row, 0, -1)
            ' A point row with no FID falls back to the feature grid's single selected cell, and
            ' then to its single selected row.
            If ifeature = -1 AndAlso dgvFeatures.SelectedCells.Count = 1 Then ifeature = dgvFeatures.SelectedCells(0).RowIndex
            If ifeature = -1 AndAlso dgvFeatures.SelectedRows.Count = 1 Then ifeature = dgvFeatures.SelectedRows(0).Index
            Dim x As Double = Utility.Form.DataRowItemToDouble(row, 1, Double.NaN)
            Dim y As Double = Utility.Form.DataRowItemToDouble(row, 2, Double.NaN)
            If ifeature >= 0 And ifeature < _dtFeatures.Rows.Count AndAlso
                               Not Double.IsNaN(x) AndAlso Not Double.IsNaN(y) Then
                If featurePoints(ifeature) Is Nothing Then featurePoints(ifeature) = New PointMs
                featurePoints(ifeature).Add(x, y)
            End If
        Next
        For ifeature = 0 To _dtFeatures.Rows.Count - 1
            If Not featurePoints(ifeature) Is Nothing Then
                If featurePoints(ifeature).Count > 0 Then
                    AddPolyline(_dtFeatures.Rows(ifeature), New Polyline(featurePoints(ifeature)))
                End If
            End If
        Next
    End Sub


    ''' <summary>
    ''' Saves and restores the flag instead of clearing it, so a call made during another
    ''' programmatic fill leaves it set. While the flag is set, dgvPoints_RowsAdded does not stamp
    ''' FIDs on the rows being loaded.
    ''' </summary>
    Private Sub LoadPoints()
        Dim oldLoadOrSave As Boolean = _loadOrSave
        _loadOrSave = True
        dgvPoints.SuspendLayout()
        _dtPoints.Rows.Clear()

        ' Grid rows past the data table, such as the new-row placeholder, are skipped, as are
        ' features without a polyline.
        For irow = 0 To dgvFeatures.Rows.Count - 1
            If dgvFeatures.Rows(irow).Selected Then
                If irow < _dtFeatures.Rows.Count Then
                    Dim row As DataRow = _dtFeatures.Rows(irow)
                    If TypeOf row(1) Is DBNull Then Continue For
                    Dim fid As Int32 = If(TypeOf row(0) Is DBNull, irow, CInt(row(0)))
                    Dim line As Polyline = row(1)
                    For ipoint = 0 To line.Count - 1
                        Dim rowNew As DataRow = _dtPoints.NewRow
                        rowNew(0) = fid
                        rowNew(1) = line.X(ipoint)
                        rowNew(2) = line.Y(ipoint)
                        _dtPoints.Rows.Add(rowNew)
                    Next
                End If
            End If
        Next
        dgvPoints.ResumeLayout()
        _loadOrSave = oldLoadOrSave
    End Sub


    ''' <summary>
    ''' Save must run before load, because LoadPoints clears the points table; reversing the order
    ''' would discard the user's vertex edits.
    ''' </summary>
    Private Sub dgvFeatures_SelectionChanged(sender As Object, e As EventArgs) Handles dgvFeatures.SelectionChanged
        If Not _loadOrSave Then
            SavePoints()
            LoadPoints()
        End If
    End Sub

    ''' <summary>
    ''' Gives each new feature row an FID equal to its row index. The fixed columns have to be
    ''' unlocked, since FID is read-only.
    ''' </summary>
    Private Sub dgvFeatures_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles dgvFeatures.RowsAdded
        If Not _loadOrSave Then
            FixedColumnsEditable()
            For irow As Integer = 0 To _dtFeatures.Rows.Count - 1
                Dim grow As DataRow = _dtFeatures.Rows(irow)
                If TypeOf grow(0) Is DBNull Then grow(0) = irow
            Next
            FixedColumnsReadonly()
        End If
    End Sub

    ''' <summary>
    ''' Point rows typed by the user without an FID are assigned to the current feature row, so a
    ''' current row must exist.
    ''' </summary>
    Private Sub dgvPoints_RowsAdded(sender As Object, e As DataGridViewRowsAddedEventArgs) Handles dgvPoints.RowsAdded
        If Not _loadOrSave Then
            Dim currentRow As Integer = dgvFeatures.CurrentRow.Index
            For irow As Integer = 0 To dgvPoints.Rows.Count - 1
                Dim grow As DataGridViewRow = dgvPoints.Rows(irow)
                If grow.Cells(0).Value Is Nothing Or IsDBNull(grow.Cells(0).Value) Then
                    grow.Cells(0).Value = currentRow
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Counts only selected rows backed by the data table, so the prompt matches the features that
    ''' will be filtered.
    ''' </summary>
    Private Sub btnFilter_Click(sender As Object, e As EventArgs) Handles btnFilter.Click
        Dim nrowSelected As Integer = 0
        For irow As Integer = 0 To dgvFeatures.Rows.Count - 1
            If irow < _dtFeatures.Rows.Count Then
                If dgvFeatures.Rows(irow).Selected Then
                    nrowSelected += 1
                End If
            End If
        Next
        Dim strDist As String = InputBox("Enter filter tolerance for the " & Format(nrowSelected) & " rows selected",
                                         "Points Filter", "0.01")
        ' InputBox returns an empty string on Cancel, so blank input leaves every feature
        ' unchanged.
        If Trim(strDist) <> "" Then
            Dim dist As Double
            If Not Double.TryParse(strDist, dist) Then
                MsgBox("Error reading user entered tolerance")
                Exit Sub
            End If
            Dim removeMessages As New List(Of String)
            For irow As Integer = 0 To dgvFeatures.Rows.Count - 1
                If irow < _dtFeatures.Rows.Count Then
                    If dgvFeatures.Rows(irow).Selected Then
                        Dim row As DataRow = _dtFeatures.Rows(irow)
                        If TypeOf row(_featureCol) Is DBNull Then Continue For
                        Dim pline As Polyline = row(_featureCol)
                        ' Each filtered line replaces the original through AddPolyline, and a
                        ' message is recorded only when points were actually removed.
                        Dim pline_filtered As Polyline = pline.FilterXY(dist)
                        AddPolyline(row, pline_filtered)
                        If pline_filtered.Count <> pline.Count Then
                            removeMessages.Add("FID " & row(_fidCol).ToString & " feature filtered " & Format(pline.Count - pline_filtered.Count) & " points.")
                        End If
                    End If
                End If
            Next
            ' Reloads so the points grid shows the filtered vertices.
            LoadPoints()
            If removeMessages.Count = 0 Then removeMessages.Add("No points filtered")
            Dim listDialog As New ShowList
            listDialog.ShowItems("Filtered Points (tolerance = " & Format(dist) & ")", removeMessages, False)
        End If
    End Sub

    ''' <summary>
    ''' Appends every feature of a chosen shapefile as a new row. Source fields are copied only into
    ''' existing editable columns with the same name and data type. The attribute columns here are
    ''' all String, so only string fields can match.
    ''' </summary>
    Private Sub btnImport_Click(sender As Object, e As EventArgs) Handles btnImport.Click
        Dim shapefileName As String = Utility.Form.BrowseForFile("Shapefile", "Shapefile (*.shp)|*.shp")
        If shapefileName <> "" Then

            Dim shapefile As FeatureLayer = ShapefileStorage.LoadFeatureLayerShell(shapefileName)
            Dim dtSource As DataTable = shapefile.FeatureTable
            dgvFeatures.SuspendLayout()

            Dim importFieldList As New List(Of KeyValuePair(Of Integer, Integer))
            For isourceCol = 0 To dtSource.Columns.Count - 1
                If Not dtSource.Columns(isourceCol).ReadOnly Then
                    ' IndexOf returns -1 when no column has that name.
                    Dim col As Integer = _dtFeatures.Columns.IndexOf(dtSource.Columns(isourceCol).ColumnName)
                    If col > -1 Then
                        If Not _dtFeatures.Columns(col).ReadOnly Then
                            If _dtFeatures.Columns(col).DataType = dtSource.Columns(isourceCol).DataType Then
                                importFieldList.Add(New KeyValuePair(Of Integer, Integer)(isourceCol, col))
                            End If
                        End If
                    End If
                End If
            Next
            For i = 0 To shapefile.FeatureCount - 1
                Dim importedFeature As Feature = shapefile.Feature(i)
                Dim rowIn As DataRow = shapefile.FeatureRow(i)

                Dim rowOut As DataRow = _dtFeatures.NewRow
                ' The new row's FID equals the index it gets once added.
                rowOut(_fidCol) = _dtFeatures.Rows.Count
                ' DirectCast throws if the imported feature is not a Polyline.
                AddPolyline(rowOut, DirectCast(importedFeature, Polyline))
                For Each pair In importFieldList
                    rowOut(pair.Value) = rowIn(pair.Key)
                Next
                _dtFeatures.Rows.Add(rowOut)
            Next
            dgvFeatures.ResumeLayout()

        End If
    End Sub

End Class
