' Builds a polygon layer from a gSSURGO soil database, clipped to a filter extent and reprojected
' to the RasMapper projection, then paints each polygon by map unit key, hydrologic soil group or
' texture group. Loading reads the map unit table, pairs each projected polygon collection with
' its map unit through the key in the feature table row of the same index, and writes the soil
' values into string attribute columns. Plotting reads those columns back for each feature, picks
' one color per distinct value from one of three dictionaries, and rasterizes the polygon into the
' plot's color buffer. The filter extent must be set, by the constructor or by XML metadata,
' before loading, and it is written back on save.
Imports Geospatial.GDALAssist.Vectors.SSURGO
Imports Geospatial.Vectors
Imports Utility.DataStructures
Imports Utility.Progress

Public Class SsurgoLayer
    Inherits PolygonFeatureLayer
    Private Const sMapUnitKey As String = "Map Unit Key"
    Private Const sTextureGroup As String = "Texture Group"
    Public Const sHydrSoilGroup As String = "Hydrologic Group"
    Private Const sMergedGroups As String = "Merged Hydr : Texture"
    Private Const sMergedDelimeter As String = " : "
    ''' <summary>
    ''' Stored in place of an empty hydrologic group or texture name, so painting by those groups
    ''' still colors such features; the plot code skips a feature only when its column is empty.
    ''' </summary>
    Private Const sEmptyStringReplacement As String = "(none)"

    ''' <summary>
    ''' These option names are offered by GetStaticPlotOptions and matched by string in
    ''' GetPaintByPlotType, so both places change together if one is renamed.
    ''' </summary>
    Private Const sPoPaintHydrGroup As String = "Paint by Hydrologic Group"
    Private Const sPoPaintTextGroup As String = "Paint by Texture Group"

    ''' <summary>
    ''' Nothing in this class assigns the field, so CanEdit reports False here.
    ''' </summary>
    Private _CanEdit As Boolean = False
    Public Overrides ReadOnly Property CanEdit() As Boolean
        Get
            Return _CanEdit
        End Get
    End Property

    Enum PaintBy
        MapUnitKey
        HydrologicGroup
        TextureGroup
    End Enum

    Private _ssurgo As SSURGO
    Private _muCollection As MapUnitCollection
    ''' <summary>
    ''' One generator shared by all three color dictionaries, so each new value draws the next
    ''' random color.
    ''' </summary>
    Private ReadOnly _r As New Random

    ''' <summary>
    ''' Each dictionary caches one color per distinct value for its paint mode; colors are random,
    ''' so they stay stable only for the life of this layer instance.
    ''' </summary>
    Private _muKeyColorDictionary As New Dictionary(Of String, Color)
    Private _hydrGrpColorDictionary As New Dictionary(Of String, Color)
    Private _texGrpColorDictionary As New Dictionary(Of String, Color)

    Sub New()
    End Sub
    ''' <summary>
    ''' The layer name is the file name without extension; the extent is kept for loading and for
    ''' saving in metadata.
    ''' </summary>
    Sub New(filename As String, ext As Extent)
        MyBase.New(IO.Path.GetFileNameWithoutExtension(filename), filename)
        Me._filterExtent = ext
    End Sub

    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()
        Me.AddAttributeColumn(sMapUnitKey, GetType(String), Nothing, DataColumnViewState.FreeRange)
        Me.AddAttributeColumn(sHydrSoilGroup, GetType(String), Nothing, DataColumnViewState.FreeRange)
        Me.AddAttributeColumn(sTextureGroup, GetType(String), Nothing, DataColumnViewState.FreeRange)
        Me.AddAttributeColumn(sMergedGroups, GetType(String), Nothing, DataColumnViewState.FreeRange)
        Me.AddAttributeColumn("Map Unit Symbol", GetType(String), Nothing, DataColumnViewState.FreeRange)
    End Sub

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim l = MyBase.GetStaticPlotOptions()
        l.Add(New PlotOption(sPoPaintHydrGroup, "", False))
        l.Add(New PlotOption(sPoPaintTextGroup, "", False))
        Return l
    End Function

    Protected Overrides Sub LoadFeatureTable()
        ' Runs the load inside a compute window that supplies the progress reporter.
        SimpleComputeWindow.Compute(Sub(pg) LoadFeatureTableInternal(pg), "Loading GSSURGO Database", SharedData.RasMapper, False)
    End Sub

    Private Sub LoadFeatureTableInternal(prog As ProgressReporter)
        If prog Is Nothing Then prog = ProgressReporter.None
        ' Progress is split between reading the map unit table (sub1) and reprojecting polygons
        ' (sub2).
        Dim sub1 As ActionProgressReporter = prog.WithProgressModifier(0, 0.37)
        Dim sub2 As ActionProgressReporter = prog.WithProgressModifier(37, 0.62)

        ' An empty source name returns quietly, while a missing file, extent or projection sets
        ' ErrorMessage; in every case the table stays empty.
        If String.IsNullOrEmpty(Me.SourceFilename) Then Return
        If Not Me.SourceFileExists Then
            Me.ErrorMessage = Me.SourceFilename & " does not exist."
            Return
        End If
        If _filterExtent Is Nothing Then
            Me.ErrorMessage = "No filter extent selected."
            Return
        End If
        If SharedData.SRSProjection Is Nothing Then
            Me.ErrorMessage = "RasMapper Projection not found."
            Return
        End If

        Try
            ' Create the ssurgo object
            _ssurgo = New SSURGO(IO.Path.GetDirectoryName(Me.SourceFilename))
            ' Read the mukey key table
            prog.ReportMessage("Reading Map Unit Table", MessageType.Info)
            _muCollection = _ssurgo.ReadMapUnitTableComplete(sub1)

            Dim featureTable As DataTable = Nothing
            ' Get the projected list of polygons clipped to the filter extent
            prog.ReportMessage("Reprojecting Polygons", MessageType.Info)

            ' The loop reads featureTable.Rows(i) for projectedPolygons(i), so it relies on the
            ' call filling featureTable with one row per collection in the same order.
            Dim projectedPolygons As List(Of ComplexPolygonCollection) = _ssurgo.GetProjectedPolygons(SharedData.SRSProjection,
                                                                                                      Utilities.Converter.Convert(_filterExtent),
                                                                                                      featureTable, sub2)     ' do not dispose
            For i As Integer = 0 To projectedPolygons.Count - 1
                ' The Feature Collection class has the poly, feature table, and feature id for a map unit key
                Dim cpc As ComplexPolygonCollection = projectedPolygons(i)
                ' Now, extract the MapUnitKey to search the table pairing with the spatial data
                Dim mukey As String = featureTable.Rows(i).Item("mukey").ToString

                ' Now find a match
                Dim mulist As List(Of MapUnit) = _muCollection.FindByKey(mukey)
                ' Only a key that matches exactly one map unit yields features; with zero or
                ' several matches, every polygon of that collection is dropped without a message.
                If mulist.Count = 1 Then
                    Dim mu As MapUnit = mulist.First
                    ' We found the match, now the values can be assigned
                    ' Mapunit can have multiple components, so take the highest percent, and the first horizon
                    Dim tg As String = ""
                    ' Order By is stable, so among components with equal percentages the earlier
                    ' one wins; with components at 60, 30 and 10 percent, the 60 percent one is
                    ' used, and any missing horizon, group or name leaves tg empty.
                    If mu.Components.Count <> 0 Then
                        Dim fc As Component = (From c As Component In mu.Components
                                            Order By c.RelativeCompositionPercentage Descending
                                            Select c).First
                        Dim th As Horizon = fc.TopHorizon()
                        If th IsNot Nothing Then
                            Dim dg As TextureGroup = th.DominantTextureGroup
                            If dg IsNot Nothing Then
                                Dim t As String = dg.BestTextureName
                                If Not String.IsNullOrEmpty(t) Then
                                    tg = t
                                End If
                            End If
                        End If
                    End If

                    ' Each polygon of the map unit becomes a feature carrying the map unit's soil values.
                    ' Colors are assigned per value, so they may differ between projects with different data in the layer.

                    For ip As Integer = 0 To cpc.Count - 1
                        ' Each polygon becomes its own feature, so one map unit key can appear on
                        ' many rows.
                        Dim p As ComplexPolygon = cpc.Polygons(ip)
                        Dim f As DataRow = Me.AddFeature(Utilities.Converter.Convert(p))
                        f.Item(sMapUnitKey) = mukey

                        ' With an empty group and an empty texture, both columns get "(none)" and
                        ' the merged column gets "(none) : (none)".
                        Dim hg As String = mu.HydrologicSoilGroup
                        If String.IsNullOrEmpty(hg) Then hg = sEmptyStringReplacement
                        Dim th As String = tg
                        If String.IsNullOrEmpty(th) Then th = sEmptyStringReplacement
                        f.Item(sHydrSoilGroup) = hg
                        f.Item(sTextureGroup) = th
                        f.Item(sMergedGroups) = hg & sMergedDelimeter & th
                    Next
                End If
            Next
            ' Only reached when the whole load succeeds.
            prog.ReportProgress(100)

        Catch ex As Exception
            ' Features already added before the exception stay in the table.
            Me.ErrorMessage = "Could not load GSSURGO data: " & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the filter extent from the four bounds that XMLSaveMetadata writes; the
    ''' FilterExtent element must be present.
    ''' </summary>
    Protected Overrides Sub XMLLoadMetadata(xmlLayer As Xml.XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        Dim xmlE As Xml.XmlNode
        xmlE = xmlLayer.SelectSingleNode("FilterExtent")
        Dim MinX As Double = Utilities.XML.DoubleAttribute(xmlE, "MinX")
        Dim MaxX As Double = Utilities.XML.DoubleAttribute(xmlE, "MaxX")
        Dim MinY As Double = Utilities.XML.DoubleAttribute(xmlE, "MinY")
        Dim MaxY As Double = Utilities.XML.DoubleAttribute(xmlE, "MaxY")
        Me._filterExtent = New Extent(MaxX, MinX, MaxY, MinY)
    End Sub

    ''' <summary>
    ''' _filterExtent must be set here, because its bounds are read directly.
    ''' </summary>
    Protected Overrides Sub XMLSaveMetadata(doc As Xml.XmlDocument, xmlLayer As Xml.XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)
        Dim xmlE As Xml.XmlElement
        xmlE = doc.CreateElement("FilterExtent")
        xmlE.SetAttribute("MinX", Me._filterExtent.MinX.ToString)
        xmlE.SetAttribute("MaxX", Me._filterExtent.MaxX.ToString)
        xmlE.SetAttribute("MinY", Me._filterExtent.MinY.ToString)
        xmlE.SetAttribute("MaxY", Me._filterExtent.MaxY.ToString)
        xmlLayer.AppendChild(xmlE)
    End Sub

    ''' <summary>
    ''' If both paint options are selected, hydrologic group wins because it is checked first; no
    ''' selection or neither option falls back to map unit key.
    ''' </summary>
    Private Function GetPaintByPlotType() As PaintBy
        If Me.SelectedPlotOptions Is Nothing Then
            Return PaintBy.MapUnitKey
        ElseIf Me.SelectedPlotOptions.Contains(sPoPaintHydrGroup) Then
            Return PaintBy.HydrologicGroup
        ElseIf Me.SelectedPlotOptions.Contains(sPoPaintTextGroup) Then
            Return PaintBy.TextureGroup
        Else
            Return PaintBy.MapUnitKey
        End If
    End Function

    Public Overrides Sub PlotLayer(plot As Plot, g As IGraphics)
        MyBase.PlotLayer(plot, g)

        ' ComputeCells calls back with the buffer index of each cell the polygon covers, so later
        ' features overwrite earlier ones where they overlap; the buffer is written to graphics
        ' once after the loop.
        Dim rpoly As New RasterizePolygon(plot.Raster)
        Dim arr As Integer() = plot.BufferColors

        Dim paint_by As PaintBy = GetPaintByPlotType()

        For fid As Integer = 0 To Me.FeatureCount - 1
            Dim on_set As Integer
            Dim poly As Polygon = Me.Polygon(fid)
            ' Features without a polygon are not drawn.
            If poly Is Nothing Then Continue For

            Dim c As Color
            If paint_by = PaintBy.MapUnitKey Then
                Dim muk As String = GetMapUnitKey(fid)
                If String.IsNullOrEmpty(muk) Then Continue For
                ' Each mode uses its own dictionary, so the same string gets independent colors in
                ' different modes.
                c = Me.TryGetOrAddColor(muk, _muKeyColorDictionary, Symbology.SurfaceFill.Alpha)
            ElseIf paint_by = PaintBy.HydrologicGroup Then
                Dim hg As String = GetHydrologicSoilGroup(fid)
                If String.IsNullOrEmpty(hg) Then Continue For
                c = Me.TryGetOrAddColor(hg, _hydrGrpColorDictionary, Symbology.SurfaceFill.Alpha)
            ElseIf paint_by = PaintBy.TextureGroup Then
                Dim tg As String = GetTextureGroup(fid)
                If String.IsNullOrEmpty(tg) Then Continue For
                c = Me.TryGetOrAddColor(tg, _texGrpColorDictionary, Symbology.SurfaceFill.Alpha)
            End If

            on_set = c.ToArgb
            rpoly.ComputeCells(poly, Sub(n As Integer) arr(n) = on_set)
        Next

        plot.WriteColorsToGraphics(g)
    End Sub

    ''' <summary>
    ''' The cached color is opaque and the alpha is applied on every return, so a changed fill alpha
    ''' also affects cached colors; a cached (255, 10, 20, 30) with alpha 128 returns (128, 10, 20,
    ''' 30).
    ''' </summary>
    Private Function TryGetOrAddColor(mukey As String, dic As Dictionary(Of String, Color), alpha As Byte) As Color
        Dim c As Color
        If Not dic.TryGetValue(mukey, c) Then
            c = Color.FromArgb(255, _r.Next(0, 256), _r.Next(0, 256), _r.Next(0, 256))
            dic(mukey) = c
        End If
        c = Color.FromArgb(alpha, c)

        Return c
    End Function

    ''' <summary>
    ''' The balloon shows the value the current paint mode colors by, so it matches what the user
    ''' sees.
    ''' </summary>
    Protected Overrides Function GetBalloonText(fid As Integer) As String
        Dim paing_by As PaintBy = GetPaintByPlotType()
        If paing_by = PaintBy.MapUnitKey Then
            Return GetMapUnitKey(fid)
        ElseIf paing_by = PaintBy.TextureGroup Then
            Return GetTextureGroup(fid)
        ElseIf paing_by = PaintBy.HydrologicGroup Then
            Return GetHydrologicSoilGroup(fid)
        Else
            Return MyBase.GetBalloonText(fid)
        End If
    End Function

    ''' <summary>
    ''' Passes "" as the default, which PlotLayer treats as no value and skips.
    ''' </summary>
    Public Function GetMapUnitKey(fid As Integer) As String
        Return FeatureTable.GetString(fid, sMapUnitKey, "")
    End Function
    Public Function GetHydrologicSoilGroup(fid As Integer) As String
        Return FeatureTable.GetString(fid, sHydrSoilGroup, "")
    End Function
    Public Function GetTextureGroup(fid As Integer) As String
        Return FeatureTable.GetString(fid, sTextureGroup, "")
    End Function
End Class
