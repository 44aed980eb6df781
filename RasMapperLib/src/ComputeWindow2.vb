' Runs a caller-supplied work action on a BackgroundWorker while this form shows its progress bar,
' a colored message log and a close/cancel button. Run builds the window and shows it modal or
' modeless, and the Load event starts the worker. DoWork passes the action an
' ActionProgressReporter whose callbacks marshal progress and messages to the UI thread through
' Invoke. Clicking the button while the worker is busy requests cancellation instead of closing,
' and the completion handler then closes the form. A normal finish leaves the form open so the log
' can be read.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports Utility.Progress

''' <summary>
''' Displays progress towards accomplishing a finite set of work tasks.
''' </summary>
''' <remarks></remarks>
Public Class ComputeWindow2
    Private Const StopwatchStringFormat As String = "{0, -80} | {1, 10}"
    Private Const Barrier As String = "---------------------------------------------------------------------------------------------"

    ''' <summary>
    ''' Set on the UI thread when cancelling. The reporter callbacks check it to stop updating
    ''' controls, and Computable_Completed checks it to decide whether to close the form.
    ''' </summary>
    Protected _processCancelled As Boolean = False
    Private _stepText As String
    Private ReadOnly _workTask As Action(Of ProgressReporter)
    Private ReadOnly _bw As BackgroundWorker
    ''' <summary>
    ''' Marks a close that already went through StartClosing or the completion handler, so
    ''' FormClosing does not route it back through the button logic.
    ''' </summary>
    Dim _clickedClose As Boolean = False

    Public ReadOnly Property WasCancelled As Boolean
        Get
            Return _processCancelled
        End Get
    End Property

    Public Shared Sub Run(workTask As Action(Of ProgressReporter), Optional blocking As Boolean = True, Optional centerOn As Form = Nothing)
        Dim window As New ComputeWindow2(workTask)
        If centerOn IsNot Nothing Then window.CenterOn(centerOn)
        If blocking Then
            window.ShowDialog()
            window.Dispose()
        Else
            window.Show()
        End If
    End Sub

    ''' <summary>
    ''' Shows the progress form and starts a thread to complete the listed work tasks.
    ''' </summary>
    ''' <param name="workTask"></param>
    ''' <remarks></remarks>
    Private Sub New(workTask As Action(Of ProgressReporter))
        'Setup up form fields.
        InitializeComponent()
        _workTask = workTask

        'Sets up the background compute process.
        _bw = New BackgroundWorker() With {.WorkerSupportsCancellation = True}
        AddHandler _bw.DoWork, AddressOf Computable_DoWork
        AddHandler _bw.RunWorkerCompleted, AddressOf Computable_Completed
    End Sub

    Private Sub ComputeWindow2_Load(sender As Object, e As EventArgs) Handles Me.Load
        _bw.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Goes through each Computable actions asynchronously, iterates the progress bar.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Sub Computable_DoWork(ByVal sender As Object, ByVal e As DoWorkEventArgs)
        'Compute each of the actions.
        Dim prog As New ActionProgressReporter(
            Sub(iProgress As Integer)
                ' The callback runs on the worker thread, so the control is updated through Invoke
                ' on the UI thread.
                If Not _processCancelled Then progBar.Invoke(Sub() progBar.Value = iProgress)
            End Sub,
            Sub(msg As String, msgType As MessageType)
                If Not _processCancelled Then
                    Dim msgColor As Color = Color.Black
                    If msgType = MessageType.GeneralError Then
                        msgColor = Color.Red
                    ElseIf msgType = MessageType.Warning Then
                        msgColor = Color.Orange
                    ElseIf msgType = MessageType.Completion Then
                        msgColor = Color.Green
                    ElseIf msgType = MessageType.Title Then
                        ' A Title message also sets the window caption, and it is still appended
                        ' to the log in black because msgColor keeps its default.
                        Invoke(Sub() Text = msg)
                    End If

                    'Update Form controls
                    rtb.Invoke(
                        Sub()
                            Utilities.Form.RichTextBoxAppendTextColor(rtb, msg & Environment.NewLine, msgColor)
                            rtb.ScrollToCaret()
                        End Sub)
                End If
            End Sub,
            Function() _bw.CancellationPending)
        _workTask(prog)
    End Sub

    Protected Sub Computable_Completed(ByVal sender As Object, ByVal e As RunWorkerCompletedEventArgs)
        ' DoWork never sets e.Cancel, so the _processCancelled check is what detects a user
        ' cancel. An exception on an uncancelled run is shown in red and the form stays open.
        If Not e.Cancelled AndAlso Not _processCancelled Then
            If e.Error IsNot Nothing Then
                Utilities.Form.RichTextBoxAppendTextColor(rtb, e.Error.Message & Environment.NewLine, Color.Red)
                rtb.ScrollToCaret()
            End If
            Utilities.Form.FlashWindow(Me)
            btnClose.Text = "Close"
        Else
            ' The button must be re-enabled first, because FormClosing cancels any close while it
            ' is disabled.
            btnClose.Enabled = True
            _clickedClose = True
            Me.Close()
        End If
    End Sub

    Public Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        StartClosing()
    End Sub

    Protected Sub StartClosing()
        If _bw.IsBusy Then
            'Stop everything.
            Cursor = Cursors.WaitCursor
            rtb.Cursor = Cursors.WaitCursor
            btnClose.Enabled = False
            progBar.ForeColor = Color.Red
            Utilities.Form.RichTextBoxAppendTextColor(rtb, "Canceling..." & Environment.NewLine, Color.Red)
            rtb.ScrollToCaret()
            _processCancelled = True
            _bw.CancelAsync()
        Else
            _clickedClose = True
            Close()
        End If
    End Sub

    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        'If button is disabled, block.
        If Not btnClose.Enabled Then
            e.Cancel = True
            Return
        End If

        'If Done or canceled, wrap it up.
        If Not _clickedClose Then btnClose_Click(Nothing, Nothing)
        ' Reset so the next close attempt is checked again.
        _clickedClose = False
    End Sub
End Class
