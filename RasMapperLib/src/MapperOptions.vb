''' <summary>
''' The options window: a list of categories on the left, the page of the chosen category on the
''' right (the MapperOption* user controls), and OK / Apply / Cancel. Pages keep their edits until
''' Apply, which calls each opened page's Apply and redraws the map. Pages with an IsDirty flag
''' report changes through RaiseDirtyChangedEvent, which stars the title until Apply.
''' </summary>
Public Class MapperOptions
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The list item index is cast straight to this enum, so titles are listed in GetValues (value)
    ''' order. A new value needs an entry in CategoryTitles, or the constructor throws, and a Case
    ''' in GetPage.
    ''' </summary>
    Public Enum OptionCategory
        ProjectGeneral
        General
        Editor
        RASLayers
        RenderMode
        MapSurfaceFill
        MeshTolerances
    End Enum

    Private Shared ReadOnly CategoryTitles As New Dictionary(Of OptionCategory, String) From {
        {OptionCategory.ProjectGeneral, "Project Settings (Projection)"},
        {OptionCategory.General, "General"},
        {OptionCategory.Editor, "Editing"},
        {OptionCategory.RASLayers, "RAS Layers"},
        {OptionCategory.RenderMode, "Water Surface Rendering"},
        {OptionCategory.MapSurfaceFill, "Map Surface Fill"},
        {OptionCategory.MeshTolerances, "Mesh Tolerances"}}

    Private Const sTitle As String = "RAS Mapper Options"

    Private WithEvents lbCategories As ListBox
    Private pnlPage As Panel
    Private WithEvents btnOK As Button
    Private WithEvents btnApply As Button
    Private WithEvents btnCancel As Button
    ''' <summary>
    ''' Pages are created only when their category is first shown, so only those pages are applied
    ''' or checked for IsDirty.
    ''' </summary>
    Private _pages As New Dictionary(Of OptionCategory, UserControl)
    Private _dirty As Boolean = False

    Public Sub New(owner As Form, category As OptionCategory)
        InitializeComponent()
        If owner IsNot Nothing Then
            Me.Owner = owner
            StartPosition = FormStartPosition.CenterParent
        End If
        For Each c As OptionCategory In [Enum].GetValues(GetType(OptionCategory))
            lbCategories.Items.Add(CategoryTitles(c))
        Next
        ' Setting the index raises SelectedIndexChanged, which creates and shows the requested
        ' page.
        lbCategories.SelectedIndex = CInt(category)
        ' Registers this as the open options window; FormClosed clears the registration.
        SharedData.RASMapperOptions = Me
    End Sub

    ''' <summary>The page of a category, created on first use.</summary>
    Private Function GetPage(category As OptionCategory) As UserControl
        Dim page As UserControl = Nothing
        ' A cached page is reused, so edits survive switching between categories.
        If _pages.TryGetValue(category, page) Then Return page
        Select Case category
            Case OptionCategory.ProjectGeneral : page = New MapperOptionProjection()
            Case OptionCategory.General : page = New MapperOptionGeneral()
            Case OptionCategory.Editor : page = New MapperOptionEditor()
            Case OptionCategory.RASLayers : page = New MapperOptionRASLayers()
            Case OptionCategory.RenderMode : page = New MapperOptionWSRenderMode()
            Case OptionCategory.MapSurfaceFill : page = New MapperOptionsMapSurfaceFill()
            Case OptionCategory.MeshTolerances : page = New MapperOptionsMeshTolerances()
        End Select
        page.Dock = DockStyle.Fill
        _pages(category) = page
        Return page
    End Function

    ''' <summary>
    ''' Called by a page when its unapplied-changes flag flips; parent is the control that holds
    ''' the page inside this window.
    ''' </summary>
    Public Shared Sub RaiseDirtyChangedEvent(sender As Object, parent As Control)
        ' A page not hosted inside a MapperOptions window is ignored.
        Dim frm = TryCast(parent?.FindForm(), MapperOptions)
        If frm Is Nothing Then Return
        ' All pages are rechecked rather than only the sender, so the star stays while any page
        ' still holds changes.
        frm.SetDirty(frm.AnyPageDirty())
    End Sub

    ''' <summary>The title carries a star while a page holds changes not yet applied.</summary>
    Private Sub SetDirty(dirty As Boolean)
        _dirty = dirty
        Text = sTitle & If(dirty, " *", "")
    End Sub

    Private Function AnyPageDirty() As Boolean
        For Each p In _pages.Values
            ' Found by reflection; a page without an IsDirty property counts as unchanged.
            Dim prop = p.GetType().GetProperty("IsDirty")
            If prop IsNot Nothing AndAlso CBool(prop.GetValue(p, Nothing)) Then Return True
        Next
        Return False
    End Function

    Private Sub InitializeComponent()
        lbCategories = New ListBox With {.Location = New System.Drawing.Point(12, 12), .Size = New Size(170, 420),
                                         .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left, .IntegralHeight = False}
        pnlPage = New Panel With {.Location = New System.Drawing.Point(190, 12), .Size = New Size(560, 420), .AutoScroll = True,
                                  .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        btnOK = New Button With {.Text = "OK", .Location = New System.Drawing.Point(513, 440), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        btnApply = New Button With {.Text = "Apply", .Location = New System.Drawing.Point(594, 440), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        btnCancel = New Button With {.Text = "Cancel", .Location = New System.Drawing.Point(675, 440), .Size = New Size(75, 23), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Right}
        Controls.AddRange({lbCategories, pnlPage, btnOK, btnApply, btnCancel})
        AcceptButton = btnOK
        CancelButton = btnCancel
        ClientSize = New Size(762, 475)
        MinimumSize = New Size(600, 400)
        ShowInTaskbar = False
        Text = sTitle
    End Sub

    Private Sub lbCategories_SelectedIndexChanged(sender As Object, e As EventArgs) Handles lbCategories.SelectedIndexChanged
        ' SelectedIndex is -1 when no category is selected.
        If lbCategories.SelectedIndex < 0 Then Return
        Dim page = GetPage(CType(lbCategories.SelectedIndex, OptionCategory))
        pnlPage.SuspendLayout()
        ' Only one page is on the panel at a time. Removed pages stay in _pages with their edits.
        pnlPage.Controls.Clear()
        pnlPage.Controls.Add(page)
        pnlPage.ResumeLayout()
    End Sub

    ''' <summary>Applies every page that was opened.</summary>
    Public Sub ApplyAll()
        For Each p In _pages.Values
            ' Apply is called late-bound through Object; a page without an Apply method throws at
            ' run time.
            Dim page As Object = p
            page.Apply()
        Next
        SetDirty(False)
        ' The map is redrawn once, after all pages have applied their changes.
        SharedData.RASMapperReplot()
    End Sub

    Private Sub btnApply_Click(sender As Object, e As EventArgs) Handles btnApply.Click
        ApplyAll()
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ApplyAll()
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Cancel applies nothing; edits since the last Apply are dropped with the window.
        DialogResult = DialogResult.Cancel
        Close()
    End Sub

    Private Sub MapperOptions_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The registration is cleared only if it still points here, so a newer window stays
        ' registered.
        If SharedData.RASMapperOptions Is Me Then SharedData.RASMapperOptions = Nothing
    End Sub

End Class
