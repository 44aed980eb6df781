' Converts between DSS date strings such as 08MAY1990 11:15:50 and DateTime values, and finds the
' entry in a sorted array of such strings that is closest in time to a given one.
' NearestDSSDateIndex binary-searches with CompareDSSDates, which parses both strings through
' ConvertFromDSSDateTime, so the array must already be in chronological order.
' ConvertToDSSDateTime builds strings with DSSMonth and writes midnight as 24:00 of the previous
' day, which the parser reads back by adding 24 hours.
Namespace Utility
    Public MustInherit Class DSS

        ''' <summary>
        ''' Returns the index of an exact match directly. On an empty array BinarySearch gives Not
        ''' 0, so index becomes 0, equals Count, and -1 is returned.
        ''' </summary>
        Public Shared Function NearestDSSDateIndex(dssDates As String(), dssDate As String) As Integer
            Dim index As Integer = Array.BinarySearch(dssDates, dssDate, New CompareDSSDates)
            If index < 0 Then
                ' Here we can convert the not-found bitwise complement index to the nearest index
                index = Not index
                If index = dssDates.Count Then
                    Return dssDates.Count - 1
                ElseIf index = 0 Then
                    Return 0
                Else
                    Dim t1 As DateTime = ConvertFromDSSDateTime(dssDate)
                    Dim t0 As DateTime = ConvertFromDSSDateTime(dssDates(index - 1))
                    Dim t2 As DateTime = ConvertFromDSSDateTime(dssDates(index))
                    ' In the example, 1 day is less than 6 days, so index 1 is returned. Equal
                    ' distances pick the later entry.
                    If t1 - t0 < t2 - t1 Then
                        Return index - 1
                    Else
                        Return index
                    End If
                End If
            End If
            Return index
        End Function

        ''' <summary>
        ''' Converts a string from DSS into a date time object
        ''' </summary>
        ''' <param name="dateTime">Date Time in DSS Format, I.e. 08MAY1990 11:15:50</param>
        ''' <returns></returns>
        Public Shared Function ConvertFromDSSDateTime(dateTime As String) As DateTime
            Try
                Dim myDateTime As DateTime = Nothing
                ' Removing spaces and colons turns 08MAY1990 11:15:50 into 08MAY1990111550. This
                ' gives fixed offsets: day 0-1, month 2-4, year 5-8, hours 9-10, minutes 11-12,
                ' seconds 13-14, milliseconds 15-17.
                Dim dtstring = dateTime.Trim
                dtstring = dtstring.Replace(" ", "")
                dtstring = dtstring.Replace(":", "")
                If dtstring.Length >= 9 Then
                    myDateTime = Date.Parse("1/1/" & dtstring.Substring(5, 4))
                    ' An unrecognised month abbreviation leaves the date in January.
                    Select Case dtstring.Substring(2, 3).ToUpper
                        Case "JAN" : 'should be 01
                        Case "FEB" : myDateTime = myDateTime.AddMonths(1)
                        Case "MAR" : myDateTime = myDateTime.AddMonths(2)
                        Case "APR" : myDateTime = myDateTime.AddMonths(3)
                        Case "MAY" : myDateTime = myDateTime.AddMonths(4)
                        Case "JUN" : myDateTime = myDateTime.AddMonths(5)
                        Case "JUL" : myDateTime = myDateTime.AddMonths(6)
                        Case "AUG" : myDateTime = myDateTime.AddMonths(7)
                        Case "SEP" : myDateTime = myDateTime.AddMonths(8)
                        Case "OCT" : myDateTime = myDateTime.AddMonths(9)
                        Case "NOV" : myDateTime = myDateTime.AddMonths(10)
                        Case "DEC" : myDateTime = myDateTime.AddMonths(11)
                    End Select
                    ' The day is added as an offset from the 1st, so 08 adds 7 days.
                    Dim dayDouble = Double.Parse(dtstring.Substring(0, 2)) - 1.0
                    myDateTime = myDateTime.AddDays(dayDouble)
                    If dtstring.Length >= 11 Then
                        ' An hour of 24 rolls over to the next day. This is how the 24:00:00
                        ' strings written by ConvertToDSSDateTime become midnight again.
                        Dim hoursDouble = Double.Parse(dtstring.Substring(9, 2))
                        myDateTime = myDateTime.AddHours(hoursDouble)
                    End If
                    If dtstring.Length >= 13 Then
                        Dim minutesDouble = Double.Parse(dtstring.Substring(11, 2))
                        myDateTime = myDateTime.AddMinutes(minutesDouble)
                    End If
                    If dtstring.Length >= 15 Then
                        Dim secondsDouble = Double.Parse(dtstring.Substring(13, 2))
                        myDateTime = myDateTime.AddSeconds(secondsDouble)
                    End If

                    If dtstring.Length >= 18 Then
                        Dim ms As Integer = 0
                        If Integer.TryParse(dtstring.Substring(15, 3), ms) Then myDateTime = myDateTime.AddMilliseconds(ms)
                    End If
                End If
                Return myDateTime
            Catch ex As Exception
                ' Any parse failure yields Nothing, which is DateTime.MinValue. Strings shorter
                ' than 9 characters give the same value, so CompareDSSDates sorts both cases as
                ' the earliest time.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Converts a date time object into a DSS string
        ''' </summary>
        ''' <param name="dt">DateTime object to be converted</param>
        ''' <returns></returns>
        Public Shared Function ConvertToDSSDateTime(dt As DateTime) As String
            ' Excluding Nothing (DateTime.MinValue) avoids stepping back a day before the minimum
            ' date. Midnight 09MAY1990 00:00 is written as 08MAY1990 24:00:00.
            If dt.Hour = 0 AndAlso dt.Minute = 0 AndAlso dt <> Nothing Then
                Dim subtractDt = dt.AddDays(-1)
                Return Format(subtractDt, "dd") & DSSMonth(subtractDt) & Format(subtractDt, "yyyy") & " 24:00:00"
            Else
                Return Format(dt, "dd") & DSSMonth(dt) & Format(dt, "yyyy HH:mm:ss")
            End If
        End Function

        Public Shared Function DSSMonth(dt As DateTime) As String
            Select Case dt.Month
                Case 1 : Return "JAN"
                Case 2 : Return "FEB"
                Case 3 : Return "MAR"
                Case 4 : Return "APR"
                Case 5 : Return "MAY"
                Case 6 : Return "JUN"
                Case 7 : Return "JUL"
                Case 8 : Return "AUG"
                Case 9 : Return "SEP"
                Case 10 : Return "OCT"
                Case 11 : Return "NOV"
                Case 12 : Return "DEC"
            End Select
            Return ""
        End Function

        ''' <summary>
        ''' Orders strings by parsed time rather than by text, so 31JAN1990 sorts before 01FEB1990.
        ''' </summary>
        Public Class CompareDSSDates
            Implements IComparer(Of String)
            Public Function Compare(t1 As String, t2 As String) As Integer Implements IComparer(Of String).Compare
                Dim dt1 = ConvertFromDSSDateTime(t1)
                Dim dt2 = ConvertFromDSSDateTime(t2)
                Return DateTime.Compare(dt1, dt2)
            End Function
        End Class
    End Class
End Namespace
