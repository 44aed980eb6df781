' Loads a geometry file and saves all of its layers again as a scriptable command. Its single
' setting, the geometry path, is stored in an XML element named Filename, which is also the
' argument name the base class's shared Execute looks for.
Imports Utility
Imports System.Xml.Linq

Namespace Scripting
''' <summary>
''' Command to Load and then save a given geometry
''' </summary>
Public Class LoadSaveGeometryCommand
    Inherits Scripting.Command

    Public Const CommandNameConst As String = "LoadSaveGeometry"
    Public Overrides ReadOnly Property CommandName As String = CommandNameConst

    Public Sub New()
    End Sub

    Public Sub New(geomFilename As String)
        GeometryFilename = geomFilename
    End Sub

    ''' <summary>
    ''' This is a public field, not a property, and it stays Nothing until it is set.
    ''' </summary>
    Public GeometryFilename As String

    Public Overrides Sub Execute(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
        ' The file is not checked before use, and IsValid always passes.
        Dim rg As New RASGeometry(GeometryFilename)
        rg.LoadSaveAllLayers()
    End Sub

    Protected Overrides Sub XMLSaveTags(ele As XElement)
        If Not String.IsNullOrEmpty(GeometryFilename) Then
            ele.Add(New XElement("Filename", GeometryFilename))
        End If
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)
        ' The lookup is case-sensitive, so the key=value argument must be spelled exactly
        ' Filename.
        Dim fileele As XElement = ele.Element("Filename")
        If fileele IsNot Nothing Then GeometryFilename = fileele.Value
    End Sub

    Public Overrides Function IsValid(errorMessages As List(Of String)) As Boolean
        Return True
    End Function
End Class
End Namespace
