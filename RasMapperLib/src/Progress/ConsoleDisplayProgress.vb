' Implements the progress display contract by writing plain text to the console, for runs without
' a window. Only lines and single characters are printed. Percent progress, headers, timing,
' window placement and process tracking are ignored, and TimeIt runs its action without timing it.
Namespace Progress
    Public Class ConsoleDisplayProgress
        Implements IDisplayProgress
        Public Sub New()
        End Sub


        ''' <summary>
        ''' Does nothing with the computable, so this display neither initializes nor runs it.
        ''' </summary>
        Public Sub Run(computable As IAmComputable) Implements IDisplayProgress.Run
        End Sub

        ''' <summary>
        ''' The color is ignored, and each line goes to standard output.
        ''' </summary>
        Public Sub AddLine(line As String, Optional color? As Color = Nothing) Implements IDisplayProgress.AddLine
            Console.WriteLine(line)
        End Sub

        Public Sub AddChar(c As Char, Optional color? As Color = Nothing) Implements IDisplayProgress.AddChar
            Console.Write(c)
        End Sub
        Public Sub PercentProgress(prog As Integer) Implements IDisplayProgress.PercentProgress

        End Sub
        Public Sub GDALProgressReporter(c As Char) Implements IDisplayProgress.GDALProgressReporter

        End Sub
        Public Sub PositionWindow(frm As Form) Implements IDisplayProgress.PositionWindow

        End Sub
        Public Sub CleanFilesPrintStatus(files As List(Of String)) Implements IDisplayProgress.CleanFilesPrintStatus

        End Sub

        Public Sub SetHeaderText(text As String) Implements IDisplayProgress.SetHeaderText
        End Sub

        Public Sub AddBarrier() Implements IDisplayProgress.AddBarrier

        End Sub
        Public Sub AddTimeFormattedLine(desc As String, timeMsg As String, Optional color As Color? = Nothing) Implements IDisplayProgress.AddTimeFormattedLine

        End Sub
        Public Sub StepStart(sw As Stopwatch, text As String) Implements IDisplayProgress.StepStart

        End Sub

        Public Sub StepStop(sw As Stopwatch) Implements IDisplayProgress.StepStop

        End Sub

        ''' <summary>
        ''' Runs the action synchronously on the caller's thread and does not print the label.
        ''' </summary>
        Public Sub TimeIt(label As String, action As Action) Implements IDisplayProgress.TimeIt
            action.Invoke()
        End Sub

        Public Sub SetActiveProcess(proc As Process) Implements IDisplayProgress.SetActiveProcess

        End Sub
    End Class
End Namespace
