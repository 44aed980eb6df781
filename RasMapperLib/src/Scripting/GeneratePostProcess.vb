' Registers a results file's post-process output from a script. The file path comes from a keyed
' argument, the first matching positional argument, or a saved XML element. Execute checks that
' the file exists, opens it as RASResults and asks its post processor to ensure the post-process
' output. ExecuteWith only fills ResultFilename and then calls Execute, so every run goes through
' the same validation and error reporting.
Imports System.Collections.Generic
Imports System.Xml.Linq
Imports RasMapperLib.Scripting
Imports System.ComponentModel
Imports Utility.Extensions
Imports Utility.Systems
Imports System.IO


Namespace Scripting
    Public Class GeneratePostProcess
        Inherits Command

        ''' <summary>
        ''' The same key names the script argument and the XML element, so saved and parsed commands
        ''' read the same field.
        ''' </summary>
        Public Const sResultFilename As String = "ResultFilename"
        Private _CommandName As String = "GeneratePostProcess"

        Public Overrides ReadOnly Property CommandName As String
            Get
                Return _CommandName
            End Get
        End Property

        Public Property ResultFilename As String

        Public Overrides Sub Execute(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
            ' ValidateArguments writes to prog without checking it, so the no-op reporter has to
            ' be in place before validation runs.
            If prog Is Nothing Then
                prog = Global.Utility.Progress.ProgressReporter.None
            End If
            If ValidateArguments(prog) = False Then
                prog.ReportMessage("Error executing: " & CommandName, Global.Utility.Progress.MessageType.Error_)
                Return
            End If
            Try
                Dim results As New RASResults(ResultFilename)
                ' Failures while opening the results or generating the output are caught below,
                ' and message and stack trace are both reported.
                Dim fn As String = results.GetPostProcessor.EnsurePostProcess(prog)
            Catch ex As Exception
                prog.ReportMessage("Error Generating Time Series Post Process file.", Global.Utility.Progress.MessageType.Error_)
                prog.ReportMessage(ex.Message, Global.Utility.Progress.MessageType.Error_)
                prog.ReportMessage(ex.StackTrace, Global.Utility.Progress.MessageType.Error_)
            End Try
        End Sub

        Public Overrides Sub ExecuteWith(kvpArgs As System.Collections.Generic.Dictionary(Of String, String), otherArgs As System.Collections.Generic.List(Of String), Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
            Dim resultsFile As String = ""
            ' If more than one key roughly matches, the last one read wins.
            For Each kvp In kvpArgs
                If kvp.Key.RoughlyEquals(sResultFilename) Then
                    resultsFile = kvp.Value
                End If
            Next
            ' Fallback to the first positional argument that exists and ends in .hdf or .h5. For
            ' example, with {"notes.txt", "Plan.p01.hdf"} and both files present, the second is
            ' chosen.
            If String.IsNullOrEmpty(resultsFile) Then
                For Each arg In otherArgs
                    If Global.Utility.Files.Paths.FileExistsLong(arg) Then
                        If arg.RoughlyEndsWith(".hdf") OrElse arg.RoughlyEndsWith(".h5") Then
                            resultsFile = arg
                            Exit For
                        End If
                    End If
                Next
            End If
            ' Assigned even when empty, which clears any earlier value so that Execute then fails
            ' validation.
            Me.ResultFilename = resultsFile

            Execute(prog)
        End Sub

        Protected Overrides Sub XMLSaveTags(ele As XElement)
            ' An empty name writes no element, so loading leaves the property as it was.
            If Not String.IsNullOrEmpty(ResultFilename) Then
                ele.Add(New XElement(sResultFilename, ResultFilename))
            End If
        End Sub

        Protected Overrides Sub XMLLoadTags(ele As XElement)
            Dim xe As XElement = ele.ElementCaseInsensitive(sResultFilename)
            If Not xe Is Nothing Then
                ResultFilename = xe.Value
            End If
        End Sub

        Public Overrides Function ValidateArguments(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
            If String.IsNullOrEmpty(ResultFilename) Then
                prog.ReportError("Error: Results Filename was not specified.")
                Return False
            End If
            ' An existence check is the only validation; the file's format is not checked here.
            If Global.Utility.Files.Paths.FileExistsLong(ResultFilename) Then
                Return True
            Else
                prog.ReportError("Error: Results Filename " & ResultFilename.InDoubleQuotes & " does not exist.")
                Return False
            End If
        End Function

    End Class

End Namespace
