' A scripting command that compares two HDF5 files by passing both paths and any extra arguments
' to H5Diff.Diff. ExecuteWith takes the first two positional arguments as the base and new files
' and forwards the rest unchanged. Both entry points check that the two files exist before
' comparing. A shared helper can instead launch the external RAS process in a console window to
' run the same comparison.
Imports H5Assist
Imports H5Assist.Differences
Imports System.Diagnostics
Imports System.Xml.Linq
Imports Utility
Imports Utility.Extensions
Imports Utility.Systems
Imports Utility.Progress

Namespace Scripting
''' <summary>
''' A command for invoking the H5Diff comparison tool.
''' </summary>
''' <remarks></remarks>
Public Class DiffH5Command
    Inherits Command
    
    Public Const CommandNameConst As String = "DiffH5"
    Dim _CommandName As String = CommandNameConst

    Public Sub New()
        ' Starting with an empty list means H5Diff.Diff gets a non-null list when no extra
        ' arguments are given.
        ExtraArgs = New List(Of String)
    End Sub
    
    Public Overrides ReadOnly Property CommandName() As String
        Get
            Return _CommandName
        End Get
    End Property

    Public Property BaseFilename As String
    Public Property NewFilename As String
    Public Property ExtraArgs As List(Of String)

    ''' <summary>
    ''' Launches the external executable with the DiffH5 verb and does not wait for it; any
    ''' exception from the launch is swallowed, so the caller gets no feedback.
    ''' </summary>
    Public Shared Sub ExecuteWithRasProcess(ByVal baseFilename As String, ByVal testFilename As String)

        Try
            Dim oArgs = RASProcessEXE.InDoubleQuotes & " DiffH5 " & baseFilename.InDoubleQuotes &
                " " & testFilename.InDoubleQuotes
            ' The whole command is wrapped in an extra pair of quotes so that cmd /c keeps the
            ' quoted exe path and file names intact; "& PAUSE" keeps the window open after the
            ' comparison ends.
            Process.Start("cmd.exe", "/c """ & oArgs & """ & PAUSE")

        Catch ex As Exception

        End Try

    End Sub

    Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
        If prog Is Nothing Then prog = ProgressReporter.None()

        If Not ValidateArguments(prog) Then
            prog.ReportMessage("Validation failed")
            Return
        End If

        ExecuteInternal(prog)

    End Sub

    Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
        If prog Is Nothing Then prog = ProgressReporter.None()

        ' With fewer than two positional arguments, BaseFilename and NewFilename keep whatever
        ' they held before.
        If otherArgs.Count >= 2 Then
            BaseFilename = otherArgs(0)
            NewFilename = otherArgs(1)
        End If
        ' E.g. otherArgs {"a.h5", "b.h5", "-x", "-y"} gives ExtraArgs {"-x", "-y"}; otherwise the
        ' existing list is kept.
        If otherArgs.Count >= 3 Then
            ExtraArgs = otherArgs.GetRange(2, otherArgs.Count - 2).ToList
        End If

        If Not ValidateArguments(prog) Then
            prog.ReportMessage("Validation failed")
            Return
        End If

        ExecuteInternal(prog)

    End Sub

    Private Sub ExecuteInternal(prog As ProgressReporter)
        H5Diff.Diff(BaseFilename, NewFilename, prog, ExtraArgs)
    End Sub

    ''' <summary>
    ''' Nothing is written or read, so the file names and extra arguments do not persist through
    ''' XML.
    ''' </summary>
    Protected Overrides Sub XMLSaveTags(ele As XElement)

    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)

    End Sub

    Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = ProgressReporter.None
        ' Missing files are reported with ReportMessage rather than ReportError, and the base file
        ' is checked first.
        If Not Global.Utility.Files.Paths.FileExistsLong(BaseFilename) Then
            prog.ReportMessage(BaseFilename.InDoubleQuotes & " does not exist.")
            Return False
        End If
        If Not Global.Utility.Files.Paths.FileExistsLong(NewFilename) Then
            prog.ReportMessage(NewFilename.InDoubleQuotes & " does not exist.")
            Return False
        End If

        Return True
    End Function
End Class
End Namespace
