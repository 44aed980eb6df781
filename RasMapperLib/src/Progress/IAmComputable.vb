Imports System.Runtime.InteropServices

Namespace Progress
''' <summary>
''' Not exposed to COM. The work is split three ways: Initialize receives the progress viewer, Run
''' does the computation and reports only through its two delegates, and Complete does the final
''' all-or-nothing saves.
''' </summary>
<ComVisible(False)>
Public Interface IAmComputable
    ''' <summary>
    ''' gives the IAmComputable object a reference to its progress viewer
    ''' </summary>
    ''' <param name="cw"></param>
    ''' <remarks></remarks>
    Sub Initialize(cw As Progress.IDisplayProgress)

    ''' <summary>
    ''' this is where the computations happen. If you pass a progress report, outside of the Initialize call
    ''' it gets a default impolement that just prints to the Debug window. So all standard calls to 
    ''' cw should be in the initialize function
    ''' </summary>
    ''' <remarks></remarks>
    ''' <param name="ProgressReport">call this delegate to send a percent complete value</param>
    ''' <param name="CheckPendingCancellation">call the delegate to Check for Cancellation. Returns true if cancelled.</param>
    Sub Run(ProgressReport As Action(Of Integer), CheckPendingCancellation As Func(Of Boolean))

    ''' <summary>
    ''' put the final file save commands here. This should be all or nothing, we shouldn't
    ''' require complex logic about what failed.
    ''' </summary>
    ''' <remarks></remarks>
    Sub Complete()

End Interface
End Namespace
