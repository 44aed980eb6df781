''' <summary>
''' Shows a read-only grid of land cover names with their base Manning's n and one column of n
''' values per region, titled with the geometry name of the given layer. ShowTable does all the
''' work: it adds the columns, fills one row per land cover name and then shows the window.
''' </summary>
Public Class RasLandCoverManningsNTable
    Private _lcmLayer As RASLandCoverManningsN

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Arrays are indexed by row: baseManningsN and the first dimension of regionManningsN need an
    ''' entry for each land cover name, and the second dimension of regionManningsN needs one for
    ''' each region name.
    ''' </summary>
    Public Sub ShowTable(lcmLayer As RASLandCoverManningsN, ByVal landCoverNames() As String, ByVal baseManningsN() As Single, ByVal regionNames() As String, ByVal regionManningsN(,) As Single)
        _lcmLayer = lcmLayer
        Me.Text = "Land Cover Mannings n (" & lcmLayer.Geometry.Name & ")"

        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = True
        dgv.AllowUserToOrderColumns = False
        dgv.RowHeadersWidth = 20

        Dim baseTXTC As New DataGridViewTextBoxColumn()
        baseTXTC.HeaderText = "Land Cover Name"
        baseTXTC.Width = 150
        baseTXTC.ReadOnly = True
        dgv.Columns.Add(baseTXTC)

        Dim manTXTC As New DataGridViewTextBoxColumn()
        manTXTC.HeaderText = "Base Manning's n"
        manTXTC.ReadOnly = True
        manTXTC.Width = 150
        dgv.Columns.Add(manTXTC)

        ' When regionNames is Nothing or empty, nRegions stays 0 and regTXT stays Nothing, so no
        ' region columns are added and the per-row region loop never runs.
        Dim nRegions As Integer = 0
        Dim regTXT() As DataGridViewTextBoxColumn = Nothing
        If regionNames IsNot Nothing Then nRegions = regionNames.Count
        If nRegions <> 0 Then ReDim regTXT(nRegions - 1)
        For ll = 0 To nRegions - 1
            regTXT(ll) = New DataGridViewTextBoxColumn()
            regTXT(ll).HeaderText = regionNames(ll)
            regTXT(ll).Width = 75
            regTXT(ll).ReadOnly = True
            dgv.Columns.Add(regTXT(ll))
        Next

        Dim r As DataGridViewRow
        If Not landCoverNames Is Nothing Then
            For zz = 0 To landCoverNames.Count - 1
                r = dgv.Rows(dgv.Rows.Add())
                r.Cells(baseTXTC.Index).Value = landCoverNames(zz)
                ' Single.MaxValue marks a missing value and leaves the cell blank: 0.035 shows as
                ' "0.035", while MaxValue shows nothing.
                If baseManningsN(zz) < Single.MaxValue Then
                    r.Cells(manTXTC.Index).Value = baseManningsN(zz).ToString
                End If
                For ll = 0 To nRegions - 1
                    If regionManningsN(zz, ll) < Single.MaxValue Then
                        r.Cells(regTXT(ll).Index).Value = regionManningsN(zz, ll).ToString
                    End If
                Next
            Next
        End If
        Me.Show()

    End Sub

End Class
