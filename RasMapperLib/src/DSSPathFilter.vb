' Shows a dialog that lists the records of a DSS catalog in a grid. The user narrows them by
' choosing values for the six path parts and gathers chosen record paths into a list box, which is
' returned as SelectedPaths when Done is clicked. The catalog is either passed to the constructor
' or read from the file picked in CBBrowse, and is held unfiltered in _paths. Each part box change
' rebuilds the grid and all six part lists from a filtered copy of _paths. It then restores the
' six choices with the change handlers detached, so the rebuild does not re-enter itself.
Imports Hec.Dss

Public Class DSSPathFilter

    ''' <summary>
    ''' Full, unfiltered catalog of the current file. Every filter pass starts from it, so blanking
    ''' a part box widens the rows again instead of filtering the previous result.
    ''' </summary>
    Private _paths As DssPathCollection
    ''' <summary>
    ''' When set, Load switches the dialog to one-row mode, and BtnSelectRows replaces the listed
    ''' path instead of appending to the list.
    ''' </summary>
    Private _singleRecordOnly As Boolean
    ''' <summary>
    ''' Set only by BtnDone_Click, so it stays Nothing if the dialog is closed any other way.
    ''' </summary>
    Public SelectedPaths As DssPathCollection
    Public ReadOnly Property FileNames As List(Of String)
        Get
            ' Returns a new list copied from the combo's items, so changing it does not touch the
            ' combo.
            Return New List(Of String)(CBBrowse.Items.Cast(Of String)())
        End Get
    End Property
    Public ReadOnly Property SelectedFilename As String
        Get
            If CBBrowse.SelectedIndex = -1 Then
                Return ""
            End If
            Return CStr(CBBrowse.SelectedItem)
        End Get
    End Property
    Public ReadOnly Property SelectedFileIndex As Integer
        Get
            Return CBBrowse.SelectedIndex
        End Get
    End Property

    ''' <summary>
    ''' Delegates with selectIndex left at 0, so the single file is selected and its catalog is read
    ''' at once.
    ''' </summary>
    Public Sub New(filename As String, Optional singleRecordOnly As Boolean = False)
        Me.New(New List(Of String) From {filename}, singleRecordOnly:=singleRecordOnly)
    End Sub

    Public Sub New(fileNames As List(Of String), Optional selectIndex As Integer = 0, Optional singleRecordOnly As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()

        _singleRecordOnly = singleRecordOnly

        ' Add any initialization after the InitializeComponent() call.
        For i As Integer = 0 To fileNames.Count - 1
            CBBrowse.Items.Add(fileNames(i))
        Next

        ' Setting the index raises CBBrowse_SelectedIndexChanged, which reads that file's catalog
        ' into _paths before Load needs it to build the grid. An index outside the filled item
        ' range throws.
        CBBrowse.SelectedIndex = selectIndex

    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Uses a catalog already in memory; CBBrowse starts with no items, so no file is read until
    ''' the user browses to one.
    ''' </summary>
    Public Sub New(Paths As DssPathCollection, Optional singleRecordOnly As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()

        _paths = Paths
        _singleRecordOnly = singleRecordOnly
    End Sub
    Private Sub DGVPaths_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DGVPaths.CellContentClick

    End Sub
    Private Sub DSSPathFilter_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        InitializeDoubleBuffering()
        ' The select buttons and BtnDone cast this data source back to List(Of String), so it must
        ' stay a string list.
        LBSelectedPaths.DataSource = New List(Of String)

        Dim dt As New DataTable

        ' In single-record mode only one grid row can be selected and Select All is hidden, so
        ' Select Row leaves at most one path in the list.
        If _singleRecordOnly Then
            BtnSelectRows.Text = "Select Row"
            BtnClear.Text = "Clear Selection"
            DGVPaths.MultiSelect = False
            BtnSelectAll.Visible = False
        End If

        ' Column 0 keeps the DssPath object itself; it is hidden below and read back by the select
        ' buttons. Number is a 1-based position, e.g. the third path listed gets 3.
        dt.Columns.Add("FullPath", GetType(DssPath))
        dt.Columns.Add("Number", GetType(Integer))
        dt.Columns.Add("A Part", GetType(String))
        dt.Columns.Add("B Part", GetType(String))
        dt.Columns.Add("C Part", GetType(String))
        dt.Columns.Add("D Part", GetType(String))
        dt.Columns.Add("E Part", GetType(String))
        dt.Columns.Add("F Part", GetType(String))

        Dim n As Integer = 1
        For Each path In _paths
            dt.Rows.Add(path, n, path.Apart, path.Bpart, path.Cpart, path.Dpart, path.Epart, path.Fpart)
            n += 1
        Next
        DGVPaths.DataSource = dt
        DGVPaths.Columns(0).Visible = False

        Dim APartList As List(Of String) = _paths.GetUniqueAParts()
        Dim BPartList As List(Of String) = _paths.GetUniqueBParts()
        Dim CPartList As List(Of String) = _paths.GetUniqueCParts()
        Dim DPartList As List(Of String) = _paths.GetUniqueDParts()
        Dim EPartList As List(Of String) = _paths.GetUniqueEParts()
        Dim FPartList As List(Of String) = _paths.GetUniqueFParts()

        ' Each part box gets a blank first item ahead of the values found in the catalog, so the
        ' user can go back to a blank choice.
        APartCBox.Items.Add("")
        BPartCBox.Items.Add("")
        CPartCBox.Items.Add("")
        DPartCBox.Items.Add("")
        EPartCBox.Items.Add("")
        FPartCBox.Items.Add("")

        For Each v In APartList
            APartCBox.Items.Add(v)
        Next
        For Each v In BPartList
            BPartCBox.Items.Add(v)
        Next
        For Each v In CPartList
            CPartCBox.Items.Add(v)
        Next
        For Each v In DPartList
            DPartCBox.Items.Add(v)
        Next
        For Each v In EPartList
            EPartCBox.Items.Add(v)
        Next
        For Each v In FPartList
            FPartCBox.Items.Add(v)
        Next
    End Sub
    Private Sub InitializeDoubleBuffering()

        ' DoubleBuffered is not public on DataGridView, so it is set through reflection; this is
        ' skipped in a remote desktop session.
        If Not SystemInformation.TerminalServerSession Then 'Set Double Buffering on Datagrid through reflection (private property) to true
            Dim dgvType As Type = DGVPaths.[GetType]()
            Dim pi As System.Reflection.PropertyInfo = dgvType.GetProperty("DoubleBuffered", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic)
            pi.SetValue(DGVPaths, True, Nothing)
        End If
    End Sub
    ''' <summary>
    ''' Filters _paths by the six part box texts and rebuilds the grid and part lists from the
    ''' result. Each part box handler and CBBrowse_SelectedIndexChanged call it.
    ''' </summary>
    Private Sub SelectedIndexChanged()
        Dim a As String = ""
        Dim b As String = ""
        Dim c As String = ""
        Dim d As String = ""
        Dim e As String = ""
        Dim f As String = ""

        a = APartCBox.Text
        b = BPartCBox.Text
        c = CPartCBox.Text
        d = DPartCBox.Text
        e = EPartCBox.Text
        f = FPartCBox.Text

        ' For example, choosing a C part narrows the rows, and the lists refilled below then offer
        ' only the parts found among those remaining rows.
        Dim newPaths As New DssPathCollection(CBBrowse.Text, _paths.FilterByPart(a, b, c, d, e, f))

        Dim dt = New DataTable

        dt.Columns.Add("FullPath", GetType(DssPath))
        dt.Columns.Add("Number", GetType(Integer))
        dt.Columns.Add("A Part", GetType(String))
        dt.Columns.Add("B Part", GetType(String))
        dt.Columns.Add("C Part", GetType(String))
        dt.Columns.Add("D Part", GetType(String))
        dt.Columns.Add("E Part", GetType(String))
        dt.Columns.Add("F Part", GetType(String))

        Dim n As Integer = 1
        For Each path In newPaths
            dt.Rows.Add(path, n, path.Apart, path.Bpart, path.Cpart, path.Dpart, path.Epart, path.Fpart)
            n += 1
        Next
        ' The hidden state of column 0 has to be applied again after the grid is rebound to the
        ' new table.
        DGVPaths.DataSource = Nothing
        DGVPaths.DataSource = dt
        DGVPaths.Columns(0).Visible = False

        Dim APartList As List(Of String) = newPaths.GetUniqueAParts()
        Dim BPartList As List(Of String) = newPaths.GetUniqueBParts()
        Dim CPartList As List(Of String) = newPaths.GetUniqueCParts()
        Dim DPartList As List(Of String) = newPaths.GetUniqueDParts()
        Dim EPartList As List(Of String) = newPaths.GetUniqueEParts()
        Dim FPartList As List(Of String) = newPaths.GetUniqueFParts()

        ' The six choices were read into a to f beforehand because the boxes are emptied and
        ' refilled here; they are put back at the end.
        APartCBox.Items.Clear()
        BPartCBox.Items.Clear()
        CPartCBox.Items.Clear()
        DPartCBox.Items.Clear()
        EPartCBox.Items.Clear()
        FPartCBox.Items.Clear()

        APartCBox.Items.Add("")
        BPartCBox.Items.Add("")
        CPartCBox.Items.Add("")
        DPartCBox.Items.Add("")
        EPartCBox.Items.Add("")
        FPartCBox.Items.Add("")

        For Each v In APartList
            APartCBox.Items.Add(v)
        Next
        For Each v In BPartList
            BPartCBox.Items.Add(v)
        Next
        For Each v In CPartList
            CPartCBox.Items.Add(v)
        Next
        For Each v In DPartList
            DPartCBox.Items.Add(v)
        Next
        For Each v In EPartList
            EPartCBox.Items.Add(v)
        Next
        For Each v In FPartList
            FPartCBox.Items.Add(v)
        Next
        ' Restores the user's choices with events off; setting SelectedIndex would otherwise raise
        ' SelectedIndexChanged and run this method again.
        Dim selectionA As String() = {a, b, c, d, e, f}
        ChangeSelectedItemsWithoutEvent(selectionA)

    End Sub
    Private Sub APartCBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles APartCBox.SelectedIndexChanged
        SelectedIndexChanged()
    End Sub
    Private Sub BPartCBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles BPartCBox.SelectedIndexChanged
        SelectedIndexChanged()
    End Sub
    Private Sub CPartCBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CPartCBox.SelectedIndexChanged
        SelectedIndexChanged()
    End Sub
    Private Sub DPartCBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles DPartCBox.SelectedIndexChanged
        SelectedIndexChanged()
    End Sub
    Private Sub EPartCBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles EPartCBox.SelectedIndexChanged
        SelectedIndexChanged()
    End Sub
    Private Sub FPartCBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles FPartCBox.SelectedIndexChanged
        SelectedIndexChanged()
    End Sub
    ''' <summary>
    ''' Sets the six part boxes to the given texts in A to F order with their change handlers
    ''' detached, then reattaches them; items must hold at least six entries.
    ''' </summary>
    Private Sub ChangeSelectedItemsWithoutEvent(items As String())
        RemoveHandler APartCBox.SelectedIndexChanged, AddressOf APartCBox_SelectedIndexChanged
        RemoveHandler BPartCBox.SelectedIndexChanged, AddressOf BPartCBox_SelectedIndexChanged
        RemoveHandler CPartCBox.SelectedIndexChanged, AddressOf CPartCBox_SelectedIndexChanged
        RemoveHandler DPartCBox.SelectedIndexChanged, AddressOf DPartCBox_SelectedIndexChanged
        RemoveHandler EPartCBox.SelectedIndexChanged, AddressOf EPartCBox_SelectedIndexChanged
        RemoveHandler FPartCBox.SelectedIndexChanged, AddressOf FPartCBox_SelectedIndexChanged
        APartCBox.Text = items(0)
        BPartCBox.Text = items(1)
        CPartCBox.Text = items(2)
        DPartCBox.Text = items(3)
        EPartCBox.Text = items(4)
        FPartCBox.Text = items(5)

        ' Each text is matched to its position in the rebuilt list. For example, a blank text
        ' matches the blank item at index 0, and a text not in the list gives -1.
        APartCBox.SelectedIndex = APartCBox.Items.IndexOf(APartCBox.Text)
        BPartCBox.SelectedIndex = BPartCBox.Items.IndexOf(BPartCBox.Text)
        CPartCBox.SelectedIndex = CPartCBox.Items.IndexOf(CPartCBox.Text)
        DPartCBox.SelectedIndex = DPartCBox.Items.IndexOf(DPartCBox.Text)
        EPartCBox.SelectedIndex = EPartCBox.Items.IndexOf(EPartCBox.Text)
        FPartCBox.SelectedIndex = FPartCBox.Items.IndexOf(FPartCBox.Text)

        If APartCBox.SelectedIndex >= 0 Then APartCBox.SelectedItem = APartCBox.Items(APartCBox.SelectedIndex)
        If BPartCBox.SelectedIndex >= 0 Then BPartCBox.SelectedItem = BPartCBox.Items(BPartCBox.SelectedIndex)
        If CPartCBox.SelectedIndex >= 0 Then CPartCBox.SelectedItem = CPartCBox.Items(CPartCBox.SelectedIndex)
        If DPartCBox.SelectedIndex >= 0 Then DPartCBox.SelectedItem = DPartCBox.Items(DPartCBox.SelectedIndex)
        If EPartCBox.SelectedIndex >= 0 Then EPartCBox.SelectedItem = EPartCBox.Items(EPartCBox.SelectedIndex)
        If FPartCBox.SelectedIndex >= 0 Then FPartCBox.SelectedItem = FPartCBox.Items(FPartCBox.SelectedIndex)

        ' The handlers must be reattached here, or later part box changes would stop filtering.
        AddHandler APartCBox.SelectedIndexChanged, AddressOf APartCBox_SelectedIndexChanged
        AddHandler BPartCBox.SelectedIndexChanged, AddressOf BPartCBox_SelectedIndexChanged
        AddHandler CPartCBox.SelectedIndexChanged, AddressOf CPartCBox_SelectedIndexChanged
        AddHandler DPartCBox.SelectedIndexChanged, AddressOf DPartCBox_SelectedIndexChanged
        AddHandler EPartCBox.SelectedIndexChanged, AddressOf EPartCBox_SelectedIndexChanged
        AddHandler FPartCBox.SelectedIndexChanged, AddressOf FPartCBox_SelectedIndexChanged
    End Sub
    ''' <summary>
    ''' Copies the FullPath of each selected grid row into the string list, skipping duplicates. In
    ''' single-record mode the list is emptied first, so the new row replaces the old one.
    ''' </summary>
    Private Sub BtnSelectRows_Click(sender As Object, e As EventArgs) Handles BtnSelectRows.Click
        If DGVPaths.SelectedRows.Count > 0 Then
            Dim selection As List(Of String)
            Try
                selection = CType(LBSelectedPaths.DataSource, List(Of String))
            Catch
                Throw New Exception("LBSelectedPaths should have a string list data source")
            End Try

            ' The list is unbound and bound again because changing a List(Of String) in place does
            ' not refresh a ListBox bound to it.
            LBSelectedPaths.DataSource = Nothing
            If _singleRecordOnly Then selection.Clear()
            For Each row As DataGridViewRow In DGVPaths.SelectedRows

                ' Reads the DssPath from hidden column 0, not from the visible part columns.
                Dim str As String = CType(row.Cells(0).Value, DssPath).FullPath

                If Not selection.Contains(str) Then
                    selection.Add(str)
                End If
            Next
            LBSelectedPaths.DataSource = selection
        End If

    End Sub
    Private Sub LBSelectedPaths_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LBSelectedPaths.SelectedIndexChanged

    End Sub
    ''' <summary>
    ''' Binds a fresh empty list rather than Nothing, because the select buttons and BtnDone expect
    ''' a string list.
    ''' </summary>
    Private Sub BtnClear_Click(sender As Object, e As EventArgs) Handles BtnClear.Click
        LBSelectedPaths.DataSource = Nothing
        LBSelectedPaths.DataSource = New List(Of String)
    End Sub
    ''' <summary>
    ''' Adds every row now in the grid, meaning only the rows left by the current part filter, and
    ''' skips paths already listed.
    ''' </summary>
    Private Sub BtnSelectAll_Click(sender As Object, e As EventArgs) Handles BtnSelectAll.Click
        Dim selection As List(Of String)
        Try
            selection = CType(LBSelectedPaths.DataSource, List(Of String))
        Catch
            Throw New Exception("LBSelectedPaths should have a string list data source")
        End Try

        LBSelectedPaths.DataSource = Nothing

        For Each row As DataGridViewRow In DGVPaths.Rows
            Dim str As String = CType(row.Cells(0).Value, DssPath).FullPath

            If Not selection.Contains(str) Then
                selection.Add(str)
            End If
        Next
        LBSelectedPaths.DataSource = selection
    End Sub
    ''' <summary>
    ''' Turns each listed full path back into a DssPath and stores them in SelectedPaths, named by
    ''' the current file text, before closing.
    ''' </summary>
    Private Sub BtnDone_Click(sender As Object, e As EventArgs) Handles BtnDone.Click
        Dim selectedStrings As List(Of String) = CType(LBSelectedPaths.DataSource, List(Of String))
        Dim selectedPathsFromString As List(Of DssPath) = selectedStrings.Select(Function(x) New DssPath(x)).ToList
        SelectedPaths = New DssPathCollection(CBBrowse.Text, selectedPathsFromString)

        Me.Close()
    End Sub
    Private Sub BtnBrowse_Click(sender As Object, e As EventArgs) Handles BtnBrowse.Click
        Dim fd As OpenFileDialog = New OpenFileDialog()
        fd.Filter = "DSS files (*.dss)|*.dss|All files (*.*)|*.*"
        fd.FilterIndex = 1
        fd.RestoreDirectory = True
        If (fd.ShowDialog() = DialogResult.OK) Then
            ' Selecting the new item raises CBBrowse_SelectedIndexChanged, which reads the file's
            ' catalog.
            CBBrowse.Items.Add(fd.FileName)
            CBBrowse.SelectedIndex = CBBrowse.Items.Count - 1
        End If

    End Sub
    ''' <summary>
    ''' Reads the chosen file's catalog into _paths; the reader is disposed as soon as the catalog
    ''' is read.
    ''' </summary>
    Private Sub CBBrowse_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CBBrowse.SelectedIndexChanged
        Dim fname As String = CStr(CBBrowse.Items(CBBrowse.SelectedIndex))
        CBBrowse.Text = fname
        Using reader As New DssReader(fname, DssReader.MethodID.MESS_METHOD_GENERAL_ID, DssReader.LevelID.MESS_LEVEL_GENERAL)
            _paths = reader.GetCatalog(False)
        End Using
        ' Nothing here means Load has not run yet, as when a constructor sets the index; Load will
        ' then build the grid from the new _paths itself.
        If LBSelectedPaths.DataSource Is Nothing Then
            LBSelectedPaths.Items.Clear()
        Else
            LBSelectedPaths.DataSource = Nothing
            LBSelectedPaths.DataSource = New List(Of String)
            ChangeSelectedItemsWithoutEvent(New String() {"", "", "", "", "", ""})
            SelectedIndexChanged()
        End If
    End Sub
End Class
