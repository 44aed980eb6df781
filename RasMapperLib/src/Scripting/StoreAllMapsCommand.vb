' Stores the results maps listed in a rasmap file, either for every result layer or only for the
' one named by ResultFilename. Execute checks both paths and keeps the shared SRS and rasmap name
' set while it reads the file's Results layers. For each matching result it deserializes every
' RASResultsMap child and stores those whose output mode is a stored type. Errors are reported per
' result or per map, and the loop carries on.
Imports System.Xml
Imports System.Xml.Linq
Imports Utility.Strings.Format
Imports System.IO
Imports Utility
Imports Utility.Extensions

Namespace Scripting
''' <summary>
''' Command RAS Mapper to compute Stored Maps
''' </summary>
Public Class StoreAllMapsCommand
    Inherits Scripting.Command

    Private Const sNoStoredMaps As String = "There are no stored maps setup for this plan."

    Public Overrides ReadOnly Property CommandName As String = "StoreAllMaps"

    ''' <summary>
    ''' File name of the RASMapper file that we're processing 
    ''' </summary>
    Public Property RasMapFilename As String = ""

    ''' <summary>
    ''' Optional result file, when we only want to compute and store maps for a particular result file
    ''' </summary>
    Public Property ResultFilename As String = ""

    Public Sub New()
    End Sub

    ''' <summary>
    ''' An empty result file name means maps are stored for every result in the rasmap file.
    ''' </summary>
    Public Sub New(rmFilename As String, Optional resFilename As String = "")
        Me.RasMapFilename = rmFilename
        Me.ResultFilename = resFilename
    End Sub

    Public Overrides Sub Execute(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
        If prog Is Nothing Then
            prog = Global.Utility.Progress.ProgressReporter.None()
        End If
        prog.ReportMessage("Computing Stored Results Maps")
        ' Execute may be called without IsValid, so both files are checked again here.
        If Not File.Exists(RasMapFilename) Then
            prog.ReportError("RasMapFilename " & RasMapFilename.InSingleQuotes & " does not exist.")
            Return
        End If

        If Not String.IsNullOrEmpty(ResultFilename) AndAlso Not File.Exists(ResultFilename) Then
            prog.ReportError("ResultFilename " & ResultFilename.InSingleQuotes & " does not exist.")
            Return
        End If

        ' Disposing the helper restores the earlier shared SRS file name, even after an early
        ' Return or an exception. If no usable SRS is already set, the helper reads it from this
        ' rasmap file.
        Using sHelper As SetSRSHelper = New SetSRSHelper(RasMapFilename)

            ' Load the ras map filename into the Shared Data namespace
            SharedData.RasMapFilename = RasMapFilename

            Dim totalMapsDone As Integer = 0

            ' XElement.Load throws on unreadable XML, and that exception is not caught in this
            ' method.
            Dim xDoc As XElement = XElement.Load(RasMapFilename)
            If xDoc Is Nothing Then
                prog.ReportError("Malformed Rasmap file " & RasMapFilename.InSingleQuotes)
                Return
            End If

            ' Use linq to query for all ras results that match the result filename specified.
            Dim xRes As XElement = xDoc.Element("Results")
            If xRes Is Nothing Then
                prog.ReportError("Malformed Rasmap file " & RasMapFilename.InSingleQuotes)
                Return
            End If

            ' Result layers without a Filename attribute are skipped without a message.
            For Each xEle As XElement In xRes.Elements("Layer")
                Dim xAttr As XAttribute = xEle.Attribute("Filename")
                If xAttr Is Nothing Then
                    Continue For
                End If
                Dim resFile As String = xAttr.Value
                If Matches(resFile) Then
                    ' Relative paths stored in the rasmap file are resolved against the rasmap
                    ' file's own location.
                    resFile = Utilities.Path.MakeAbsolute(resFile, RasMapFilename)
                Else
                    Continue For
                End If
                If Not File.Exists(resFile) Then
                    prog.ReportError("Result file does not exist " & resFile.InSingleQuotes)
                Else
                    ' Each result is handled in its own Try block, so one failing result does not
                    ' stop the others.
                    Try
                        Dim layerName As String = RASResults.PlanLayerName(resFile)
                        Dim res As RASResults = New RASResults(resFile)

                        ' Continue For here moves on to the next result layer and skips the count
                        ' message below.
                        If res.Geometry.Terrain Is Nothing Then
                            prog.ReportError("No Terrain association found for " & Path.GetFileName(resFile).InSingleQuotes)
                            Continue For
                        End If

                        ' Example: if 3 maps were stored before this result and 2 are stored now,
                        ' the message below reports 2.
                        Dim befCount As Integer = totalMapsDone
                        ' CStr of a missing Type attribute gives Nothing, so child layers without
                        ' a type are left out.
                        For Each mapEle As XElement In From lyr As XElement In xEle.Elements("Layer") Where CStr(lyr.Attribute("Type")) = "RASResultsMap"
                            Dim resmap As RASResultsMap = New RASResultsMap(res)
                            ' We serialized this using the Utility.Systems.XML library, not this library
                            ' So, deserialize it back then
                            Dim tempDoc As XmlDocument = New XmlDocument()
                            ' RASResultsMap.XMLLoad takes an XmlElement, so the LINQ element is
                            ' read into a temporary XmlDocument node.
                            Dim xmldocNode As XmlNode = tempDoc.ReadNode(mapEle.CreateReader)
                            resmap.XMLLoad(TryCast(xmldocNode, XmlElement))
                            ' Only maps whose output mode is a stored type are computed; other map
                            ' layers are skipped.
                            If Not resmap.OutputModeIsStoredType Then
                                Continue For
                            End If

                            ' If StoreMap returns False, the map is not counted and no message is
                            ' added here.
                            Try
                                If resmap.StoreMap(prog) Then
                                    totalMapsDone += 1
                                End If
                            Catch ex As Exception
                                prog.ReportError("Store-Map error from " & Path.GetFileName(resFile).InSingleQuotes & ", " & ex.Message)
                            End Try
                        Next
                        prog.ReportMessage((totalMapsDone - befCount).ToString() & " Maps generated for " & Path.GetFileName(resFile).InSingleQuotes)
                    Catch ex As Exception
                        prog.ReportError("Result error " & resFile.InSingleQuotes & ", " & ex.Message)
                    End Try
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' With no ResultFilename every layer matches. Otherwise only file names are compared, ignoring
    ''' folders and case. Example: C:\run\Plan.p01.hdf matches .\PLAN.p01.hdf.
    ''' </summary>
    Private Function Matches(resFileXML As String) As Boolean
        If String.IsNullOrEmpty(ResultFilename) Then
            Return True
        End If
        If Path.GetFileName(resFileXML).ToLowerInvariant() = Path.GetFileName(ResultFilename).ToLowerInvariant() Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Empty values are not written, so a reloaded command keeps its default empty string.
    ''' </summary>
    Protected Overrides Sub XMLSaveTags(ele As XElement)
        If Not String.IsNullOrEmpty(RasMapFilename) Then
            ele.Add(New XElement("RasMapFilename", RasMapFilename))
        End If

        If Not String.IsNullOrEmpty(ResultFilename) Then
            ele.Add(New XElement("ResultFilename", ResultFilename))
        End If
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)
        Dim gfEle As XElement = ele.Element("RasMapFilename")
        If gfEle IsNot Nothing Then RasMapFilename = gfEle.Value

        Dim rfEle As XElement = ele.Element("ResultFilename")
        If rfEle IsNot Nothing Then ResultFilename = rfEle.Value
    End Sub

    ''' <summary>
    ''' Both checks run, so when both files are missing two messages are added and False is
    ''' returned.
    ''' </summary>
    Public Overrides Function IsValid(errorMessages As List(Of String)) As Boolean
        Dim isFileOK As Boolean = True
        If Not File.Exists(RasMapFilename) Then
            errorMessages.Add("RasMapFilename " & RasMapFilename.InSingleQuotes & " does not exist.")
            isFileOK = False
        End If

        If String.IsNullOrEmpty(ResultFilename) Then
            Return isFileOK
        Else
            If File.Exists(ResultFilename) Then
                Return isFileOK
            End If
            errorMessages.Add("ResultFilename " & ResultFilename.InSingleQuotes & " does not exist.")
            Return False
        End If
    End Function
End Class
End Namespace
