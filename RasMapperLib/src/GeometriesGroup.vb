Imports System.Windows.Forms
Imports System.IO
''' <summary>
''' The master layer that populates TreeNodes when a project file is opened
''' </summary>
Public Class GeometriesGroup : Inherits BaseGroup

#Region " Layer and TreeNode Overrides"

    ''' <summary>
    ''' This name also serves as the tree text and the XML element name, so changing it renames
    ''' both.
    ''' </summary>
    Public Overrides ReadOnly Property NodeName() As String
        Get
            Return "Geometries"
        End Get
    End Property

    ''' <summary>
    ''' Returns the text to dispay in the tree node
    ''' </summary>
    Public Overrides ReadOnly Property NodeText() As String
        Get
            Return NodeName
        End Get
    End Property

    Public Overrides ReadOnly Property XMLNodeName() As String
        Get
            Return NodeName
        End Get
    End Property

    ''' <summary>
    ''' Dynamically loads context menu for the treeview.  When Overridden, allows 
    ''' class implementing the RASLayer to add additional options to the menu
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        ContextMenuStrip.Items.Add("Manage Geometry Associations...", Nothing, AddressOf ManageGeometryAssociations)
        ContextMenuStrip.Items.Add("Add New Geometry", Nothing, Sub(o, ev)

                                                                    ' Short IDs of every geometry in the group, nested
                                                                    ' ones included, are collected so NewGeometry gets
                                                                    ' the IDs already in use; the HashSet drops repeats.
                                                                    Dim geos = Me.FindAllGeometries

                                                                    Dim names As New HashSet(Of String)
                                                                    For Each G As RASGeometry In geos
                                                                        names.Add(G.GeometryShortID)
                                                                    Next

                                                                    SharedData.NewGeometry(names)

                                                                End Sub)


    End Sub

#End Region

    Public Sub ManageGeometryAssociations(sender As Object, e As EventArgs)
        ' With no terrains in the tree there is nothing to associate, so a notice form is shown
        ' instead of the association dialog.
        If SharedData.RasMapper.TerrainsGroup.Nodes.Count = 0 Then

            Dim f As New TerrainsGroupNoTerrainsAvailable
            f.Show()
            Return

        End If
        Dim manager As New ManageGeometryTerrains
        manager.ShowAssociations(Nothing)
    End Sub

    Public Sub AddNewGeometry(filename As String, title As String)

        ' Both values are trimmed before the empty check, so a filename or title of only spaces
        ' adds nothing.
        filename = Trim(filename)
        title = Trim(title)

        If String.IsNullOrEmpty(filename) = False AndAlso String.IsNullOrEmpty(title) = False Then
            ' The extension is appended here, so the filename is passed without it; e.g. "Geo1"
            ' becomes "Geo1.hdf".
            Dim hdfName = filename & ".hdf"

            Dim G As RASGeometry = New RASGeometry(hdfName)

            G.SetDisplayName(title)
            G.SetDefaultGeometryLayerDisplayProperties()

            ' Existing geometries are collapsed and unchecked first, so the new one is the only
            ' one expanded and checked.
            Me.CollapseAndUncheckChildren()
            Nodes.Add(G)
            G.Expand()
            G.Checked = True
            Me.Expand()
            Me.Checked = True

            ' RasMapper may be Nothing; then selection and redraw are skipped.
            If (SharedData.RasMapper IsNot Nothing) Then
                SharedData.RasMapper.tvw.SelectedNode = G
                SharedData.RasMapper.Refresh()
                SharedData.RasMapper.RedrawAllTreeNodes()
            End If
        End If
    End Sub

    Private Sub CollapseAndUncheckChildren(Optional UnCheckAll As Boolean = True)

        For Each N As TreeNode In Me.Nodes
            N.Collapse()
            If UnCheckAll Then N.Checked = False
        Next

        ' Layers are replotted only when check states were cleared; collapsing alone does not
        ' change what is drawn.
        If UnCheckAll AndAlso SharedData.RasMapper IsNot Nothing Then
            SharedData.RasMapper.PlotLayers()
        End If

    End Sub

    ''' <summary>
    ''' Returns a single layer based on the .hdf filename.  Returns null if not found
    ''' </summary>
    Public Function FindGeometry(hdfFilename As String) As RASGeometry
        ' Only direct children are searched, unlike FindAllGeometries. The match ignores case, and
        ' a layer with an empty SourceFilename never matches.
        For Each N As TreeNode In Me.Nodes
            Dim Lay As RASGeometry = TryCast(N, RASGeometry)

            If Lay IsNot Nothing AndAlso Lay.SourceFilename <> "" AndAlso _
               Lay.SourceFilename.ToLower = hdfFilename.ToLower Then Return Lay

        Next
        Return Nothing
    End Function

    Public Function FindAllGeometries() As List(Of RASGeometry)
        Dim listGeos As New List(Of RASGeometry)

        FindGeometries(Me.Nodes, listGeos)

        Return listGeos
    End Function

    Private Sub FindGeometries(treeNodes As TreeNodeCollection, geometries As List(Of RASGeometry))

        For Each N As TreeNode In treeNodes

            If TypeOf (N) Is RASGeometry Then
                geometries.Add(N)
            End If

            ' Recursion finds geometries at any depth, in tree order.
            If N.Nodes.Count > 0 Then
                FindGeometries(N.Nodes, geometries)
            End If

        Next

    End Sub


    ''' <summary>
    ''' Returns the geometry already in the tree for this file, or adds one, so a file never gets a
    ''' second node.
    ''' </summary>
    Public Function EnsureGeometry(title As String, hdfFilename As String) As RASGeometry


        'Does this geometry already exist in the tree?
        Dim G = Me.FindGeometry(hdfFilename)

        If G Is Nothing Then 'Gotta add a new one
            G = New RASGeometry(hdfFilename)
            G.SetDisplayName(title)
            Me.Nodes.Add(G)

        Else 'Geometry exists!

            ' Data is reloaded only when the file's last write time differs from the time it was
            ' last read.
            If Not IO.File.GetLastWriteTime(hdfFilename) = G.HDFFileDateLastRead Then
                'This geo needs to be updated from disk, data must have changed
                G.EnsureDataMatchesCurrentFileData()
            End If

            ' The tree name and text follow the title passed in.
            If title <> G.Name Then 'Error Check: Make sure the names match
                G.Name = title
                G.Text = title
            End If

        End If

        Return G

    End Function


    ''' <summary>
    ''' Same as the overload above, but the name is left as it is; SetDisplayName is not called on a
    ''' new geometry.
    ''' </summary>
    Public Function EnsureGeometry(hdfFilename As String) As RASGeometry


        'Does this geometry already exist in the tree?
        Dim G = Me.FindGeometry(hdfFilename)

        If G Is Nothing Then 'Gotta add a new one
            G = New RASGeometry(hdfFilename)
            Me.Nodes.Add(G)

        ElseIf Not IO.File.GetLastWriteTime(hdfFilename) = G.HDFFileDateLastRead Then
            'This geo needs to be updated from disk, data must have changed
            G.EnsureDataMatchesCurrentFileData()

        End If

        Return G

    End Function


End Class
