''' <summary>
''' Adds web imagery as a map layer: a tiled service (a URL template with ${z}, ${x} and ${y}) or a
''' WMS server (GetMap URL and layer names). The service is written as a GDAL WMS description
''' (.xml, web mercator) in the project's "Web Imagery" folder and opened as a WMSLayer.
''' </summary>
Public Class GDALWMS
    Inherits System.Windows.Forms.Form

    Private tbName As TextBox
    Private WithEvents rbTiled As RadioButton
    Private WithEvents rbWMS As RadioButton
    Private tbUrl As TextBox
    Private tbLayers As TextBox
    Private cboFormat As ComboBox
    Private nudMaxLevel As NumericUpDown
    Private WithEvents btnOK As Button
    Private btnCancel As Button

    ''' <summary>Half the width of the web mercator world, in meters.</summary>
    Private Const MercatorHalfWidth As String = "20037508.34"

    ''' <summary>
    ''' Starts in tiled mode with a tile URL template already filled in. UpdateEnabled then sets the
    ''' layers box and zoom level to match that mode.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        rbTiled.Checked = True
        tbName.Text = "OpenStreetMap"
        tbUrl.Text = "https://tile.openstreetmap.org/${z}/${x}/${y}.png"
        UpdateEnabled()
    End Sub

    Private Sub InitializeComponent()
        Dim lblName As New Label With {.Text = "Layer name:", .Location = New System.Drawing.Point(12, 15), .AutoSize = True}
        tbName = New TextBox With {.Location = New System.Drawing.Point(100, 12), .Size = New Size(200, 20)}
        rbTiled = New RadioButton With {.Text = "Tiled service (URL with ${z}, ${x}, ${y})", .Location = New System.Drawing.Point(12, 42), .AutoSize = True}
        rbWMS = New RadioButton With {.Text = "WMS server", .Location = New System.Drawing.Point(300, 42), .AutoSize = True}
        Dim lblUrl As New Label With {.Text = "URL:", .Location = New System.Drawing.Point(12, 73), .AutoSize = True}
        tbUrl = New TextBox With {.Location = New System.Drawing.Point(100, 70), .Size = New Size(400, 20), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        Dim lblLayers As New Label With {.Text = "WMS layers:", .Location = New System.Drawing.Point(12, 103), .AutoSize = True}
        tbLayers = New TextBox With {.Location = New System.Drawing.Point(100, 100), .Size = New Size(200, 20)}
        Dim lblFormat As New Label With {.Text = "Image format:", .Location = New System.Drawing.Point(12, 133), .AutoSize = True}
        cboFormat = New ComboBox With {.Location = New System.Drawing.Point(100, 130), .Size = New Size(120, 21), .DropDownStyle = ComboBoxStyle.DropDownList}
        cboFormat.Items.AddRange({"image/png", "image/jpeg"})
        cboFormat.SelectedIndex = 0
        Dim lblLevel As New Label With {.Text = "Max zoom level:", .Location = New System.Drawing.Point(260, 133), .AutoSize = True}
        nudMaxLevel = New NumericUpDown With {.Location = New System.Drawing.Point(360, 130), .Size = New Size(60, 20), .Minimum = 1, .Maximum = 23, .Value = 19}
        btnOK = New Button With {.Text = "OK", .Location = New System.Drawing.Point(344, 170), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        btnCancel = New Button With {.Text = "Cancel", .Location = New System.Drawing.Point(425, 170), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right, .DialogResult = DialogResult.Cancel}
        Controls.AddRange({lblName, tbName, rbTiled, rbWMS, lblUrl, tbUrl, lblLayers, tbLayers, lblFormat, cboFormat, lblLevel, nudMaxLevel, btnOK, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New Size(512, 205)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = "Add Web Imagery Layer"
    End Sub

    ''' <summary>
    ''' Layer names apply only to WMS and the zoom level only to tiled services. The radio button
    ''' handler below keeps these enabled states in step with the chosen mode.
    ''' </summary>
    Private Sub UpdateEnabled()
        tbLayers.Enabled = rbWMS.Checked
        nudMaxLevel.Enabled = rbTiled.Checked
    End Sub

    Private Sub rb_CheckedChanged(sender As Object, e As EventArgs) Handles rbTiled.CheckedChanged, rbWMS.CheckedChanged
        UpdateEnabled()
    End Sub

    ''' <summary>The GDAL WMS description of the service.</summary>
    Private Function BuildDescription() As Xml.Linq.XElement
        ' The data window spans the whole web mercator square, from minus to plus
        ' MercatorHalfWidth on both axes. The upper-left Y value is the positive one.
        Dim dataWindow As New Xml.Linq.XElement("DataWindow",
            New Xml.Linq.XElement("UpperLeftX", "-" & MercatorHalfWidth),
            New Xml.Linq.XElement("UpperLeftY", MercatorHalfWidth),
            New Xml.Linq.XElement("LowerRightX", MercatorHalfWidth),
            New Xml.Linq.XElement("LowerRightY", "-" & MercatorHalfWidth))
        Dim service As Xml.Linq.XElement
        If rbTiled.Checked Then
            service = New Xml.Linq.XElement("Service", New Xml.Linq.XAttribute("name", "TMS"),
                                            New Xml.Linq.XElement("ServerUrl", tbUrl.Text.Trim()))
            ' Tiled mode: the service URL keeps its ${z}, ${x} and ${y} placeholders as typed. The
            ' tile level comes from the max zoom control, with one tile across at the top level
            ' and rows counted from the top.
            dataWindow.Add(New Xml.Linq.XElement("TileLevel", CInt(nudMaxLevel.Value)),
                           New Xml.Linq.XElement("TileCountX", 1),
                           New Xml.Linq.XElement("TileCountY", 1),
                           New Xml.Linq.XElement("YOrigin", "top"))
        Else
            service = New Xml.Linq.XElement("Service", New Xml.Linq.XAttribute("name", "WMS"),
                                            New Xml.Linq.XElement("Version", "1.1.1"),
                                            New Xml.Linq.XElement("ServerUrl", tbUrl.Text.Trim()),
                                            New Xml.Linq.XElement("SRS", "EPSG:3857"),
                                            New Xml.Linq.XElement("ImageFormat", CStr(cboFormat.SelectedItem)),
                                            New Xml.Linq.XElement("Transparent", "FALSE"),
                                            New Xml.Linq.XElement("Layers", tbLayers.Text.Trim()))
            ' WMS mode: the data window is given as a fixed pixel size in each direction instead
            ' of a tile level.
            dataWindow.Add(New Xml.Linq.XElement("SizeX", 268435456),
                           New Xml.Linq.XElement("SizeY", 268435456))
        End If
        ' Both modes share the same root settings: EPSG:3857, 256-pixel blocks, three bands and an
        ' empty Cache element.
        Return New Xml.Linq.XElement("GDAL_WMS", service, dataWindow,
                                     New Xml.Linq.XElement("Projection", "EPSG:3857"),
                                     New Xml.Linq.XElement("BlockSizeX", 256),
                                     New Xml.Linq.XElement("BlockSizeY", 256),
                                     New Xml.Linq.XElement("BandsCount", 3),
                                     New Xml.Linq.XElement("Cache"))
    End Function

    ''' <summary>
    ''' The checks run in order. Each failure shows a message and returns, so the dialog stays open
    ''' and nothing is written.
    ''' </summary>
    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim name = tbName.Text.Trim()
        Dim url = tbUrl.Text.Trim()
        ' The name becomes the .xml file name, so it must be non-empty and free of characters that
        ' file names can't contain.
        If String.IsNullOrEmpty(name) OrElse name.IndexOfAny(IO.Path.GetInvalidFileNameChars()) >= 0 Then
            MessageBox.Show(Me, "Please enter a layer name that can be a file name.", Text)
            Return
        End If
        If Not (url.StartsWith("http://", StringComparison.OrdinalIgnoreCase) OrElse url.StartsWith("https://", StringComparison.OrdinalIgnoreCase)) Then
            MessageBox.Show(Me, "Please enter an http or https URL.", Text)
            Return
        End If
        ' The placeholders are required only in tiled mode.
        If rbTiled.Checked AndAlso Not (url.Contains("${z}") AndAlso url.Contains("${x}") AndAlso url.Contains("${y}")) Then
            MessageBox.Show(Me, "A tiled service URL must contain ${z}, ${x} and ${y}.", Text)
            Return
        End If
        If rbWMS.Checked AndAlso String.IsNullOrEmpty(tbLayers.Text.Trim()) Then
            MessageBox.Show(Me, "Please enter the WMS layer names.", Text)
            Return
        End If

        ' Without a RasMap folder, the file goes under the temp path instead.
        Dim baseFolder = If(String.IsNullOrEmpty(SharedData.RasMapFolder), IO.Path.GetTempPath(), SharedData.RasMapFolder)
        Dim folder = IO.Path.Combine(baseFolder, "Web Imagery")
        If Not IO.Directory.Exists(folder) Then IO.Directory.CreateDirectory(folder)
        Dim filename = IO.Path.Combine(folder, name & ".xml")
        ' An existing file is replaced only on Yes. Any other answer returns with nothing written
        ' and the dialog still open.
        If IO.File.Exists(filename) AndAlso
           MessageBox.Show(Me, filename & " already exists. Replace it?", Text, MessageBoxButtons.YesNo) <> DialogResult.Yes Then Return
        IO.File.WriteAllText(filename, BuildDescription().ToString())

        ' With no RasMapper, the file is still written but no layer is added. Otherwise the new
        ' layer gets the path of the file just written, is checked, and the map is replotted.
        If SharedData.RasMapper IsNot Nothing Then
            Dim lyr As New WMSLayer(name, filename)
            SharedData.RasMapper.MapLayersGroup.Nodes.Add(lyr)
            lyr.Checked = True
            SharedData.RASMapperReplot(Nothing)
        End If
        ' This is the only path that sets DialogResult to OK.
        DialogResult = DialogResult.OK
        Close()
    End Sub

End Class
