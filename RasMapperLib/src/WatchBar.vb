' A form that keeps a grid of watched map layers. Each row holds a map-tip flag, a display name, a
' short ID, the latest value text and the Layer object itself. Rows come from the tree selection
' or from saved XML. UpdateValues fills the Value column from each layer's balloon text at a map
' location, and GetFinalBalloonText then joins the values of map-tip rows into one tooltip string.
' The owning RASMapper does the docking, driven by the pop-out button and the Closing handler.
Imports System.ComponentModel
Imports System.Windows.Forms.DataGridView

Public Class WatchBar
    ''' <summary>
    ''' Toggled only by btnPopOut_Click. The Closing handler reads it to decide whether to re-dock
    ''' instead of closing.
    ''' </summary>
    Public PoppedOut As Boolean
    ''' <summary>
    ''' These must match the grid's column order. AddWatch builds each row's value array in this
    ''' order, and every other method reads cells by these indices.
    ''' </summary>
    Public Enum DGVColIndices
        MapTip = 0
        Name = 1
        ID = 2
        Value = 3
        Layer = 4
    End Enum

    Public Sub New(owner As Form)
        InitializeComponent()
        Me.Owner = owner
        Me.PoppedOut = False
    End Sub

    ''' <summary>
    ''' Popup Tooltips
    ''' </summary>
    Private Sub WatchBar_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        toolTip.ShowAlways = True
        toolTip.SetToolTip(btnPopOut, "Pop Out")
        toolTip.SetToolTip(btnAdd, "Add Selected Layer to list")
        toolTip.SetToolTip(btnDelete, "Delete selected watch from list")
        toolTip.SetToolTip(btnUp, "Move selected watch Up")
        toolTip.SetToolTip(btnDown, "Move selected watch Down")
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        ' Adds the selected tree node with its map tip on and lets the addition update RASMapper's
        ' selection and plot.
        Dim layer As Layer = CType(SharedData.RasMapper.tvw.SelectedNode, Layer)
        If Not layer Is Nothing Then
            AddWatch(layer, True, True)
        End If
    End Sub

    Private Sub btnDown_Click(sender As Object, e As EventArgs) Handles btnDown.Click
        If dgv.CurrentCell Is Nothing Then Return
        Dim curRow As Integer = dgv.CurrentCell.RowIndex
        Dim selectedRow As DataGridViewRow = dgv.Rows(curRow)
        ' Once the row is removed the count is one less. Example: with 3 rows and row 2 current,
        ' the count drops to 2, and 3 > 2 sends the row back to the end. For row 0, 1 > 2 is
        ' false, so it is inserted at index 1.
        dgv.Rows.RemoveAt(curRow)
        If curRow + 1 > dgv.Rows.Count Then
            dgv.Rows.Add(selectedRow)
            dgv.CurrentCell = dgv.Rows(curRow).Cells(dgv.CurrentCell.ColumnIndex)
        Else
            dgv.Rows.Insert(curRow + 1, selectedRow)
            dgv.CurrentCell = dgv.Rows(curRow + 1).Cells(dgv.CurrentCell.ColumnIndex)
        End If
    End Sub

    ''' <summary>
    ''' Show buttie on toolbar
    ''' only active if rasmapper is a parent
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub btnPopOut_Click(sender As Object, e As EventArgs) Handles btnPopOut.Click
        Dim rm As RASMapper = CType(Owner, RASMapper)
        If rm IsNot Nothing Then
            Me.PoppedOut = Not (Me.PoppedOut)
            If Me.PoppedOut Then
                btnPopOut.Image = My.Resources.PopIn
                toolTip.SetToolTip(btnPopOut, "Pop In")
            Else
                btnPopOut.Image = My.Resources.PopOut
                toolTip.SetToolTip(btnPopOut, "Pop Out")
            End If
            ' Passes the new state to the owner, which rearranges the form. The image and tooltip
            ' above now describe the reverse action.
            rm.SetWatchBarPopped(Me.PoppedOut)
            dgv.Focus()
        Else
            Throw New NotImplementedException("Watches bar not implemented for non-rasmapper form.")
        End If
    End Sub

    Private Sub btnUp_Click(sender As Object, e As EventArgs) Handles btnUp.Click
        If dgv.CurrentCell Is Nothing Then Return
        Dim curRow As Integer = dgv.CurrentCell.RowIndex
        Dim selectedRow As DataGridViewRow = dgv.Rows(curRow)
        dgv.Rows.RemoveAt(curRow)
        ' Row 0 is reinserted at 0, so moving the top row up leaves the order unchanged.
        Dim insertPos As Integer = (If(curRow - 1 < 0, 0, curRow - 1))
        dgv.Rows.Insert(insertPos, selectedRow)
        dgv.CurrentCell = dgv.Rows(insertPos).Cells(dgv.CurrentCell.ColumnIndex)
    End Sub

    Public Function Any() As Boolean
        Return (dgv.Rows.Count > 0)
    End Function

    ''' <summary>
    ''' Empty override strings mean "derive a default". XMLLoad passes the saved name and ID, so
    ''' defaults apply only when those were saved empty.
    ''' </summary>
    Public Sub AddWatch(layer As Layer, affectRasMapper As Boolean, Optional overrideMapTip As Boolean = True, Optional overrideLayerName As String = "", Optional overrideID As String = "")

        ' This compares exact types, so only RASResultsMap itself takes this branch. For a
        ' DefaultLayerName of "Depth" and a plan short ID of "P1", the name becomes "Depth (P1)"
        ' and the ID becomes "D".
        If layer.GetType Is Type.GetType("RasMapperLib.RASResultsMap") Then
            Dim rm As RASResultsMap = CType(layer, RASResultsMap)
            Dim abrv As String = rm.Results.PlanAttributes.PlanShortID
            If String.IsNullOrEmpty(overrideLayerName) Then overrideLayerName = rm.MapType.DefaultLayerName & " (" & abrv & ")"
            If String.IsNullOrEmpty(overrideID) Then overrideID = rm.MapType.DefaultLayerName.Substring(0, 1)
        Else
            If String.IsNullOrEmpty(overrideLayerName) Then overrideLayerName = layer.Name
            If String.IsNullOrEmpty(overrideID) Then overrideID = layer.Name.Substring(0, 1)
        End If
        '' add new watch to list
        dgv.Rows.Add(New Object() {overrideMapTip, overrideLayerName, overrideID, "", layer})


        ' Side effects happen only when the owner is exactly RASMapper and affectRasMapper is set.
        ' XMLLoad passes False, so loading watches never changes the current selection or plot.
        If Owner.GetType Is Type.GetType("RasMapperLib.RASMapper") Then
            If affectRasMapper Then
                ' When this setting is on, the Layer Values tab is shown, the layer is selected
                ' and checked up through its ancestors, and the map is redrawn.
                If SharedData.WatchBarAffectsLayerProps Then
                    SharedData.RasMapper.tbOptions.SelectedTab = SharedData.RasMapper.tbOptions.TabPages(SharedData.RasMapper.tbLayerValues.Name)
                    SharedData.RasMapper.tvw.SelectedNode = layer
                    layer.CheckAllTheWayUp()
                    SharedData.RasMapper.RefreshAnimationAndOverlays()
                    SharedData.RasMapper.PlotLayers()
                Else
                    'Just grab values for current (sadly for non-visible layers too). These are used in the "properties bar"        
                    layer.GetBalloonText(SharedData.CurrentRow, SharedData.CurrentCol, SharedData.CurrentPoint, 30)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Any value that parses as a Double is reformatted to the configured decimal places, and other
    ''' text is kept as is. If that format gives two places, "12.3456" becomes "12.35".
    ''' </summary>
    Public Sub UpdateValues(row As Integer, col As Integer, pt As PointM, nearDistance As Double)
        For Each r As DataGridViewRow In dgv.Rows
            Dim layer As Layer = r.Cells(DGVColIndices.Layer).Value
            Dim curValue As String = layer.GetBalloonText(row, col, pt, nearDistance)
            Dim d As Double
            If Double.TryParse(curValue, d) Then curValue = d.ToString(SharedData.GetOutputDecimalPlacesStringFormat)
            r.Cells(DGVColIndices.Value).Value = curValue
        Next
    End Sub


    ''' <summary>
    ''' Rows are tested in grid order, and the loop stops at the first layer that reports a
    ''' highlight.
    ''' </summary>
    Public Function HitTestAllWatchedLayers(row As Integer, col As Integer, pt As PointM, nearDistance As Double) As Boolean
        For Each r As DataGridViewRow In dgv.Rows
            Dim layer As Layer = r.Cells(DGVColIndices.Layer).Value
            If layer.HighlightMouseMove(row, col, pt, nearDistance) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' The first loop drops the incoming text when its layer is itself a watched row with map tip
    ''' on, so its value is not shown twice. The second loop appends "ID: value" for each map-tip
    ''' row. Example: incoming "X" with D checked (1.2) and V unchecked gives "X", a newline, then
    ''' "D: 1.2".
    ''' </summary>
    Public Function GetFinalBalloonText(curBalloonText As String, balloonTextLayer As Layer) As String
        GetFinalBalloonText = curBalloonText
        For Each r As DataGridViewRow In dgv.Rows
            If r.Cells(DGVColIndices.Layer).Value.Equals(balloonTextLayer) AndAlso CBool(r.Cells(DGVColIndices.MapTip).Value) Then
                GetFinalBalloonText = ""
                Exit For
            End If
        Next
        For Each r As DataGridViewRow In dgv.Rows
            If CBool(r.Cells(DGVColIndices.MapTip).Value) Then
                If GetFinalBalloonText <> "" Then GetFinalBalloonText &= Environment.NewLine
                GetFinalBalloonText &= r.Cells(DGVColIndices.ID).Value.ToString + ": " + r.Cells(DGVColIndices.Value).Value?.ToString
            End If
        Next
    End Function

    ''' <summary>
    ''' While popped out, closing re-docks the form and cancels the close, so the form is not
    ''' disposed. btnPopOut_Click ignores its EventArgs, so Nothing is accepted.
    ''' </summary>
    Private Sub WatchBar_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Me.PoppedOut = True Then
            Me.btnPopOut_Click(sender, Nothing)
            e.Cancel = True
        End If
    End Sub


    Private Sub dgv_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellContentClick
        ' Committing on click makes a checkbox change raise CellValueChanged at once instead of
        ' when the cell loses focus.
        dgv.CommitEdit(Windows.Forms.DataGridViewDataErrorContexts.Commit)
    End Sub

    Private Sub dgv_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs) Handles dgv.CellValueChanged
        ' Only map-tip changes force a redraw, so the checkbox state is shown before focus moves.
        If e.ColumnIndex = DGVColIndices.MapTip Then
            dgv.RefreshEdit()
            dgv.Refresh()
        End If
    End Sub

    Private Sub btnDelete_Click(sender As Object, e As EventArgs) Handles btnDelete.Click
        DeleteSelectedRows()
    End Sub

    Private Sub dgv_KeyDown(sender As Object, e As KeyEventArgs) Handles dgv.KeyDown

        If e.KeyCode = Keys.Delete Then
            DeleteSelectedRows()
        End If
    End Sub

    Private Sub DeleteSelectedRows()
        'Get unique selected rows
        Dim rowsToDelete As New SortedSet(Of Integer)
        For Each cell As DataGridViewCell In dgv.SelectedCells
            rowsToDelete.Add(cell.RowIndex)
        Next
        ' Deleting from the highest index down keeps the lower indices valid. With rows 1 and 3
        ' selected, row 3 goes first and row 1 still points at the same row.
        For Each index As Integer In rowsToDelete.Reverse
            dgv.Rows.RemoveAt(index)
        Next
    End Sub

    ''' <summary>
    ''' The layer is stored by name plus parent identifiers rather than by reference, and XMLLoad
    ''' needs both to find it again. The Value column is not saved.
    ''' </summary>
    Public Function XMLSave(doc As Xml.XmlDocument) As Xml.XmlElement
        Dim node As Xml.XmlElement = doc.CreateElement("LayerValues")
        For Each r As DataGridViewRow In dgv.Rows
            Dim rowNode As Xml.XmlElement = doc.CreateElement("LayerValue")
            node.AppendChild(rowNode)
            rowNode.SetAttribute("MapTip", r.Cells(DGVColIndices.MapTip).Value.ToString)
            rowNode.SetAttribute("Name", r.Cells(DGVColIndices.Name).Value.ToString)
            rowNode.SetAttribute("ID", r.Cells(DGVColIndices.ID).Value.ToString)
            Dim curLayer As Layer = CType(r.Cells(DGVColIndices.Layer).Value, Layer)
            rowNode.SetAttribute("LayerName", curLayer.Name)
            rowNode.SetAttribute("LayerParentIdentifiers", curLayer.GetParentIdentifiers)
        Next
        Return node
    End Function

    Public Sub XMLLoad(node As Xml.XmlNode)
        ' The XPath is relative, so the node passed in must be the parent of the LayerValues
        ' element.
        For Each xnode As Xml.XmlNode In node.SelectNodes("LayerValues/LayerValue")
            Dim mapTip As Boolean = Utilities.XML.BooleanAttribute(xnode, "MapTip", False)
            Dim newName As String = Utilities.XML.StringAttribute(xnode, "Name", "")
            Dim ID As String = Utilities.XML.StringAttribute(xnode, "ID", "")
            Dim layerName As String = Utilities.XML.StringAttribute(xnode, "LayerName", "")
            Dim layerParentIdentifiers As String = Utilities.XML.StringAttribute(xnode, "LayerParentIdentifiers", "")

            ' The layer list is rebuilt for every saved entry.
            Dim allProjLayers As New List(Of Layer)
            allProjLayers.AddRange(SharedData.RasMapper.FeaturesGroup.FindAllLayers)
            allProjLayers.AddRange(SharedData.RasMapper.GeometriesGroup.FindAllLayers)
            allProjLayers.AddRange(SharedData.RasMapper.EventsGroup.FindAllLayers)
            allProjLayers.AddRange(SharedData.RasMapper.ResultsGroup.FindAllLayers)
            allProjLayers.AddRange(SharedData.RasMapper.MapLayersGroup.FindAllLayers)
            allProjLayers.AddRange(SharedData.RasMapper.TerrainsGroup.FindAllLayers)

            Dim layer As Layer = Nothing
            ' The first match wins, searching groups in the order they were added above.
            For Each projLayer As Layer In allProjLayers
                If projLayer.Name = layerName AndAlso projLayer.GetParentIdentifiers = layerParentIdentifiers Then
                    layer = projLayer
                    Exit For
                End If
            Next

            ' Saved watches whose layer no longer exists are skipped without notice.
            If layer IsNot Nothing Then
                AddWatch(layer, False, mapTip, newName, ID)
            End If
        Next
    End Sub

    Private Sub dgv_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles dgv.ColumnHeaderMouseClick
        ' Clicking the header toggles all rows together. If any row is checked, all become
        ' unchecked; otherwise all become checked.
        If e.ColumnIndex = DGVColIndices.MapTip Then
            ' Ends any pending checkbox edit first so the values read below are current.
            dgv.EndEdit() 'allows checkbox edit
            Dim setTo As Boolean = False
            For Each r As DataGridViewRow In dgv.Rows
                If CBool(r.Cells(DGVColIndices.MapTip).Value) Then setTo = True
            Next
            For Each r As DataGridViewRow In dgv.Rows
                r.Cells(DGVColIndices.MapTip).Value = (Not setTo)
            Next
        End If

    End Sub

End Class
