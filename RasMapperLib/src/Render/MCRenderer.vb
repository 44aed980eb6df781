' Base for renderers that gather Monte Carlo run results. The constructor derives a file suffix
' from the main results file, scans a run folder beside it, and opens one RASResults for each run
' whose file exists, keeping them in _mcRuns for subclasses.
Imports H5Assist
Imports RasMapperLib.Mapping

Namespace Render
Public Class MCRenderer
    Inherits Renderer

    Protected _suffix As String
    Protected _mcRuns As List(Of MCRun)

    Protected Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
        MyBase.New(res, cache, False, False)
        _mcRuns = New List(Of MCRun)()
        ' The suffix is the last two dot-separated parts of the name; for example a.b.c.hdf splits
        ' into four parts and gives .c.hdf. Fewer than three parts is rejected.
        Dim splits As String() = System.IO.Path.GetFileName(_hdfFilename).Split("."c)
        If splits.Count < 3 Then
            Throw New Exception("Bad results filename: " & _hdfFilename)
        End If
        _suffix = "." & splits(splits.Count - 2) & "." & splits(splits.Count - 1)
        Dim runsDir As String = System.IO.Path.GetDirectoryName(_hdfFilename) & System.IO.Path.DirectorySeparatorChar & "run"
        If Not System.IO.Directory.Exists(runsDir) Then
            Throw New Exception("No Monte Carlo runs found")
        End If
        For Each MCRdir As String In System.IO.Directory.GetDirectories(runsDir)
            Dim MCRidx As String = (New System.IO.DirectoryInfo(MCRdir)).Name
            ' Each run file is expected as run, then the folder name, then the suffix; folders
            ' lacking it are skipped, so _mcRuns can end up empty without an error.
            Dim hdfName As String = MCRdir & System.IO.Path.DirectorySeparatorChar & "run" & MCRidx & _suffix
            If Not System.IO.File.Exists(hdfName) Then Continue For
            ' Add a new Monte Carlo run that will be visited, and open its results object
            _mcRuns.Add(New MCRun(hdfName))
        Next
    End Sub

    ''' <summary>
    ''' Pairs a run's file path with its results, which are opened at construction.
    ''' </summary>
    Protected Class MCRun
        Public OutputFile As String
        Public Result As RASResults
        Public Sub New(filename As String)
            OutputFile = filename
            Result = New RASResults(filename)
        End Sub
    End Class

End Class
End Namespace
