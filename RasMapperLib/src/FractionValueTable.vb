''' <summary>
''' Reads a cross-section profile from an XML node: four edge coordinates and a table of
''' "fraction,value" pairs. Value then looks up a result for any fraction, clamping at the table
''' ends and linearly interpolating between neighbouring entries. ReadTable must run before Value.
''' Value needs the fractions in ascending order because it relies on Array.BinarySearch. A NaN
''' encroachment coordinate counts as absent.
''' </summary>
Public Class FractionValueTable
    Private _resultsExist As Boolean
    Private _fraction() As Single
    Private _value() As Single
    Private _wsLeft As Double
    Private _wsRight As Double
    Private _encrLeft As Double
    Private _encrRight As Double

    Public Sub New()

    End Sub

    Public Sub ReadTable(ByVal profileNode As Xml.XmlNode, ByVal variable As String)
        _wsLeft = utilXML.DoubleTextElement(profileNode, "WSLeft", Nothing)
        _wsRight = utilXML.DoubleTextElement(profileNode, "WSRight", Nothing)
        _encrLeft = utilXML.DoubleTextElement(profileNode, "EncrLeft", Nothing)
        _encrRight = utilXML.DoubleTextElement(profileNode, "EncrRight", Nothing)

        Dim tableXML As Xml.XmlNode = profileNode.SelectSingleNode(variable)
        ' When the named element is missing, both arrays are cleared, so callers must check
        ' ResultsExist before calling Value.
        If tableXML Is Nothing Then
            _resultsExist = False
            _fraction = Nothing
            _value = Nothing
            Exit Sub
        End If

        ' The text breaks on spaces, empty tokens dropped; each token is a "fraction,value" pair. A
        ' part that fails to parse becomes 0. An empty table holds no results.
        Dim text() As String = tableXML.InnerText.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        _resultsExist = text.Length > 0
        ' With zero tokens these ReDims give empty arrays, because the bounds become 0 To -1.
        ReDim _fraction(0 To text.Length - 1)
        ReDim _value(0 To text.Length - 1)

        Dim line() As String
        For lineNum As Integer = 0 To text.Length - 1
            ' A token without a comma keeps a value of 0, since only the fraction part is parsed.
            line = Split(text(lineNum), ",")
            Single.TryParse(line(0), _fraction(lineNum))
            If line.Length > 1 Then Single.TryParse(line(1), _value(lineNum))
        Next
    End Sub

    Public Function ResultsExist() As Boolean
        Return _resultsExist
    End Function


    Public Function Value(ByVal fraction As Single) As Single
        ' Fractions outside the table take the end values. With fractions {0, 0.5, 1} and values
        ' {10, 20, 40}, an input of 1.2 returns 40.
        If fraction <= _fraction.First Then
            Return _value.First
        ElseIf fraction >= _fraction.Last Then
            Return _value.Last
        End If

        Dim index As Integer = Array.BinarySearch(_fraction, fraction)
        ' An exact match returns the stored value with no interpolation.
        If index >= 0 Then
            Return _value(index)
        End If
        index = Not (index) ' BitNotOperator(index) returns negative of index and subtracts one.

        ' The factor is the weight of the lower neighbour. For 0.75 in the example table, index is
        ' 2, factor = (1 - 0.75) / (1 - 0.5) = 0.5, and the result is 20 * 0.5 + 40 * 0.5 = 30.
        Dim factor As Single = (_fraction(index) - fraction) / (_fraction(index) - _fraction(index - 1))
        Return _value(index - 1) * factor + _value(index) * (1.0R - factor)
    End Function

    Public ReadOnly Property WSLeft() As Double
        Get
            Return _wsLeft
        End Get
    End Property

    Public ReadOnly Property WSRight() As Double
        Get
            Return _wsRight
        End Get
    End Property

    Public ReadOnly Property EncroachmentsExist()
        Get
            ' Encroachments exist if at least one side holds a non-NaN coordinate.
            If Double.IsNaN(_encrLeft) AndAlso Double.IsNaN(_encrRight) Then
                Return False
            End If
            Return True
        End Get
    End Property

    Public ReadOnly Property EncroachmentLeftExists()
        Get
            Return Not Double.IsNaN(_encrLeft)
        End Get
    End Property

    Public ReadOnly Property EncroachmentRightExists()
        Get
            Return Not Double.IsNaN(_encrRight)
        End Get
    End Property

    Public ReadOnly Property EncroachmentLeft() As Double
        Get
            Return _encrLeft
        End Get
    End Property

    Public ReadOnly Property EncroachmentRight() As Double
        Get
            Return _encrRight
        End Get
    End Property

    Public Overrides Function ToString() As String
        Dim text As String = "FVT"
        If _resultsExist Then
            ' Shows the range of the stored values to three decimals, for example "FVT(10.000,
            ' 40.000)".
            text &= "(" & Format(_value.Min, "0.000") & ", " & Format(_value.Max, "0.000") & ")"
        Else
            text &= "(no data)"
        End If
        Return text
    End Function

End Class
