' Shows the component files of a raster layer in a grid on this form, each with its cell size and
' a button that opens a GDALFileInfo summary for that file. ShowInfo must run first: it stores the
' filename, builds the three columns, fills the rows and then shows the form. SetColWidths depends
' on the column fields ShowInfo creates and runs again whenever the grid is resized. The
' form-level info button summarizes the file passed to ShowInfo itself.
Imports System.IO

Public Class ImageLayerInfo

    Private _filename As String
    ''' <summary>
    ''' Stays False until ShowInfo has created the columns, so SetColWidths can skip resizes that
    ''' happen before then.
    ''' </summary>
    Private _columnsLoaded As Boolean = False

    Private _filenameCol As DataGridViewTextBoxColumn
    Private _cellSizeCol As DataGridViewTextBoxColumn
    Private _viewInfoCol As DataGridViewButtonColumn

    Public Sub ShowInfo(ByVal rasterFilename As String)

        _filename = rasterFilename
        lblFilename.Text = Utility.Form.AbbreviatedPath(rasterFilename, Me, lblFilename)

        ' See http://www.codeproject.com/KB/datagrid/EditDataGridView.aspx

        Dim prevColBackColor As Color = Me.BackColor

        dgv.SelectionMode = DataGridViewSelectionMode.FullRowSelect

        ' Preferred grid behavior
        dgv.AllowUserToDeleteRows = True
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToOrderColumns = False
        dgv.RowHeadersWidth = 15

        '
        ' Create the columns
        '

        ' Add a non-editable col for the filename
        _filenameCol = New DataGridViewTextBoxColumn()
        With _filenameCol
            .HeaderText = "Filename"
            .ReadOnly = True
            ' Read-only columns use the form's background colour rather than the grid's default
            ' cell colour.
            .DefaultCellStyle.BackColor = prevColBackColor
        End With
        dgv.Columns.Add(_filenameCol)

        ' Add a non-editable col for the cell size
        _cellSizeCol = New DataGridViewTextBoxColumn()
        With _cellSizeCol
            .HeaderText = "Cell Size"
            .ReadOnly = True
            .DefaultCellStyle.BackColor = prevColBackColor
        End With
        dgv.Columns.Add(_cellSizeCol)

        ' Add a col for the "i" button
        _viewInfoCol = New DataGridViewButtonColumn
        With _viewInfoCol
            .HeaderText = "info"
            .DefaultCellStyle.Font = btnInfo.Font
        End With
        dgv.Columns.Add(_viewInfoCol)

        ' Get the new col widths correct...
        _columnsLoaded = True
        ' Columns are sized once here because SizeChanged may not fire again after they are added.
        SetColWidths()
        
        '
        ' Populate DGV with filenames and cell sizes (if known)
        '
        If Path.GetExtension(rasterFilename).ToLower() = ".vrt" Then
            Dim fileList() As String = GDALAssist.GDALRaster.GetVRTSources(rasterFilename)
            If fileList IsNot Nothing Then
                For i = 0 To fileList.Count - 1
                    Dim sourceFile As String = fileList(i)
                    ' A VRT can list its own path as a source, and that entry is skipped.
                    If sourceFile <> rasterFilename Then
                        Dim row As DataGridViewRow = dgv.Rows(dgv.Rows.Add())
                        row.Cells(_filenameCol.Index).Value = sourceFile
                        Dim cellSizeX As Double
                        ' Each source is opened in turn just to read its X cell size, and Using
                        ' disposes it straight away.
                        Using rVRTSource As New GDALAssist.GDALRaster(sourceFile)
                            cellSizeX = rVRTSource.GetCellSizeX()
                        End Using
                        row.Cells(_cellSizeCol.Index).Value = cellSizeX
                        row.Cells(_viewInfoCol.Index).Value = "i"
                        row.Cells(_viewInfoCol.Index).ToolTipText = "view raster information summary"
                    End If
                Next
            End If
        End If

        ' Show it
        Me.Show()

    End Sub

    Private Sub SetColWidths()
        ' Before ShowInfo the column fields are still Nothing.
        If Not _columnsLoaded Then Exit Sub
        _cellSizeCol.Width = 75
        _viewInfoCol.Width = 25
        ' The filename column takes the width that is left over. For example, a 500-pixel grid
        ' with a 15-pixel row header and 3 columns gives 500-75-25-15-3-1 = 381.
        Dim w As Integer = dgv.Width - _cellSizeCol.Width - _viewInfoCol.Width - _
            dgv.RowHeadersWidth - dgv.Columns.Count - 1
        ' A 300-pixel grid would give 181, which this raises to 200, so the grid then scrolls
        ' horizontally.
        w = Math.Max(w, 200)
        _filenameCol.Width = w
    End Sub

    Private Sub dgv_CellContentClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellEventArgs) Handles dgv.CellContentClick
        ' Last col is the view info button
        If e.ColumnIndex = _viewInfoCol.Index AndAlso e.RowIndex >= 0 Then
            Dim filename As String = dgv.Rows(e.RowIndex).Cells(_filenameCol.Index).Value
            Dim fInfo As New GDALFileInfo(filename)
            fInfo.ShowInfo()
        End If
    End Sub

    Private Sub dgv_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgv.SizeChanged
        SetColWidths()
    End Sub

    Private Sub btnInfo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInfo.Click
        Dim fInfo As New GDALFileInfo(_filename)
        fInfo.ShowInfo()
    End Sub
End Class
