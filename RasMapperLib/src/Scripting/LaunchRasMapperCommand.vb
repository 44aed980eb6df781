' Starts rasmapper.exe from the folder of this library, passing a list of files to open. The file
' list survives XML round trips as repeated File elements, and LaunchWith is a shortcut that fills
' the list and runs the command at once.
Imports Utility
Imports System.Diagnostics
Imports System.Xml.Linq
Imports RasMapperLib.Scripting
Imports Utility.Extensions

Namespace Scripting
''' <summary>
''' Command to launch RAS Mapper from the command line. Also 
''' to enter scripting mode in RAS Mapper.
''' </summary>
Public Class LaunchRasMapperCommand
    Inherits Scripting.Command

    Public Overrides ReadOnly Property CommandName As String = "LaunchRasMapper"


    Public Sub New()
        ' The list is created here so that LaunchWith and XMLLoadTags can add to it straight away.
        Files = New List(Of String)
    End Sub

    ''' <summary>
    ''' Filenames to open up during startup (optionally)
    ''' </summary>
    Public Property Files As List(Of String)

    Public Overrides Sub Execute(Optional prog As Global.Utility.Progress.ProgressReporter = Nothing)
        Dim p As Process = New Process()

        Dim exe As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), "rasmapper.exe")
        Dim args As String = " "

        ' The quoted file names are joined with a single space; an empty list starts the program
        ' with no arguments.
        Dim psi As ProcessStartInfo = New ProcessStartInfo(exe, String.Join(args, From str In Files Select str.InDoubleQuotes))
        psi.CreateNoWindow = True
        psi.UseShellExecute = False
        p.StartInfo = psi
        Try
            p.Start()
        Finally
            ' Disposing releases only this Process object, not the started program, and the
            ' Finally block releases it even when Start throws.
            p.Dispose()
        End Try

    End Sub

    Public Shared Sub LaunchWith(files As IEnumerable(Of String))
        Dim c As New LaunchRasMapperCommand()
        c.Files.AddRange(files)
        c.Execute()
    End Sub

    Protected Overrides Sub XMLSaveTags(ele As XElement)
        ' Store the filenames as elements
        For Each File As String In Files
            ele.Add(New XElement("File", File))
        Next
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)
        ' Loaded names are appended, so the list keeps any files it already held. Through
        ' ExecuteWith the dictionary holds at most one File key, so only one file can arrive that
        ' way.
        For Each File As XElement In ele.Elements("File")
            Files.Add(File.Value)
        Next

    End Sub

    Public Overrides Function IsValid(messages As List(Of String)) As Boolean
        ' Any list, including an empty one, is accepted.
        Return True
    End Function
End Class
End Namespace
