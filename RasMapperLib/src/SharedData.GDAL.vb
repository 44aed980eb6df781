Partial Public Class SharedData

    ''' <summary>
    ''' Makes sure GDAL is set up from the GDAL folder beside the program, as the first use of
    ''' SharedData does.
    ''' </summary>
    Public Shared Sub EnsureLoadGDAL()
        SetupGDAL()
    End Sub

End Class
