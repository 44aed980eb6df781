''' <summary>
''' Asks for a folder. ShowDialog returns True when one was chosen; SelectedFolder holds it ("" after
''' cancel).
''' </summary>
Public Class FolderSelectDialog
    Public Property InitialDirectory As String = ""
    Public Property Title As String = ""
    Public Property SelectedFolder As String = ""

    ''' <summary>
    ''' Shows the dialog with no owner window by passing Nothing to the overload below.
    ''' </summary>
    Public Function ShowDialog() As Boolean
        Return ShowDialog(Nothing)
    End Function

    Public Function ShowDialog(owner As System.Windows.Forms.IWin32Window) As Boolean
        Using dlg As New System.Windows.Forms.FolderBrowserDialog
            dlg.Description = Title
            dlg.ShowNewFolderButton = True
            ' A start folder is set only when InitialDirectory is non-empty and exists; otherwise
            ' the dialog opens where it would by default.
            If Not String.IsNullOrEmpty(InitialDirectory) AndAlso System.IO.Directory.Exists(InitialDirectory) Then dlg.SelectedPath = InitialDirectory
            Dim answer = If(owner Is Nothing, dlg.ShowDialog(), dlg.ShowDialog(owner))
            If answer = System.Windows.Forms.DialogResult.OK Then
                SelectedFolder = dlg.SelectedPath
                Return True
            End If
        End Using
        ' Any result other than OK, such as Cancel, clears SelectedFolder, so an earlier choice
        ' never survives.
        SelectedFolder = ""
        Return False
    End Function
End Class
