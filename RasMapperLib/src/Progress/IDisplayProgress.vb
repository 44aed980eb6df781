' Progress display that runs an IAmComputable task and shows its output as lines or single
' characters, a percent value, timed steps and header text. Colors are optional Nullable values,
' so passing Nothing leaves the color unset.
Imports System.Drawing
Imports System.Runtime.InteropServices

Namespace Progress
<ComVisible(False)>
Public Interface IDisplayProgress

    ''' <summary>
    ''' IAmComputable.Initialize takes an IDisplayProgress in return, which links the task and its
    ''' display in both directions.
    ''' </summary>
    Sub Run(computable As IAmComputable)
    Sub AddLine(line As String, Optional color As Nullable(Of Color) = Nothing)
    Sub AddChar(c As Char, Optional color As Nullable(Of Color) = Nothing)

    Sub PercentProgress(prog As Int32)
    Sub GDALProgressReporter(c As Char) 'called by the GDAL progress function
    Sub PositionWindow(frm As System.Windows.Forms.Form)
    Sub CleanFilesPrintStatus(files As List(Of String))
    Sub SetHeaderText(text As String)

    Sub AddBarrier()
    Sub AddTimeFormattedLine(desc As String, timeMsg As String, Optional color As Nullable(Of Color) = Nothing)

    'To replace overloaded stopwatch functions with multiple process reference
    Sub StepStart(sw As Stopwatch, text As String)
    Sub StepStop(sw As Stopwatch)
    Sub TimeIt(label As String, action As Action)
    Sub SetActiveProcess(proc As System.Diagnostics.Process)

End Interface
End Namespace
