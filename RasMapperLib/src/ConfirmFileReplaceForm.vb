' Shows a prompt when a save would overwrite an existing file, filling in the existing file's
' path, size, timestamp and icon beside the incoming file's name and size. The constructor reads
' the file at once, so the path must name an existing file before the form is built. Each button
' stores one choice in a private field and closes the form, and callers read that choice through
' CustomDialogResult after the dialog returns. The shared AutoRename helper needs no instance and
' builds an unused path for the rename choice.
Imports Utility.Extensions

Public Class ConfirmFileReplaceForm
    ''' <summary>
    ''' Callers read this through CustomDialogResult, kept apart from the form's built-in dialog
    ''' result.
    ''' </summary>
    Public Enum DialogResult
        Yes
        YesToAll
        No
        NoToAll
        AutoRename
        Cancel
        NotSet
    End Enum

    ''' <summary>
    ''' The field starts at Cancel, so closing the window without a button reports Cancel; NotSet is never assigned here.
    ''' </summary>
    Private _dialogResult As DialogResult = DialogResult.Cancel
    Private _conflictingFilepath As String
    Private _newFileSizeBytes As Long
    Public ReadOnly Property CustomDialogResult() As DialogResult
        Get
            Return Me._dialogResult
        End Get
    End Property
    ''' <summary>
    ''' Initializes an instance of the form to display to the user the file and give an retry
    ''' </summary>
    ''' <param name="conflictingFilepath"></param>
    ''' <param name="newFileSizesBytes">The file size of the new file being processed for save in bytes. Pass -1 to ignore.</param>
    Public Sub New(ByVal conflictingFilepath As String, ByVal newFileSizesBytes As Long)
        ' This call is required by the designer.
        InitializeComponent()
        _conflictingFilepath = conflictingFilepath
        _newFileSizeBytes = newFileSizesBytes
        ProcessFile()
    End Sub

    Private Sub ConfirmFileReplaceForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        CenterToParent()
    End Sub
    Private Sub ProcessFile()
        Utilities.Form.SuspendDrawing(Me)

        Me.lblExistingFilename.Text = Me._conflictingFilepath
        Dim fi As New IO.FileInfo(Me._conflictingFilepath)
        Me.lblExistingFilesize.Text = Global.Utility.StringHelpers.FormatBytes(fi.Length)
        Me.lblExistingLastModified.Text = fi.LastWriteTime.ToString
        ' The bitmap is built from the icon's handle inside the Using block, while the Icon has
        ' not yet been disposed.
        Using existingIcon As System.Drawing.Icon = System.Drawing.Icon.ExtractAssociatedIcon(Me._conflictingFilepath)
            Me.pbExistingIcon.Image = System.Drawing.Bitmap.FromHicon(existingIcon.Handle)
        End Using

        Me.lblNewFilename.Text = IO.Path.GetFileName(Me._conflictingFilepath)
        ' -1 marks an unknown size, and any other value, including 0, is formatted as bytes.
        If Me._newFileSizeBytes = -1 Then
            Me.lblNewFilesize.Text = "(Unknown)"
        Else
            Me.lblNewFilesize.Text = Global.Utility.StringHelpers.FormatBytes(Me._newFileSizeBytes)
        End If

        ' The new file has the same name and extension, so the existing file's icon image is
        ' reused.
        Me.pbNewIcon.Image = Me.pbExistingIcon.Image

        Utilities.Form.ResumeDrawing(Me)
    End Sub

    Private Sub btnYes_Click(sender As Object, e As EventArgs) Handles btnYes.Click
        Me._dialogResult = DialogResult.Yes
        Me.Close()
    End Sub

    Private Sub btnYesAll_Click(sender As Object, e As EventArgs) Handles btnYesAll.Click
        Me._dialogResult = DialogResult.YesToAll
        Me.Close()
    End Sub

    Private Sub btnAutoRename_Click(sender As Object, e As EventArgs) Handles btnAutoRename.Click
        Me._dialogResult = DialogResult.AutoRename
        Me.Close()
    End Sub

    ''' <summary>
    ''' For "C:\data\a.tif" the directory is "C:\data", postfix ".tif" and base "a", and these are
    ''' joined again after any renaming.
    ''' </summary>
    Public Shared Function AutoRename(ByVal existingFilepath As String) As String
        Dim newFilename As String = IO.Path.GetDirectoryName(existingFilepath)
        Dim postfix As String = IO.Path.GetExtension(existingFilepath)
        Dim currBaseName As String = IO.Path.GetFileNameWithoutExtension(existingFilepath)
        ' The loop repeats while the candidate exists, deriving each base name from the previous
        ' one, and stops at the first free path. If the original path is free, it comes back
        ' rebuilt and otherwise unchanged.
        While (Global.Utility.Files.Paths.FileExistsLong(newFilename & IO.Path.DirectorySeparatorChar & currBaseName & postfix))
            currBaseName = currBaseName.AssignNameADuplicateNumber
        End While
        Return newFilename & IO.Path.DirectorySeparatorChar & currBaseName & postfix
    End Function

    Private Sub btnNo_Click(sender As Object, e As EventArgs) Handles btnNo.Click
        Me._dialogResult = DialogResult.No
        Me.Close()
    End Sub

    Private Sub btnNoAll_Click(sender As Object, e As EventArgs) Handles btnNoAll.Click
        Me._dialogResult = DialogResult.NoToAll
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me._dialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
