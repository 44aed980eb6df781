''' <summary>
''' Lets a user pick a NetCDF file, reads it through NetCDFDescription, and shows its no-data value,
''' offset, scale factor, WKT text, date-time profiles and per-data-set attributes in the form's
''' controls. The browse handler is the main path: it builds the description from the chosen path
''' and passes the lists it derives to FillProfiles and FillDSetKeyValuePairs. Those two replace the
''' contents of their controls rather than adding to them. Three radio buttons decide which of the
''' WKT, PRJ and EPSG boxes can be edited. The public Fill methods let outside code set each box
''' directly.
''' </summary>
Public Class NetCDFUserInterface
    Property FileName As String = ""
    Dim parser As RasMapperLib.NetCDFDescription = Nothing

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        Me.MinimumSize = New Size(656, 568)
    End Sub

    Private Sub BtnBrowse_Click(sender As System.Object, e As System.EventArgs) Handles BtnBrowse.Click
        ' The description is discarded on every browse, so a cancelled dialog leaves parser as
        ' Nothing instead of holding the previous file.
        Me.parser = Nothing
        Using file = New OpenFileDialog()
        file.Filter = "NetCDF files (*.nc)|*.nc|All files (*.*)|*.*"
        file.FilterIndex = 1
        file.RestoreDirectory = True
        If file.ShowDialog() = DialogResult.OK Then
            If parser Is Nothing Then
                parser = New RasMapperLib.NetCDFDescription(file.FileName)
            End If
            FileName = file.FileName
            Me.TBBrowse.Text = file.FileName

            ' CStr formats these numbers with the current culture, so the decimal separator
            ' follows the user's locale.
            Me.TBNoData.Text = CStr(parser.NoData)
            Me.TBOffset.Text = CStr(parser.Offset)
            Me.TBScaleFactor.Text = CStr(parser.ScaleFactor)
            TBWKT.Text = parser.WKT
            Me.RBWKT.Select()
            Dim profileNames = New List(Of String)()
            For Each date1 In parser.DateTimes
                profileNames.Add(date1.ToString())
            Next
            Me.FillProfiles(profileNames)
            ' Attributes is walked as an outer key (the data set) holding inner key/value pairs,
            ' and each pair becomes one (data set, key, value) row.
            Dim attributePairs = New List(Of Tuple(Of String, String, String))
            For Each kvp In parser.Attributes
                For Each kvp2 In kvp.Value
                    ' Array values are joined into one string, so an array of 1, 2, 3 shows as "{
                    ' 1, 2, 3 }". An empty array skips the loop and leaves just "{ ".
                    If TypeOf kvp2.Value Is Array Then
                        Dim value = "{ "
                        For i = 0 To TryCast(kvp2.Value, Array).Length - 1
                            If i = TryCast(kvp2.Value, Array).Length - 1 Then
                                value &= TryCast(kvp2.Value, Array).GetValue(i).ToString & " }"
                            Else
                                value &= TryCast(kvp2.Value, Array).GetValue(i).ToString & ", "
                            End If
                        Next
                        attributePairs.Add(New Tuple(Of String, String, String)(kvp.Key, kvp2.Key, value))
                    Else
                        attributePairs.Add(New Tuple(Of String, String, String)(kvp.Key, kvp2.Key, kvp2.Value.ToString()))
                    End If
                Next
            Next
            Me.FillDSetKeyValuePairs(attributePairs)
            ' Column 2 is the Value column defined in FillDSetKeyValuePairs, widened to fit its
            ' longest text.
            Me.DataGridView1.AutoResizeColumn(2)
        Else
            ' Cancelling clears only the path box; FileName and the other boxes keep values from
            ' any earlier load.
            Me.TBBrowse.Text = ""
        End If
        End Using
    End Sub

    Private Sub BtnCancel_Click(sender As System.Object, e As System.EventArgs) Handles BtnCancel.Click
        Me.Close()
        Return
    End Sub

    ''' <summary>
    ''' Like Cancel, this only closes the form, and FileName keeps the last chosen path.
    ''' </summary>
    Private Sub BtnOK_Click(sender As System.Object, e As System.EventArgs) Handles BtnOK.Click
        Me.Close()
        Return
    End Sub

    ''' <summary>
    ''' Unchecking the previous button also raises its CheckedChanged event, so each handler acts
    ''' only when its own button becomes checked. That leaves exactly one box editable.
    ''' </summary>
    Private Sub RBWKT_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RBWKT.CheckedChanged
        If RBWKT.Checked = True Then
            Me.TBWKT.ReadOnly = False
            Me.TBPRJ.ReadOnly = True
            Me.TBEPSG.ReadOnly = True
        End If
    End Sub

    Private Sub RBPRJ_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RBPRJ.CheckedChanged
        If RBPRJ.Checked = True Then
            Me.TBWKT.ReadOnly = True
            Me.TBPRJ.ReadOnly = False
            Me.TBEPSG.ReadOnly = True
        End If
    End Sub

    Private Sub RBEPSG_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles RBEPSG.CheckedChanged
        If RBEPSG.Checked = True Then
            Me.TBWKT.ReadOnly = True
            Me.TBPRJ.ReadOnly = True
            Me.TBEPSG.ReadOnly = False
        End If
    End Sub

    ''' <summary>
    ''' Each Fill method overwrites its box instead of appending.
    ''' </summary>
    Public Sub FillDataValue(Value As String)
        Me.TBData.Text = Value
    End Sub

    Public Sub FillFatalErrorValue(Value As String)
        Me.TBFatalError.Text = Value
    End Sub

    Public Sub FillNoDataValue(Value As String)
        TBNoData.Text = Value
    End Sub

    Public Sub FillOffsetValue(Value As String)
        TBOffset.Text = Value
    End Sub

    Public Sub FillScaleFactorValue(Value As String)
        TBScaleFactor.Text = Value
    End Sub

    Public Sub FillWKTValue(Value As String)
        TBWKT.Text = Value
    End Sub

    Public Sub FillPRJValue(Value As String)
        TBPRJ.Text = Value
    End Sub

    Public Sub FillEPSGValue(Value As String)
        TBEPSG.Text = Value
    End Sub

    ''' <summary>
    ''' The list is cleared first so that loading a second file does not mix in profiles from the
    ''' first; AddProfile appends without clearing.
    ''' </summary>
    Public Sub FillProfiles(Profiles As List(Of String))
        Me.LVProfiles.Items.Clear()
        For Each profile1 In Profiles
            Me.LVProfiles.Items.Add(New ListViewItem(profile1))
        Next
    End Sub

    Public Sub AddProfile(Profile As String)
        Me.LVProfiles.Items.Add(New ListViewItem(Profile))
    End Sub

    ''' <summary>
    ''' A new table is built on every call and replaces the grid's data source, with Item1 to Item3
    ''' mapped to the three columns in order.
    ''' </summary>
    Public Sub FillDSetKeyValuePairs(Pairs As List(Of Tuple(Of String, String, String)))
        Dim dt = New DataTable()
        dt.Columns.Add("Data Set")
        dt.Columns.Add("Key")
        dt.Columns.Add("Value")
        For Each kvp In Pairs
            dt.Rows.Add(kvp.Item1, kvp.Item2, kvp.Item3)
        Next
        Me.DataGridView1.DataSource = dt
    End Sub

    ''' <summary>
    ''' The box receives the path of the chosen .prj file, not its contents.
    ''' </summary>
    Private Sub BtnBrowsePRJ_Click(sender As System.Object, e As System.EventArgs) Handles BtnBrowsePRJ.Click
        Using file = New OpenFileDialog()
        file.Filter = "Projection files (*.prj)|*.prj|All files (*.*)|*.*"
        file.FilterIndex = 1
        file.RestoreDirectory = True
        If (file.ShowDialog() = DialogResult.OK) Then
            TBPRJ.Text = file.FileName
            Return
        End If
        End Using
        ' This line is reached only when the dialog is not confirmed, and it clears any previously
        ' chosen path.
        TBPRJ.Text = ""
    End Sub
End Class
