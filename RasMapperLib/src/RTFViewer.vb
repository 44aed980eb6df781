' Shows the RTF documents stored in a zip archive, one at a time. The constructor opens the
' archive and keeps it and its file stream open for the life of the form, listing every entry.
' Picking a name in the combo box reads that entry into the rich text box, and closing the form
' disposes both.
Imports System.IO.Compression

Public Class RTFViewer
    Dim _comboBoxItems As List(Of String)
    ''' <summary>
    ''' Kept parallel to _comboBoxItems by index: the combo box shows names without extension, while
    ''' this list holds the full entry paths used to look entries up.
    ''' </summary>
    Private _fileNames As List(Of String)
    Private _zip As IO.Compression.ZipArchive
    Private _zipFileStream As IO.FileStream

    Public Sub New(zipFileName As String, selectedFile As String)
        InitializeComponent()
        _fileNames = New List(Of String)
        _comboBoxItems = New List(Of String)
        Try
            _zipFileStream = New IO.FileStream(zipFileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            _zip = New IO.Compression.ZipArchive(_zipFileStream, IO.Compression.ZipArchiveMode.Read)
            For Each entry In _zip.Entries
                _comboBoxItems.Add(IO.Path.GetFileNameWithoutExtension(entry.FullName))
                _fileNames.Add(entry.FullName)
            Next


            cbItems.DataSource = _comboBoxItems
            cbItems.SelectedItem = IO.Path.GetFileNameWithoutExtension(selectedFile)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub cbItems_SelectedValueChanged(sender As Object, e As EventArgs) Handles cbItems.SelectedValueChanged
        Dim zipFilePath As String = _fileNames(cbItems.SelectedIndex)
        Try
            Dim entry As ZipArchiveEntry = _zip.GetEntry(zipFilePath)
            Dim rtfContent As String = ""
            Using entryStream As IO.Stream = entry.Open()
                rtfContent = New IO.StreamReader(entryStream).ReadToEnd()
            End Using

            ' RTF text that fails to parse throws here, and the catch shows the error as plain
            ' text instead.
            rtb.Rtf = rtfContent
        Catch ex As Exception
            rtb.Text = "Error reading file: " & zipFilePath & ControlChars.Cr & ex.Message
            MessageBox.Show("Error reading file: " & zipFilePath & ControlChars.Cr & ex.Message)
        End Try
    End Sub

    Private Sub RTFViewer_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        If _zip IsNot Nothing Then
            _zip.Dispose()
        End If
        If _zipFileStream IsNot Nothing Then
            _zipFileStream.Dispose()
        End If
    End Sub
End Class
