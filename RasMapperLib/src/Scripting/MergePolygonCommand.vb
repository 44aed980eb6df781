' Runs the contour polygon export merge on a binary polygon file through
' ContourBandRaster.ExternalProcessMerge. Its shared helpers either run the merge in this process
' or save the command to XML and run it in RasProcess.exe, which reloads it from the
' PolygonBinaryFile tag.
Imports Utility
Imports System.IO
Imports System.Xml.Linq
Imports RasMapperLib.Scripting
Imports Utility.Extensions

Namespace Scripting
''' <summary>
''' Command to perform the Contour Polygon export merge
''' </summary>
Public Class MergePolygonCommand
    Inherits Scripting.Command

    Public Overrides ReadOnly Property CommandName As String = "MergePolygon"

    Public Property PolygonBinaryFile As String

    Public Sub New()
    End Sub

    Public Sub New(xyBinFile As String)
        PolygonBinaryFile = xyBinFile
    End Sub

    ''' <summary>
    ''' The progress reporter is accepted but not passed on to the merge.
    ''' </summary>
    Public Overrides Sub Execute(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
        ' Execute the merge.
        ContourBandRaster.ExternalProcessMerge(PolygonBinaryFile)
    End Sub

    Public Overloads Shared Sub Execute(xyBinFile As String, Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
        Dim c As New MergePolygonCommand(xyBinFile)
        c.Execute(prog)
    End Sub

    ''' <summary>
    ''' This serializes the command to a temporary file and blocks until the other process ends.
    ''' </summary>
    Public Overloads Shared Sub ExecuteOutOfProcess(xyBinFile As String)
        Dim c As New MergePolygonCommand(xyBinFile)
        c.ExecuteOutOfProcess()
    End Sub

    Protected Overrides Sub XMLSaveTags(ele As XElement)
        If Not String.IsNullOrEmpty(PolygonBinaryFile) Then
            ele.Add(New XElement("PolygonBinaryFile", PolygonBinaryFile))
        End If
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)
        Dim gfEle As XElement = ele.Element("PolygonBinaryFile")
        If gfEle IsNot Nothing Then PolygonBinaryFile = gfEle.Value
    End Sub

    Public Overrides Function IsValid(errorMessages As List(Of String)) As Boolean
        ' File.Exists returns False for a Nothing path, so an unset file fails here.
        If Not File.Exists(PolygonBinaryFile) Then
            errorMessages.Add(PolygonBinaryFile.InSingleQuotes() & " does not exist.")
            Return False
        End If
        Return True
    End Function
End Class
End Namespace
