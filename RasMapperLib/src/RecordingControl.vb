' Records a sequence of frames as PNG images and turns them into a video with an external ffmpeg
' executable. Frames passed to SaveNextFrame are written into OutputDir as rasimg00000.png,
' rasimg00001.png and so on, while the record and pause buttons drive the RecordingVideo flag.
' Stopping builds the ffmpeg command from the codec, quality and slowdown settings, encodes the
' images into a new outN.wmv, then deletes them. Settings are copied from an FFMpegOptions form
' when the control loads.
Imports System.Drawing.Imaging
Imports System.IO
Imports Utility.Files.Paths
Public Class RecordingControl
    Private Const DefaultParams As String = " -loglevel warning -nostdin " 'https://www.reddit.com/r/ffmpeg/comments/edgueq/logging_cmd_output/
    Private Const CodecParam As String = "-c:v "

    Public SelectedCodec As String
    Public CodecQuality As Integer
    Public SlowFactor As Single = 1 'acceptable range (0,inf)
    Private _recordingVideo As Boolean = False
    Public Property RecordingVideo As Boolean
        Get
            Return _recordingVideo
        End Get
        Private Set(value As Boolean)
            _recordingVideo = value
        End Set
    End Property
    ''' <summary>
    ''' Number of frames saved in the current recording. It is both the next image's index and the
    ''' basis of the elapsed time, and zero means nothing has been captured.
    ''' </summary>
    Private _imgNum As Integer = 0
    Private _ownerForm As Form
    Public Sub New(Optional ownerForm As Form = Nothing)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        _ownerForm = ownerForm
    End Sub
    Public Success As Boolean = False
    Private Sub RecordingControl_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        BtnPause.Enabled = False
        BtnRecord.Enabled = True
        _ffmpegoptions = New FFMpegOptions(Me)
        If _ffmpegoptions.TBBrowseFFMPEG.Text = "" Then
            _ffmpegoptions.Show()
            _ffmpegoptions.WindowState = FormWindowState.Normal
            _ffmpegoptions.BringToFront()
        End If

        FFMPEGLocation = _ffmpegoptions.TBBrowseFFMPEG.Text
        OutputDir = _ffmpegoptions.TBBrowseOutput.Text
        SelectedCodec = _ffmpegoptions.CBCodecName.Text
        ' Parsed with the invariant culture so a decimal point reads the same under any regional
        ' setting; non-numeric text throws here.
        SlowFactor = Single.Parse(_ffmpegoptions.TBSlowdownFactor.Text, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture)
        CodecQuality = _ffmpegoptions.CBCodecQuality.Text
        If FFMPEGLocation <> "" Then
            BtnRecord.Enabled = True
        End If
    End Sub

    Private Function StartRecordingVideo() As Boolean
        If FFMPEGLocation = "" Then
            BtnPause.Enabled = False
            Return False
        End If
        RecordingVideo = True
        'set the image number for writing back to 0
        _imgNum = 0
        CleanVideoImages()
        Return True
    End Function

    Private Sub CleanVideoImages()
        'remove our temp images if the directory exists
        If Directory.Exists(OutputDir) Then
            For Each img In Directory.GetFiles(OutputDir, "rasimg*.png")
                File.Delete(img)
            Next
        End If
    End Sub

    Private Sub StopRecordingVideo()
        RecordingVideo = False

        ' With no frames saved there is nothing to encode, so stopping only clears the flag.
        If _imgNum = 0 Then Exit Sub
        _imgNum = 0 'so we can start recording again and have our elapsedtime correct
        LElapsedTime.Text = "00:00:000"
        If Not Directory.Exists(OutputDir) Then Exit Sub

        Dim vid As String = ""
        ' Picks the first outN.wmv name not already present: if out0.wmv and out1.wmv exist, the
        ' video becomes out2.wmv. OutputDir is joined by plain concatenation here and in
        ' SaveNextFrame, so it must end with a path separator.
        For num As Integer = 0 To Integer.MaxValue
            vid = "out" & num.ToString() & ".wmv"
            vid = OutputDir & vid
            If Not FileExistsLong(vid) Then Exit For ' make sure our vid image doesn't exist
        Next
        vid = """" & vid & """"

        Dim infile = """" & OutputDir & "rasimg%05d.png"""

        Dim codecsettings As String = GetFFMpegParams()
        ' With OutputDir C:\v\, libx264, quality 23 and no slowdown, the arguments read: -i
        ' "C:\v\rasimg%05d.png"  -loglevel warning -nostdin -c:v libx264 -crf 23 "C:\v\out0.wmv".
        Dim ffmpegArgs As String = "-i " & infile & " " & codecsettings & " " & vid
        Dim proc As New Process
        Dim staInfo As New ProcessStartInfo(FFMPEGLocation, ffmpegArgs)
        staInfo.CreateNoWindow = True
        staInfo.UseShellExecute = False
        staInfo.RedirectStandardOutput = True
        staInfo.RedirectStandardError = True
        proc.StartInfo = staInfo
        proc.Start()
        ' Standard error is drained asynchronously while standard output is read to the end, so
        ' neither redirected pipe can fill and stall ffmpeg.
        Dim errorsTask = proc.StandardError.ReadToEndAsync()
        Dim output = proc.StandardOutput.ReadToEnd 'both streams writes to "error" (e.g. command not found), even "output" (successful)
        proc.WaitForExit()
        Dim errors = errorsTask.Result
        proc.Dispose()

        MessageBox.Show("Video created at " & vid & Environment.NewLine & "Out: " & Environment.NewLine & output & Environment.NewLine & "Error: " & Environment.NewLine & errors)
        'we cleanup the images
        CleanVideoImages()
    End Sub
    Public FFMPEGLocation As String
    Public OutputDir As String
    Private _ffmpegoptions As FFMpegOptions

    Public Sub SaveNextFrame(bmp As Bitmap)
        Dim elapsedTimeConst As Single = 0.04

        If _imgNum = 0 Then
            ' create the directory
            If Directory.Exists(OutputDir) = False Then Directory.CreateDirectory(OutputDir)
        End If

        ' Elapsed time is frame index × 0.04 s × SlowFactor. For example, frame 50 with SlowFactor
        ' 2 gives 4 s, shown as 00:04:000.
        Dim timespn As TimeSpan = TimeSpan.FromSeconds(_imgNum * elapsedTimeConst * SlowFactor)
        LElapsedTime.Text = timespn.ToString("mm\:ss\:fff")
        ' D5 pads the index to five digits, matching ffmpeg's %05d input pattern and the
        ' rasimg*.png cleanup mask.
        Dim fn As String = (OutputDir & "rasimg" & _imgNum.ToString("D5") & ".png")
        'save the image here
        bmp.Save(fn, Imaging.ImageFormat.Png)
        _imgNum += 1

    End Sub

    Public Function GetFFMpegParams() As String
        Dim settings As String = DefaultParams & CodecParam & SelectedCodec & CodecQualityParam(SelectedCodec) & CodecQuality.ToString() 'DeafaultParams starts with a ' ' (space)

        Dim slow As Single
        ' A slowdown other than 1 adds a setpts filter that multiplies every frame's timestamp, so
        ' 2 plays the video at half speed.
        If Single.TryParse(SlowFactor, slow) AndAlso slow <> 1 Then
            settings &= " -filter:v ""setpts=" & slow.ToString(Globalization.CultureInfo.InvariantCulture) & "*PTS"" "
        End If
        Return settings
    End Function

    Private Function CodecQualityParam(cd As String) As String
        Select Case cd
            Case "libx264"
                Return " -crf " 'one end of the scale is min(0)
            Case "msmpeg4"
                Return " -q:v "
            Case Else
                ' Only these two codec names are mapped; any other throws, and the exception
                ' passes out of GetFFMpegParams and StopRecordingVideo.
                Throw New NotImplementedException
        End Select
    End Function

    Private Sub RecordingControl_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only an active recording asks for confirmation; a paused one has RecordingVideo cleared
        ' and closes without asking.
        If RecordingVideo Then
            If MessageBox.Show("Are you sure you want to cancel your recording? The current recording will be lost.", "Cancel Recording?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                e.Cancel = True
                Exit Sub
            End If
        End If
    End Sub

    Private Sub BtnOptions_Click(sender As Object, e As EventArgs) Handles BtnOptions.Click
        If _ffmpegoptions Is Nothing OrElse _ffmpegoptions.IsDisposed Then _ffmpegoptions = New FFMpegOptions(SelectedCodec, SlowFactor, CodecQuality, OutputDir, Me)
        _ffmpegoptions.Show()
        _ffmpegoptions.WindowState = FormWindowState.Normal
        _ffmpegoptions.BringToFront()
    End Sub

    Private Sub BtnRecord_Click(sender As Object, e As EventArgs) Handles BtnRecord.Click
        If BtnRecord.Enabled = False Then Exit Sub
        If FFMPEGLocation = "" Then
            BtnRecord.Enabled = False 'can't record now, need to tell them where it is
            Exit Sub
        End If
        ' When idle (not recording and pause disabled), this starts a recording. Once pause is
        ' enabled, whether recording or paused, the same button stops it and encodes the video.
        If Not RecordingVideo AndAlso Not BtnPause.Enabled Then
            If StartRecordingVideo() Then
                'true if we STARTED recording video
                BtnPause.Enabled = True
                BtnRecord.Image = My.Resources._stop
                Me.Text = "Recording Tools (RECORDING)"
            Else
                'if somehow FFMPEGLocation = "" then we can't record
                Exit Sub
            End If
        ElseIf BtnPause.Enabled Then
            BtnPause.Enabled = False
            BtnRecord.Image = My.Resources.record
            BtnPause.Image = My.Resources.pause
            Me.Text = "Recording Tools (PROCESSING)"
            Me.StopRecordingVideo()
            Me.Text = "Recording Tools"
        End If
    End Sub

    Private Sub BtnPause_Click(sender As Object, e As EventArgs) Handles BtnPause.Click
        ' Pausing only toggles RecordingVideo and keeps the frame counter, so resumed frames
        ' continue the numbering and the elapsed time.
        If BtnPause.Enabled AndAlso RecordingVideo Then
            Me.Text = "Recording Tools (PAUSED)"
            BtnPause.Image = My.Resources.play
            Me.RecordingVideo = False
        ElseIf BtnPause.Enabled AndAlso Not RecordingVideo Then
            Me.Text = "Recording Tools (RECORDING)"
            BtnPause.Image = My.Resources.pause
            Me.RecordingVideo = True
        Else
            'BtnPause.enabled is false - just do nothing
        End If
    End Sub

End Class
