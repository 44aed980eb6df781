' Collects every node of a tree view: all top-level nodes first, then each one's descendants as
' gathered by AllLowerNodes.
Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Module TreeViewExtensionMethods

  <Extension>
  Public Function AllChildrenNodes(node As TreeView) As List(Of TreeNode)
    Dim list As New List(Of TreeNode)
    For Each n As TreeNode In node.Nodes
      list.Add(n)
    Next

    For Each n As TreeNode In node.Nodes
      list.AddRange(n.AllLowerNodes)
    Next

    Return list
  End Function

End Module
