''' <summary>
''' Collects the layers for a raster calculation and the script that combines them. Terrain names
''' fill the list box at construction, and result maps built in a layer-builder dialog are added
''' after them, each also kept as a definition in a parallel list. The script can be saved to or
''' loaded from .rasscript files, starting in the folder typed in the folder box. Execute closes the
''' dialog with OK, and the caller then reads TerrainNames and RasterMapDefinitions.
''' </summary>
Public Class RasterCalculator

    Private _resultsGroup As ResultsGroup
    Private _terrainGroup As TerrainsGroup
    ''' <summary>
    ''' Definitions in the order they were added, one for each list-box entry that follows the
    ''' terrain names; btnRemove_Click relies on this order.
    ''' </summary>
    Private _rasterList As New List(Of RasterMapDefinition)

    Public Sub New(terrainsGroup As TerrainsGroup, resultsGroup As ResultsGroup, Optional ownerForm As Form = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        _terrainGroup = terrainsGroup
        _resultsGroup = resultsGroup

        ' Add any initialization after the InitializeComponent() call.
        For Each terr In _terrainGroup.FindAllTerrains
            ' Terrains are added as plain name strings, so TerrainNames can find them with
            ' Contains.
            lbLayers.Items.Add(terr.TerrainName)
        Next
    End Sub

    Private Sub RasterCalculator_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub btnAddLayer_Click(sender As Object, e As EventArgs) Handles btnAddLayer.Click
        'show layer builder
        'add to list

        Dim existingLayerNames As New List(Of String)

        'Collect the names of the layers already in the list.
        For Each layer In lbLayers.Items
            ' Keeps the text before the first "=", so "Depth = x" gives "Depth"; a terrain name
            ' without "=" is kept whole.
            Dim layerName = layer.ToString.Split("="c)(0).Trim
            existingLayerNames.Add(layerName)
        Next

        Dim lb As New RasterCalculatorLayerBuilder(_resultsGroup, existingLayerNames, Nothing)
        lb.ShowDialog()

        If lb.DialogResult = DialogResult.OK Then
            ' The definition and its RasterInfo text are both appended, so they take the same
            ' position in their two lists.
            _rasterList.Add(lb.GetRasterMapDefinition)
            lbLayers.Items.Add(lb.GetRasterMapDefinition.RasterInfo)
        End If
        ' A form shown with ShowDialog is not disposed when it closes, so it is disposed here.
        lb.Dispose()


    End Sub

    ''' <summary>The terrains still listed among the layers, by name.</summary>
    Public ReadOnly Property TerrainNames As List(Of String)
        Get
            ' Only terrains still in the list box are returned, so removed terrains are left out.
            Return _terrainGroup.FindAllTerrains.Select(Function(t) t.TerrainName).Where(Function(n) lbLayers.Items.Contains(n)).ToList
        End Get
    End Property

    ''' <summary>The result maps added with Add Layer.</summary>
    Public ReadOnly Property RasterMapDefinitions As List(Of RasterMapDefinition)
        Get
            ' Returns the list the form edits, not a copy, so later removals show up for the
            ' caller.
            Return _rasterList
        End Get
    End Property

    Private Sub btnExecute_Click(sender As Object, e As EventArgs) Handles btnExecute.Click
        ' OK ends the dialog; the form and its lists stay alive (hidden) for the caller to read.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub rtfCode_TextChanged(sender As Object, e As EventArgs) Handles rtfCode.TextChanged
        ' Execute is enabled only while the script holds non-blank text.
        btnExecute.Enabled = rtfCode.Text.Trim <> ""
    End Sub

    Private Sub btnSaveCalc_Click(sender As Object, e As EventArgs) Handles btnSaveCalc.Click
        Using sfd As New SaveFileDialog With {.Filter = "Raster Script (*.rasscript)|*.rasscript", .InitialDirectory = txtFilename.Text, .FileName = txtName.Text}
            If sfd.ShowDialog(Me) = DialogResult.OK Then IO.File.WriteAllText(sfd.FileName, rtfCode.Text)
        End Using
    End Sub

    Private Sub btnLoadCalc_Click(sender As Object, e As EventArgs) Handles btnLoadCalc.Click
        Using ofd As New OpenFileDialog With {.Filter = "Raster Script (*.rasscript)|*.rasscript", .InitialDirectory = txtFilename.Text}
            If ofd.ShowDialog(Me) = DialogResult.OK Then rtfCode.Text = IO.File.ReadAllText(ofd.FileName)
        End Using
    End Sub

    Private Sub cmdBrowseFile_Click(sender As Object, e As EventArgs) Handles cmdBrowseFile.Click
        Using fbd As New FolderBrowserDialog With {.SelectedPath = txtFilename.Text}
            If fbd.ShowDialog(Me) = DialogResult.OK Then txtFilename.Text = fbd.SelectedPath
        End Using
    End Sub

    Private Sub btnHelpCalc_Click(sender As Object, e As EventArgs) Handles btnHelpCalc.Click
        Call New RasterCalculator_Help(Me).Show()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' The form is hidden rather than disposed, so it can be shown again with its lists
        ' unchanged.
        Me.Hide()
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        'remove from list
        Dim selectedIndex As Integer = lbLayers.SelectedIndex
        If selectedIndex <> -1 Then
            ' Added layers follow the terrain entries, in the same order as _rasterList.
            Dim rasterIndex As Integer = selectedIndex - (lbLayers.Items.Count - _rasterList.Count)
            If rasterIndex >= 0 Then _rasterList.RemoveAt(rasterIndex)
            lbLayers.Items.RemoveAt(selectedIndex)
            lbLayers.ClearSelected()
        End If
    End Sub
End Class
