''' <summary>
''' Lets the user pick a projection (.prj) file for the shared spatial reference setting. On show,
''' the text box is loaded from SharedData.SRSFilename. Every change to the text box refreshes a
''' label that previews the file's contents. Only OK writes the text back to SharedData; Cancel just
''' hides the form. The browse button opens a file picker that starts beside the current reference
''' file, or else beside the map file.
''' </summary>
Public Class SRSDialog

    Private Sub btnBrowsePlan_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnBrowsePlan.Click
        Dim OpenFileDlg As New OpenFileDialog
        Dim InitialDirectory As String
        With OpenFileDlg
            .Title = "Select Spatial Reference System File"
            ' If either stored path cannot be turned into a directory, the catch falls back to the
            ' user's Documents folder.
            Try
                If IO.File.Exists(SharedData.SRSFilename) Then
                    InitialDirectory = IO.Path.GetDirectoryName(SharedData.SRSFilename)
                    .FileName = SharedData.SRSFilename
                Else
                    InitialDirectory = IO.Path.GetDirectoryName(SharedData.RasMapFilename)
                End If
            Catch
                InitialDirectory = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            End Try
            .InitialDirectory = InitialDirectory
            .Filter = "Projection Files (*.prj)|*.prj"
            .Multiselect = False
            .FilterIndex = 1
            .RestoreDirectory = False
        End With
        If OpenFileDlg.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' Setting the text raises TextChanged, which refreshes the preview label.
            txtSRSFilename.Text = OpenFileDlg.FileName
        End If
    End Sub


    Private Sub SRSDialog_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        txtSRSFilename.Text = SharedData.SRSFilename
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Hiding rather than closing keeps the form instance alive for later showings.
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        SharedData.SRSFilename = txtSRSFilename.Text
        Me.Hide()
    End Sub

    Private Sub txtSRSFilename_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSRSFilename.TextChanged
        ' The preview shows the whole file text. A failed read or a missing path shows a message
        ' instead, and a blank box clears the label.
        If IO.File.Exists(txtSRSFilename.Text) Then
            Try
                lblSRSData.Text = IO.File.ReadAllText(txtSRSFilename.Text)
            Catch
                lblSRSData.Text = "Unable to read file: " & txtSRSFilename.Text
            End Try
        Else
            If txtSRSFilename.Text.Trim = "" Then
                lblSRSData.Text = ""
            Else
                lblSRSData.Text = "Unable to locate file: " & txtSRSFilename.Text
            End If
        End If
    End Sub
End Class
