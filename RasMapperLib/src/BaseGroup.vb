Imports System.ComponentModel
Imports System.Xml

''' <summary>
''' A top-level node of the RAS Mapper tree (Features, Geometries, Results, Map Layers, Terrains,
''' Event Conditions). It holds layers, saves its tree state in the .rasmap under XMLNodeName, and
''' builds its context menu each time the menu opens.
''' </summary>
Public MustInherit Class BaseGroup
    Inherits TreeNode

    Private Const XMLCheckedAttr As String = "Checked"
    Private Const XMLExpandedAttr As String = "Expanded"

    Public Sub New()
        MyBase.New()
        Me.Name = NodeName
        Me.Text = NodeText
        Me.Checked = True
        Me.ContextMenuStrip = New ContextMenuStrip
        AddHandler Me.ContextMenuStrip.Opening, AddressOf LoadContextMenuItems
    End Sub

    ''' <summary>
    ''' The main window the groups belong to.
    ''' </summary>
    Protected Shared ReadOnly Property RasMapper As RASMapper
        Get
            Return SharedData.RasMapper
        End Get
    End Property

    Protected Shared ReadOnly Property DebugMode As Boolean
        Get
            Return SharedData.DebugMode
        End Get
    End Property

    ''' <summary>
    ''' Key of the node in the tree.
    ''' </summary>
    Public MustOverride ReadOnly Property NodeName As String

    ''' <summary>
    ''' Text shown in the tree.
    ''' </summary>
    Public MustOverride ReadOnly Property NodeText As String

    ''' <summary>
    ''' Name of the group's element in the .rasmap (no spaces).
    ''' </summary>
    Public MustOverride ReadOnly Property XMLNodeName As String

    ''' <summary>
    ''' Fills the context menu when it opens; subclasses call this first and add their items.
    ''' </summary>
    Protected Overridable Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        Me.ContextMenuStrip.Items.Clear()
        e.Cancel = False
    End Sub

    ''' <summary>
    ''' Called after the group's layers were loaded from the .rasmap (also when it had none).
    ''' </summary>
    Public Overridable Sub LoadCompleted()
    End Sub

#Region " Tree state "

    ''' <summary>
    ''' Writes the group's check and expand state on its .rasmap element.
    ''' </summary>
    Public Sub SaveTreeNodeState(xmlNode As XmlNode)
        Dim el As XmlElement = TryCast(xmlNode, XmlElement)
        If el Is Nothing Then Return
        el.SetAttribute(XMLCheckedAttr, Me.Checked.ToString)
        el.SetAttribute(XMLExpandedAttr, Me.IsExpanded.ToString)
    End Sub

    ''' <summary>
    ''' Restores the check and expand state written by SaveTreeNodeState; missing values leave the
    ''' node as it is.
    ''' </summary>
    Public Sub LoadTreeNodeState(xmlNode As XmlNode)
        If xmlNode Is Nothing Then Return
        Me.Checked = Global.RasMapperLib.Utilities.XML.BooleanAttribute(xmlNode, XMLCheckedAttr, Me.Checked)
        If Global.RasMapperLib.Utilities.XML.BooleanAttribute(xmlNode, XMLExpandedAttr, Me.IsExpanded) Then
            Me.Expand()
        Else
            Me.Collapse()
        End If
    End Sub

#End Region

#Region " Drawing "

    ''' <summary>
    ''' Draws the group's text in bold on its row. With no Graphics it draws on the tree view.
    ''' </summary>
    Public Sub DrawNode(Optional g As Graphics = Nothing)
        If Me.TreeView Is Nothing OrElse Not Me.TreeView.IsHandleCreated Then Return
        If g Is Nothing Then
            Using gTree As Graphics = Me.TreeView.CreateGraphics()
                DrawNodeInternal(gTree)
            End Using
        Else
            DrawNodeInternal(g)
        End If
    End Sub

    Private Sub DrawNodeInternal(g As Graphics)
        If Not Me.IsVisible Then Return
        Dim tv As TreeView = Me.TreeView
        Using boldFont As New Font(If(Me.NodeFont, tv.Font), FontStyle.Bold)
            Dim sz As Size = TextRenderer.MeasureText(g, Me.Text, boldFont)
            Dim b As Rectangle = Me.Bounds
            Dim r As New Rectangle(b.Left, b.Top, sz.Width, b.Height)
            Dim selected As Boolean = (tv.SelectedNode Is Me)
            Using br As New SolidBrush(If(selected, SystemColors.Highlight, tv.BackColor))
                g.FillRectangle(br, r)
            End Using
            TextRenderer.DrawText(g, Me.Text, boldFont, r, If(selected, SystemColors.HighlightText, tv.ForeColor),
                                  TextFormatFlags.VerticalCenter Or TextFormatFlags.Left Or TextFormatFlags.NoPadding)
        End Using
    End Sub

#End Region

#Region " Layers "

    ''' <summary>
    ''' Every layer in the group at any depth, each before its children.
    ''' </summary>
    Public Function FindAllLayers() As List(Of Layer)
        Dim list As New List(Of Layer)
        AddLayers(Me.Nodes, list)
        Return list
    End Function

    Private Shared Sub AddLayers(nodes As TreeNodeCollection, list As List(Of Layer))
        For Each n As TreeNode In nodes
            Dim lyr As Layer = TryCast(n, Layer)
            If lyr IsNot Nothing Then list.Add(lyr)
            If n.Nodes.Count > 0 Then AddLayers(n.Nodes, list)
        Next
    End Sub

    ''' <summary>
    ''' Adds the layer directly under the group unless it is already there.
    ''' </summary>
    Public Sub AddIfNotContains(lyr As Layer)
        If lyr Is Nothing Then Return
        If Not Me.Nodes.Contains(lyr) Then Me.Nodes.Add(lyr)
    End Sub

    ''' <summary>
    ''' Direct children of the given type.
    ''' </summary>
    Public Function ChildrenOfType(Of T As Class)() As IEnumerable(Of T)
        Return Me.Nodes.OfType(Of T)().ToList
    End Function

    ''' <summary>
    ''' The first layer at any depth whose source file is filename (case ignored), or Nothing.
    ''' </summary>
    Public Function FindLayerBySourceFilename(filename As String) As Layer
        If String.IsNullOrEmpty(filename) Then Return Nothing
        Return FindAllLayers().FirstOrDefault(Function(l) String.Equals(l.SourceFilename, filename, StringComparison.OrdinalIgnoreCase))
    End Function

#End Region

End Class
