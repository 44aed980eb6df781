' A scripting command that completes the event-condition data inside a results HDF file and then
' calls H5Writer.Squeeze on that file. The result path comes from the constructor, the property,
' an XML tag or ExecuteWith's arguments, and validation requires that the path exists. If
' SharedData has no projection yet, Execute looks for a .rasmap file named after the result in the
' same folder and loads its SRS first. It then applies any Units override, and only after that
' opens RASResults and runs the event-condition step.
Imports RasMapperLib.RASResults.EventConditionsTable
Imports H5Assist
Imports System.IO
Imports System.Xml.Linq
Imports Utility
Imports Utility.Extensions
Imports Utility.Progress
Imports Utility.Systems


Namespace Scripting
''' <summary>
''' Extracts and stores what are known as "Event Condition Timeseries" for each Cross Section Cell Face
''' </summary>
''' <remarks></remarks>
Public Class CompleteEventCommand
    Inherits Command
    ''' <summary>
    ''' Serves as both the XML element name and the command-line key, and both are matched
    ''' case-insensitively in XMLLoadTags and ExecuteWith.
    ''' </summary>
    Public Const sResultFilename$ = "ResultFilename"
    Public Const CommandNameConst As String = "CompleteEventConditions"
    Private _CommandName As String = CommandNameConst
    Public Overrides ReadOnly Property CommandName() As String
        Get
            Return _CommandName
        End Get
    End Property
    Public Property ResultFilename As String
    Public Property DebugMode As Boolean = False
    ''' <summary>
    ''' An empty string leaves the shared unit system unchanged; only ExecuteWith sets this from
    ''' arguments, and XMLSaveTags does not store it.
    ''' </summary>
    Public Property Units As String = ""
    ''' <summary>
    ''' Extracts and stores what are known as "Event Condition Timeseries" for each Cross Section Cell Face
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
    End Sub

    Public Sub New(resFilename As String)
        ResultFilename = resFilename
    End Sub

    Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
        If prog Is Nothing Then prog = ProgressReporter.None()

        If Not ValidateArguments(prog) Then
            prog.ReportMessage("Error executing: " & CommandName)
            Return
        End If

        prog.ReportMessage("Writing Event Conditions ...")

        ' The .rasmap name comes from the result name with its extension stripped, and a trailing
        ' .tmp stripped too; e.g. "Proj.p01.tmp.hdf" gives "Proj.p01.tmp", then "Proj.p01", and
        ' ChangeExtension replaces ".p01" to give "Proj.rasmap".
        If SharedData.SRSProjection Is Nothing Then
            Dim resFname = Path.GetFileNameWithoutExtension(ResultFilename)
            If resFname.RoughlyEndsWith(".tmp") Then resFname = Path.GetFileNameWithoutExtension(resFname)

            Dim rasmapFname = Path.Combine(Path.GetDirectoryName(ResultFilename), Path.ChangeExtension(resFname, ".rasmap"))
            ' If no matching .rasmap exists, the projection stays unset and processing carries on
            ' without it.
            If Global.Utility.Files.Paths.FileExistsLong(rasmapFname) Then
                SharedData.RasMapFilename = rasmapFname
                SharedData.SRSFilename = RASMapperCom.GetSRSFromRasmapDoc(SharedData.RasMapDoc, rasmapFname)
            End If
        End If

        ' The units are set before RASResults is constructed, so the results open under the
        ' requested unit system.
        If Not String.IsNullOrEmpty(Units) Then SharedData.SetUnitsSystem(Units)

        Dim res = New RASResults(ResultFilename)
        ' The success message appears only when the step returns True, but the squeeze below runs
        ' either way.
        If res.EventConditions.CompleteForComputations(prog) Then
            prog.ReportMessage("Completed Writing Event Condition Data")
        End If

        H5Writer.Squeeze(ResultFilename)

    End Sub

    ''' <summary>
    ''' Only the result path is written, so Units and DebugMode are lost when the command is saved
    ''' and loaded from XML.
    ''' </summary>
    Protected Overrides Sub XMLSaveTags(ele As XElement)
        If Not String.IsNullOrEmpty(ResultFilename) Then
            ele.Add(New XElement(sResultFilename, ResultFilename))
        End If
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)
        Dim fnameEle = ele.ElementCaseInsensitive(sResultFilename)
        If fnameEle IsNot Nothing Then
            ResultFilename = fnameEle.Value
        End If
    End Sub

    ''' <summary>
    ''' prog may be Nothing here, hence the ?. calls; in that case failures return False with no
    ''' report.
    ''' </summary>
    Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
        If String.IsNullOrEmpty(ResultFilename) Then
            prog?.ReportError("No Result Filename set.")
            Return False
        End If

        If Not Global.Utility.Files.Paths.FileExistsLong(ResultFilename) Then
            prog?.ReportError("Result Filename does not exist: " & ResultFilename.InDoubleQuotes)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' A named ResultFilename key takes priority; the last matching key wins if it is repeated, and
    ''' keys are compared case-insensitively.
    ''' </summary>
    Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
        Dim resFIlename = ""
        For Each kvp In kvpArgs
            If kvp.Key.RoughlyEquals(sResultFilename) Then
                resFIlename = kvp.Value
            ElseIf kvp.Key.RoughlyEquals("Units") Then
                Me.Units = kvp.Value
            End If
        Next

        ' Used only when no key supplied a path; e.g. otherArgs {"notes.txt", "run.p01.hdf"} picks
        ' "run.p01.hdf" if that file exists, taking the first existing .hdf/.h5 argument.
        If String.IsNullOrEmpty(resFIlename) Then
            For Each arg In otherArgs
                If Global.Utility.Files.Paths.FileExistsLong(arg) Then
                    If arg.RoughlyEndsWith(".hdf") OrElse arg.RoughlyEndsWith(".h5") Then
                        resFIlename = arg
                        Exit For
                    End If
                End If
            Next
        End If

        Me.ResultFilename = resFIlename

        ' Execute validates again, so a failure here reports only the validation errors and never
        ' the "Error executing" message.
        If Me.ValidateArguments(prog) Then Me.Execute(prog)
    End Sub
End Class
End Namespace
