''' <summary>
''' The Projection tab, under Options menu, under Mapper menu
''' </summary>
Public Class MapperOptionProjection

    ''' <summary>
    ''' Indicates when the settings in the control have changed but have not been applied.
    ''' When _isDirty changes, an event is raised to the parent form.
    ''' </summary>
    Private _isDirty As Boolean
    ''' <summary>
    ''' Reads return the backing field; the private setter below notifies the parent options form,
    ''' but only when the value actually flips.
    ''' </summary>
    Public Property IsDirty() As Boolean
        Get
            Return _isDirty
        End Get
        Private Set(ByVal Value As Boolean)
            ' The old value is captured so that setting True while already dirty raises no second
            ' event, while True to False (or back) does.
            Dim _oldIsDirty As Boolean = _isDirty
            _isDirty = Value

            If _oldIsDirty <> Value Then
                MapperOptions.RaiseDirtyChangedEvent(Me, Me.Parent)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Create a new instance of the projection control
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' The units label is filled once at construction and is not refreshed if the project units
        ' change later.
        lblUnits.Text = "RAS Project Units: " & SharedData.UnitsSystem()
    End Sub

    Private Sub MapperOptionProjection_Load(sender As Object, e As EventArgs) Handles Me.Load
        Call LoadSequence()
    End Sub

    Private Sub LoadSequence()
        ' Assigning the filename fires txtFilename_TextChanged, which previews the file and marks
        ' the control dirty.
        tbFilename.Text = SharedData.SRSFilename
        LoadWarpMode()
        ' This must come last: both the filename assignment and LoadWarpMode fire handlers that
        ' set IsDirty to True, so the freshly loaded state would otherwise appear modified.
        IsDirty = False
    End Sub

    ''' <summary>
    ''' Apply the projection settings to the app
    ''' </summary>
    Public Sub Apply()
        ' The settings are written to SharedData before replotting, so PlotLayers draws with the
        ' new projection file and warp choice.
        Call SetProjection()
        Call StoreWarpMode()

        ' Replotting is skipped when no mapper instance exists, but the settings are still stored
        ' and the dirty flag cleared.
        If SharedData.RasMapper IsNot Nothing Then SharedData.RasMapper.PlotLayers()
        IsDirty = False

    End Sub

    Private Sub btnDefaults_Click(sender As Object, e As EventArgs) Handles btnDefaults.Click
        Call SetDefaults()
        Me.Refresh()
    End Sub
    Private Sub SetDefaults()
    End Sub

    Public Sub DisplaySRSFileText(filename As String, txt As TextBox)

        Dim FileStr As String = txt.Text
        If Global.Utility.Files.Paths.FileExistsLong(filename) Then
            Dim fi As IO.FileInfo = New IO.FileInfo(filename)
            ' Only files under 10,240 bytes are read and parsed; for example, a 12,000-byte file
            ' gets the explanatory message instead of its contents.
            If fi.Length < 1024 * 10 Then
                FileStr = System.IO.File.ReadAllText(filename)
                Dim fileProjection As Geospatial.GDALAssist.Projection = Geospatial.GDALAssist.Projection.FromFile(filename)
                ' A NoSRS result shows the warning icon, label and message box; any other result
                ' hides them, so a warning clears when a valid file is chosen.
                If fileProjection.IsValid = Geospatial.GDALAssist.SRSValidation.NoSRS Then
                    Me.pbWarning.Visible = True
                    Me.lblCorrupt.Visible = True
                    MessageBox.Show("GDAL issued a warning that this projection file is corrupted.  You may experience problems using HEC-RAS with this projection file.", "Corrupt Projection", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Else
                    Me.pbWarning.Visible = False
                    Me.lblCorrupt.Visible = False
                End If

            Else
                FileStr = "This file is larger than 10k, it is unlikely this is a valid spatial reference projection file."
            End If
        Else
            FileStr = "Select or enter name of the spatial reference projection file."
        End If

        ' Assigning only on a real change avoids raising TextChanged on the contents box when
        ' nothing differs.
        If txt.Text <> FileStr Then
            txt.Text = FileStr
        End If

    End Sub

    Private Sub txtFilename_TextChanged(sender As Object, e As EventArgs) Handles tbFilename.TextChanged
        Call DisplaySRSFileText(tbFilename.Text, txtContents)
        ' Any edit, including one typed character at a time, previews the file and marks the
        ' settings unapplied.
        IsDirty = True

    End Sub

    Private Sub txtBrowse_Click(sender As Object, e As EventArgs) Handles txtBrowse.Click

        Dim fd = New OpenFileDialog()

        fd.Title = "Browse for the coordinate reference system file for this project"
        Dim fdInitialDir As String = ""

        ' The dialog starts in the current file's folder, else the map file's folder if it exists,
        ' else My Documents.
        If Global.Utility.Files.Paths.FileExistsLong(tbFilename.Text) Then
            fdInitialDir = System.IO.Path.GetDirectoryName(tbFilename.Text)

        ElseIf Not SharedData.RasMapFilename = "" AndAlso System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(SharedData.RasMapFilename)) Then
            fdInitialDir = System.IO.Path.GetDirectoryName(SharedData.RasMapFilename)
        Else
            fdInitialDir = System.Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)
        End If
        With fd
            .InitialDirectory = fdInitialDir
            .Filter = "Coordinate Reference Systems (*.prj, *.wkt,*.proj4, *.epsg)|*.prj;*.wkt;*.proj4;*.epsg"
            .Multiselect = False
            .FilterIndex = 1
            .RestoreDirectory = False
        End With

        If fd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            ' This assignment fires the TextChanged handler, which refreshes the preview of the
            ' chosen file.
            tbFilename.Text = fd.FileName
            IsDirty = True
        End If

    End Sub


    Private Sub SetProjection()
        ' The shared filename is written only when it differs from the text box.
        If SharedData.SRSFilename <> tbFilename.Text Then
            SharedData.SRSFilename = tbFilename.Text
        End If
    End Sub

    Private Sub rbWarpGDALWarp_CheckedChanged(sender As Object, e As EventArgs) Handles rbWarpGDALWarp.CheckedChanged
        ' Each switch fires both handlers, and each one clears the other button and marks the
        ' control dirty.
        If rbWarpGDALWarp.Checked Then rbWarpAlternate.Checked = False
        IsDirty = True
    End Sub

    Private Sub rbWarpAlternate_CheckedChanged(sender As Object, e As EventArgs) Handles rbWarpAlternate.CheckedChanged
        If rbWarpAlternate.Checked Then rbWarpGDALWarp.Checked = False
        IsDirty = True
    End Sub

    Private Sub LoadWarpMode()
        ' A True shared flag selects the alternate method; otherwise GDAL warp is selected.
        If SharedData.UseMarksNewWarpMethod Then
            rbWarpAlternate.Checked = True
            rbWarpGDALWarp.Checked = False
        Else
            rbWarpGDALWarp.Checked = True
            rbWarpAlternate.Checked = False
        End If
    End Sub

    Private Sub StoreWarpMode()
        ' Any state other than the alternate button being checked stores False, which LoadWarpMode
        ' reads back as GDAL warp.
        If rbWarpAlternate.Checked Then
            SharedData.UseMarksNewWarpMethod = True
        Else
            SharedData.UseMarksNewWarpMethod = False
        End If
    End Sub

    Private Sub linkSpatialReference_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles linkSpatialReference.LinkClicked
        Try
            ' If the browser cannot be started, the exception is swallowed and the user sees a
            ' message box instead.
            System.Diagnostics.Process.Start("http://spatialreference.org")
        Catch ex As Exception
            MessageBox.Show("Unable to open link to spatialreference.org.")
        End Try
    End Sub

End Class
