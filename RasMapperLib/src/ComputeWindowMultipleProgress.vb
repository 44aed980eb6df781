Imports System.ComponentModel
Imports RasMapperLib.Utilities
Imports Utility.Progress

Public Class ComputeWindowMultipleProgress
    ''' <summary>
    ''' Set on the worker thread and read only after ShowDialog returns.
    ''' </summary>
    Public ExceptionThrown As Exception = Nothing
    Private _bw As BackgroundWorker
    Private _operation As Action(Of ProgressReporter, ProgressReporter())
    Private _centerLocation As System.Drawing.Point
    Private _parentWindow As Control = Nothing
    Private _progressReporter As ActionProgressReporter
    Private _subProgressReporter As ActionProgressReporter()
    Private _subProgressBars As ProgressBarText()
    Private _subLabels As Label()
    Private _cancelBtnToSubProgressReporter As Dictionary(Of Button, ProgressReporter)
    Private _subProgressReporterToIdx As Dictionary(Of ProgressReporter, Integer)
    Private _isExpanded As Boolean = True
    Private _lastPanelHeight As Integer
    Private _mainClickedCancel As Boolean = False
    Private _subClickedCancel() As Boolean

    ''' <summary>
    ''' If parentWindow is given, the location of this progress window is set to the center of the parentWindow.
    ''' Otherwise, the window is centered at screen position (200, 200).
    ''' </summary>
    ''' <param name="operation">Accepts two objects: 1. ProgressReporter (to report overall progress) and 2. Array of ProgressReporters (sub-progress) </param>
    ''' <param name="subTaskNames">The names of each sub-task that will display on a separate progress bar.</param>
    ''' <param name="title">The title of the window.</param>
    ''' <param name="parentWindow">The caller (parent) window.  If the parent window is given, this window's center point is set to the center of the parentWindow</param>
    ''' <param name="canCancel">If TRUE, cancel button will be shown.</param>
    Public Shared Sub Compute(operation As Action(Of ProgressReporter, ProgressReporter()), subTaskNames As String(), title As String, Optional parentWindow As Control = Nothing, Optional canCancel As Boolean = False)
        Dim centerLoc As System.Drawing.Point
        If parentWindow IsNot Nothing Then
            centerLoc = New System.Drawing.Point(parentWindow.Left + (parentWindow.Width / 2), parentWindow.Top + (parentWindow.Height / 2))
        Else
            centerLoc = New System.Drawing.Point(200, 200)
        End If

        Compute(operation, subTaskNames, title, centerLoc, canCancel, parentWindow)
    End Sub

    ''' <summary>
    ''' The location of this progress window is set to the center point (centerLoc). 
    ''' </summary>
    ''' <param name="operation">Accepts two objects: 1. ProgressReporter (to report overall progress) and 2. Array of ProgressReporters (sub-progress)</param>
    ''' <param name="subTaskNames">The names of each sub-task that will display on a separate progress bar.</param>
    ''' <param name="title">The title of the window.</param>
    ''' <param name="centerLocation">Position on the screen that will be designated as the middle of this progress window.</param>
    ''' <param name="canCancel">If TRUE, cancel button will be shown.</param>
    Public Shared Sub Compute(operation As Action(Of ProgressReporter, ProgressReporter()), subTaskNames As String(), title As String, centerLocation As System.Drawing.Point, Optional canCancel As Boolean = False, Optional parentWindow As Control = Nothing)

        Dim w As New ComputeWindowMultipleProgress(operation, subTaskNames, title, centerLocation, canCancel, parentWindow)
        'Prevent updating of H5 Dataset Layer Plotting, otherwise, this operation is blocked since they run on UI thread.
        If (SharedData.RasMapper IsNot Nothing) Then
            SharedData.RasMapper.DisablePlotLayers = True
        End If

        w.ShowDialog()

        'Re-enable Dataset Layer Plotting (SetDateTime will be triggered if RasMapper Form is open)
        If (SharedData.RasMapper IsNot Nothing) Then
            SharedData.RasMapper.DisablePlotLayers = False
        End If

        w.Close()
        w._bw.Dispose()
        w.Dispose()

        If w.ExceptionThrown IsNot Nothing Then
            ' The operation's exception reaches the caller of Compute here, on the caller's
            ' thread.
            Throw w.ExceptionThrown
        End If
    End Sub

    ''' <summary>
    ''' centerLoc: Where to show the progress bar (Middle of the progress Window).
    ''' When the compute operation has completed, the progress window is closed.
    ''' </summary>
    ''' <param name="operation">Accepts two objects: 1. ProgressReporter (to report overall progress) and 2. Array of ProgressReporters (sub-progress)</param>
    ''' <param name="subTaskNames">The names of each sub-task that will display on a separate progress bar.</param>
    ''' <param name="title">The title of the window.</param>
    ''' <param name="centerLoc">Position on the screen that will be designated as the middle of this progress window.</param>
    Private Sub New(operation As Action(Of ProgressReporter, ProgressReporter()), subTaskNames As String(), title As String, centerLoc As System.Drawing.Point, canCancel As Boolean, parentWindow As Control)
        InitializeComponent()

        Me.StartPosition = FormStartPosition.Manual
        Me.Text = title
        Me.lblCount.Text = "( " & subTaskNames.Length.ToString & " )"

        Dim subCount As Integer = subTaskNames.Length
        'Need to resize array if more than 0 items in list.
        ReDim _subProgressReporter(subCount - 1)
        ReDim _subProgressBars(subCount - 1)
        ReDim _subClickedCancel(subCount - 1)
        ReDim _subLabels(subCount - 1)
        _subProgressReporterToIdx = New Dictionary(Of ProgressReporter, Integer)
        _cancelBtnToSubProgressReporter = New Dictionary(Of Button, ProgressReporter)
        _centerLocation = centerLoc
        _operation = operation
        _parentWindow = parentWindow

        Dim labelX = lblOverall.Location.X
        Dim progBarX = progBar.Location.X
        Dim cancelBtnX = btnCancel.Location.X
        Dim separLblX = lblSeparator.Location.X
        Dim btnHeight As Integer = 0
        For idx As Integer = 0 To subCount - 1
            ' Each closure below captures its own copy, which binds every reporter to its own bar.
            Dim subIdx = idx
            ' Every row starts lblOverall.Y below the end of the previous row. With the designer
            ' values (label Y 9, separator Y 67, height 2), row 0 has its label at 9, bar at 36,
            ' cancel at 35 and separator at 76, and row 1 starts at 87.
            btnHeight += lblOverall.Location.Y
            Dim subLbl As New Label
            subLbl.Text = subTaskNames(idx)
            subLbl.Size = lblOverall.Size
            subLbl.AutoSize = False
            subLbl.Location = New System.Drawing.Point(labelX, btnHeight)
            subLbl.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            Me._subLabels(idx) = subLbl
            Me.panelSubTasks.Controls.Add(subLbl)

            Dim subProgBar As New ProgressBarText
            subProgBar.Size = progBar.Size
            subProgBar.Location = New System.Drawing.Point(progBarX, btnHeight + progBar.Location.Y)
            subProgBar.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            Me._subProgressBars(idx) = subProgBar
            Me.panelSubTasks.Controls.Add(subProgBar)

            Me._subProgressReporter(idx) = New ActionProgressReporter(Sub(prog As Integer) Me.SetPercentProgress(_subProgressBars(subIdx), prog),
                                                                      Sub(msg As String, msgType As MessageType) Me.SetProgressText(_subProgressBars(subIdx), msg))
            ' Lets a cancel button's reporter be mapped back to its slot in the click flags.
            Me._subProgressReporterToIdx(Me._subProgressReporter(subIdx)) = subIdx

            'Sub-Task Cancel Button -- Both Created but hides button if cancel not requested.
            Dim subCancelBtn As New Button
            subCancelBtn.Size = btnCancel.Size
            subCancelBtn.Location = New System.Drawing.Point(cancelBtnX, btnHeight + btnCancel.Location.Y)
            subCancelBtn.Anchor = AnchorStyles.Top Or AnchorStyles.Right
            subCancelBtn.Text = btnCancel.Text
            Me._cancelBtnToSubProgressReporter(subCancelBtn) = Me._subProgressReporter(idx)
            AddHandler subCancelBtn.Click, AddressOf subBtnCancel_Click
            Me.panelSubTasks.Controls.Add(subCancelBtn)
            ' Hidden buttons stay in the map, so closing still cancels every sub-reporter.
            If canCancel = False Then
                subCancelBtn.Visible = False
            End If

            Dim subLblSeparator As New Label
            ' Wider than the main separator so it also spans the column under the expander button.
            subLblSeparator.Size = New System.Drawing.Size(Me.lblSeparator.Width + Me.btnExpander.Width, Me.lblSeparator.Height)
            subLblSeparator.Location = New System.Drawing.Point(separLblX, btnHeight + lblSeparator.Location.Y)
            subLblSeparator.BorderStyle = BorderStyle.Fixed3D
            subLblSeparator.Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right
            Me.panelSubTasks.Controls.Add(subLblSeparator)
            btnHeight += lblSeparator.Location.Y + lblSeparator.Size.Height

        Next

        Me._progressReporter = New ActionProgressReporter(Sub(prog As Integer) Me.SetPercentProgress(Me.progBar, prog),
                                                           Sub(msg As String, msgType As MessageType) Me.SetProgressText(Me.progBar, msg))

        Me._bw = New BackgroundWorker
        AddHandler Me._bw.DoWork, AddressOf Me.Computable_DoWork
        AddHandler Me._bw.RunWorkerCompleted, AddressOf Me.Computable_Completed

        If Not canCancel Then
            Me.btnCancel.Visible = False
            Me.ControlBox = False
        End If
    End Sub

    Private Sub ComputeWindowMultipleProgress_Load(sender As Object, e As EventArgs) Handles Me.Load

        ' Centering uses the size before the width changes and the collapse below, so the final
        ' window is not exactly centered. Example: center X 100 and width 340 give -70, which is
        ' clamped to 0 to keep the window on screen.
        Dim xIdx As Integer = Me._centerLocation.X - Me.Width / 2
        Dim yIdx As Integer = Me._centerLocation.Y - Me.Height / 2
        Me.Location = New System.Drawing.Point(Math.Max(0, xIdx), Math.Max(0, yIdx))

        If Not Me.btnCancel.Visible Then
            ' Removes the space kept for the hidden cancel button.
            Me.Width -= Me.btnCancel.Width
        End If

        'Widen the window to fit the sub-task labels
        Using g As Graphics = Me.CreateGraphics
            For lblIdx As Integer = 0 To Me._subLabels.Length - 1
                Dim strSize As Size = TextRenderer.MeasureText(g, Me._subLabels(lblIdx).Text, Me._subLabels(lblIdx).Font)
                ' Adds a 30-pixel margin beyond the label text. The window only grows here and
                ' never shrinks.
                If (strSize.Width + Me._subLabels(lblIdx).Location.X + 30) > Me.Width Then
                    Me.Width = strSize.Width + Me._subLabels(lblIdx).Location.X + 30
                End If
            Next
            For lblIdx As Integer = 0 To Me._subLabels.Length - 1
                ' Stretches labels to the final width so names are not cut off.
                Me._subLabels(lblIdx).Width = Me.Width - Me._subLabels(lblIdx).Location.X
            Next
        End Using

        ' The expanded flag starts True, so this first call collapses the sub-task panel and
        ' records its height; the window always opens collapsed.
        btnExpander_Click(Nothing, Nothing)
        ' The worker starts only once the form is loading, so the reporters' Invoke calls target
        ' bars on a window that already exists.
        _bw.RunWorkerAsync()

    End Sub

    Private Sub Computable_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Try
            Me._operation.Invoke(Me._progressReporter, Me._subProgressReporter)

        Catch ex As Exception
            ' Errors are kept here instead of escaping the worker, and Compute rethrows them after
            ' the dialog closes.
            Me.ExceptionThrown = ex
        End Try
    End Sub

    Private Sub Computable_Completed(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)
        If _parentWindow IsNot Nothing Then
            Utilities.Form.FlashWindow(_parentWindow)  'Signifies completion of process
        End If
        ' Closing ends ShowDialog and runs FormClosing, which sends cancel requests even after the
        ' operation finishes normally.
        Me.Close()
    End Sub

    ''' <summary>
    ''' Sets the main and secondary progress window progress text
    ''' </summary>
    Private Sub SetProgressText(sender As ProgressBarText, line As String)
        ' Marshalled to the UI thread for the same reason as the percent updates.
        sender.Invoke(Sub() sender.Status = line)
    End Sub

    ''' <summary>
    ''' Sets the main and secondary progress window percent progress
    ''' </summary>
    Private Sub SetPercentProgress(sender As ProgressBarText, prog As Integer)
        ' The operation runs on the worker thread, so updates are marshalled to the UI thread, and
        ' the worker waits until they are applied. Values are clamped to 0..100, so 130 shows as
        ' 100 and -5 as 0.
        sender.Invoke(Sub() sender.Value = Math.Max(Math.Min(prog, 100), 0))
    End Sub

    ''' <summary>
    ''' When the main Cancel button is clicked, the signal to cancel is sent to the background worker.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me._mainClickedCancel = True
        Me._progressReporter.RequestCancel()
    End Sub

    Private Sub subBtnCancel_Click(sender As Object, e As EventArgs)
        Dim clickedBtn As Button = DirectCast(sender, Button)
        Dim pr As Global.Utility.Progress.ProgressReporter = Me._cancelBtnToSubProgressReporter(clickedBtn)
        pr.RequestCancel()
        Dim idx As Integer = Me._subProgressReporterToIdx(pr)
        Me._subClickedCancel(idx) = True
    End Sub

    ''' <summary>
    ''' Each reporter gets at most one cancel request: the click flags skip any already cancelled by
    ''' the user.
    ''' </summary>
    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If Me._mainClickedCancel = False Then
            btnCancel_Click(Nothing, Nothing)
        End If

        ' The loop only sets flags and never changes the dictionary, so enumerating it here is
        ' allowed.
        For Each item As KeyValuePair(Of Button, ProgressReporter) In Me._cancelBtnToSubProgressReporter
            Dim idx As Integer = Me._subProgressReporterToIdx(item.Value)
            If Me._subClickedCancel(idx) = True Then
                Continue For
            End If
            subBtnCancel_Click(item.Key, Nothing)
        Next

        If Me._bw.IsBusy Then
            e.Cancel = True
        End If


    End Sub

    'Event handler
    Private Sub btnExpander_Click(sender As Object, e As EventArgs) Handles btnExpander.Click
        _isExpanded = Not _isExpanded
        If _isExpanded = True Then
            btnExpander.Image = My.Resources.arrow_up
            panelSubTasks.Visible = True
            ' Restores the height saved at the last collapse. It would be zero if expanding came
            ' first, but the first call always collapses.
            Me.Height = Me.Height + _lastPanelHeight
        Else
            btnExpander.Image = My.Resources.arrow_down
            _lastPanelHeight = panelSubTasks.Height
            Me.Height = Me.Height - panelSubTasks.Height
            panelSubTasks.Visible = False
        End If
    End Sub

End Class
