Imports System.Windows.Forms

Namespace EditLayers
''' <summary>
''' Breakline editor that adds property editing and mesh enforcement actions, and flags the mesh as
''' changed after edits.
''' </summary>
Public Class BreaklineEditor
    Inherits PolylineFeatureEditor

    ''' <summary>
    ''' The same layer object handed to the base constructor, kept with its breakline type so the
    ''' menus and actions can reach its Geometry, its selection and its naming prompt.
    ''' </summary>
    Private _blineLayer As RASBreakLines

    Public Sub New(ByVal blineLayer As RASBreakLines)
        MyBase.New(blineLayer)
        Me._blineLayer = blineLayer
    End Sub

    ''' <summary>
    ''' Inserts at fixed positions 4 and 5, so the menu must already hold at least four items after
    ''' the base call, or Insert throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Overrides Sub OnTreeviewLayerRightClicked(ByVal cms As ContextMenuStrip)
        MyBase.OnTreeviewLayerRightClicked(cms)

        ' From the layer tree there is no clicked feature, so the dialog opens at fid 0.
        Dim editBLMenuItem As ToolStripMenuItem = New ToolStripMenuItem("Edit Breakline Properties", My.Resources.Edit_table_16, Sub(ob, ev) Me.EditBL(0))
        cms.Items.Insert(4, editBLMenuItem)

        ' The enforce item's check further down reads this Enabled flag, so an empty layer
        ' disables both items.
        If _blineLayer.FeatureCount() = 0 Then
            editBLMenuItem.Enabled = False
        End If


        Dim editBreaklineMenuItem As ToolStripMenuItem = New ToolStripMenuItem("Enforce All Breaklines", My.Resources.MeshBreakline_16, Sub(ob, ev)
                                                                                                                                            ' Passes Nothing in place of the FID list that the
                                                                                                                                            ' per-feature actions pass.
                                                                                                                                            PointGenerator.RegenerateMeshPoints(_blineLayer.Geometry, Nothing, New Integer() {}, Nothing, New Integer() {})
                                                                                                                                        End Sub)

        cms.Items.Insert(5, editBreaklineMenuItem)
        ' Starts disabled and is enabled only when both conditions hold; for example, three
        ' breaklines with no mesh perimeter leave it disabled.
        editBreaklineMenuItem.Enabled = False
        ' Enforcing requires at least one breakline and at least one mesh perimeter.
        If editBLMenuItem.Enabled = True Then
            If _blineLayer.Geometry.MeshPerimeters.FeatureCount() > 0 Then
                editBreaklineMenuItem.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Places properties, enforce, an optional rename and a separator in one consecutive run after
    ''' this layer's header item, raising index before each insert so they keep that order.
    ''' </summary>
    Public Overrides Sub OnFeatureRightClicked(ByVal fid As Integer, ByVal hitPt As PointM, ByVal cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        ' Locates this layer's header item by its "TypeName:" text. If it is not found, index
        ' stays 0 and the new items start at position 1.
        Dim text As String = _blineLayer.SimpleFeatureTypeName & ":"
        Dim index As Integer = 0
        For i = 0 To cms.Items.Count - 1
            Dim item = cms.Items(i)
            If item.Text.Contains(text) Then
                index = i
                Exit For
            End If
        Next
        ' Example: header at 2 gives properties at 3, enforce at 4, rename at 5 and the separator
        ' at 6; without rename the separator lands at 5.
        index += 1

        ' Read once when the menu is built, so the enforce label's count and the rename condition
        ' reflect the selection at the moment of the right-click.
        Dim selFIDs As SelectedFeatureCollection = _blineLayer.SelectedFeatures

        Dim editBLMenuItem As ToolStripMenuItem = New ToolStripMenuItem("  Edit Breakline Properties", My.Resources.Edit_table_16, Sub(ob, ev) Me.EditBL(fid))
        cms.Items.Insert(index, editBLMenuItem)

        Dim str As String = ""
        ' With three selected, the label is "  Enforce Breaklines " followed by the count passed
        ' through InParentheses; zero or one gives the singular label.
        If selFIDs.Count > 1 Then
            str = "  Enforce Breaklines " & selFIDs.Count.ToString().InParentheses()
        Else
            str = "  Enforce Breakline"
        End If

        Dim editBreaklineMenuItem As ToolStripMenuItem = New ToolStripMenuItem(str, My.Resources.MeshBreakline_16, _
                                            Sub(ob2, ev2)
                                                ' Uses the selection collection captured when the
                                                ' menu was built, not the clicked fid alone.
                                                PointGenerator.RegenerateMeshPoints(Me._blineLayer.Geometry, selFIDs.FIDs.ToList(), New Integer() {}, Nothing, New Integer() {})
                                            End Sub)
        index += 1
        cms.Items.Insert(index, editBreaklineMenuItem)
        editBreaklineMenuItem.Enabled = False
        ' Unlike the layer-tree menu, only mesh perimeters are checked here, because a feature was
        ' clicked.
        If _blineLayer.Geometry.MeshPerimeters.FeatureCount() > 0 Then
            editBreaklineMenuItem.Enabled = True
        End If

        If selFIDs.Count = 1 Then
            ' Renaming is offered only for a single selection and acts on the clicked fid.
            Dim renameMenuItem As ToolStripMenuItem = New ToolStripMenuItem("  Rename Breakline", My.Resources.Rename_16, Sub(ob, ev) Me._blineLayer.PromptSetFeatureName(fid, ""))
            index += 1
            cms.Items.Insert(index, renameMenuItem)
        End If

        index += 1
        Dim sep As ToolStripSeparator = New ToolStripSeparator()
        cms.Items.Insert(index, sep)
    End Sub

    ''' <summary>
    ''' Opens a modal property table for this editor at the given fid, with these five entries in
    ''' this order; ShowDialog blocks until the table closes.
    ''' </summary>
    Private Sub EditBL(ByVal fid As Integer)
        Dim items As Generic.List(Of String) = New Generic.List(Of String)
        items.Add("Name")
        items.Add("Near Spacing")
        items.Add("Near Repeats")
        items.Add("Far Spacing")
        items.Add("Enforce 1 Cell Protection Radius")
        Dim editor = New PolylineEditorTable(Me, fid, items)
        editor.ShowDialog()
    End Sub

    Protected Overrides Sub OnFeatureClosed(ByVal fid As Integer)
        MyBase.OnFeatureClosed(fid)

        ' Any closed breakline marks the 2D flow area's mesh inputs as changed.
        Me.InvalidatePartialMesh(Nothing)
    End Sub

    ''' <summary>
    ''' Closing goes ahead only if the base allows it. A breakline still holding its default name
    ''' must then be named through the prompt, and the prompt's result decides whether closing
    ''' continues; OnFeatureClosed then invalidates the mesh.
    ''' </summary>
    Protected Overrides Function OnFeatureClosing(ByVal fid As Integer) As Boolean
        If MyBase.OnFeatureClosing(fid) = False Then
            Return False
        End If

        If _blineLayer.GetIsDefaultName(fid) Then
            Return _blineLayer.PromptSetFeatureName(fid, "")
        End If

        Return True
    End Function

    ''' <summary>
    ''' Appends the properties action, enforce-all action and mesh recompute action after the base
    ''' actions, in that order.
    ''' </summary>
    Public Overrides Function GetCustomActions() As List(Of FeatureEditor.CustomEditAction)
        Dim output = MyBase.GetCustomActions()
        output.Add(Me.GetBreaklineEditorAction())
        output.Add(Me.GetEnforceALLBreaklinesAction())
        output.Add(MeshEditor.GetRecomputeEditAction(_blineLayer.Geometry))
        Return output
    End Function

    Public Function GetBreaklineEditorAction() As FeatureEditor.CustomEditAction
        Return New FeatureEditor.CustomEditAction(My.Resources.Edit_table_16, "Edit Breakline Properties", Sub()
                                                                                                                 Dim fid As Integer = 0
                                                                                                                 ' When several features are selected, only the first
                                                                                                                 ' FID the collection yields is opened.
                                                                                                                 If (Me._blineLayer.SelectedFeatures.Count > 0) Then
                                                                                                                     ' With no selection, the dialog opens at fid 0.
                                                                                                                     fid = Me._blineLayer.SelectedFeatures.FIDs.FirstOrDefault()
                                                                                                                 End If
                                                                                                                 Me.EditBL(fid)
                                                                                                             End Sub)
    End Function

    ''' <summary>
    ''' Reads SelectedFeatures inside the lambda, so it enforces the selection at the time the
    ''' action runs, unlike the context-menu item that captures it when built.
    ''' </summary>
    Public Function GetEnforceBreaklineAction() As FeatureEditor.CustomEditAction
        Return New FeatureEditor.CustomEditAction(My.Resources.MeshBreakline_16, "Enforce Selected Breaklines", Sub()
                                                                                   PointGenerator.RegenerateMeshPoints(_blineLayer.Geometry, _blineLayer.SelectedFeatures.FIDs().ToList(), New Integer() {}, Nothing, New Integer() {})
                                                                               End Sub)
    End Function

    ''' <summary>
    ''' Makes the same call as the layer-tree menu's enforce-all item, with Nothing in place of a
    ''' FID list.
    ''' </summary>
    Public Function GetEnforceALLBreaklinesAction() As FeatureEditor.CustomEditAction
        Return New FeatureEditor.CustomEditAction(My.Resources.MeshBreakline_16, "Enforce All Breaklines", Sub()
                                                                                   PointGenerator.RegenerateMeshPoints(_blineLayer.Geometry, Nothing, New Integer() {}, Nothing, New Integer() {})
                                                                               End Sub)
    End Function


    ''' <summary>
    ''' "Enforce" regenerates the computation points, which are saved with the breaklines.
    ''' </summary>
    Protected Overrides Sub OnFeatureEditorSaving()
        ' The base save runs first, then the regenerated points for the same geometry are saved.
        MyBase.OnFeatureEditorSaving()
        PointGenerator.SaveRegeneratedPoints(_blineLayer.Geometry)
    End Sub

    ''' <summary>
    ''' The argument is not read; every call tells the layer's 2D flow area that its mesh inputs
    ''' changed.
    ''' </summary>
    Private Sub InvalidatePartialMesh(Optional ByVal ev As FeatureChangedEventArgs = Nothing)
        _blineLayer.Geometry.D2FlowArea.NotifyMeshInputsChanged()
    End Sub
End Class
End Namespace
