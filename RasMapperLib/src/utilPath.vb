Public MustInherit Class utilPath
    Public Shared Function CreateWorldFilename(filename As String) As String
        Dim Ext As String = IO.Path.GetExtension(filename)
        ' The world-file extension is the first and last letters of the extension plus "w": ".tif"
        ' gives ".tfw" and ".jpg" gives ".jgw". A file with no extension gets ".w".
        Dim wldExt As String = Mid(Ext, 2, 1) & Right(Ext, 1) & "w"
        Return IO.Path.ChangeExtension(filename, wldExt)
    End Function

    Public Shared Function RenameFile(currentFilename As String, newfilename As String) As String
        ' An existing target is set aside first, since File.Move throws when the destination exists,
        ' and is put back if the move fails.
        ' An empty return means success; anything else is an error message.
        Dim backupFilename As String = ""
        If System.IO.File.Exists(newfilename) Then
            Try
                Dim setAsideName As String = newfilename & "." & Guid.NewGuid().ToString("N") & ".bak"
                System.IO.File.Move(newfilename, setAsideName)
                backupFilename = setAsideName
            Catch ex As Exception
                Return "Error renaming file: unable to delete the existing file: " & newfilename
            End Try
        End If

        Try
            System.IO.File.Move(currentFilename, newfilename)
        Catch ex As Exception
            If backupFilename <> "" Then
                Try
                    System.IO.File.Move(backupFilename, newfilename)
                Catch restoreEx As Exception
                End Try
            End If
            Return "Error renaming file: " & currentFilename & " to: " & newfilename
        End Try
        If backupFilename <> "" Then
            Try
                System.IO.File.Delete(backupFilename)
            Catch ex As Exception
            End Try
        End If
        Return ""
    End Function
End Class
