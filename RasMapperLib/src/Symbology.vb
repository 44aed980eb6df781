' Holds one layer's drawing settings (pen, polygon brush, point symbol, surface fill, hillshade
' and contour properties) in read-only fields. Variants are made by building new instances in
' which one part is swapped and the others are passed along unchanged. Base symbologies come from
' the user's per-type table, except that a results map uses the common base with its own default
' surface fill. Saving writes either every part or only the parts that differ from such a base,
' and loading reads over a base, so parts absent from the XML come from that base. Static helpers
' find maps and terrains whose surface fill departs from its default.
Imports System.Drawing
Imports System.Xml
Imports System.Drawing.Drawing2D
Imports RasMapperLib.Utility
Imports System.Collections.Generic

Public Class Symbology
    Public ReadOnly Pen As Pen
    Public ReadOnly PolygonBrush As SolidBrush
    Public ReadOnly PointSymbol As PointSymbol
    Public ReadOnly SurfaceFill As ISurfaceFill
    Public ReadOnly HillshadeProperties As HillshadeProperties
    Public ReadOnly ContourProperties As ContourProperties

    Public ReadOnly Property PolygonBrushColor As Color
        Get
            Return PolygonBrush.Color
        End Get
    End Property

    Private Const SymbologyTag As String = "Symbology"
    Private Const NameTag As String = "Name"

    ''' <summary>
    ''' The brush element is marked with this value in its Name attribute, so the loader can tell it
    ''' apart from other Brush elements.
    ''' </summary>
    Private Const PolygonFillName As String = "PolygonFill"
    Private Const PointFillName As String = "PointFill"

    ''' <summary>
    ''' polygonBrush is stored in a SolidBrush field, so it must be a SolidBrush at runtime. The pen
    ''' and brush objects are kept by reference.
    ''' </summary>
    Public Sub New(ByVal pen As Pen, byval polygonBrush as Brush, byval pointsymbol As PointSymbol, ByVal surfaceFill As ISurfaceFill, ByVal hillshadeProperties As HillshadeProperties, ByVal contourProperties As ContourProperties)
        Me.Pen = pen
        Me.PolygonBrush = polygonBrush
        Me.PointSymbol = pointsymbol
        Me.SurfaceFill = surfaceFill
        Me.HillshadeProperties = hillshadeProperties
        Me.ContourProperties = contourProperties
    End Sub

    ''' <summary>
    ''' Fills the surface, hillshade and contour parts with their built-in defaults.
    ''' </summary>
    Public Sub New(ByVal pen As Pen, byval polygonBrush as Brush, byval pointsymbol As PointSymbol)
        Me.New(pen, polygonBrush, pointsymbol, RasMapperLib.SurfaceFill.DefaultFill, HillshadeProperties.DefaultHillshade, ContourProperties.DefaultContour)
    End Sub

#Region "Static Symbology Functions"
    ''' <summary>
    ''' Reads the built-in defaults table, unlike GetUserDefinedSymbology, which reads the user's
    ''' per-type table in SharedData.
    ''' </summary>
    Public Shared Function GetDefaultSymbology(ByVal layerType As Type) As Symbology
        Return DefaultSettings.Symbologies.GetForType(layerType)
    End Function


    Public Shared Function GetUserDefinedSymbology(ByVal onlayer As Layer) As Symbology
        ' The type test is exact, so a subclass of RASResultsMap takes the per-type lookup instead
        ' of getting the map's default surface fill.
        If onlayer.GetType() Is GetType(RASResultsMap) Then
            Return DefaultSettings.Symbologies.Base.GetModified(DirectCast(onlayer, RASResultsMap).GetDefaultMapSurfaceFill())
        Else
            Return Symbology.GetUserDefinedSymbology(onlayer.GetType())
        End If
    End Function

    Public Shared Function GetUserDefinedSymbology(ByVal layerType As Type) As Symbology
        Return SharedData.LayerSymbology.GetForType(layerType)
    End Function

    ''' <summary>
    ''' The maps whose surface fill differs from the one the options' default push would give them:
    ''' the stored default for their map type, else their built-in default.
    ''' </summary>
    Public Shared Function GetMapsWithCustomSurfaceFill(maps As IEnumerable(Of RASResultsMap)) As List(Of RASResultsMap)
        ' A map whose SurfaceFill is Nothing is never reported, and a stored default keyed by map
        ' type takes precedence over the map's built-in default.
        Return maps.Where(Function(map)
                              Dim defaultSF As ISurfaceFill = Nothing
                              If Not SharedData.MapTypeSurfaceFill.TryGetDefaultSurfaceFillForMapName(map.MapType, defaultSF) Then defaultSF = map.GetDefaultMapSurfaceFill()
                              Return map.SurfaceFill IsNot Nothing AndAlso Not map.SurfaceFill.Matches(defaultSF)
                          End Function).ToList
    End Function

    ''' <summary>
    ''' The terrains whose surface fill differs from the one the options' default push would give
    ''' them. A terrain keeps its own values, so against a stored default only the colour scale and
    ''' display settings count; without one the terrain's built-in default is compared whole.
    ''' </summary>
    Public Shared Function GetTerrainsWithCustomSurfaceFill(terrains As IEnumerable(Of TerrainLayer)) As List(Of TerrainLayer)
        Return terrains.Where(Function(t)
                                  Dim sf = TryCast(t.SurfaceFill, RasMapperLib.SurfaceFill)
                                  ' A fill that is set but is not a plain SurfaceFill, such as a
                                  ' color map, counts as custom.
                                  If sf Is Nothing Then Return t.SurfaceFill IsNot Nothing
                                  Dim defaultSF As ISurfaceFill = Nothing
                                  If SharedData.MapTypeSurfaceFill.TryGetDefaultSurfaceFillForLayer(GetType(TerrainLayer), defaultSF) Then
                                      Dim d = TryCast(defaultSF, RasMapperLib.SurfaceFill)
                                      ' A stored default that is not itself a SurfaceFill marks
                                      ' this terrain as custom. Otherwise the comparison fill
                                      ' borrows the terrain's own ColorValues, so differing values
                                      ' alone never make it custom.
                                      Return d Is Nothing OrElse Not sf.Matches(New RasMapperLib.SurfaceFill(d.ColorScale, sf.ColorValues, d.IsStretchedRamp, d.RegenerateForScreen))
                                  End If
                                  Return Not sf.Matches(t.GetDefaultSurfaceFill())
                              End Function).ToList
    End Function
#End Region

#Region "XML Save/Load Layer Symbology"

    ''' <summary>
    ''' Writes every part in a fixed order: point symbol, hillshade, contour, pen, surface fill, and
    ''' then the polygon brush tagged with its Name attribute. elName lets a caller store the same
    ''' layout under another element name.
    ''' </summary>
    Public Function XMLSave(ByVal doc As XmlDocument, Optional byval elName As String = SymbologyTag) As XmlElement
        Dim xmlSym As XmlElement = doc.CreateElement(elName)
        xmlSym.AppendChild(PointSymbol.XMLSave(doc))
        xmlSym.AppendChild(HillshadeProperties.XMLSave(doc))
        xmlSym.AppendChild(ContourProperties.XMLSave(doc))
        xmlSym.AppendChild(Utility.Drawing.PenSaveXML(Pen, doc, "Pen"))
        xmlSym.AppendChild(SurfaceFill.XMLSave(doc))
        Dim polyBrushElem As XmlElement = Utility.Drawing.BrushSaveXML(PolygonBrush, doc,"Brush")
        polyBrushElem.SetAttribute(Symbology.NameTag, PolygonFillName)
        xmlSym.AppendChild(polyBrushElem)

        Return xmlSym
    End Function

    ''' <summary>
    ''' Returns Nothing when this symbology equals the base that XMLLoad(parentNode, Layer) starts
    ''' from, so callers must handle a missing element.
    ''' </summary>
    Public Function XMLSaveCompareDefault(ByVal doc As XmlDocument, ByVal onLayer As Layer) As XmlElement
        If onLayer.GetType() Is GetType(RASResultsMap) Then
            Return XMLSaveIfDifferent(doc, DefaultSettings.Symbologies.Base.GetModified(DirectCast(onLayer, RASResultsMap).GetDefaultMapSurfaceFill()), SymbologyTag)
        Else
            Return XMLSaveCompareDefault(doc, onLayer.GetType())
        End If
    End Function

    Public Function XMLSaveCompareDefault(ByVal doc As XmlDocument, ByVal layerType As Type) As XmlElement
        Dim baseSym = Symbology.GetUserDefinedSymbology(layerType)
        Return XMLSaveIfDifferent(doc, baseSym,SymbologyTag)
    End Function


    ''' <summary>
    ''' Returns Nothing when the whole symbology matches. Otherwise each part writer is asked for
    ''' its difference, and only the non-Nothing results are appended. The brush receives the
    ''' PolygonFill name only when it is written.
    ''' </summary>
    Public Function XMLSaveIfDifferent(ByVal doc As XmlDocument, ByVal baseSymbology As Symbology, Optional byval elName As String = SymbologyTag) As XmlElement
        If Me.Matches(baseSymbology) Then
            Return Nothing
        Else
            Dim xmlSym As XmlElement = doc.CreateElement(elName)

            Dim xmlPoint As XmlElement = PointSymbol.XMLSaveIfDifferent(doc, baseSymbology.PointSymbol)
            If xmlPoint IsNot Nothing Then
                xmlSym.AppendChild(xmlPoint)
            End If

            Dim xmlHill As XmlElement = HillshadeProperties.XMLSaveIfDifferent(doc, baseSymbology.HillshadeProperties)
            If xmlHill IsNot Nothing Then
                xmlSym.AppendChild(xmlHill)
            End If

            Dim xmlContour As XmlElement = ContourProperties.XMLSaveIfDifferent(doc, baseSymbology.ContourProperties)
            If xmlContour IsNot Nothing Then
                xmlSym.AppendChild(xmlContour)
            End If


            Dim penElem As XmlElement = Utility.Drawing.PenSaveXMLIfDifferent(Pen, baseSymbology.Pen, doc, "Pen")
            If penElem IsNot Nothing Then
                xmlSym.AppendChild(penElem)
            End If

            Dim sfillElem As XmlElement = SurfaceFill.XMLSaveIfDifferent(doc, baseSymbology.SurfaceFill)
            If sfillElem IsNot Nothing Then
                xmlSym.AppendChild(sfillElem)
            End If

            Dim polyBrushElem As XmlElement = Utility.Drawing.BrushSaveXMLIfDifferent(PolygonBrush, baseSymbology.PolygonBrush, doc, "Brush")
            If polyBrushElem IsNot Nothing Then
                polyBrushElem.SetAttribute(Symbology.NameTag, PolygonFillName)
                xmlSym.AppendChild(polyBrushElem)
            End If

            Return xmlSym
        End If
    End Function

    ''' <summary>
    ''' Compares the parts in order and stops at the first difference. other must not be Nothing,
    ''' since its members are read directly.
    ''' </summary>
    Public Function Matches(ByVal other As Symbology) As Boolean
        If PointSymbol.Matches(other.PointSymbol) = False Then
            Return False
        End If

        If HillshadeProperties.Matches(other.HillshadeProperties) = False Then
            Return False
        End If

        If ContourProperties.Matches(other.ContourProperties) = False Then
            Return False
        End If

        If SurfaceFill.Matches(other.SurfaceFill) = False Then
            Return False
        End If

        If Utility.Drawing.PenMatches(Pen, other.Pen) = False Then
          Return False
        End If

        If Utility.Drawing.BrushMatches(PolygonBrush, other.PolygonBrush) = False Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Loads over the same base that XMLSaveCompareDefault compares against, so parts left out
    ''' because they were unchanged come back from that base.
    ''' </summary>
    Public Shared Function XMLLoad(ByVal parentNode As XmlElement, ByVal onLayer As Layer) As Symbology
        Return XMLLoad(parentNode, Symbology.GetUserDefinedSymbology(onLayer), SymbologyTag)
    End Function

    Public Shared Function XMLLoad(ByVal parentNode As XmlElement, ByVal layerType As Type) As Symbology
        Return XMLLoad(parentNode, Symbology.GetUserDefinedSymbology(layerType), SymbologyTag)
    End Function

    ''' <summary>
    ''' A missing element, and any exception while reading, both return baseSymbology itself rather
    ''' than a copy, so the caller may receive the shared base instance.
    ''' </summary>
    Public Shared Function XMLLoad(ByVal parentNode As XmlElement, ByVal baseSymbology As Symbology, Optional byval elName As String = SymbologyTag) As Symbology
        Try
            Dim exactNode As XmlNode = parentNode.SelectSingleNode(elName)
            If exactNode Is Nothing Then
                Return baseSymbology
            Else
                Return XMLLoadInternal(exactNode, baseSymbology)
            End If
        Catch ex As Exception
            Return baseSymbology
        End Try
    End Function

    Private Shared Function XMLLoadInternal(ByVal exactNode As XmlNode, ByVal baseSymbology As Symbology) As Symbology
        ' Each part loader is handed the base's part, and the base brush is used when no named
        ' polygon brush is found.
        Dim pen As Pen = Utility.Drawing.PenLoadXML(exactNode, baseSymbology.Pen, "Pen")
        Dim pointSym = PointSymbol.XMLLoad(exactNode, baseSymbology.PointSymbol)

        Dim hillshadeProps = HillshadeProperties.XMLLoad(exactNode, baseSymbology.HillshadeProperties)
        Dim contourProps = ContourProperties.XMLLoad(exactNode, baseSymbology.ContourProperties)

        Dim brushes = Utility.Drawing.BrushLoadXMLMany(exactNode)
        ' Several Brush elements may be present, and the first whose Name attribute is PolygonFill
        ' is taken.
        Dim brush As SolidBrush = (From kvp As KeyValuePair(Of XmlElement, SolidBrush) In brushes
                                      Where kvp.Key.GetAttribute(NameTag) = PolygonFillName
                                     Select kvp.Value).FirstOrDefault()
        If brush Is Nothing Then
            brush = baseSymbology.PolygonBrush
        End If
        Dim sFill = RasMapperLib.SurfaceFill.XMLLoad(exactNode, baseSymbology.SurfaceFill)
        RasMapperLib.SurfaceFill.TryXMLLoad_5_0(exactNode, sFill)
        ' A discrete fill (a color map, as land cover keeps) is saved in its own element and replaces
        ' the ramp.
        Dim fill As ISurfaceFill = sFill
        Dim colorMapNode = TryCast(ColorMap.XMLNodeFromParent(exactNode), XmlElement)
        If colorMapNode IsNot Nothing Then fill = ColorMap.XMLLoadUnknownType(colorMapNode)

        Return New Symbology(pen, brush, pointSym, fill, hillshadeProps, contourProps)
    End Function

#End Region


    ''' <summary>
    ''' Clones only the pen and the brush, each under a lock on the object being cloned. The other
    ''' parts pass through GetModified as they are.
    ''' </summary>
    Public Function Clone() As Symbology
        Dim newPen As Pen = Nothing
        SyncLock Pen
          newPen = Pen.Clone()
        End SyncLock

        Dim newBrush As Brush = Nothing
        SyncLock PolygonBrush
            newBrush = PolygonBrush.Clone()
        End SyncLock

        return me.GetModified(newPen).GetModifiedPolyBrush(newBrush)
    End Function



    Public Readonly Property PointSize() As Integer
        Get
            Return PointSymbol.Size
        End Get
    End Property

    Public readonly Property PenWidth As Single

        Get
            Return Pen.Width
        End Get
    End Property

    ''' <summary>
    ''' Vector parts are recoloured with the shared selection colour, and GetActionSymbology does
    ''' the same with the action colour.
    ''' </summary>
    Public Function GetSelectedSymbology() As Symbology
        Return GetModifiedVector(SharedData.SelectedColor)
    End Function

    Public Function GetActionSymbology() As Symbology
        Return GetModifiedVector(SharedData.ActionColor)
    End Function


    ''' <summary>
    ''' Returns the shared edit symbology, whatever this instance's own settings are.
    ''' </summary>
    Public Function GetPreviewSymbology() As Symbology
       return SharedData.EditSymbology

    End Function

    ''' <summary>
    ''' Pen width and point size are scaled by the shared highlight modifier. CInt rounds halves to
    ''' even, so a size of 5 with a modifier of 1.5 gives 7.5 and becomes 8, while a size of 3 gives
    ''' 4.5 and becomes 4. The raster parts are kept as they are.
    ''' </summary>
    Public Function GetHighlightSymbology() As Symbology
        Dim newPen As Pen = New Pen(SharedData.HighlightLineColor, Pen.Width * SharedData.HighlightLineWidthModifier)
        Dim newPointSymbol As PointSymbol = New PointSymbol(PointSymbol.SymbolType, CInt(PointSymbol.Size * SharedData.HighlightLineWidthModifier), SharedData.HighlightPointColor, SharedData.HighlightPointColor)
        Return New Symbology(newPen, SharedData.HighlightPolygonBrush, newPointSymbol, SurfaceFill, HillshadeProperties, ContourProperties)
    End Function

    ''' <summary>
    ''' Replaces the RGB of the pen, the polygon brush and both colours passed to
    ''' PointSymbol.GetModified. The brush and point fill keep their existing alpha, while the pen
    ''' takes newColorRGB's own alpha. Example: a brush with alpha 128 recoloured to opaque red
    ''' becomes ARGB (128, 255, 0, 0).
    ''' </summary>
    Public Function GetModifiedVector(ByVal newColorRGB As Color) As Symbology
        Dim newPen As Pen = New Pen(newColorRGB, Pen.Width)
        Dim newBrush As SolidBrush = New SolidBrush(Color.FromArgb(PolygonBrush.Color.A, newColorRGB))
        Dim newFillColor As Color = Color.FromArgb(PointSymbol.FillColor.A, newColorRGB)
        Dim newPointSymbol As PointSymbol = PointSymbol.GetModified(newFillColor, newFillColor)
        return New Symbology(newPen, newBrush, newPointSymbol, me.SurfaceFill, HillshadeProperties, ContourProperties)
    End Function

    ''' <summary>
    ''' Each GetModified overload swaps one part and reuses the current objects for the rest.
    ''' Changing a shared Pen object afterwards therefore affects both symbologies.
    ''' </summary>
    Public Function GetModified(ByVal newHillshade As HillshadeProperties) As Symbology
        Return New Symbology(Pen, PolygonBrush, PointSymbol, SurfaceFill, newHillshade, ContourProperties)
    End Function

    Public Function GetModified(ByVal newContour As ContourProperties) As Symbology
        Return New Symbology(Pen, PolygonBrush, PointSymbol, SurfaceFill, HillshadeProperties, newContour)
    End Function

    Public Function GetModified(ByVal newSurfaceFill As ISurfaceFill) As Symbology
        Return New Symbology(Pen, PolygonBrush, PointSymbol, newSurfaceFill, HillshadeProperties, ContourProperties)
    End Function


    Public Function GetModified(ByVal newPen As Pen) As Symbology
        Return New Symbology(newPen, PolygonBrush, PointSymbol, SurfaceFill, HillshadeProperties, ContourProperties)
    End Function

    Public Function GetModified(ByVal newPtSymbol As PointSymbol) As Symbology
        Return New Symbology(Pen, PolygonBrush, newPtSymbol, SurfaceFill, HillshadeProperties, ContourProperties)
    End Function

    Public Function GetModifiedPolyBrush(ByVal newPolyBrush As SolidBrush) As Symbology
        Return New Symbology(Pen, newPolyBrush, PointSymbol, SurfaceFill, HillshadeProperties, ContourProperties)
    End Function

End Class
