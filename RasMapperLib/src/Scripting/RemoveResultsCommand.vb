' Copies an HDF5 file to a new destination without its top-level "Results" group. A reader on the
' source and a writer on the destination are opened together. Every other root group is copied
' under the same path, and then the root attributes are copied. Only after both files are closed,
' and only when the two files sit in different directories, are the geometry's associated-file
' references rewritten for the new location. Arguments come from keyed pairs, from exactly two
' positional values, or from XML.
Imports System.Collections.Generic
Imports System.IO
Imports H5Assist
Imports System.Xml.Linq
Imports RasMapperLib.Scripting
Imports Utility.Extensions
Imports Utility.Systems
Imports Utility.Files

Namespace Scripting
    Public Class RemoveResultsCommand
        Inherits Command

        ''' <summary>
        ''' Shared key for script arguments and the XML element.
        ''' </summary>
        Public Const sSource As String = "Source"
        ''' <summary>
        ''' Shared key for script arguments and the XML element.
        ''' </summary>
        Public Const sDestination As String = "Destination"

        Private _CommandName As String = "RemoveResults"

        Public Overrides ReadOnly Property CommandName() As String
            Get
                Return _CommandName
            End Get
        End Property

        Public Property SourceFilename As String

        Public Property DestinationFilename As String

        Public Overrides Sub Execute(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
            If prog Is Nothing Then
                prog = Global.Utility.Progress.ProgressReporter.None
            End If
            If ValidateArguments(prog) = False Then
                prog.ReportMessage("Error executing: " & CommandName, Global.Utility.Progress.MessageType.Error_)
                Return
            End If

            'Else execute
            prog.ReportMessage("Removing Results from file ...", Global.Utility.Progress.MessageType.Error_)
            Try
                Dim groups As List(Of String)
                Using h5rdr As New H5Assist.H5Reader(SourceFilename)
                    ' Only the group names directly under the root are listed, and they decide
                    ' what gets copied.
                    groups = h5rdr.GetGroupNames("/")

                    Using h5wtr As New H5Assist.H5Writer(DestinationFilename)
                        For Each grp In groups
                            ' The comparison is exact and case-sensitive, so only a group named
                            ' exactly "Results" is dropped.
                            If grp = "Results" Then
                                Continue For
                            End If

                            h5rdr.CopyTo(h5wtr, grp, grp)
                        Next
                        ' The root attributes are copied after all groups, so the destination root
                        ' carries the source's file-level attributes.
                        h5rdr.CopyAttributesTo(h5wtr, "/", "/")
                    End Using
                End Using

                'Fix associated filename records
                If System.IO.Path.GetDirectoryName(SourceFilename).ToLower = System.IO.Path.GetDirectoryName(DestinationFilename).ToLower Then
                    'Nothing more to do, we don't need to change locations of associations
                Else
                    ' This runs after both Using blocks, so neither HDF5 handle is still open.
                    ' Full paths are passed, so relative arguments resolve against the current
                    ' directory. The directory test ignores case.
                    RASGeometry.UpdateAssociatedFilenames(IO.Path.GetFullPath(SourceFilename), IO.Path.GetFullPath(DestinationFilename))
                End If

            Catch ex As Exception
                ' Only the exception message is reported, and the destination may be left partly
                ' written.
                prog.ReportMessage("Error executing: " & CommandName & ": " & ex.Message, Global.Utility.Progress.MessageType.Error_)
            End Try
        End Sub

        Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
            ' Keys that match neither name are ignored.
            For Each kvp In kvpArgs
                If kvp.Key.RoughlyEquals(sSource) Then
                    SourceFilename = kvp.Value
                ElseIf kvp.Key.RoughlyEquals(sDestination) Then
                    DestinationFilename = kvp.Value
                End If
            Next

            'Maybe there is no file arguments, but two plain args
            If (String.IsNullOrEmpty(SourceFilename) Or String.IsNullOrEmpty(DestinationFilename)) AndAlso otherArgs.Count = 2 Then
                ' Both values are overwritten, even one already set by key. For example, with
                ' Source=a.hdf and positional {x, y}, the result is Source=x and Destination=y.
                SourceFilename = otherArgs.First
                DestinationFilename = otherArgs.Last
            End If

            Execute(prog)
        End Sub

        Protected Overrides Sub XMLSaveTags(ele As XElement)
            If Not String.IsNullOrEmpty(SourceFilename) Then
                ele.Add(New XElement(sSource, SourceFilename))
            End If
            ' Each path is written only when set, so a load keeps any value that was never saved.
            If Not String.IsNullOrEmpty(DestinationFilename) Then
                ele.Add(New XElement(sDestination, DestinationFilename))
            End If
        End Sub

        Protected Overrides Sub XMLLoadTags(ele As XElement)
            Dim xe As XElement = ele.ElementCaseInsensitive(sSource)
            If Not xe Is Nothing Then
                SourceFilename = xe.Value
            End If
            xe = ele.ElementCaseInsensitive(sDestination)
            If Not xe Is Nothing Then
                DestinationFilename = xe.Value
            End If
        End Sub

        ''' <summary>
        ''' No message is reported here, so callers see only Execute's generic error.
        ''' </summary>
        Public Overrides Function ValidateArguments(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
            If String.IsNullOrEmpty(SourceFilename) Then Return False
            If Not Global.Utility.Files.Paths.FileExistsLong(SourceFilename) Then Return False
            If String.IsNullOrEmpty(DestinationFilename) Then Return False
            ' This blocks an in-place copy only when both strings match ignoring case; two
            ' spellings of the same file, such as relative and absolute, still pass.
            If SourceFilename.ToLower = DestinationFilename.ToLower Then Return False
            ' The destination only has to be a valid path; it need not exist yet and will be
            ' created by the writer.
            If Global.Utility.Files.Paths.IsValidPath(DestinationFilename) = False Then Return False

            Return True
        End Function
    End Class
End Namespace
