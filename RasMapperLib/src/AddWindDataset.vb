' A dialog that lets the user define a wind field either as a constant vector or from a multi-band
' raster file whose subdatasets hold speed and direction. Browsing picks an existing file, and
' SetOutputFile opens it with GDAL, reads its subdataset map, and fills both combo boxes with
' short names while _readableSubDataset maps each short name back to its full key. The selection
' handlers use that mapping to show each chosen subdataset's description. OK checks the active
' mode; in constant mode it builds a ConstantWindLayer, exposes it through WindLayer and adds it
' to the map layer group before closing. The two radio handlers switch which inputs are enabled.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports RasMapperLib.Utilities
Imports Utility.Files
Imports Geospatial.GDALAssist

Public Class AddWindDataset

    Private _filename As String
    ''' <summary>
    ''' Keyed by full subdataset name, with values shown as descriptions; it is Nothing whenever no
    ''' usable file is loaded, which OK and the selection handlers test.
    ''' </summary>
    Private _subdatasets As Dictionary(Of String, String)
    ''' <summary>
    ''' Short name (text after the last colon) to full key; two keys with the same tail collide, so
    ''' the later one wins while both combo entries remain.
    ''' </summary>
    Private _readableSubDataset As New Dictionary(Of String, String)
    ''' <summary>
    ''' Assigned only when OK succeeds in constant mode, so callers read it after the dialog closes.
    ''' </summary>
    Public WindLayer As IWindLayer
    Private _ownerForm As System.Windows.Forms.Form

    Public Sub New(Optional ownerForm As System.Windows.Forms.Form = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        lblXYUnits.Text = SharedData.ShortVelocityUnits

        rbNCFFile.Checked = True
        _ownerForm = ownerForm

    End Sub

    Private Sub AddWindDataset_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        If _ownerForm IsNot Nothing Then
            Me.CenterOn(_ownerForm)
            Me.Owner = _ownerForm

        End If

    End Sub

    Private Sub SetOutputFile(filename As String)

        ' Clearing first means a failed parse leaves no stale items or filename from an earlier
        ' file.
        ClearAssociatedFile()

        _filename = filename


        Try
            Using r As New GDALRaster(filename)

                _subdatasets = r.GetSubDatasets()
            End Using
        Catch ex As Exception
            ClearAssociatedFile()
            MessageBox.Show("Could not parse file as Multi-Band (e.g. NetCDF) raster: " & ex.Message)
            Return
        End Try

        ' At least two entries are required because speed and direction must be different
        ' subdatasets.
        If _subdatasets Is Nothing OrElse _subdatasets.Count < 2 Then
            ClearAssociatedFile()
            MessageBox.Show("Could not find valid subdatasets for speed and direction in this file.")
            Return
        End If

        'Buildup the comboboxes
        _readableSubDataset.Clear()
        For Each sd In _subdatasets
            Dim fullName As String = sd.Key
            ' For example "a:b:speed" yields "speed"; a key with no colon is used whole.
            Dim shortName As String = fullName.Split(":"c).LastOrDefault()
            _readableSubDataset(shortName) = fullName
            cbSpeedSubDatasets.Items.Add(shortName)
            cbDirectionSubDatasets.Items.Add(shortName)
        Next

        'Try to make it an intelligent guess for speed and direction
        For Each sds In _readableSubDataset
            Dim idLower As String = sds.Key.ToLowerInvariant
            If idLower.Contains("speed") OrElse idLower.Contains("us") Then
                cbSpeedSubDatasets.SelectedItem = sds.Key
            End If
            If idLower.Contains("dir") OrElse idLower.Contains("ud") Then
                cbDirectionSubDatasets.SelectedItem = sds.Key
            End If
        Next

        tbWindFilename.Text = Utilities.Form.AbbreviatedPath(filename, Me, tbWindFilename)

    End Sub

    Private Sub ClearAssociatedFile()

        _filename = ""
        _subdatasets = Nothing
        cbDirectionSubDatasets.Items.Clear()
        cbSpeedSubDatasets.Items.Clear()
        tbWindFilename.Clear()
        _readableSubDataset.Clear()

    End Sub
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim layername As String = tbLayerName.Text
        ' Falls back to a default name when the box is empty.
        If String.IsNullOrEmpty(layername) Then layername = "Wind Field"
        If rbConstVecField.Checked Then
            Dim sx, sy As Single
            ' Both values must parse; otherwise no layer is made and the dialog stays open.
            If Single.TryParse(tbVX.Text, sx) AndAlso Single.TryParse(tbVY.Text, sy) Then

                WindLayer = New ConstantWindLayer(layername, sx, sy)
                ' The layer is added only if the group does not already hold it.
                SharedData.RasMapper.MapLayersGroup.AddIfNotContains(TryCast(WindLayer, Layer))

                Me.Close()
            Else
                MessageBox.Show("Could not parse VX or VY as numeric values.")
            End If
        Else

            If String.IsNullOrEmpty(_filename) Then
                MessageBox.Show("No file selected.")
            ElseIf _subdatasets Is Nothing Then
                MessageBox.Show("No valid Speed/Direction datasets were found.")
            Else
                Dim speed As String = ""
                Dim direction As String = ""
                ' The If guard turns a missing selection into "", so the lookup fails and speed
                ' stays empty, which the next check reports.
                _readableSubDataset.TryGetValue(If(cbSpeedSubDatasets.SelectedItem, "").ToString(), speed)
                _readableSubDataset.TryGetValue(If(cbDirectionSubDatasets.SelectedItem, "").ToString(), direction)
                If String.IsNullOrEmpty(speed) OrElse String.IsNullOrEmpty(direction) Then
                    MessageBox.Show("No valid Speed/Direction datasets were selected.")
                ElseIf speed = direction Then
                    MessageBox.Show("Speed and direction datasets cannot be the same.")
                Else
                    Me.Close()
                End If

            End If
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub SpeedChanged(sender As Object, e As EventArgs) Handles cbSpeedSubDatasets.SelectedIndexChanged
        If _subdatasets IsNot Nothing Then
            Dim name As String = ""
            ' Translates the shown short name to its full key, then shows that key's value from
            ' _subdatasets, or blanks the label if no key matches.
            _readableSubDataset.TryGetValue(cbSpeedSubDatasets.SelectedItem.ToString(), name)
            If String.IsNullOrEmpty(name) Then
                lblSpeedDescription.Text = ""
            Else
                lblSpeedDescription.Text = _subdatasets(name)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Mirrors SpeedChanged for the direction label.
    ''' </summary>
    Private Sub DirectionChanged(sender As Object, e As EventArgs) Handles cbDirectionSubDatasets.SelectedIndexChanged
        If _subdatasets IsNot Nothing Then
            Dim name As String = ""
            _readableSubDataset.TryGetValue(cbDirectionSubDatasets.SelectedItem.ToString(), name)
            If String.IsNullOrEmpty(name) Then
                lblDirectionDescription.Text = ""
            Else
                lblDirectionDescription.Text = _subdatasets(name)
            End If
        End If


    End Sub

    Private Sub cmdBrowseFile_Click(sender As Object, e As EventArgs) Handles btnBrowseFile.Click

        Dim filename As String = Utilities.Form.BrowseForFile("Wind Raster File", "NetCDF (*.nc)|*.nc|All Raster Layers (*.*)|*.*")

        ' An empty result, from a cancelled browse or a missing file, leaves the current state
        ' unchanged.
        If Not String.IsNullOrEmpty(filename) AndAlso Paths.FileExistsLong(filename) Then
            SetOutputFile(filename)
        End If

    End Sub

    ''' <summary>
    ''' Only the file controls are toggled here; the vector boxes belong to the other radio's
    ''' handler, and both fire when the choice changes.
    ''' </summary>
    Private Sub rbNCFFile_CheckedChanged(sender As Object, e As EventArgs) Handles rbNCFFile.CheckedChanged
        If rbNCFFile.Checked Then
            btnBrowseFile.Enabled = True
            cbDirectionSubDatasets.Enabled = True
            cbSpeedSubDatasets.Enabled = True
        Else
            btnBrowseFile.Enabled = False
            cbDirectionSubDatasets.Enabled = False
            cbSpeedSubDatasets.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Enables the VX and VY boxes only while the constant-vector option is chosen.
    ''' </summary>
    Private Sub rbConstVecField_CheckedChanged(sender As Object, e As EventArgs) Handles rbConstVecField.CheckedChanged
        If rbConstVecField.Checked Then
            tbVX.Enabled = True
            tbVY.Enabled = True
        Else
            tbVX.Enabled = False
            tbVY.Enabled = False
        End If
    End Sub


End Class
