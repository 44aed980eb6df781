' Records the map display as a video by saving each frame as a numbered PNG and later encoding the
' sequence with ffmpeg. StartRecordingVideo resets the frame counter and clears old frames.
' SaveNextFrame then writes each bitmap under the next five-digit index. StopRecordingVideo asks
' for encoding options, runs ffmpeg on that numbered sequence, and reports its output. Frames are
' deleted after a successful encode or a cancelled dialog, and kept when ffmpeg fails.
Imports RasMapperLib.Utilities
Imports RasMapperLib.CustomContours
Imports System.Threading
Imports System.IO

Partial Public Class RASMapper
    Inherits System.Windows.Forms.Form

    Public Property DisablePlotLayers As Boolean

    Public ReadOnly Property IsEditing As Boolean
        Get
            Return Editor IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property Editor As EditLayers.FeatureEditor
        Get
            Return _activeEditor
        End Get
    End Property

    Public Property AnimationDelayMS As Integer

    ''' <summary>
    ''' Frames from an earlier session are deleted so the numbered input sequence for ffmpeg starts
    ''' again at zero.
    ''' </summary>
    Private Sub StartRecordingVideo()
        _recordingVideo = True
        _imgNum = 0
        CleanVideoImages()
    End Sub

    Private Sub CleanVideoImages()
        ' Only files matching rasimg*.png are removed, so any other files in the folder stay.
        If Directory.Exists(_saveRecordedPNGTo) Then
            For Each imageFile As String In Directory.GetFiles(_saveRecordedPNGTo, "rasimg*.png")
                File.Delete(imageFile)
            Next
        End If
    End Sub

    Private Sub StopRecordingVideo()
        _imgNum = 0
        _recordingVideo = False
        If Directory.Exists(_saveRecordedPNGTo) Then
            Dim outFile As String = ""
            Dim fileIndex As Integer = 0
            ' Probes out0.wmv, out1.wmv and so on; if out0 and out1 exist, out2.wmv is chosen, so
            ' earlier videos are not overwritten.
            Do
                outFile = "out" & fileIndex.ToString() & ".wmv"
                outFile = _saveRecordedPNGTo & outFile
                If Not File.Exists(outFile) Then
                    Exit Do
                End If
                fileIndex += 1
            Loop
            ' The quotes keep paths containing spaces together as single command-line arguments.
            outFile = """" & outFile & """"
            ' The %05d pattern matches the five-digit frame names written by SaveNextFrame.
            Dim inputPattern As String = """" & _saveRecordedPNGTo & "rasimg%05d.png"""
            Dim options As New FFMpegOptions(Me)
            options.ShowDialog()
            ' Cancelling the options dialog discards the recorded frames.
            If Not options.Success Then
                CleanVideoImages()
                Return
            End If
            Dim ffParams As String = options.GetFFMpegParams()
            Dim arguments As String = "-i " & inputPattern & " " & ffParams & " " & outFile
            Dim proc As New Process()
            Dim startInfo As New ProcessStartInfo(_ffmpegEXE, arguments)
            startInfo.CreateNoWindow = True
            startInfo.UseShellExecute = False
            startInfo.RedirectStandardOutput = True
            startInfo.RedirectStandardError = True
            proc.StartInfo = startInfo
            proc.Start()
            ' Stdout is read asynchronously while stderr is read synchronously, so neither full
            ' pipe can block ffmpeg.
            Dim outTask As Task(Of String) = proc.StandardOutput.ReadToEndAsync()
            Dim errText As String = proc.StandardError.ReadToEnd()
            proc.WaitForExit()
            Dim outText As String = outTask.Result
            Dim exitCode As Integer = proc.ExitCode
            proc.Dispose()
            If exitCode <> 0 Then
                ' The recorded frames are kept so the video can be encoded again.
                MessageBox.Show("Video could not be created (exit code " & exitCode.ToString() & "). Frames were kept in " & _saveRecordedPNGTo & Environment.NewLine & "Out: " & Environment.NewLine & outText & Environment.NewLine & "Error: " & Environment.NewLine & errText)
                Return
            End If
            MessageBox.Show("Video created at " & outFile & Environment.NewLine & "Out: " & Environment.NewLine & outText & Environment.NewLine & "Error: " & Environment.NewLine & errText)
            CleanVideoImages()
        End If
    End Sub

    Private Sub SaveNextFrame(bmp As Bitmap)
        ' The folder check runs only for the first frame.
        If _imgNum = 0 AndAlso Not Directory.Exists(_saveRecordedPNGTo) Then
            Directory.CreateDirectory(_saveRecordedPNGTo)
        End If
        ' The folder path is joined directly, so it must end with a separator; frame 42 becomes
        ' rasimg00042.png.
        Dim fileName As String = _saveRecordedPNGTo & "rasimg" & _imgNum.ToString("D5") & ".png"
        bmp.Save(fileName, System.Drawing.Imaging.ImageFormat.Png)
        _imgNum += 1
    End Sub
End Class
