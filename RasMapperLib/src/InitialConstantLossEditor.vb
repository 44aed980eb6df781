' Presents an editable grid of initial loss and constant loss rate values for each land cover
' entry of a LandCoverLayer. The constructor builds four columns and adds one row per name/ID
' pair, greying out the row whose name matches "nodata". OK runs a two-pass validation: if every
' non-nodata row is blank the result is null arrays, otherwise every such row must parse both
' values. Clear blanks the editable columns.
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports Utility.Extensions.StringExtensions

Public Class InitialConstantLossEditor

#Region "DataGridView schema"
    Private Const sNameColumn As String = "Name"
    Private Const NameColIndex As Integer = 0

    Private Const sIDColumn As String = "ID"
    Private Const IDColIndex As Integer = 1

    Private Const InitColIndex As Integer = 2

    Private Const ConstColIndex As Integer = 3
#End Region

    ''' <summary>
    ''' Index of the row skipped during validation. It stays -1 when no name matches, so no row is
    ''' then skipped.
    ''' </summary>
    Private _ndRow As Integer = -1
    ''' <summary>
    ''' Holds the row index of the name matching "nodata"; if several names match, the last one
    ''' wins.
    ''' </summary>
    Private _dt As System.Data.DataTable
    Private _soils As LandCoverLayer

    Private ReadOnly Property sInitialColumn As String
        Get
            ' Header text carries the current small length unit from SharedData, appended in
            ' parentheses.
            Return "Initial Loss " & SharedData.SmallLengthUnits.InParentheses
        End Get
    End Property

    Private ReadOnly Property sConstantColumn As String
        Get
            ' The unit and "/hr" are joined before being wrapped, so the rate header ends in one
            ' parenthesised "unit/hr".
            Return "Constant Loss Rate " & (SharedData.SmallLengthUnits & "/hr").InParentheses
        End Get
    End Property

    Public Sub New(soils As LandCoverLayer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _soils = soils
        lblFilename.Text = _soils.SourceFilename

        ' Columns must be added in the order given by NameColIndex, IDColIndex, InitColIndex and
        ' ConstColIndex, since rows and validation address cells by those indexes.
        Dim nameCol As New DataGridViewTextBoxColumn()
        nameCol.HeaderText = sNameColumn
        nameCol.ReadOnly = True
        dgv.Columns.Add(nameCol)

        Dim idCol As New DataGridViewTextBoxColumn()
        idCol.HeaderText = sIDColumn
        idCol.ReadOnly = True
        dgv.Columns.Add(idCol)

        Dim initCol As New DataGridViewTextBoxColumn()
        initCol.HeaderText = Me.sInitialColumn
        initCol.ReadOnly = False
        dgv.Columns.Add(initCol)

        Dim constCol As New DataGridViewTextBoxColumn()
        constCol.HeaderText = Me.sConstantColumn
        constCol.ReadOnly = False
        dgv.Columns.Add(constCol)

        Dim names = _soils.GetNames()
        Dim ids = _soils.GetIDs()
        Dim dr() As Object = Nothing

        ' Pairs names(i) with ids(i) by position, so grid row i stands for layer entry i.
        For i As Integer = 0 To names.Count - 1
            Dim row As New DataGridViewRow
            row.Cells.Add(New DataGridViewTextBoxCell())
            row.Cells.Add(New DataGridViewTextBoxCell())
            row.Cells.Add(New DataGridViewTextBoxCell())
            row.Cells.Add(New DataGridViewTextBoxCell())
            row.Cells(NameColIndex).Value = names(i)
            row.Cells(IDColIndex).Value = ids(i)

            If names(i).RoughlyEquals("nodata") Then
                _ndRow = i
                row.Cells(NameColIndex).Enable(False)
                row.Cells(IDColIndex).Enable(False)
                row.Cells(InitColIndex).Enable(False)
                row.Cells(ConstColIndex).Enable(False)
            End If
            dgv.Rows.Add(row)
        Next
        ' Turning off the new-row placeholder keeps dgv.Rows.Count equal to the number of layer
        ' entries that validation loops over.
        dgv.AllowUserToAddRows = False
        dgv.AllowUserToDeleteRows = False
        dgv.AllowUserToOrderColumns = False
        dgv.AllowUserToResizeRows = False
    End Sub

    Private Function ValidateDataColumns(ByRef initLoss As Single(), ByRef constLoss As Single(), ByRef errMessage As String) As Boolean

        ' Arrays are sized to every row, so the nodata row's slot stays 0.
        initLoss = New Single(0 To dgv.Rows.Count - 1) {}
        constLoss = New Single(0 To dgv.Rows.Count - 1) {}

        'First, if the values for initial loss and constant loss are all empty,
        'then these are meant to be nulls; there should be no parse errors.
        Dim almostAllNull As Boolean = True
        ' The first pass only detects whether any non-nodata row has text in either loss column.
        For i As Integer = 0 To dgv.Rows.Count - 1
            If i = _ndRow Then Continue For
            Dim dgvr = dgv.Rows(i)
            Dim initStr As String = CStr(dgvr.Cells(InitColIndex).Value)
            Dim constStr As String = CStr(dgvr.Cells(ConstColIndex).Value)
            If Not String.IsNullOrEmpty(initStr) OrElse Not String.IsNullOrEmpty(constStr) Then
                almostAllNull = False
                Exit For
            End If
        Next

        ' With three rows, all blank, both outputs become Nothing and validation succeeds with no
        ' parsing.
        If almostAllNull Then
            initLoss = Nothing
            constLoss = Nothing
            Return True
        End If

        'If not all the values are null, then we should parse them.
        For i As Integer = 0 To dgv.Rows.Count - 1
            If i = _ndRow Then Continue For
            Dim dgvr = dgv.Rows(i)
            Dim initStr As String = CStr(dgvr.Cells(InitColIndex).Value)
            Dim constStr As String = CStr(dgvr.Cells(ConstColIndex).Value)
            Dim fInit As Single
            Dim fConst As Single
            ' Once any value is present, a blank cell fails here, so a row with only its initial
            ' loss filled is rejected on the constant loss cell. Parsing uses the current
            ' culture's number format.
            If Single.TryParse(initStr, fInit) Then
                initLoss(i) = fInit
            Else
                errMessage = "Could not parse " & initStr.InSingleQuotes & " as a real value."
                Return False
            End If
            ' Parsing stops at the first bad cell, so errMessage names only that value.
            If Single.TryParse(constStr, fConst) Then
                constLoss(i) = fConst
            Else
                errMessage = "Could not parse " & constStr.InSingleQuotes & " as a real value."
                Return False
            End If
        Next
        Return True
    End Function

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim initLoss As Single() = Nothing
        Dim constLoss As Single() = Nothing
        Dim sMessage As String = ""
        ' The arrays come back through ByRef parameters, and sMessage is set only when validation
        ' fails.
        Dim bIsValid As Boolean = Me.ValidateDataColumns(initLoss, constLoss, sMessage)

        If bIsValid Then
            Me.Close()
        Else
            ' On failure the form stays open so the user can correct the cell.
            MessageBox.Show("Could not save data: " & sMessage)
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        ' Blanks every row, nodata included, so a following OK takes the all-null path.
        For i As Integer = 0 To dgv.Rows.Count - 1
            Dim dgvr = dgv.Rows(i)
            dgvr.Cells(InitColIndex).Value = ""
            dgvr.Cells(ConstColIndex).Value = ""
        Next
    End Sub
End Class
