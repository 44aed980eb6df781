''' <summary>
''' Tools > "Import NLD ...": the levee database tables to query (one per line), the folder the
''' downloads go to and the prefix of the merged layer names. OK starts an NLDComputable in a
''' progress window, which adds the centerline, floodwall and leveed-area layers to the map.
''' </summary>
Public Class NLDOptions
    Inherits System.Windows.Forms.Form

    Private tbTables As TextBox
    Private tbFolder As TextBox
    Private WithEvents btnFolder As Button
    Private tbPrefix As TextBox
    Private WithEvents btnOK As Button
    Private btnCancel As Button
    ''' <summary>
    ''' Kept so the progress window started in btnOK_Click can be parented to the caller after this
    ''' form has closed.
    ''' </summary>
    Private ReadOnly _owner As Form

    Public Sub New(owner As Form)
        _owner = owner
        InitializeComponent()
        ' Without a map folder, the download folder starts empty, and Download refuses to run
        ' until the user picks one.
        If Not String.IsNullOrEmpty(SharedData.RasMapFolder) Then
            tbFolder.Text = IO.Path.Combine(SharedData.RasMapFolder, "NLD")
        End If
        tbPrefix.Text = "NLD"
        If owner IsNot Nothing Then
            Me.Owner = owner
            StartPosition = FormStartPosition.CenterParent
        End If
    End Sub

    Private Sub InitializeComponent()
        Dim lblTables As New Label With {.Text = "Tables to download (one per line):", .Location = New System.Drawing.Point(12, 9), .AutoSize = True}
        tbTables = New TextBox With {.Location = New System.Drawing.Point(12, 28), .Size = New Size(430, 140), .Multiline = True,
                                     .ScrollBars = ScrollBars.Vertical, .AcceptsReturn = True,
                                     .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        Dim lblFolder As New Label With {.Text = "Download folder:", .Location = New System.Drawing.Point(12, 181), .AutoSize = True, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        tbFolder = New TextBox With {.Location = New System.Drawing.Point(110, 178), .Size = New Size(296, 20), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        btnFolder = New Button With {.Text = "...", .Location = New System.Drawing.Point(412, 177), .Size = New Size(30, 22), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Dim lblPrefix As New Label With {.Text = "Layer name prefix:", .Location = New System.Drawing.Point(12, 211), .AutoSize = True, .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        tbPrefix = New TextBox With {.Location = New System.Drawing.Point(110, 208), .Size = New Size(150, 20), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left}
        btnOK = New Button With {.Text = "Download", .Location = New System.Drawing.Point(286, 240), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        btnCancel = New Button With {.Text = "Cancel", .Location = New System.Drawing.Point(367, 240), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .DialogResult = DialogResult.Cancel}
        AddHandler btnCancel.Click, Sub() Close()
        Controls.AddRange({lblTables, tbTables, lblFolder, tbFolder, btnFolder, lblPrefix, tbPrefix, btnOK, btnCancel})
        CancelButton = btnCancel
        ClientSize = New Size(454, 275)
        MinimumSize = New Size(400, 280)
        ShowInTaskbar = False
        Text = "Import from the National Levee Database"
    End Sub

    Private Sub btnFolder_Click(sender As Object, e As EventArgs) Handles btnFolder.Click
        Using fbd As New FolderBrowserDialog
            fbd.SelectedPath = tbFolder.Text
            If fbd.ShowDialog(Me) = DialogResult.OK Then tbFolder.Text = fbd.SelectedPath
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Each line is trimmed, blank lines are dropped and duplicates are removed, so " A ", "A"
        ' and "" become the single table "A".
        Dim tables = tbTables.Lines.Select(Function(l) l.Trim()).Where(Function(l) l.Length > 0).Distinct().ToList()
        If tables.Count = 0 Then
            MessageBox.Show(Me, "Please enter at least one table.", Text)
            Return
        End If
        Dim folder = tbFolder.Text.Trim()
        If String.IsNullOrEmpty(folder) Then
            MessageBox.Show(Me, "Please choose a download folder.", Text)
            Return
        End If
        Dim prefix = tbPrefix.Text.Trim()
        ' The prefix must not contain any character that is invalid in a file name.
        If String.IsNullOrEmpty(prefix) OrElse prefix.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
            MessageBox.Show(Me, "Please enter a layer name prefix that can be part of a file name.", Text)
            Return
        End If
        ' The folder is created here, before closing, so the computable receives a folder that
        ' already exists.
        If Not IO.Directory.Exists(folder) Then IO.Directory.CreateDirectory(folder)
        Close()
        ' Passes _owner rather than Me because this form has already closed.
        ComputeWindow.StartRun(New NLDComputable(tables, folder, prefix), _owner)
    End Sub

End Class
