''' <summary>
''' Shows a spatial reference projection (.prj) file in a text box, as the Convert Coordinates
''' window does for its source and target files.
''' </summary>
Public NotInheritable Class ProjectionFile

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Puts the file's text in txt when the file exists and is under 10 KB; otherwise a note on
    ''' what to select. The box is written only when its text changes.
    ''' </summary>
    Public Shared Sub DisplaySRSFileText(filename As String, txt As TextBox)
        Dim fileStr As String
        If Global.Utility.Files.Paths.FileExistsLong(filename) Then
            If New IO.FileInfo(filename).Length < 1024 * 10 Then
                fileStr = System.IO.File.ReadAllText(filename)
            Else
                fileStr = "This file is larger than 10k, it is unlikely this is a valid spatial reference projection file."
            End If
        Else
            fileStr = "Select or enter name of the spatial reference projection file."
        End If
        If txt.Text <> fileStr Then txt.Text = fileStr
    End Sub

End Class
