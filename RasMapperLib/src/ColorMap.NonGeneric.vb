' Reads a color map from XML whose value type is stored as text, and draws a label string at a
' rectangle's top-left corner. XMLNodeFromParent finds the color map element under a parent, and
' XMLLoadUnknownType builds the matching generic ColorMap and has it load that element. The
' private constructor means only the shared members are used.
Imports Geospatial.GDALAssist

''' <summary>
''' Sub Types will define the handling for the generic type.
''' </summary>
Public NotInheritable Class ColorMap

    Public Const ColorMapTag As String = "ColorByteMap"

    Private Sub New()
    End Sub

    Public Shared Function XMLNodeFromParent(parentNode As Xml.XmlNode) As Xml.XmlNode
        Return parentNode.SelectSingleNode(ColorMapTag)
    End Function

    Public Shared Function XMLLoadUnknownType(colorMapNode As Xml.XmlElement) As ISurfaceFill

        ' With no Type attribute, the map is read as Integer values.
        Dim t As Type = GetType(Integer)

        If colorMapNode.HasAttribute("Type") Then
            t = Type.GetType(colorMapNode.GetAttribute("Type"))
        End If

        Dim cm As Object = Activator.CreateInstance(GetType(ColorMap(Of )).MakeGenericType({t}))
        ' Only Integer, Byte and Int16 are loaded; any other type throws NotImplementedException.
        If t Is GetType(Integer) Then
            DirectCast(cm, ColorMap(Of Integer)).XMLLoad(colorMapNode)
        ElseIf t Is GetType(Byte) Then
            DirectCast(cm, ColorMap(Of Byte)).XMLLoad(colorMapNode)
        ElseIf t Is GetType(Int16) Then
            DirectCast(cm, ColorMap(Of Int16)).XMLLoad(colorMapNode)
        Else
            Throw New NotImplementedException()
        End If
        Return DirectCast(cm, ISurfaceFill)
    End Function


    Public Shared Sub PlotValuesName(g As IGraphics, rect As Drawing.Rectangle, valuesName As String, Optional font As Drawing.Font = Nothing, Optional fontHeight As Integer = 8)
        Dim shouldDispose As Boolean = False
        If font Is Nothing Then
            font = New Drawing.Font("Arial", fontHeight, Drawing.FontStyle.Regular, Drawing.GraphicsUnit.Point)
            shouldDispose = True
        End If
        'Draw name for the color map
        Using sf As New Drawing.StringFormat
            sf.Alignment = Drawing.StringAlignment.Near
            g.DrawString(valuesName, font, Drawing.Brushes.Black, rect.X, rect.Y, sf)
        End Using
        ' The font is disposed only when it was created here, so a caller's font stays usable.
        If shouldDispose Then font.Dispose()
    End Sub

End Class
