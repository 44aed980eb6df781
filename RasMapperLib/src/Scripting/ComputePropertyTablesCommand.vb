' Builds the 2D flow-area property tables for one geometry file as a scriptable command. The
' geometry path is its only setting and is kept in a single XML tag named Geometry, so it can be
' saved, reloaded by the base class and run in or out of process. Only IsValid checks that the
' file exists.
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
Public Class ComputePropertyTablesCommand
    Inherits Scripting.Command

    Public Overrides ReadOnly Property CommandName As String = "ComputePropertyTables"

    Public Property Geometry As String

    ''' <summary>
    ''' Default constructor
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(geomFile As String)
        Geometry = geomFile
    End Sub


    Public Overrides Sub Execute(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
        Dim rGeom As RASGeometry = New RASGeometry(Geometry)
        ' Execute neither checks that the file exists nor uses the progress reporter; it relies on
        ' IsValid having passed.
        rGeom.D2FlowArea.EnsurePropertyTables(True, True, False)
    End Sub

    Protected Overrides Sub XMLSaveTags(ele As XElement)
        If Not String.IsNullOrEmpty(Geometry) Then
            ele.Add(New XElement("Geometry", Geometry))
        End If
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)
        ' The element lookup is case-sensitive, so a key=value argument must be spelled exactly
        ' Geometry.
        Dim gfEle As XElement = ele.Element("Geometry")
        If gfEle IsNot Nothing Then Geometry = gfEle.Value
    End Sub

    Public Overrides Function IsValid(errorMessages As List(Of String)) As Boolean
        ' File.Exists returns False for a Nothing or empty path, so an unset Geometry fails this
        ' check.
        If File.Exists(Geometry) Then
            Return True
        Else
            errorMessages.Add(Geometry.InSingleQuotes() & " does not exist.")
            Return False
        End If
    End Function
End Class
End Namespace
