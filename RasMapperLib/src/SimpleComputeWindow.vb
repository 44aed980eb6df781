''' <summary>
''' A small progress window that runs one task on a background thread with a ProgressReporter:
''' progress goes to the bar, messages to the log (errors red, warnings orange, successes green).
''' Close cancels a running task through the reporter's CancelRequested. Without keepOpen the
''' window closes itself when the task ends, unless an error was reported.
''' </summary>
Public Class SimpleComputeWindow
    Inherits System.Windows.Forms.Form

    Private WithEvents btnClose As Button
    Private rtb As RichTextBox
    Private progBar As ProgressBar

    ''' <summary>
    ''' The task runs on the worker thread, so it must report through the reporter and never touch
    ''' the controls.
    ''' </summary>
    Private ReadOnly _task As Action(Of Global.Utility.Progress.ProgressReporter)
    Private ReadOnly _keepOpen As Boolean
    Private _worker As Threading.Thread
    ''' <summary>
    ''' Written on the UI thread and read from the worker through the reporter's cancel function.
    ''' </summary>
    Private _cancelRequested As Boolean = False
    ''' <summary>
    ''' Set only in OnFinished. FormClosing checks it to decide whether closing must wait.
    ''' </summary>
    Private _finished As Boolean = False
    ''' <summary>
    ''' Set from the worker thread in OnMessage. An error keeps the window open when the task ends.
    ''' </summary>
    Private _hadError As Boolean = False

    Public ReadOnly Property WasCancelled As Boolean
        Get
            ' True once a close was attempted during the run, even if the task then finished
            ' without checking for cancellation.
            Return _cancelRequested
        End Get
    End Property

    ''' <summary>
    ''' Runs the task in a modal progress window and returns when the window closes. owner is the
    ''' control to centre on, or a screen Point for the window's upper-left corner, or Nothing.
    ''' </summary>
    Public Shared Sub Compute(task As Action(Of Global.Utility.Progress.ProgressReporter), title As String, owner As Object, keepOpen As Boolean)
        ' Using disposes the window after ShowDialog returns.
        Using w As New SimpleComputeWindow(task, title, keepOpen)
            If TypeOf owner Is System.Drawing.Point Then
                w.StartPosition = FormStartPosition.Manual
                w.Location = CType(owner, System.Drawing.Point)
                w.ShowDialog()
                Return
            End If
            ' FindForm gives the form holding the control. A hidden or missing owner falls back to
            ' centring on the screen.
            Dim ownerForm As Form = If(TypeOf owner Is Control, CType(owner, Control).FindForm(), Nothing)
            If ownerForm IsNot Nothing AndAlso ownerForm.Visible Then
                w.StartPosition = FormStartPosition.CenterParent
                w.ShowDialog(ownerForm)
            Else
                w.StartPosition = FormStartPosition.CenterScreen
                w.ShowDialog()
            End If
        End Using
    End Sub

    ''' <summary>Shows the window without blocking; the returned task ends when the window closes.</summary>
    Public Shared Function ComputeAsync(task As Action(Of Global.Utility.Progress.ProgressReporter), title As String, owner As Control, keepOpen As Boolean) As Task
        Dim tcs As New TaskCompletionSource(Of Boolean)
        Dim w As New SimpleComputeWindow(task, title, keepOpen)
        ' The task result is True unless cancellation was requested.
        AddHandler w.FormClosed, Sub(s, e) tcs.TrySetResult(Not w.WasCancelled)
        Dim ownerForm As Form = If(owner Is Nothing, Nothing, owner.FindForm())
        If ownerForm IsNot Nothing AndAlso ownerForm.Visible Then
            w.StartPosition = FormStartPosition.Manual
            ' Example: an owner at Left 100 and Width 800 with a window 500 wide gives X = 100 +
            ' 150 = 250.
            w.Location = New System.Drawing.Point(ownerForm.Left + (ownerForm.Width - w.Width) \ 2, ownerForm.Top + (ownerForm.Height - w.Height) \ 2)
            w.Show(ownerForm)
        Else
            w.StartPosition = FormStartPosition.CenterScreen
            w.Show()
        End If
        Return tcs.Task
    End Function

    Private Sub New(task As Action(Of Global.Utility.Progress.ProgressReporter), title As String, keepOpen As Boolean)
        InitializeComponent()
        _task = task
        _keepOpen = keepOpen
        If Not String.IsNullOrEmpty(title) Then
            Me.Text = title
            ' The title is also logged in black as the first line.
            AddLog(title, Color.Black)
        End If
    End Sub

    Private Sub InitializeComponent()
        btnClose = New Button()
        rtb = New RichTextBox()
        progBar = New ProgressBar()
        SuspendLayout()
        progBar.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
        progBar.Location = New System.Drawing.Point(12, 12)
        progBar.Size = New Size(460, 20)
        rtb.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
        rtb.Location = New System.Drawing.Point(12, 40)
        rtb.Size = New Size(460, 170)
        rtb.ReadOnly = True
        rtb.BackColor = Color.White
        rtb.Font = New Font(FontFamily.GenericMonospace, 8.25F)
        btnClose.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
        btnClose.Location = New System.Drawing.Point(397, 218)
        btnClose.Size = New Size(75, 23)
        btnClose.Text = "Cancel"
        ClientSize = New Size(484, 253)
        Controls.Add(progBar)
        Controls.Add(rtb)
        Controls.Add(btnClose)
        MinimumSize = New Size(300, 200)
        ShowInTaskbar = False
        Name = "SimpleComputeWindow"
        Text = "Computing"
        ResumeLayout(False)
    End Sub

    ''' <summary>
    ''' The worker starts on Shown, so the window handle exists before any of the worker's
    ''' BeginInvoke calls.
    ''' </summary>
    Private Sub Me_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Dim reporter As New Global.Utility.Progress.ActionProgressReporter(
            AddressOf OnProgress, AddressOf OnMessage, Function() _cancelRequested)
        _worker = New Threading.Thread(
            Sub()
                Try
                    _task(reporter)
                Catch ex As Exception
                    ' An exception becomes an error message, which sets _hadError, so the window
                    ' stays open to show it.
                    OnMessage(ex.Message, Global.Utility.Progress.MessageType.Error)
                End Try
                ' OnFinished must run on the UI thread, so it is queued with BeginInvoke.
                If Not IsDisposed Then BeginInvoke(New Action(AddressOf OnFinished))
            End Sub)
        ' A background thread does not keep the process alive if the application exits.
        _worker.IsBackground = True
        _worker.Start()
    End Sub

    Private Sub OnProgress(value As Integer)
        If IsDisposed Then Return
        ' Clamped so the ProgressBar never receives a value outside its range. With Maximum 100, a
        ' value of 150 shows as 100.
        BeginInvoke(Sub() progBar.Value = Math.Max(progBar.Minimum, Math.Min(progBar.Maximum, value)))
    End Sub

    Private Sub OnMessage(msg As String, msgType As Global.Utility.Progress.MessageType)
        Dim c As Color = Color.Black
        Select Case msgType
            Case Global.Utility.Progress.MessageType.Error, Global.Utility.Progress.MessageType.FatalError, Global.Utility.Progress.MessageType.CriticalError
                c = Color.Red
                ' Set before the disposed check, so an error still counts after the window is
                ' gone.
                _hadError = True
            Case Global.Utility.Progress.MessageType.Warning
                c = Color.DarkOrange
            Case Global.Utility.Progress.MessageType.Success
                c = Color.Green
        End Select
        If IsDisposed Then Return
        BeginInvoke(Sub() AddLog(msg, c))
    End Sub

    Private Sub AddLog(msg As String, c As Color)
        ' An empty selection at the end makes SelectionColor apply only to the appended text. The
        ' colour is reset afterwards.
        rtb.SelectionStart = rtb.TextLength
        rtb.SelectionLength = 0
        rtb.SelectionColor = c
        rtb.AppendText(msg & Environment.NewLine)
        rtb.SelectionColor = rtb.ForeColor
        rtb.ScrollToCaret()
    End Sub

    Private Sub OnFinished()
        _finished = True
        btnClose.Enabled = True
        btnClose.Text = "Close"
        ' A cancel always closes. Otherwise the window closes unless keepOpen is set or an error
        ' was logged. A warning alone still closes; after an error the bar is filled and the
        ' window stays open.
        If _cancelRequested OrElse (Not _keepOpen AndAlso Not _hadError) Then
            Close()
        Else
            progBar.Value = progBar.Maximum
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    ''' <summary>Closing while the task runs asks it to cancel and waits for it to stop.</summary>
    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' While the worker runs, closing is vetoed. OnFinished later calls Close, which succeeds
        ' because _finished is then True. Disabling the button stops repeated cancel requests.
        If Not _finished AndAlso _worker IsNot Nothing Then
            e.Cancel = True
            If Not _cancelRequested Then
                _cancelRequested = True
                btnClose.Enabled = False
                AddLog("Canceling...", Color.Red)
            End If
        End If
    End Sub

End Class
