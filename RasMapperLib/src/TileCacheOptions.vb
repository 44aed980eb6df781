''' <summary>
''' Options of a RAS tile cache export of a results map: the database file, the dataset name,
''' the deepest zoom level (with its ground resolution at the map's centre) and the profiles to
''' write. GetOptions gives them to TileCacheComputable.
''' </summary>
Public Class TileCacheOptions
    Inherits System.Windows.Forms.Form

    Private tbFilename As TextBox
    Private WithEvents btnBrowse As Button
    Private tbIdentifier As TextBox
    Private WithEvents nudZoom As NumericUpDown
    Private lblResolution As Label
    Private clbProfiles As CheckedListBox
    Private WithEvents btnOK As Button
    Private btnCancel As Button

    ''' <summary>
    ''' _map supplies the defaults in the constructor and is handed to TileCacheComputeOptions by
    ''' GetOptions.
    ''' </summary>
    Private ReadOnly _map As RASResultsMap
    ''' <summary>
    ''' Latitude of the map centre in degrees. It stays 0 (the equator) unless the projection to
    ''' WGS84 succeeds.
    ''' </summary>
    Private ReadOnly _latitude As Double = 0.0
    ''' <summary>
    ''' Parallel to clbProfiles.Items: entry i is the profile index of checkbox i. AddProfile is the
    ''' only method that appends, so it keeps both lists in step.
    ''' </summary>
    Private ReadOnly _profileIndexes As New List(Of Integer)

    ''' <summary>Web mercator ground size of one 256-pixel tile at zoom 0 on the equator, in meters.</summary>
    Private Const EquatorMetersPerPixelZoom0 As Double = 40075016.686 / 256.0

    Public Sub New(center As PointM, map As RASResultsMap)
        _map = map
        InitializeComponent()
        Try
            Dim x() As Double = {center.X}
            Dim y() As Double = {center.Y}
            Dim wgs84 As GDALAssist.Projection = GDALAssist.WellKnownProjections.WGS84
            ' TransformPoints rewrites x and y in place, so y(0) then holds the latitude.
            GDALAssist.Projector.TransformPoints(SharedData.SRSProjection, wgs84, x, y)
            ' A NaN result or a value beyond ±90 degrees is rejected, leaving the equator default
            ' in place.
            If Not Double.IsNaN(y(0)) AndAlso Math.Abs(y(0)) <= 90 Then _latitude = y(0)
        Catch
            ' Without a usable projection the resolution is shown for the equator.
        End Try

        Dim res = map.Results
        ' The default cache file goes to the results output folder, or to the folder of the
        ' results file when no output folder is set.
        Dim folder = If(String.IsNullOrEmpty(res.OutputFolder), IO.Path.GetDirectoryName(res.SourceFilename), res.OutputFolder)
        tbFilename.Text = IO.Path.Combine(folder, "TileCache.db")
        tbIdentifier.Text = map.LayerName
        ' Max and Min are offered first, but only for map types with a min/max profile. Each
        ' profile is checked when the map currently shows it.
        If map.MapType.SupportsStaticMinMaxProfile OrElse map.MapType.SupportsDynamicMinMaxProfile Then
            AddProfile(RASResultsMap.MaxProfileName, RASResultsMap.MaxProfileIndex, map.IsMaxProfile)
            AddProfile(RASResultsMap.MinProfileName, RASResultsMap.MinProfileIndex, map.IsMinProfile)
        End If
        If map.MapType.HasProfile AndAlso res.ProfileNames IsNot Nothing Then
            For i = 0 To res.ProfileNames.Count - 1
                AddProfile(res.ProfileNames(i), i, map.IsProfile AndAlso map.ProfileIndex = i)
            Next
        End If
        ' Map types without profiles get a single checked "None" entry, so the
        ' at-least-one-profile check on OK can still pass.
        If clbProfiles.Items.Count = 0 Then AddProfile("None", RASResultsMap.NullProfileIndex, True)
        Text = "RAS Tile Cache - " & map.LayerName
        ' The nudZoom Value of 16 is set in an object initializer, before the WithEvents field is
        ' assigned, so ValueChanged did not fire. This call fills the label once _latitude is
        ' known.
        UpdateResolution()
    End Sub

    Private Sub AddProfile(name As String, index As Integer, isChecked As Boolean)
        clbProfiles.Items.Add(name, isChecked)
        _profileIndexes.Add(index)
    End Sub

    Public Function GetOptions() As TileCacheComputeOptions
        Dim profiles As New List(Of Integer)
        For Each i As Integer In clbProfiles.CheckedIndices
            ' Checked positions in the list are translated into profile indexes through
            ' _profileIndexes.
            profiles.Add(_profileIndexes(i))
        Next
        Return New TileCacheComputeOptions(_map, tbFilename.Text.Trim(), CInt(nudZoom.Value), tbIdentifier.Text.Trim(), profiles)
    End Function

    Private Sub InitializeComponent()
        Dim lblFile As New Label With {.Text = "Tile cache file:", .Location = New System.Drawing.Point(12, 15), .AutoSize = True}
        tbFilename = New TextBox With {.Location = New System.Drawing.Point(110, 12), .Size = New Size(300, 20)}
        btnBrowse = New Button With {.Text = "...", .Location = New System.Drawing.Point(416, 11), .Size = New Size(30, 22)}
        Dim lblId As New Label With {.Text = "Dataset name:", .Location = New System.Drawing.Point(12, 45), .AutoSize = True}
        tbIdentifier = New TextBox With {.Location = New System.Drawing.Point(110, 42), .Size = New Size(200, 20)}
        Dim lblZoom As New Label With {.Text = "Max zoom level:", .Location = New System.Drawing.Point(12, 75), .AutoSize = True}
        nudZoom = New NumericUpDown With {.Location = New System.Drawing.Point(110, 72), .Size = New Size(60, 20), .Minimum = 1, .Maximum = 22, .Value = 16}
        lblResolution = New Label With {.Location = New System.Drawing.Point(180, 75), .AutoSize = True}
        Dim lblProfiles As New Label With {.Text = "Profiles:", .Location = New System.Drawing.Point(12, 105), .AutoSize = True}
        clbProfiles = New CheckedListBox With {.Location = New System.Drawing.Point(110, 102), .Size = New Size(336, 150), .CheckOnClick = True}
        btnOK = New Button With {.Text = "OK", .Location = New System.Drawing.Point(290, 265), .Size = New Size(75, 23)}
        btnCancel = New Button With {.Text = "Cancel", .Location = New System.Drawing.Point(371, 265), .Size = New Size(75, 23), .DialogResult = DialogResult.Cancel}
        Controls.AddRange({lblFile, tbFilename, btnBrowse, lblId, tbIdentifier, lblZoom, nudZoom, lblResolution, lblProfiles, clbProfiles, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New Size(458, 300)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
    End Sub

    ''' <summary>Ground size of one pixel at the deepest zoom, at the map's centre latitude.</summary>
    Private Sub UpdateResolution()
        ' At zoom 16 on the equator: 156543.03 / 65536 ≈ 2.389 m. At 60° latitude, cos = 0.5,
        ' which halves that to about 1.194 m.
        Dim metersPerPixel = EquatorMetersPerPixelZoom0 * Math.Cos(_latitude * Math.PI / 180.0) / Math.Pow(2, CInt(nudZoom.Value))
        lblResolution.Text = "about " & metersPerPixel.ToString("0.###") & " m per pixel"
    End Sub

    Private Sub nudZoom_ValueChanged(sender As Object, e As EventArgs) Handles nudZoom.ValueChanged
        UpdateResolution()
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As EventArgs) Handles btnBrowse.Click
        Using sfd As New SaveFileDialog
            sfd.Filter = "Tile cache (*.db)|*.db|All files (*.*)|*.*"
            ' An existing .db file can be chosen without an overwrite prompt.
            sfd.OverwritePrompt = False
            sfd.FileName = tbFilename.Text
            If sfd.ShowDialog(Me) = DialogResult.OK Then tbFilename.Text = sfd.FileName
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' A bare name such as "TileCache.db" is rejected because GetDirectoryName returns an empty
        ' string for it.
        If String.IsNullOrEmpty(tbFilename.Text.Trim()) OrElse String.IsNullOrEmpty(IO.Path.GetDirectoryName(tbFilename.Text.Trim())) Then
            MessageBox.Show(Me, "Please choose the tile cache file (with its folder).", Text)
            Return
        End If
        If String.IsNullOrEmpty(tbIdentifier.Text.Trim()) Then
            MessageBox.Show(Me, "Please enter a dataset name.", Text)
            Return
        End If
        If clbProfiles.CheckedIndices.Count = 0 Then
            MessageBox.Show(Me, "Please check at least one profile.", Text)
            Return
        End If
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
