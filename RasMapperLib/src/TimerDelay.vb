''' <summary>
''' The animation delay button's prompt: asks for the pause between animation frames, in
''' milliseconds, and sets it on the main window.
''' </summary>
Public Class TimerDelay

    Public Shared Sub Launch(rm As RASMapper)
        Dim dlg As New ShowGetInput("Animation Delay", "Delay between animation frames (milliseconds):",
                                    rm.AnimationDelayMS.ToString, ShowGetInput.TextOrNumber.ePositiveNumber, Nothing, 0)
        dlg.ShowDialog(rm)
        Dim delayVal As Integer
        If dlg.Success AndAlso Integer.TryParse(dlg.txtInput.Text, delayVal) Then rm.AnimationDelayMS = delayVal
    End Sub

End Class
