''' <summary>
''' Class to hold data to plot
''' </summary>
Public Class PlotDataPayload
    ''' <summary>
    ''' Polylines (for HT) to plot, linked with coords dictionary
    ''' </summary>
    Public Polylines As List(Of KeyValuePair(Of String, Polyline))

    ''' <summary>
    ''' Profiles to plot
    ''' </summary>
    Public Profiles As List(Of KeyValuePair(Of String, Profile))

    ''' <summary>
    ''' Points (identified by name) to plot. Point coords stored as point M
    ''' </summary>
    Public Points As List(Of KeyValuePair(Of String, List(Of PointM)))

    ''' <summary>
    ''' The lists are kept as passed, not copied, so later changes made by the caller show up here.
    ''' Each key names its item.
    ''' </summary>
    Public Sub New(plines As List(Of KeyValuePair(Of String, Polyline)),
                   pfs As List(Of KeyValuePair(Of String, Profile)),
                   pts As List(Of KeyValuePair(Of String, List(Of PointM))))

        Polylines = plines
        Profiles = pfs
        Points = pts

    End Sub
End Class
