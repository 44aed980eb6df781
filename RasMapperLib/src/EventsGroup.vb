''' <summary>
''' Groups RASEventConditions nodes in the tree, each tied to an HDF filename. FindEvent looks only
''' at the group's direct children and compares filenames case-insensitively by lowering both sides,
''' for example "Plan.p01.hdf" against "plan.P01.HDF". FindAllEvents instead walks the whole
''' subtree. Both EnsureEvent overloads call FindEvent first and add a new child only when no direct
''' child matches. The titled overload also renames an existing match.
''' </summary>
Public Class EventsGroup
    Inherits BaseGroup


    ''' <summary>
    ''' Returns first RASEventConditions associated with hdfFilename, or Nothing if not found.
    ''' </summary>
    ''' <param name="hdfFilename"></param>
    ''' <returns></returns>
    Public Function FindEvent(hdfFilename As String) As RASEventConditions
        For Each node As TreeNode In Nodes
            Dim ev As RASEventConditions = TryCast(node, RASEventConditions)
            ' Events with an empty SourceFilename are never matched.
            If ev IsNot Nothing AndAlso ev.SourceFilename <> "" Then
                If ev.SourceFilename.ToLower = hdfFilename.ToLower Then
                    Return ev
                End If
            End If
        Next
        Return Nothing
    End Function

    Public Function FindAllEvents() As List(Of RASEventConditions)
        Dim events As New List(Of RASEventConditions)()
        FindEvents(Nodes, events)

        Return events
    End Function
    ''' <summary>
    ''' Depth-first: each node is added before its children, so events nested under other nodes are
    ''' included too.
    ''' </summary>
    Private Sub FindEvents(treeNodes As TreeNodeCollection, events As List(Of RASEventConditions))
        For Each treeNode As TreeNode In treeNodes
            If TypeOf treeNode Is RASEventConditions Then
                events.Add(treeNode)
            End If
            If treeNode.Nodes.Count > 0 Then
                FindEvents(treeNode.Nodes, events)
            End If
        Next
    End Sub

    Public Function EnsureEvent(title As String, hdfFilename As String) As RASEventConditions
        Dim ev As RASEventConditions = FindEvent(hdfFilename)
        If ev Is Nothing Then
            ev = New RASEventConditions(hdfFilename)
            ev.SetDisplayName(title)
            Nodes.Add(ev)
        Else
            ' An existing event is renamed only when the title differs; both Name and Text are
            ' set, whereas new events go through SetDisplayName.
            If title <> ev.Name Then
                ev.Name = title
                ev.Text = title
            End If
        End If
        Return ev
    End Function

    Public Function EnsureEvent(hdfFilename As String) As RASEventConditions
        Dim ev As RASEventConditions = FindEvent(hdfFilename)
        If ev Is Nothing Then
            ev = New RASEventConditions(hdfFilename)
            Nodes.Add(ev)
        End If
        Return ev
    End Function

    Public Overrides ReadOnly Property NodeName As String
        Get
            Return "Event Conditions"
        End Get
    End Property

    Public Overrides ReadOnly Property NodeText As String
        Get
            Return NodeName
        End Get
    End Property

    Public Overrides ReadOnly Property XMLNodeName As String
        Get
            Return "EventConditions"
        End Get
    End Property

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)


    End Sub
End Class
