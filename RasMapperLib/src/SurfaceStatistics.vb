''' <summary>
''' Holds a fixed summary of a surface's value distribution: extremes, mean, standard deviation,
''' total area and equal-probability quantiles. Histogram.ComputeSurfaceStatistics produces it and
''' Histogram.AddSurfaceStatistics consumes it. XMLSave and XMLLoad round-trip it as text elements
''' under one node, and the clipboard export lists each quantile beside the area below it.
''' </summary>
Public Class SurfaceStatistics
    Private _minimum As Double
    Private _maximum As Double
    Private _mean As Double
    Private _standardDeviation As Double
    Private _area As Double
    Private _quantiles() As Double

    ''' <summary>
    ''' Parameter order is maximum before minimum. A Nothing quantile array becomes a single entry
    ''' equal to minimum; otherwise the values are copied, so later changes to the caller's array do
    ''' not reach this object.
    ''' </summary>
    Public Sub New(ByVal maximum As Double, ByVal minimum As Double, ByVal mean As Double, ByVal standardDeviation As Double, ByVal area As Double, ByVal quantiles() As Double)

        _maximum = maximum
        _minimum = minimum
        _mean = mean
        _standardDeviation = standardDeviation
        _area = area
        If quantiles Is Nothing Then
            ReDim _quantiles(0)
            _quantiles(0) = _minimum
        Else
            ReDim _quantiles(quantiles.Count - 1)
            Array.Copy(quantiles, _quantiles, quantiles.Count)
        End If

    End Sub
    Public Shared Function XMLNodeName() As String
        Return "SurfaceStatistics"
    End Function
    ''' <summary>
    ''' Appends one child element named by XMLNodeName, holding each statistic as text, with the
    ''' quantiles joined into one delimited string by ArrayToCSS; XMLLoad reads the same element
    ''' names back.
    ''' </summary>
    Public Sub XMLSave(doc As Xml.XmlDocument, sourceElement As Xml.XmlElement)
        Dim statesticsNode As Xml.XmlNode
        statesticsNode = doc.CreateElement(XMLNodeName())
        sourceElement.AppendChild(statesticsNode)
        Utilities.XML.AddTextElementSanitized(doc, statesticsNode, "Maximum", _maximum.ToString)
        Utilities.XML.AddTextElementSanitized(doc, statesticsNode, "Minimum", _minimum.ToString)
        Utilities.XML.AddTextElementSanitized(doc, statesticsNode, "Mean", _mean.ToString)
        Utilities.XML.AddTextElementSanitized(doc, statesticsNode, "StandardDeviation", _standardDeviation.ToString)
        Utilities.XML.AddTextElementSanitized(doc, statesticsNode, "Area", _area.ToString)
        Utilities.XML.AddTextElementSanitized(doc, statesticsNode, "Quantiles", Utility.Form.ArrayToCSS(_quantiles))
    End Sub
    Public Shared Function XMLLoad(statisticsNode As Xml.XmlNode) As SurfaceStatistics
        Dim dblMax, dblMin, dblMean, dblSTD, dblArea As Double
        Dim dblQuantiles() As Double
        dblMax = Utilities.XML.DoubleTextElement(statisticsNode, "Maximum", Nothing)
        dblMin = Utilities.XML.DoubleTextElement(statisticsNode, "Minimum", Nothing)
        dblMean = Utilities.XML.DoubleTextElement(statisticsNode, "Mean", Nothing)
        dblSTD = Utilities.XML.DoubleTextElement(statisticsNode, "StandardDeviation", Nothing)
        dblArea = Utilities.XML.DoubleTextElement(statisticsNode, "Area", Nothing)
        dblQuantiles = Utility.Form.CSSToDoubleArray(Utilities.XML.StringTextElement(statisticsNode, "Quantiles"))

        Return New SurfaceStatistics(dblMax, dblMin, dblMean, dblSTD, dblArea, dblQuantiles)
    End Function

    ''' <summary>
    ''' Writes one tab-separated row per quantile, giving the value and the area below it, and takes
    ''' quantile i to sit at probability i / (Count - 1), as ComputeQuantiles spaces them. Example:
    ''' five quantiles over area 8 give areas 0, 2, 4, 6 and 8.
    ''' </summary>
    Public Sub SendDataToClipboard()
        Dim sb As New System.Text.StringBuilder
        Dim a, pDelta As Double
        a = 0.0
        pDelta = 1.0 / (_quantiles.Count - 1)
        For i = 0 To _quantiles.Count - 1
            Dim q, a2 As Double
            q = _quantiles(i)
            a2 = a * _area
            sb.AppendLine(q.ToString & vbTab & a2.ToString)
            a += pDelta
        Next

        sb.AppendLine()

        Utility.Form.SendTextToClipboard(sb.ToString)
    End Sub

    Public ReadOnly Property Maximum As Double
        Get
            Return _maximum
        End Get
    End Property

    Public ReadOnly Property Minimum As Double
        Get
            Return _minimum
        End Get
    End Property

    Public ReadOnly Property Mean As Double
        Get
            Return _mean
        End Get
    End Property

    Public ReadOnly Property StandardDeviation As Double
        Get
            Return _standardDeviation
        End Get
    End Property

    Public ReadOnly Property Area As Double
        Get
            Return _area
        End Get
    End Property

    Public ReadOnly Property Quantiles As IList(Of Double)
        Get
            ' Callers get a read-only wrapper over the internal array, so they cannot change the
            ' stored quantiles.
            Return Array.AsReadOnly(_quantiles)
        End Get
    End Property
End Class
