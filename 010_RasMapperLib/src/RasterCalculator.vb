Public Class RasterCalculator

    Private _resultsGroup As ResultsGroup
    Private _terrainGroup As TerrainsGroup
    Private _rasterList As New List(Of RasterMapDefinition)

    Public Sub New(terrainsGroup As TerrainsGroup, resultsGroup As ResultsGroup, Optional ownerForm As Form = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        _terrainGroup = terrainsGroup
        _resultsGroup = resultsGroup

        ' Add any initialization after the InitializeComponent() call.
        For Each terr In _terrainGroup.FindAllTerrains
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
            ' A layer's name is the text before its first "=", trimmed, so an entry "Depth = x"
            ' yields "Depth"; terrain names without "=" are kept whole.
            Dim layerName = layer.ToString.Split("="c)(0).Trim
            existingLayerNames.Add(layerName)
        Next

        Dim lb As New RasterCalculatorLayerBuilder(_resultsGroup, existingLayerNames, Nothing)
        lb.ShowDialog()

        If lb.DialogResult = DialogResult.OK Then
            ' Only an OK result adds a layer, and the definition goes into both _rasterList and
            ' the list box.
            _rasterList.Add(lb.GetRasterMapDefinition)
            lbLayers.Items.Add(lb.GetRasterMapDefinition.RasterInfo)
        End If


    End Sub

    Private Sub btnExecute_Click(sender As Object, e As EventArgs) Handles btnExecute.Click
        ' Hiding keeps the form and its lists alive for reuse.
        Me.Hide()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Hide()
    End Sub

    Private Sub btnRemove_Click(sender As Object, e As EventArgs) Handles btnRemove.Click
        'remove from list
        Dim selectedIndex As Integer = lbLayers.SelectedIndex
        ' A SelectedIndex of -1 means nothing is selected.
        If selectedIndex <> -1 Then
            lbLayers.Items.RemoveAt(selectedIndex)
            lbLayers.ClearSelected()
        End If
    End Sub
End Class
