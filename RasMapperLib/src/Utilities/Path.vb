Option Strict On
Option Explicit On

Imports System.IO

Imports Utility.Math

Namespace Utilities
''' <summary>
''' Shared helpers only; the protected constructor blocks direct instantiation.
''' </summary>
Public MustInherit Class Path
    Protected Sub New()
    End Sub

    ''' <summary>Create world directory, if it does not already exist.</summary>
    ''' <param name="dirname">Directory name to create.</param>
    Public Shared Sub EnsureDirectoryExists(ByVal dirname As String)
        ' Create project directories, if necessary.
        If Not Directory.Exists(dirname) Then
            Directory.CreateDirectory(dirname)
        End If
    End Sub

    Public Shared Function CreateWorldFilename(ByVal filename As String) As String
        Dim ext As String = IO.Path.GetExtension(filename)
        ' Example: "map.tif" has ext ".tif", giving "t" & "f" & "w" = "tfw", so the result is
        ' "map.tfw". With no extension, ext is "" and the new extension is just "w".
        Dim wext As String = Mid(ext, 2, 1) & Right(ext, 1) & "w"
        Return IO.Path.ChangeExtension(filename, wext)
    End Function

    ''' <summary>Get the folder portion of a pathname.</summary>
    ''' <remarks>This MAY work for folder names ending with a path-terminator.</remarks>
    Public Shared Function FolderName(ByVal filename As String) As String
        Dim r As String
        ' Only the last folder segment is returned: "C:\a\b\file.txt" gives "b".
        Dim parts() As String = If(System.IO.Path.GetDirectoryName(filename), "").Split(New Char() {IO.Path.DirectorySeparatorChar}, StringSplitOptions.RemoveEmptyEntries)
        If parts IsNot Nothing AndAlso parts.Count <> 0 Then
            r = parts.Last
        Else
            r = ""
        End If
        Return r
    End Function

    ''' <summary>Rename a file, deleting the target if it exists. Returns non-empty string if error.</summary>
    Public Shared Function RenameFile(ByVal currentFilename As String, ByVal newfilename As String) As String
        ' The target is deleted first because File.Move fails when the destination exists.
        If Global.Utility.Files.Paths.FileExistsLong(newfilename) Then
            Try
                File.Delete(newfilename)
            Catch ex As Exception
                Return "Error renaming file: unable to delete the existing file: " & newfilename
            End Try
        End If
        Try
            File.Move(currentFilename, newfilename)
        Catch ex As Exception
            Return "Error renaming file: " & currentFilename & " to: " & newfilename
        End Try
        Return ""
    End Function

    ''' <summary>Return true if newer file should be created or updated based on dates of existing files or whether file exists at all.</summary>
    Public Shared Function CreateOrUpdate(ByVal olderFile As String, ByVal newerFile As String) As Boolean
        ' If newer file of the pair does not exist, then create.
        If Not Global.Utility.Files.Paths.FileExistsLong(newerFile) Then Return True
        ' If older file does not exist, then create.
        If Not Global.Utility.Files.Paths.FileExistsLong(olderFile) Then Return True
        ' If older file is newer than newer file, update.
        If File.GetLastWriteTime(olderFile) > File.GetLastWriteTime(newerFile) Then Return True
        ' Equal write times count as up to date; only a strictly later older file triggers an
        ' update.
        Return False
    End Function

    ''' <summary>Replace invalid file characters with usable ones.</summary>
    Public Shared Function EnsureFileCharacters(ByVal filename As String) As String
        Dim invalidChars As Char() = IO.Path.GetInvalidFileNameChars
        For Each c As Char In invalidChars
            ' Example: "a:b?.txt" becomes "a_b_.txt". Separators are invalid file-name characters,
            ' so a full path is flattened into one name.
            filename = filename.Replace(c, "_")
        Next
        Return filename
    End Function


    ''' <summary>Convert filename to a relative file path for a file in the same directory tree as basefilename.</summary>
    ''' <param name="filename">Usually a full path and filename in a directory that is the same or a child of
    ''' the directory tree containing basefilename.</param>
    ''' <param name="baseFilename">A full path and filename that is an existing file.</param>
    ''' <returns>Relative path with "." or ".." insertions or not. If filename is a
    ''' member of a different directory tree than basefilename, then no relative path is available and filename
    ''' is returned without conversion.</returns>
    Public Shared Function MakeRelative(ByVal filename As String, ByVal baseFilename As String) As String
        If String.IsNullOrEmpty(filename) Then Return ""
        Dim r As String = ""

        Dim basePath As String = IO.Path.GetDirectoryName(baseFilename)
        Dim filePath As String = IO.Path.GetDirectoryName(filename)
        If basePath = filePath Then
            r = IO.Path.Combine(".", IO.Path.GetFileName(filename))
            Return r
        End If

        ' Despite the names, basePathParts holds the segments of filename's folder and pathParts
        ' holds those of the base folder.
        Dim basePathParts As String() = Split(filePath, IO.Path.DirectorySeparatorChar)
        Dim pathParts As String() = Split(basePath, IO.Path.DirectorySeparatorChar)

        Dim bothIndex As Integer = -1
        For i As Integer = 0 To pathParts.Count - 1
            If i <= basePathParts.Count - 1 Then
                ' Segments match ignoring case, whereas the same-folder test above is an exact
                ' string comparison.
                If pathParts(i).ToUpper <> basePathParts(i).ToUpper Then
                    Exit For
                Else
                    bothIndex = i
                End If
            End If
        Next

        ' No common first segment, such as a different drive, leaves filename unchanged.
        If bothIndex < 0 Then
            r = filename
        Else
            ' Example: base "C:\p\q\x.prj" and file "C:\p\r\f.tif" share up to "p" (index 1). That
            ' gives one ".." for "q", then "r", so the result is "..\r\f.tif". When the whole base
            ' folder is shared, the result starts with ".", as in ".\sub\f.tif".
            If bothIndex = pathParts.Count - 1 Then
                r = "."
            Else
                For i As Integer = bothIndex + 1 To pathParts.Count - 1
                    r = IO.Path.Combine(r, "..")
                Next
            End If
            For i As Integer = bothIndex + 1 To basePathParts.Count - 1
                r = IO.Path.Combine(r, basePathParts(i))
            Next
            r = IO.Path.Combine(r, IO.Path.GetFileName(filename))
        End If
        Return r
    End Function

    ''' <summary>Convert filename to an absolute file path for a file in the same directory tree as basefilename.</summary>
    ''' <param name="filename">Usuallly a partial path based on ./ or ../ starting in a higher directory.</param>
    ''' <param name="baseFilename">A full path and filename that is an existing file.</param>
    ''' <returns>Absolute path with no "." or ".." insertions or not. If filename is not relative to the path
    ''' of basefilename, then the path of filename is returned without conversion. If filename is already an
    ''' absolute path, then filename is returned.</returns>
    Public Shared Function MakeAbsolute(ByVal filename As String, ByVal baseFilename As String) As String
        ' In VB, Nothing compares equal to "", so a Nothing filename also returns "".
        If filename = "" Then Return ""
        ' Project files written on Windows keep ".\name"; native libraries (GDAL, HDF5) need the
        ' platform's separator.
        filename = filename.Replace("\"c, IO.Path.DirectorySeparatorChar)

        Dim r As String = ""
        Dim basePath As String = IO.Path.GetDirectoryName(baseFilename)
        Dim basePathParts As String() = Split(basePath, IO.Path.DirectorySeparatorChar)
        Dim pathParts As String() = Split(filename, IO.Path.DirectorySeparatorChar)


        ' A bare name with no separator is placed in the base folder.
        If pathParts.Length = 1 Then
            ' Just a filename, get path from basePath
            r = basePath & IO.Path.DirectorySeparatorChar & filename
        ElseIf pathParts(0) = "." Then
            ' Counts down the heirarchy from the current level
            r = basePath
            For i As Integer = 1 To pathParts.Count - 1
                r = IO.Path.Combine(r, pathParts(i))
            Next

        ElseIf pathParts(0) = ".." Then
            ' Counts up the heirarchy from the current level
            Dim hiEndIndex As Integer = -1
            For i As Integer = 0 To pathParts.Count - 1
                If pathParts(i) <> ".." Then
                    Exit For
                Else
                    hiEndIndex = i
                End If
            Next

            ' Example: base folder "C:\p\q\r" and file "..\s\f.tif". After the increment,
            ' hiEndIndex is 1, the count of leading "..". The root "C:\" plus base segments 1 to
            ' 4-1-1=2 gives "C:\p\q", then "s" and "f.tif" are appended. Segment 0 is skipped
            ' because GetPathRoot already supplies it.
            r = IO.Path.GetPathRoot(basePath)
            hiEndIndex += 1
            For i As Integer = 1 To basePathParts.Count - 1 - hiEndIndex
                r = IO.Path.Combine(r, basePathParts(i))
            Next
            For i As Integer = hiEndIndex To pathParts.Count - 1
                r = IO.Path.Combine(r, pathParts(i))
            Next

        Else
            ' Anything else, including an absolute path or "sub\f.tif", is returned as given.
            r = filename
        End If
        Return r
    End Function

End Class
End Namespace
