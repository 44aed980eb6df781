' A dialog opens a raster with GDAL, lists its subdataset keys in a combo box and shows the
' selected key's value in Label1. The raster is open only in the constructor, long enough to read
' the subdataset dictionary. OK stores the chosen key in SelectedSubDataset, which otherwise stays
' empty.
Imports Geospatial.GDALAssist

Public Class AddMultiBandRaster

    Private _filename As String
    Private _subdatasets As Dictionary(Of String, String)
    ''' <summary>
    ''' An empty string means no choice was made, so callers read this after the form closes.
    ''' </summary>
    Public SelectedSubDataset As String = ""

    Public Sub New(filename As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _filename = filename

        Using raster = New GDALRaster(filename)
            _subdatasets = raster.GetSubDatasets()
        End Using

        If _subdatasets IsNot Nothing Then
            For Each kvp In _subdatasets
                cbSubDatasets.Items.Add(kvp.Key)
            Next
        End If

    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        If _subdatasets Is Nothing Then
            Me.Close()
            Return
        End If

        Dim subdataset = cbSubDatasets.SelectedItem?.ToString
        If String.IsNullOrEmpty(subdataset) Then
            Me.Close()
            Return
        End If

        ' SelectedSubDataset is set only after this check, so it holds either an empty string or a
        ' key present in the dictionary.
        If Not _subdatasets.ContainsKey(subdataset) Then
            Me.Close()
            Return
        End If

        SelectedSubDataset = subdataset
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub cbSubDatasets_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbSubDatasets.SelectedIndexChanged
        If _subdatasets IsNot Nothing Then
            Dim subdataset = cbSubDatasets.SelectedItem.ToString
            If Not String.IsNullOrEmpty(subdataset) Then
                Label1.Text = _subdatasets(subdataset)
            End If
        End If
    End Sub

End Class
