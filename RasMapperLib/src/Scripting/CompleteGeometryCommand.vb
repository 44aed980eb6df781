' Runs the geometry completion step for one RAS geometry file as a scriptable command. The
' geometry path is its only saved setting, kept as one XML tag, so the base class can save it,
' reload it by command name and run it in another process. Execute checks that the file exists,
' builds a RASGeometry and reports the result of CompleteForComputations through the progress
' reporter.
Imports Utility
Imports Utility.Systems
Imports RasMapperLib.Utility
Imports System.IO
Imports System.Xml.Linq
Imports Utility.Extensions

Namespace Scripting
''' <summary>
''' Command RAS Mapper when we mean to compute all the hydraulic tables for a model.
''' </summary>
''' <remarks>
''' Replaces RasGeometry Processing (CompleteForComputation()).
''' </remarks>
Public Class CompleteGeometryCommand
    Inherits Scripting.Command

    ''' <summary>
    ''' The base class lower-cases this name to find the type when loading, so a script can spell it
    ''' in any case.
    ''' </summary>
    Public Overrides ReadOnly Property CommandName As String = "CompleteGeometry"

    Public Property GeometryFilename As String

    ''' <summary>
    ''' DebugMode is not written or read by the XML tags, so a command loaded from XML or from
    ''' key=value arguments always runs with it False.
    ''' </summary>
    Public Property DebugMode As Boolean = False

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(geomFilename As String)
        GeometryFilename = geomFilename
    End Sub

    Public Overrides Sub Execute(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
        If prog Is Nothing Then
            ' With a no-op reporter in place, the rest of the method needs no null checks.
            prog = Global.Utility.Progress.ProgressReporter.None()
        End If

        prog.ReportMessage("Writing Geometry...")

        ' Execute can be called directly, without ValidateArguments, so the existence check is
        ' repeated here.
        If Not File.Exists(GeometryFilename) Then
            prog.ReportError("Error: RAS Geometry file " & GeometryFilename.InSingleQuotes() & " not found.")
            Return
        End If

        Dim rGeom As RASGeometry = New RASGeometry(GeometryFilename)
        Dim bOK As Boolean
        bOK = rGeom.CompleteForComputations(prog)

        If bOK Then
            prog.ReportMessage("Completed Writing Geometry")
        Else
            prog.ReportError("Geometry Writer Failed")
            If DebugMode Then
                prog.ReportMessage("Geometry Writer command line arguments:")
                ' These are the arguments of the current process, each sent as its own message.
                Dim args As String() = Environment.GetCommandLineArgs()
                For Each s As String In args
                    prog.ReportMessage(s.InDoubleQuotes() & " ")
                Next
            End If
        End If

    End Sub

    Protected Overrides Sub XMLSaveTags(ele As XElement)
        If Not String.IsNullOrEmpty(GeometryFilename) Then
            ele.Add(New XElement("GeometryFilename", GeometryFilename))
        End If
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)
        ' The case-insensitive lookup lets a key=value argument such as geometryfilename=... match
        ' this tag.
        Dim gfEle As XElement = ele.ElementCaseInsensitive("GeometryFilename")
        If gfEle IsNot Nothing Then GeometryFilename = gfEle.Value
    End Sub

    Public Overrides Function IsValid(errorMessages As List(Of String)) As Boolean
        ' No message is added to errorMessages, so a failed check is reported by ValidateArguments
        ' without any text.
        Return Not String.IsNullOrEmpty(GeometryFilename) AndAlso File.Exists(GeometryFilename)
    End Function
End Class
End Namespace
