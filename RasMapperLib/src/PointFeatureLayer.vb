''' <summary>
''' Exposes a feature layer whose features are single points, with the Point plot options added to
''' the base layer's. Features can be read by id through Point or Item, or in id order through
''' Points. FeatureToCSV writes a point as X,Y,Z,M text, and CSVToFeature parses text in that layout
''' back into a Point.
''' </summary>
Public Class PointFeatureLayer
    Inherits FeatureLayer

    Private _UsesPointSymbol As Boolean = True
    Public Overrides ReadOnly Property UsesPointSymbol() As Boolean
        Get
            Return _UsesPointSymbol
        End Get
    End Property

    Public Sub New()
        MyBase.New("Point Layer")
    End Sub

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub
    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub
    Public Sub New(name As String, ftTable As DataTable)
        MyBase.New(name, ftTable)
    End Sub

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim options As List(Of PlotOption) = MyBase.GetStaticPlotOptions()
        options.AddRange(RasMapperLib.Point.GetAvailablePlotOptions(SharedData.DebugMode))
        Return options
    End Function

    Default Public ReadOnly Property Item(index As Integer) As Point
        Get
            Return Me.Point(index)
        End Get
    End Property

    Public Function Point(fid As Integer) As Point
        ' CType returns Nothing for an empty slot but throws InvalidCastException if the feature
        ' is of some other, non-Point type.
        Return CType(Me.Feature(fid), Point)
    End Function

    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Dim lst As New List(Of Type) From {
            GetType(RasMapperLib.Point)
        }
        Return lst
    End Function

    Protected Overrides Function FeatureToCSV(fId As Integer) As String
        Dim pt As Point = Me.Point(fId)
        If pt Is Nothing Then
            Return ""
        Else
            ' The numbers are formatted with the current culture and in X,Y,Z,M order;
            ' CSVToFeature reads them back in that same order with Double.TryParse, which is also
            ' culture-sensitive.
            Return pt.X.ToString() & "," & pt.Y.ToString() & "," & pt.Z.ToString() & "," & pt.M.ToString()
        End If
    End Function

    Protected Overrides Function CSVToFeature(featureCSV As String, typeName As String) As Feature
        ' RemoveEmptyEntries drops blank fields, so later values shift left. For example,
        ' "1.5,2,,7" yields three values, so 7 becomes Z and M stays NaN.
        Dim vals() As String = featureCSV.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
        If vals.Length < 2 Then Return Nothing 'Not a valid point...
        Dim x As Double, y As Double
        Dim z As Double = Double.NaN, m As Double = Double.NaN
        ' Only X and Y are required; if either fails to parse, no feature is created.
        If Not Double.TryParse(vals(0), x) Then Return Nothing
        If Not Double.TryParse(vals(1), y) Then Return Nothing
        ' If Z is present but fails to parse, z ends up as 0 rather than NaN, because TryParse
        ' sets its output on failure; if Z is absent, z stays NaN.
        If vals.Length >= 3 Then Double.TryParse(vals(2), z)
        ' M is read when there are four or more values; any values beyond the fourth are ignored.
        If vals.Length >= 4 Then Double.TryParse(vals(3), m)
        Return New RasMapperLib.Point(x, y, z, m)
    End Function

    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        If Not AllowEditing Then Return Nothing

        Return New EditLayers.PointFeatureEditor(Me)
    End Function

    ''' <summary>
    ''' Yields Point(fid) for each id in order, so an empty slot yields Nothing and a non-Point
    ''' feature throws during enumeration.
    ''' </summary>
    Public Iterator Function Points() As IEnumerable(Of Point)
        For featInd As Integer = 0 To Me.FeatureCount - 1
            Yield Me.Point(featInd)
        Next
    End Function

End Class
