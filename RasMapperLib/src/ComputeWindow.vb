''' <summary>
''' The progress viewer of an IAmComputable: Initialize hands it this window, Run does the work on a
''' background thread while lines, timings and percent progress show here, and Complete runs on
''' the window's thread once Run ends without cancelling. Closing a running window cancels it.
''' </summary>
Public Class ComputeWindow
    Inherits System.Windows.Forms.Form
    Implements RasMapperLib.Progress.IDisplayProgress

    ''' <summary>The message is left-aligned in 80 characters and the time is right-aligned in 10.</summary>
    Private Const StopwatchStringFormat As String = "{0, -80} | {1, 10}"
    Private Const Barrier As String = "---------------------------------------------------------------------------------------------"

    Private WithEvents btnClose As Button
    Private rtb As RichTextBox
    Private progBar As ProgressBar
    Private lblHeader As Label

    Private _computable As RasMapperLib.Progress.IAmComputable
    Private _worker As Threading.Thread
    ''' <summary>
    ''' Set only by Me_FormClosing on the window's thread. The worker's cancel function reads it,
    ''' and OnFinished skips Complete and closes the window when it is set.
    ''' </summary>
    Private _cancelRequested As Boolean = False
    ''' <summary>
    ''' Written by AddBarrier as a separator line between sections of the log.
    ''' </summary>
    Private _finished As Boolean = True
    Private _activeProcess As Process
    ''' <summary>
    ''' Shared by StepStart and StepStop, so a step started inside another step replaces the outer
    ''' step's label.
    ''' </summary>
    Private _stepText As String = ""
    ''' <summary>
    ''' Digits GDALProgressReporter has collected since the last non-digit character.
    ''' </summary>
    Private _gdalLine As New Text.StringBuilder

    Public Sub New()
        InitializeComponent()
    End Sub

    Public ReadOnly Property WasCancelled As Boolean
        Get
            Return _cancelRequested
        End Get
    End Property

    ''' <summary>Runs the computable in a new window that is not modal; returns at once.</summary>
    Public Shared Sub StartRun(computable As RasMapperLib.Progress.IAmComputable, owner As Control)
        Dim w As New ComputeWindow()
        If owner IsNot Nothing Then w.PositionWindow(owner.FindForm())
        ' Initialize gets the window before the worker starts, so the computable can report to it
        ' from its first step.
        computable.Initialize(w)
        w._computable = computable
        ' The worker starts only once the window is on screen, so the BeginInvoke calls from the
        ' worker have a window handle to post to.
        AddHandler w.Shown, Sub() w.StartWorker()
        ' FindForm gives the form holding the owner control; with no owner the window is shown
        ' without one.
        Dim ownerForm = If(owner Is Nothing, Nothing, owner.FindForm())
        If ownerForm IsNot Nothing Then w.Show(ownerForm) Else w.Show()
    End Sub

    ''' <summary>Runs the computable with this window shown modally; returns when the window closes.</summary>
    Public Sub Run(computable As RasMapperLib.Progress.IAmComputable) Implements RasMapperLib.Progress.IDisplayProgress.Run
        computable.Initialize(Me)
        _computable = computable
        AddHandler Shown, Sub() StartWorker()
        ShowDialog()
    End Sub

    Private Sub StartWorker()
        _finished = False
        ' Run happens off the window's thread so the window can repaint and take the cancel click.
        ' IsBackground lets the process exit without waiting for this thread.
        _worker = New Threading.Thread(
            Sub()
                Dim ok As Boolean = True
                Try
                    Dim wrapped = TryCast(_computable, Computable)
                    If wrapped IsNot Nothing Then
                        ' A wrapped action gets a ProgressReporter whose progress drives the bar;
                        ' Computable.Run builds it and sends its messages to AddLine (Initialize gave it this window).
                        wrapped.Run(AddressOf PercentProgress, Function() _cancelRequested)
                    Else
                        _computable.Run(AddressOf PercentProgress, Function() _cancelRequested)
                    End If
                Catch ex As Exception
                    ' Any exception ends the run as failed: the message is shown in red and
                    ' Complete is not called.
                    ok = False
                    AddLine("Error: " & ex.Message, Color.Red)
                End Try
                ' OnFinished touches controls, so it is posted to the window's thread.
                If Not IsDisposed Then BeginInvoke(Sub() OnFinished(ok))
            End Sub)
        _worker.IsBackground = True
        _worker.Start()
    End Sub

    Private Sub OnFinished(ok As Boolean)
        ' Complete runs only after a run with no exception and no cancel. An exception from
        ' Complete is shown, and the window still becomes closable.
        If ok AndAlso Not _cancelRequested Then
            Try
                _computable.Complete()
            Catch ex As Exception
                AddLine("Error: " & ex.Message, Color.Red)
            End Try
        End If
        ' Setting _finished before Close lets Me_FormClosing allow the close that a cancel request
        ' asked for.
        _finished = True
        btnClose.Enabled = True
        btnClose.Text = "Close"
        Cursor = Cursors.Default
        ' A cancel started by closing the window finishes that close here, once the worker is
        ' done.
        If _cancelRequested Then Close()
    End Sub

    Private Sub InitializeComponent()
        lblHeader = New Label()
        progBar = New ProgressBar()
        rtb = New RichTextBox()
        btnClose = New Button()
        SuspendLayout()
        lblHeader.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        lblHeader.Location = New System.Drawing.Point(12, 9)
        lblHeader.Size = New Size(660, 18)
        progBar.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        progBar.Location = New System.Drawing.Point(12, 30)
        progBar.Size = New Size(660, 20)
        rtb.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        rtb.Location = New System.Drawing.Point(12, 58)
        rtb.Size = New Size(660, 300)
        rtb.ReadOnly = True
        rtb.BackColor = Color.White
        rtb.WordWrap = False
        rtb.Font = New Font(FontFamily.GenericMonospace, 8.25F)
        btnClose.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnClose.Location = New System.Drawing.Point(597, 366)
        btnClose.Size = New Size(75, 23)
        btnClose.Text = "Cancel"
        ClientSize = New Size(684, 401)
        Controls.Add(lblHeader)
        Controls.Add(progBar)
        Controls.Add(rtb)
        Controls.Add(btnClose)
        MinimumSize = New Size(400, 250)
        Name = "ComputeWindow"
        Text = "Compute Window"
        ResumeLayout(False)
    End Sub

    ''' <summary>Runs the action on the window's thread (at once when already there).</summary>
    Private Sub OnUI(action As Action)
        If IsDisposed Then Return
        ' InvokeRequired is True on the worker thread, so the action is posted without waiting for
        ' it; on the window's thread it runs at once.
        If InvokeRequired Then
            BeginInvoke(action)
        Else
            action()
        End If
    End Sub

    Public Sub AddLine(line As String, Optional color As Color? = Nothing) Implements RasMapperLib.Progress.IDisplayProgress.AddLine
        Dim c = If(color.HasValue, color.Value, Drawing.Color.Black)
        OnUI(Sub() AppendText(line & Environment.NewLine, c))
    End Sub

    Public Sub AddChar(ch As Char, Optional color As Color? = Nothing) Implements RasMapperLib.Progress.IDisplayProgress.AddChar
        Dim c = If(color.HasValue, color.Value, Drawing.Color.Black)
        OnUI(Sub() AppendText(ch.ToString(), c))
    End Sub

    Private Sub AppendText(text As String, c As Color)
        ' Putting an empty selection at the end makes SelectionColor apply only to the appended
        ' text; the colour is reset afterwards so later text does not inherit it.
        rtb.SelectionStart = rtb.TextLength
        rtb.SelectionLength = 0
        rtb.SelectionColor = c
        rtb.AppendText(text)
        rtb.SelectionColor = rtb.ForeColor
        rtb.ScrollToCaret()
    End Sub

    Public Sub PercentProgress(prog As Integer) Implements RasMapperLib.Progress.IDisplayProgress.PercentProgress
        ' ProgressBar.Value throws outside its range (0 to 100 as built here), so the value is
        ' clamped; for example, 120 shows as 100.
        OnUI(Sub() progBar.Value = Math.Max(0, Math.Min(100, prog)))
    End Sub

    ''' <summary>
    ''' GDAL writes its progress as "0...10...20" one character at a time; the numbers become the
    ''' percent shown, and a line end starts over.
    ''' </summary>
    Public Sub GDALProgressReporter(c As Char) Implements RasMapperLib.Progress.IDisplayProgress.GDALProgressReporter
        ' For "0...10...", the digits '1' and '0' are collected, then the following '.' parses 10
        ' and reports it. A digit run at the very end waits for the next non-digit character.
        If Char.IsDigit(c) Then
            _gdalLine.Append(c)
        Else
            If _gdalLine.Length > 0 Then
                Dim pct As Integer
                If Integer.TryParse(_gdalLine.ToString(), pct) Then PercentProgress(pct)
                _gdalLine.Clear()
            End If
        End If
    End Sub

    Public Sub PositionWindow(frm As Form) Implements RasMapperLib.Progress.IDisplayProgress.PositionWindow
        If frm Is Nothing Then Return
        StartPosition = FormStartPosition.Manual
        ' Centres over frm. For example, frm 1000 wide and this window 700 gives frm.Left + 150; a
        ' window wider than frm sits at frm.Left instead of left of it.
        Location = New System.Drawing.Point(frm.Left + Math.Max(0, (frm.Width - Width) \ 2), frm.Top + Math.Max(0, (frm.Height - Height) \ 2))
    End Sub

    ''' <summary>Lists the files and whether each still exists.</summary>
    Public Sub CleanFilesPrintStatus(files As List(Of String)) Implements RasMapperLib.Progress.IDisplayProgress.CleanFilesPrintStatus
        If files Is Nothing Then Return
        For Each f In files
            If IO.File.Exists(f) Then
                AddLine(vbTab & f, Drawing.Color.Black)
            Else
                AddLine(vbTab & f & " (not found)", Drawing.Color.Red)
            End If
        Next
    End Sub

    Public Sub SetHeaderText(text As String) Implements RasMapperLib.Progress.IDisplayProgress.SetHeaderText
        OnUI(Sub()
                 Me.Text = text
                 lblHeader.Text = text
             End Sub)
    End Sub

    Public Sub AddBarrier() Implements RasMapperLib.Progress.IDisplayProgress.AddBarrier
        AddLine(Barrier)
    End Sub

    Public Sub AddTimeFormattedLine(desc As String, timeMsg As String, Optional color As Color? = Nothing) Implements RasMapperLib.Progress.IDisplayProgress.AddTimeFormattedLine
        AddLine(String.Format(StopwatchStringFormat, desc, timeMsg), color)
    End Sub

    Public Sub StepStart(sw As Stopwatch, text As String) Implements RasMapperLib.Progress.IDisplayProgress.StepStart
        _stepText = text
        sw.Restart()
    End Sub

    Public Sub StepStop(sw As Stopwatch) Implements RasMapperLib.Progress.IDisplayProgress.StepStop
        sw.Stop()
        AddTimeFormattedLine(_stepText, FormatElapsed(sw.Elapsed))
    End Sub

    ''' <summary>
    ''' If action throws, StepStop is skipped and no time line is written for that step.
    ''' </summary>
    Public Sub TimeIt(label As String, action As Action) Implements RasMapperLib.Progress.IDisplayProgress.TimeIt
        Dim sw As New Stopwatch
        StepStart(sw, label)
        action.Invoke()
        StepStop(sw)
    End Sub

    ''' <summary>The outside process running now; cancelling the window ends it.</summary>
    Public Sub SetActiveProcess(proc As Process) Implements RasMapperLib.Progress.IDisplayProgress.SetActiveProcess
        _activeProcess = proc
    End Sub

    Private Shared Function FormatElapsed(ts As TimeSpan) As String
        ' Under a minute shows seconds to two decimals, e.g. 12.345 s gives "12.35 sec". Otherwise
        ' it shows hours:minutes:seconds, e.g. 3725 s gives "1:02:05"; hours are total hours, so
        ' they can pass 24.
        If ts.TotalSeconds < 60 Then Return ts.TotalSeconds.ToString("0.00") & " sec"
        Return CInt(Math.Floor(ts.TotalHours)).ToString() & ":" & ts.Minutes.ToString("00") & ":" & ts.Seconds.ToString("00")
    End Function

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' While a run is going, closing is refused and turned into a cancel request. A second
        ' close during cancelling is ignored, and OnFinished closes the window once the worker
        ' returns.
        If _finished Then Return
        e.Cancel = True
        If _cancelRequested Then Return
        _cancelRequested = True
        btnClose.Enabled = False
        Cursor = Cursors.WaitCursor
        AddLine("Canceling...", Drawing.Color.Red)
        Try
            ' The outside process is ended so a worker waiting on it can return; an exception from
            ' HasExited or Kill is ignored.
            If _activeProcess IsNot Nothing AndAlso Not _activeProcess.HasExited Then _activeProcess.Kill()
        Catch
        End Try
    End Sub

End Class
