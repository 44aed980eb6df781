''' <summary>
''' Picks a shapefile to import and, optionally, the column that names its features. After OK,
''' FeatureLayer holds the loaded layer and NameColumn the chosen column (Nothing for none);
''' after Cancel FeatureLayer is Nothing.
''' </summary>
Public Class ImportShapefile
    Inherits System.Windows.Forms.Form

    Private tbFilename As TextBox
    Private WithEvents btnBrowse As Button
    Private cboName As ComboBox
    Private lblCount As Label
    Private WithEvents btnOK As Button
    Private btnCancel As Button

    ''' <summary>
    ''' Always the first item of the name list, so index 0 means no name column; btnOK_Click relies
    ''' on that position.
    ''' </summary>
    Private Const sNone As String = "(None)"
    ''' <summary>
    ''' Holds the last shapefile that loaded without error; it reaches the public FeatureLayer only
    ''' when OK is clicked, so Cancel leaves FeatureLayer as Nothing.
    ''' </summary>
    Private _loaded As FeatureLayer

    Public Property FeatureLayer As FeatureLayer
    Public Property NameColumn As String

    Public Sub New()
        Dim lblFile As New Label With {.Text = "Shapefile:", .Location = New System.Drawing.Point(12, 15), .AutoSize = True}
        tbFilename = New TextBox With {.Location = New System.Drawing.Point(100, 12), .Size = New Size(310, 20), .ReadOnly = True}
        btnBrowse = New Button With {.Text = "...", .Location = New System.Drawing.Point(416, 11), .Size = New Size(30, 22)}
        Dim lblName As New Label With {.Text = "Name column:", .Location = New System.Drawing.Point(12, 45), .AutoSize = True}
        cboName = New ComboBox With {.Location = New System.Drawing.Point(100, 42), .Size = New Size(200, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        lblCount = New Label With {.Location = New System.Drawing.Point(310, 45), .AutoSize = True}
        ' Disabled until a shapefile has loaded, so OK can never hand out an empty layer.
        btnOK = New Button With {.Text = "OK", .Location = New System.Drawing.Point(290, 80), .Size = New Size(75, 23), .Enabled = False}
        btnCancel = New Button With {.Text = "Cancel", .Location = New System.Drawing.Point(371, 80), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}
        Controls.AddRange({lblFile, tbFilename, btnBrowse, lblName, cboName, lblCount, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New Size(458, 115)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Import Shapefile"
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Using ofd As New OpenFileDialog
            ofd.Filter = "Shapefile (*.shp)|*.shp"
            If ofd.ShowDialog(Me) <> DialogResult.OK Then Return
            Dim lyr As FeatureLayer
            ' When loading fails, the message is shown and the handler returns before any field or
            ' control changes, so an earlier layer and its column list stay selected.
            Try
                lyr = ShapefileStorage.LoadFeatureLayerShell(ofd.FileName)
            Catch ex As Exception
                MessageBox.Show(Me, "Could not read " & ofd.FileName & ":" & vbCrLf & ex.Message, Text)
                Return
            End Try
            _loaded = lyr
            tbFilename.Text = ofd.FileName
            cboName.Items.Clear()
            cboName.Items.Add(sNone)
            lyr.FeatureTable()
            ' Only text and numeric columns are offered as names.
            For Each c In lyr.ColumnNames(GetType(String), GetType(Integer), GetType(Long), GetType(Single), GetType(Double))
                cboName.Items.Add(c)
            Next
            ' Starts at (None), then looks for a column matching FeatureLayer.sName in any letter
            ' case. The loop starts at 1 to skip the (None) entry. If several columns match, the
            ' last one wins.
            cboName.SelectedIndex = 0
            For i = 1 To cboName.Items.Count - 1
                If String.Equals(CStr(cboName.Items(i)), Global.RasMapperLib.FeatureLayer.sName, StringComparison.OrdinalIgnoreCase) Then cboName.SelectedIndex = i
            Next
            lblCount.Text = Format(lyr.FeatureCount()) & " features"
            ' Enabled only here, after _loaded has been set.
            btnOK.Enabled = True
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        FeatureLayer = _loaded
        ' Index 0 is (None) and gives Nothing; for example, index 2 gives the second listed
        ' column's name.
        NameColumn = If(cboName.SelectedIndex > 0, CStr(cboName.SelectedItem), Nothing)
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
