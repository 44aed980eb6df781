Imports System.Drawing

''' <summary>
''' A 2-D Point class of doubles
''' </summary>
Public Structure Point2Double
    Implements IGraphic

    Public X As Double
    Public Y As Double

    Public Sub New(ByVal x As Double, ByVal y As Double)
        Me.X = x
        Me.Y = y
    End Sub

    Public Sub New(ByVal ptM As PointM)
        X = ptM.X
        Y = ptM.Y
    End Sub

    ''' <summary>
    ''' Generates a Point from a comma delimited string
    ''' </summary>
    ''' <param name="commaDelimitedString">String containing Point coordinates to be parsed with format "X, Y"</param>
    Public Sub New(ByVal commaDelimitedString As String)
        Me.New(commaDelimitedString, ","c)
    End Sub

    ''' <summary>
    ''' Generates a Point from a delimited string
    ''' </summary>
    ''' <param name="delimitedString">String containing Point coordinates to be parsed with format "X, Y"</param>
    ''' <param name="delimeter">Char to use as Delimiter</param>
    Public Sub New(ByVal delimitedString As String, ByVal delimeter As Char)
        Dim values() As String = delimitedString.Split(delimeter)
        ' TryParse sets the field to 0 when it fails, so NaN must be assigned afterwards. Leading
        ' white space is accepted, so "3, 4" gives (3, 4), and parts after the second are ignored.
        If values.Count < 1 OrElse Double.TryParse(values(0), X) = False Then X = Double.NaN
        If values.Count < 2 OrElse Double.TryParse(values(1), Y) = False Then Y = Double.NaN
    End Sub

    Public Function ToPointM() As PointM
        Return New PointM(Me)
    End Function

    Public Shared Function UndefinedPoint() As Point2Double
        Return New Point2Double(Double.NaN, Double.NaN)
    End Function
    Public Function IsUndefined() As Boolean
        If Double.IsNaN(X) OrElse Double.IsNaN(Y) Then Return True
        Return False
    End Function
    Public Function ConvertToCSV(Optional ByVal xFormat As String = "", Optional ByVal yFormat As String = "") As String
        ' Both parsing and this output follow the current culture. A round trip holds only where
        ' the decimal separator is not a comma.
        Return X.ToString(xFormat) & "," & Y.ToString(yFormat)
    End Function

    ''' <summary>
    ''' Exact comparison. NaN is never equal to anything, so an undefined point is not Equal to
    ''' itself.
    ''' </summary>
    Public Function Equal(ByVal pt As Point2Double) As Boolean
        If X = pt.X AndAlso Y = pt.Y Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Finds the midpoint between this point and a second point
    ''' </summary>
    Public Function MidPoint(ByVal pt As Point2Double) As Point2Double
        Return New Point2Double((X + pt.X) * 0.5, (Y + pt.Y) * 0.5)
    End Function

    ''' <summary>
    ''' Determine Euclidean distance from this Point2D to another
    ''' </summary>
    Public Function DistanceTo(ByVal point As Point2Double) As Double
        Return Math.Sqrt((point.X - X) ^ 2 + (point.Y - Y) ^ 2)
    End Function

    Public Shared Function CompareX(ByVal a As Point2Double, ByVal b As Point2Double) As Integer
        If a.X < b.X Then Return -1
        If a.X = b.X Then Return 0
        Return 1
    End Function
    Public Shared Function CompareY(ByVal a As Point2Double, ByVal b As Point2Double) As Integer
        If a.Y < b.Y Then Return -1
        If a.Y = b.Y Then Return 0
        Return 1
    End Function

    Public Overrides Function ToString() As String
        Return ConvertToCSV()
    End Function

    Public Function PlotGraphic(ByVal raster As RasterM, ByVal g As Graphics, ByVal symbology As Symbology) As Boolean Implements IGraphic.PlotGraphic
        ' Returns False without drawing when the raster does not contain the point. True means the
        ' symbol was plotted.
        If raster.Contains(Me) = False Then Return False
        Dim ic As Integer = raster.Col(X)
        Dim ir As Integer = raster.Row(Y)
        'Plot the point with the symbology object
        symbology.PointSymbol.Plot(g, ic, ir)
        Return True
    End Function
End Structure
