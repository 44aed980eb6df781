' A scripting command that creates a new, empty geometry file through RASGeometry.CreateEmpty,
' using a file path, a title and a unit system. The settings come from properties or from
' ExecuteWith's key/value pairs, and positional arguments are ignored. Both Execute and
' ExecuteWith validate first and call Compute only on success. Validation refuses to overwrite an
' existing file and fills in a default title when none is given.
Imports H5Assist
Imports System.IO
Imports System.Xml.Linq
Imports Utility
Imports Utility.Extensions
Imports Utility.Progress
Imports Utility.Systems
Imports Geospatial.Core

Namespace Scripting
Public Class CreateGeometryCommand
    Inherits Command

    Public Const sGeometryFile As String = "GeometryFilename"
    Public Const sGeometryTitle As String = "Title"
    Public Const sUnitSystem As String = "UnitSystem"
    Public Const sCommandName As String = "CreateGeometry"

    Public Sub New()
        ' Defaults to US customary units, so a missing UnitSystem key still leaves a valid
        ' setting.
        UnitSystem = SharedData.EnumUnits.USCustomary
    End Sub

    Private _CommandName As String = sCommandName
    Public Overrides ReadOnly Property CommandName() As String
        Get
            Return _CommandName
        End Get
    End Property

    Public Property GeometryFilename As String

    Public Property GeometryTitle As String

    Public Property UnitSystem As SharedData.EnumUnits

    Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
        If prog Is Nothing Then prog = ProgressReporter.None()

        If Me.ValidateArguments(prog) Then Me.Compute(prog)
    End Sub

    Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
        If prog Is Nothing Then prog = ProgressReporter.None()

        ' Only the key/value pairs are read; otherArgs plays no part in this command.
        ParseImportArgs(kvpArgs)

        If Me.ValidateArguments(prog) Then Me.Compute(prog)
    End Sub

    Private Sub Compute(prog As ProgressReporter)

        ' Validation has already ensured the path is set and does not exist; prog is not passed
        ' on.
        RASGeometry.CreateEmpty(GeometryFilename, GeometryTitle, UnitSystem)
    End Sub

    ''' <summary>
    ''' Keys are matched case-insensitively, and a repeated key overwrites the earlier value;
    ''' unknown keys are ignored silently.
    ''' </summary>
    Private Sub ParseImportArgs(ByVal kvpArgs As Dictionary(Of String, String))

        For Each kvp In kvpArgs
            'Input Files
            If kvp.Key.RoughlyEquals(sGeometryFile) Then
                GeometryFilename = kvp.Value

            ElseIf kvp.Key.RoughlyEquals(sGeometryTitle) Then
                GeometryTitle = kvp.Value

            ElseIf kvp.Key.RoughlyEquals(sUnitSystem) Then
                ' Any value other than "si" ends in US customary; e.g. "metric" or a typo such as
                ' "sl" yields USCustomary without a warning.
                If kvp.Value.RoughlyEquals("si") Then
                    UnitSystem = SharedData.EnumUnits.SIUnits
                ElseIf kvp.Value.RoughlyEquals("usc") OrElse
                kvp.Value.RoughlyEquals("uscustomary") Then
                    UnitSystem = SharedData.EnumUnits.USCustomary
                Else : UnitSystem = SharedData.EnumUnits.USCustomary
                End If
            End If
        Next
    End Sub


    Protected Overrides Sub XMLSaveTags(ele As XElement)
        Throw New NotImplementedException()
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = ProgressReporter.None
        If String.IsNullOrEmpty(GeometryFilename) Then
            prog.ReportError(sGeometryFile.InSingleQuotes & " not defined.")
            Return False
        End If

        ' An existing file is a hard error, and the command never deletes or replaces it.
        If Global.Utility.Files.Paths.FileExistsLong(GeometryFilename) Then
            prog.ReportError(GeometryFilename.InSingleQuotes() & " already exists - please delete the file if you intend to overwrite it.")
            Return False
        End If

        ' A missing title is only a warning; validation changes the property to the default and
        ' still returns True.
        If String.IsNullOrEmpty(GeometryTitle) Then
            Dim DefTitle As String = "Geometry Title"
            prog.ReportWarning(sGeometryTitle.InSingleQuotes & " not defined, using " & "'" & DefTitle & "'")
            Me.GeometryTitle = DefTitle
        End If

        Return True
    End Function


End Class
End Namespace
