''' <summary>
''' Holds one meteorological paired-data series: X and Y lists of Single, plus a unit string and
''' data type label for each axis. The constructor throws ArgumentNullException if either list is
''' null and copies both inputs into new lists through ToList. TotalCount reports only the X list's
''' length. The lists are returned directly, so callers can change their contents even though the
''' properties are ReadOnly.
''' </summary>
Public Class MetPairedData

    ReadOnly _xValues As List(Of Single)
    ReadOnly _yValues As List(Of Single)
    ReadOnly Property TotalCount() As Integer
        Get
            Return _xValues.Count
        End Get
    End Property
    ReadOnly Property XValues() As List(Of Single)
        Get
            Return _xValues
        End Get
    End Property
    ReadOnly Property YValues() As List(Of Single)
        Get
            Return _yValues
        End Get
    End Property

    Public ReadOnly Property XUnitString() As String
    Public ReadOnly Property XDataType() As String
    Public ReadOnly Property YUnitString() As String
    Public ReadOnly Property YDataType() As String

    Public Sub New(xvals As IList(Of Single), yvals As IList(Of Single), xUnits As String, xDataType As String,
                   yUnits As String, yDataType As String)
        If xvals Is Nothing OrElse yvals Is Nothing Then Throw New ArgumentNullException
        _xValues = xvals.ToList
        _yValues = yvals.ToList
        Me.XUnitString = xUnits
        Me.XDataType = xDataType
        Me.YUnitString = yUnits
        Me.YDataType = yDataType
    End Sub
End Class
