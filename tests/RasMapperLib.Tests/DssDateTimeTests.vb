' Times written in the store's date-time form, "ddMMMyyyy HH:mm:ss", where midnight is 24:00:00
' of the day before.
Public Class DssDateTimeTests

    <Fact>
    Public Sub MidnightIsWrittenAs2400OfThePreviousDayInTheSameFormAsOtherTimes()
        Assert.Equal("01JAN2000 06:30:00", RasMapperLib.Utility.DSS.ConvertToDSSDateTime(New Date(2000, 1, 1, 6, 30, 0)))
        Assert.Equal("31DEC1999 24:00:00", RasMapperLib.Utility.DSS.ConvertToDSSDateTime(New Date(2000, 1, 1)))
    End Sub
End Class
