Option Strict On
Option Explicit On
Imports System.Windows.Forms

Module ContextMenuStripExtensions

  ''' <summary>
  ''' Adds a label to the context menu with the given font, separated by a line from
  ''' the other items.  This should be called before all other items are added.
  ''' </summary>
  <Runtime.CompilerServices.Extension()>
  Public Sub AddTitle(cms As ContextMenuStrip, title As String)
    ' A separator is added only after existing items, so a title added first has no line above it.
    If cms.Items.Count <> 0 Then
      cms.Items.Add(New ToolStripSeparator)
    End If
    Dim lbl = New ToolStripStatusLabel(title)
    lbl.Font = SharedData.BoldFont
    cms.Items.Add(lbl)
  End Sub

End Module
