' Walks tree node hierarchies: it tests check state up the ancestor chain, lists descendants, and
' redraws nodes as Layer objects either down through children or up through ancestors.
Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Module TreenodeExtensionMethods

  <Extension()>
  Public Function CheckedAllTheWayUp(node As TreeNode) As Boolean
    If node Is Nothing Then Return False
    If Not node.Checked Then Return False
    Do Until node.Parent Is Nothing
      If Not node.Parent.Checked Then Return False
      node = node.Parent
    Loop
    Return True
  End Function

  <Extension()>
  Public Function AllParentsChecked(node As TreeNode) As Boolean
    If node Is Nothing Then Return False
    ' Unlike CheckedAllTheWayUp, the node's own Checked state is ignored here, so any non-null
    ' top-level node returns True.
    Do Until node.Parent Is Nothing
      If Not node.Parent.Checked Then Return False
      node = node.Parent
    Loop
    Return True
  End Function

  <Runtime.CompilerServices.Extension()>
  Public Sub DrawChildrenNodes(parentnode As TreeNode, Optional g As Graphics = Nothing)
    For Each node As TreeNode In parentnode.Nodes
      ' The direct cast requires every descendant to be a Layer; any other node type throws
      ' InvalidCastException.
      CType(node, Layer).DrawNode(g)
      If node.Nodes.Count <> 0 Then DrawChildrenNodes(node, g)
    Next
  End Sub

  <Runtime.CompilerServices.Extension()>
  Public Sub DrawParentNodes(node As TreeNode)
    If node.Parent IsNot Nothing Then
      ' Draw parent nodes
      node = node.Parent
      Dim l = TryCast(node, Layer)
      If l IsNot Nothing Then
        ' The upward walk stops at the first ancestor that is not a Layer, so higher ancestors are
        ' not drawn.
        l.DrawNode(Nothing)
        DrawParentNodes(node)
      End If
    End If
  End Sub

  <Runtime.CompilerServices.Extension()>
  Public Function AllLowerNodes(node As TreeNode) As List(Of TreeNode)
    Dim list As New List(Of TreeNode)
    If node Is Nothing Then Return list

    For Each n As TreeNode In node.Nodes
      list.Add(n)
    Next

    ' All direct children come first, then each child's subtree in turn, so every child precedes
    ' any grandchild.
    For Each n As TreeNode In node.Nodes
      list.AddRange(AllLowerNodes(n))
    Next

    Return list
  End Function

End Module
