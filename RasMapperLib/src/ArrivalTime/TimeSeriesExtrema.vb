' Holds a list of local extrema paired with their values, and turns neighbouring pairs into time
' windows. AddRange fills the list by pairing two parallel lists, and ToWindowSeries walks the
' pairs in stored order. Combine hands this list and a second one to
' MultiLocationTimeSeriesExtrema, which produces the merged window series.
Imports System.Runtime.InteropServices

Namespace ArrivalTime
<ComVisible(False)>
Public Class TimeSeriesExtrema
    Inherits List(Of LocalExtremaValue)

    Public Sub New(ByVal ct As Integer)
        MyBase.New(ct)
    End Sub

    ''' <summary>
    ''' Pairs extrema(i) with values(i). Null or unequal-length input throws before anything is
    ''' added, so a failed call leaves the list unchanged.
    ''' </summary>
    Public Sub AddRange(ByVal extrema As List(Of LocalExtrema), ByVal values As List(Of Single))
        If extrema Is Nothing Then
            Throw New ArgumentNullException("extrema")
        End If

        If values Is Nothing Then
            Throw New ArgumentNullException("values")
        End If

        If extrema.Count <> values.Count Then
            Throw New ArgumentException("Extrema and values must have the same number of values")
        End If

        For i = 0 To extrema.Count - 1
            Add(New LocalExtremaValue(extrema(i), values(i)))
        Next
    End Sub

    ''' <summary>
    ''' Each adjacent pair m, m+1 yields one window, so n extrema give n-1 windows, and fewer than
    ''' two give an empty series. The smaller value is always passed third: values 3 then 5 give (3,
    ''' 5, Increasing), 5 then 3 give (3, 5, Decreasing), and equal values count as Increasing.
    ''' </summary>
    Public Function ToWindowSeries() As WindowSeries
        Dim series As New WindowSeries()
        For m = 0 To Count - 2
            Dim extremum1 As LocalExtremaValue = Me(m)
            Dim extremum2 As LocalExtremaValue = Me(m + 1)
            If extremum2.Value >= extremum1.Value Then
                series.Add(New Window(extremum1.LocalExtrema.Time, extremum2.LocalExtrema.Time, extremum1.Value, extremum2.Value, Slope.Increasing))
            Else
                series.Add(New Window(extremum1.LocalExtrema.Time, extremum2.LocalExtrema.Time, extremum2.Value, extremum1.Value, Slope.Decreasing))
            End If
        Next

        Return series
    End Function

    ''' <summary>
    ''' Builds a two-member collection with this list first, and returns that collection's combined
    ''' window series.
    ''' </summary>
    Public Function Combine(ByVal other As TimeSeriesExtrema) As WindowSeries
        Dim minMax As New MultiLocationTimeSeriesExtrema From {
            Me,
            other
        }

        Return minMax.Combine()
    End Function
End Class
End Namespace
