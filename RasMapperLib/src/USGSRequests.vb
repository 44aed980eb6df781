' Queries the tnmaccess web service for elevation-model or topographic-map files covering a map
' extent, and wraps the results for display and sorting. GetProductsFromExtent reprojects the
' extent to WGS84, builds a products query URL, deserializes each JSON page into ProductQueryJson
' and feeds it to a QueryResults, which wraps every ItemJson in a Product. Product derives a
' cell-size label and data type from the item title, and lazily reprojects the item's box into the
' project projection. The query then uses that box to drop products that touch none of the
' filtering polygons. The shared Compare functions order products by cell size, date, file size or
' any comparable Product property, and ServerAvailable pings the service host.
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Reflection
Imports Geospatial
Imports Utility.StringHelpers
Partial Public Class USGSRequests
    ''' <summary>
    ''' Maps each topographic-map Dataset to the name sent in the datasets query parameter; only the
    ''' Values are used, joined with commas, so every entry here is requested for TopoMap queries.
    ''' </summary>
    Private _topoMapDatasetToDatasetName As New Dictionary(Of Dataset, String) From {
        {Dataset.NEDThirdArcSecondContours, "National Elevation Dataset (NED) 1/3 arc-second - Contours"},
        {Dataset.HistoricalTopoMaps, "Historical Topographic Maps"},
        {Dataset.USTopoCurrent, "US Topo Current"},
        {Dataset.USTopoHistorical, "US Topo Historical"}
    }
    ''' <summary>
    ''' Elevation-model counterpart of the map above; all eight names are sent, as written, for
    ''' ElevationModel queries.
    ''' </summary>
    Private _elevationModelDatasetToDatasetName As New Dictionary(Of Dataset, String) From {
        {Dataset.NED1ArcSecond, "National Elevation Dataset (NED) 1 arc-second"},
        {Dataset.NED1ThirdArcSecond, "National Elevation Dataset (NED) 1/3 arc-second"},
        {Dataset.DEM1Meter, "Digital Elevation Model (DEM) 1 meter"},
        {Dataset.NED1NinthArcSecond, "National Elevation Dataset (NED) 1/9 arc-second"},
        {Dataset.NEDAlaska2ArcSecond, "National Elevation Dataset (NED) Alaska 2 arc-second"},
        {Dataset.IfsarDEMAlaska5Meter, "Alaska IFSAR 5 meter DEM"},
        {Dataset.DEMOriginalProductResolution, "Original Product Resolution (OPR) Digital Elevation Model (DEM)"},
        {Dataset.IfsarDSM, "Ifsar Digital Surface Model (DSM)"}
    }

    ''' <summary>
    ''' Host name shared by the query URL and the ping in ServerAvailable.
    ''' </summary>
    Private Shared _domain As String = "tnmaccess.nationalmap.gov"
    Private Shared _baseURL As String = "https://" & _domain & "/api/v1/"
    Private Shared _productsUrlString As String = "products?"
    ''' <summary>
    ''' Page size sent as max; pages after the first are fetched with an offset equal to the number
    ''' of products already collected.
    ''' </summary>
    Private Shared _numberFilesToQuery As Integer = 1000
    ''' <summary>
    ''' One client per instance, reused for the first page and every follow-up page request.
    ''' </summary>
    Private ReadOnly _client As New HttpClient()

    ''' <summary>
    ''' Orders cell-size labels by the number they contain: every character that is not a digit or
    ''' dot is dropped before parsing. For example "30m" versus "1m" becomes 30 versus 1 and returns
    ''' a positive value, so 1m sorts first. Labels with no parsable number, such as "Original",
    ''' sort after numeric ones, and two such labels fall back to string comparison. A Nothing first
    ''' argument returns 1 before the second is looked at, so Nothing sorts last.
    ''' </summary>
    Public Shared Function CompareCellSizesElevationModel(cellSize1 As String, cellSize2 As String) As Integer

        Dim isNum1 As Boolean = False
        Dim isNum2 As Boolean = False
        Dim number1 As Double
        Dim number2 As Double

        If cellSize1 Is Nothing Then
            Return 1
        End If
        Dim shortened1 As String = ""
        ' Topo labels such as "1:24000-scale" reduce to "124000" here, since the colon is dropped.
        For i As Integer = 0 To cellSize1.Length - 1
            If Char.IsNumber(cellSize1(i)) OrElse cellSize1(i) = "."c Then
                shortened1 = shortened1 & cellSize1(i)
            End If
        Next
        isNum1 = Double.TryParse(shortened1, number1)

        Dim shortened2 As String = ""
        ' Checked only after the first label is parsed; a Nothing second argument returns -1,
        ' placing it after a non-null first.
        If cellSize2 Is Nothing Then
            Return -1
        End If
        For i As Integer = 0 To cellSize2.Length - 1
            If Char.IsNumber(cellSize2(i)) OrElse cellSize2(i) = "."c Then
                shortened2 = shortened2 & cellSize2(i)
            End If
        Next
        isNum2 = Double.TryParse(shortened2, number2)

        If isNum1 AndAlso isNum2 Then
            Return number1.CompareTo(number2)
        ElseIf isNum1 AndAlso Not isNum2 Then
            Return -1
        ElseIf Not isNum1 AndAlso isNum2 Then
            Return 1
        Else
            Return cellSize1.CompareTo(cellSize2)
        End If
    End Function

    ''' <summary>
    ''' Same scheme as the cell-size comparison, applied to publication dates: Date.TryParse uses
    ''' the current culture, parsable dates come before unparsable ones, two unparsable strings are
    ''' compared as strings, and Nothing sorts last.
    ''' </summary>
    Public Shared Function CompareDates(date1 As String, date2 As String) As Integer

        Dim isDate1 As Boolean = False
        Dim isDate2 As Boolean = False
        Dim datetime1 As Date
        Dim datetime2 As Date

        If date1 Is Nothing Then
            Return 1
        End If

        isDate1 = Date.TryParse(date1, datetime1)

        If date2 Is Nothing Then
            Return -1
        End If

        isDate2 = Date.TryParse(date2, datetime2)

        If isDate1 AndAlso isDate2 Then
            Return datetime1.CompareTo(datetime2)
        ElseIf isDate1 AndAlso Not isDate2 Then
            Return -1
        ElseIf Not isDate1 AndAlso isDate2 Then
            Return 1
        Else
            Return date1.CompareTo(date2)
        End If
    End Function

    ''' <summary>
    ''' Comparison by column name. CellSize, FileSize and Date get their own rules, and file size
    ''' uses the raw byte count rather than the formatted text. Any other name is read by reflection
    ''' and compared through IComparable, so it must name a Product property whose value implements
    ''' IComparable and is not Nothing for product1.
    ''' </summary>
    Public Shared Function CompareDataMember(dataMemberName As String, product1 As Product, product2 As Product) As Integer
        If dataMemberName = "CellSize" Then
            Return CompareCellSizesElevationModel(product1.CellSize, product2.CellSize)
        ElseIf dataMemberName = "FileSize" Then
            Return product1.GetFileSizeBytes().CompareTo(product2.GetFileSizeBytes())
        ElseIf dataMemberName = "Date" Then
            Return CompareDates(product1.Date, product2.Date)
        Else
            Return CType(GetType(Product).GetProperty(dataMemberName).GetValue(product1), IComparable).CompareTo(CType(GetType(Product).GetProperty(dataMemberName).GetValue(product2), IComparable))
        End If
    End Function

    ''' <summary>
    ''' Case-sensitive substring test; cellSize must not be Nothing, and an empty textToMatch
    ''' matches every label.
    ''' </summary>
    Public Shared Function FilterMatchText(textToMatch As String, cellSize As String) As Boolean
        Return cellSize.Contains(textToMatch)
    End Function

    ''' <summary>
    ''' Sort callback for elevation models. A missing product gets an empty label, which parses as
    ''' no number and so sorts after numeric sizes; a product whose CellSize was never set passes
    ''' Nothing and sorts last.
    ''' </summary>
    Private Shared Function CompareProductsElevationModel(product1 As Product, product2 As Product) As Integer
        Dim cellSize1 As String = ""
        Dim cellSize2 As String = ""
        If Not product1 Is Nothing Then
            cellSize1 = product1.CellSize
        End If
        If Not product2 Is Nothing Then
            cellSize2 = product2.CellSize
        End If
        Return CompareCellSizesElevationModel(cellSize1, cellSize2)
    End Function

    ''' <summary>
    ''' Shape of one page of the products response; Total is the match count across all pages and
    ''' drives the paging loop.
    ''' </summary>
    Public Class ProductQueryJson
        <JsonProperty("total")>
        Public Property Total As Int32
        <JsonProperty("items")>
        Public Property Items As List(Of ItemJson)
        <JsonProperty("errorMessage")>
        Public Property ErrorMessage As String
    End Class
    ''' <summary>
    ''' Geographic box of an item; all four values zero is treated as no box by
    ''' ItemBoundingBoxValid.
    ''' </summary>
    Public Class BoundingBoxJson
        <JsonProperty("minX")>
        Public Property MinX As Double
        <JsonProperty("maxX")>
        Public Property MaxX As Double
        <JsonProperty("minY")>
        Public Property MinY As Double
        <JsonProperty("maxY")>
        Public Property MaxY As Double
    End Class
    ''' <summary>
    ''' One downloadable file in the response; Product wraps it and reads title, date, size, URLs
    ''' and box from it.
    ''' </summary>
    Public Class ItemJson
        <JsonProperty("title")>
        Public Property Title As String
        <JsonProperty("downloadURL")>
        Public Property DownloadURL As String
        <JsonProperty("sizeInBytes")>
        Public Property SizeInBytes As Int64
        <JsonProperty("publicationDate")>
        Public Property PublicationDate As String
        <JsonProperty("extent")>
        Public Property Extent As String
        <JsonProperty("metaUrl")>
        Public Property MetaURL As String
        <JsonProperty("boundingBox")>
        Public Property BoundingBox As BoundingBoxJson
    End Class
    ''' <summary>
    ''' Shape of a catalog item carrying a bounding box and a thumbnail preview link, nested as in
    ''' the JSON.
    ''' </summary>
    Public Class ScienceBaseCatalogItemJson
        <JsonProperty("spatial")>
        Public Property Spatial As SpatialJson
        <JsonProperty("previewImage")>
        Public Property PreviewImage As PreviewImageJson
        Public Class SpatialJson
            <JsonProperty("boundingBox")>
            Public Property BoundingBox As BoundingBoxJson
        End Class
        Public Class PreviewImageJson
            <JsonProperty("thumbnail")>
            Public Property Thumbnail As ThumbnailJson
        End Class
        Public Class ThumbnailJson
            <JsonProperty("uri")>
            Public Property URI As String
        End Class
    End Class
    Partial Public Class Product
        ''' <summary>
        ''' Kept for the accessors; the constructor may scale its SizeInBytes, so GetFileSizeBytes
        ''' returns the adjusted value.
        ''' </summary>
        Private _item As ItemJson
        ''' <summary>The product's box in the project projection, once computed (see TryGetExtent).</summary>
        Private _extent As Extent
        ''' <summary>
        ''' Stays Unknown when no title pattern in the constructor matches, and CellSize then stays
        ''' Nothing as well.
        ''' </summary>
        Private _dataType As DataType = DataType.Unknown
        Public Property CellSize As String
        Public Property Description As String
        Public Property [Date] As String
        ''' <summary>
        ''' Display text: "Unknown" for a zero size, otherwise the FormatBytes result.
        ''' </summary>
        Public Property [FileSize] As String
        ''' <summary>
        ''' Derives CellSize and the data type from the lower-cased title. The first matching branch
        ''' wins, so a title matching several patterns takes the earliest. Arc-second titles map to
        ''' metre labels: 1 to 30m, 1/3 to 10m, 1/9 to 3m and 2 to 60m.
        ''' </summary>
        Public Sub New(item As ItemJson)
            Me._item = item
            Description = item.Title
            [Date] = item.PublicationDate
            If CType(item.SizeInBytes, Double) = 0 Then
                FileSize = "Unknown"
            Else
                FileSize = FormatBytes(item.SizeInBytes)
            End If

            Dim lowerTitle As String = Description.ToLowerInvariant()
            If lowerTitle.Contains("1 arc second") OrElse lowerTitle.Contains("1 arc-second") Then
                CellSize = "30m"
                _dataType = DataType.ElevationModel
            ElseIf lowerTitle.Contains("1 meter") OrElse lowerTitle.Contains("one meter") Then
                CellSize = "1m"
                _dataType = DataType.ElevationModel
            ElseIf lowerTitle.Contains("1/3 arc second") OrElse lowerTitle.Contains("1/3 arc-second") OrElse lowerTitle.Contains("13 arc second") OrElse lowerTitle.Contains("13 arc-second") Then
                CellSize = "10m"
                _dataType = DataType.ElevationModel
                ' For titles spelled "13 arc second", the stored byte count is multiplied by 1000
                ' and FileSize is reformatted from it. This writes back into the ItemJson, so
                ' sorting by file size sees the scaled value too.
                If (lowerTitle.Contains("13 arc second") OrElse lowerTitle.Contains("13 arc-second")) Then
                    item.SizeInBytes *= 1000
                    If CType(item.SizeInBytes, Double) = 0 Then
                        FileSize = "Unknown"
                    Else
                        FileSize = FormatBytes(item.SizeInBytes)
                    End If
                End If
            ElseIf lowerTitle.Contains("-scale") Then
                ' Takes the word ending at "-scale" by walking backwards to the previous
                ' whitespace, collecting characters in reverse and then flipping them. For "usgs
                ' 1:24000-scale map" this yields "1:24000-scale". If no whitespace precedes the
                ' word, the loop ends without setting CellSize or the data type.
                Dim idxTopoMapScale As Integer = lowerTitle.IndexOf("-scale")
                Dim reversedWord As New System.Text.StringBuilder
                For i As Integer = idxTopoMapScale - 1 To 0 Step -1
                    If Char.IsWhiteSpace(lowerTitle(i)) Then
                        Dim word As String = New String(CType(reversedWord.ToString(), Char()).Reverse().ToArray()) + "-scale"
                        CellSize = word
                        _dataType = DataType.TopoMap
                        Exit For
                    End If
                    reversedWord.Append(lowerTitle(i))
                Next
            ElseIf lowerTitle.Contains("1/9 arc second") OrElse lowerTitle.Contains("1/9 arc-second") Then
                CellSize = "3m"
                _dataType = DataType.ElevationModel
            ElseIf lowerTitle.Contains("5 meter") OrElse lowerTitle.Contains("five meter") Then
                CellSize = "5m"
                _dataType = DataType.ElevationModel
            ElseIf lowerTitle.Contains("2 arc second") OrElse lowerTitle.Contains("2 arc-second") Then
                CellSize = "60m"
                _dataType = DataType.ElevationModel
            ElseIf lowerTitle.Contains("original") Then
                CellSize = "Original"
                _dataType = DataType.ElevationModel
            End If
        End Sub


        ''' <summary>
        ''' Reprojects, in one batch, the WGS84 boxes of every product that has no cached extent and
        ''' a usable box, then stores each result back by position. Result i is assigned to
        ''' validProductIndexes(i), so the batched call must return extents in input order and
        ''' count. The Product objects are shared, so passing a copied list still fills the caches
        ''' of the originals. A Nothing list does nothing.
        ''' </summary>
        Public Shared Sub ComputeExtentMany(products As List(Of Product), projection As Geospatial.GDALAssist.Projection)
            If Not products Is Nothing Then
                Dim validProductIndexes As New List(Of Integer)
                Dim extents As New List(Of Extent)
                For i As Integer = 0 To products.Count - 1
                    If Not products(i) Is Nothing AndAlso products(i)._extent Is Nothing AndAlso ItemBoundingBoxValid(products(i)._item) Then
                        validProductIndexes.Add(i)
                        extents.Add(New Extent(products(i)._item.BoundingBox.MaxX, products(i)._item.BoundingBox.MinX, products(i)._item.BoundingBox.MaxY, products(i)._item.BoundingBox.MinY))
                    End If
                Next
                extents = extents.GetBoundingBoxBatched(GDALAssist.WellKnownProjections.WGS84, projection, 6)
                For i As Integer = 0 To validProductIndexes.Count - 1
                    products(validProductIndexes(i))._extent = extents(i)
                Next
            End If
        End Sub

        ''' <summary>
        ''' A box that is absent or all zeros counts as no location.
        ''' </summary>
        Private Shared Function ItemBoundingBoxValid(item As ItemJson) As Boolean
            If item.BoundingBox Is Nothing Then
                Return False
            End If
            If item.BoundingBox.MinX = CType(0, Double) AndAlso item.BoundingBox.MaxX = CType(0, Double) AndAlso item.BoundingBox.MinY = CType(0, Double) AndAlso item.BoundingBox.MaxY = CType(0, Double) Then
                Return False
            End If
            Return True
        End Function
        ''' <summary>
        ''' Returns the cached extent whenever one exists, regardless of the projection argument, so
        ''' every call for one product must use the same projection as the first. Otherwise it
        ''' reprojects the WGS84 box, converts and caches it. It returns False, with extent Nothing,
        ''' when the item has no usable box.
        ''' </summary>
        Public Function TryGetExtent(projection As Geospatial.GDALAssist.Projection, ByRef extent As Extent) As Boolean
            extent = Nothing
            If Not _extent Is Nothing Then
                extent = _extent
                Return True
            ElseIf Not ItemBoundingBoxValid(_item) Then
                Return False
            Else
                Dim tmpExtent As New Geospatial.Vectors.Extent(_item.BoundingBox.MinX, _item.BoundingBox.MaxX, _item.BoundingBox.MinY, _item.BoundingBox.MaxY)
                tmpExtent = Geospatial.GDALAssist.Projector.GetBoundingBox(tmpExtent, GDALAssist.WellKnownProjections.WGS84, projection, 6)
                extent = Utilities.Converter.Convert(tmpExtent)
                _extent = extent

                Return True
            End If

        End Function

        Public Function GetFileSizeBytes() As Int64
            Return _item.SizeInBytes
        End Function
        Public Function GetMetaDataURL() As String
            Return _item.MetaURL
        End Function
        Public Function GetProductDownloadURL() As String
            Return _item.DownloadURL
        End Function
        ''' <summary>
        ''' Set once in the constructor from the title.
        ''' </summary>
        Public Function GetDataType() As DataType
            Return _dataType
        End Function
    End Class

    ''' <summary>
    ''' Accumulates products over all pages of one query; TotalResults comes from the first page
    ''' only.
    ''' </summary>
    Public Class QueryResults
        Public ReadOnly TotalResults As Integer
        Private _products As List(Of Product)
        ''' <summary>
        ''' Returns a copy, so callers cannot add or remove entries, but the Product objects
        ''' themselves are shared.
        ''' </summary>
        Public ReadOnly Property Products As List(Of Product)
            Get
                Return New List(Of Product)(_products)
            End Get
        End Property

        Public Sub New(productQuery As ProductQueryJson, dataType As DataType)
            Me.TotalResults = productQuery.Total
            _products = New List(Of Product)()
            AddProductsFromProductQuery(productQuery, dataType)
        End Sub

        ''' <summary>
        ''' Wraps every item in a Product and, for elevation models, re-sorts the whole list by cell
        ''' size, which mixes earlier pages with new ones. The paging loop adds the returned count
        ''' to its offset.
        ''' </summary>
        Private Function AddProductsFromProductQuery(productQuery As ProductQueryJson, dataType As DataType) As Integer
            Dim itemsAdded As Integer = 0
            If productQuery.Items.Count > 0 Then
                For Each item As ItemJson In productQuery.Items
                    _products.Add(New Product(item))
                    itemsAdded += 1
                Next
                If dataType = dataType.ElevationModel Then
                    _products.Sort(AddressOf CompareProductsElevationModel)
                End If
            End If
            Return itemsAdded
        End Function

        Public Function CombineProductQuery(productQuery As ProductQueryJson, dataType As DataType) As Integer
            Return AddProductsFromProductQuery(productQuery, dataType)
        End Function

        ''' <summary>
        ''' The index refers to the internal list; it matches a copy taken from Products only while
        ''' no removal has shifted the entries before it.
        ''' </summary>
        Friend Sub RemoveProduct(idx As Integer)
            _products.RemoveAt(idx)
        End Sub
    End Class


    ''' <summary>
    ''' Returns Nothing when the first response is not a success, or when any exception is thrown
    ''' (after showing a message box). Otherwise it returns all pages, filtered by the polygons when
    ''' they are given.
    ''' </summary>
    Public Async Function GetProductsFromExtent(extent As Extent, projection As GDALAssist.Projection, polygonRegionsForFiltering As List(Of Polygon), dataType As DataType, Optional parentWindow As System.Windows.Forms.Control = Nothing) As Task(Of QueryResults)
        ' Sets TLS 1.2 process-wide before the request is sent.
        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12

        Dim baseQueryString As String = _baseURL + _productsUrlString
        Dim bboxQueryString As String = "&bbox="

        Dim conExtent As Geospatial.Vectors.Extent = Utilities.Converter.Convert(extent)
        ' The query takes a geographic box, so the project extent is reprojected to WGS84 first.
        conExtent = GDALAssist.Projector.GetBoundingBox(conExtent, projection, GDALAssist.WellKnownProjections.WGS84, 6)

        ' Order is minX,minY,maxX,maxY, written with the invariant culture so decimals use a dot
        ' whatever the user's locale.
        bboxQueryString &= conExtent.LowerLeft.X.ToString(Globalization.CultureInfo.InvariantCulture) & "," & conExtent.LowerLeft.Y.ToString(Globalization.CultureInfo.InvariantCulture) & "," & conExtent.UpperRight.X.ToString(Globalization.CultureInfo.InvariantCulture) & "," & conExtent.UpperRight.Y.ToString(Globalization.CultureInfo.InvariantCulture)
        baseQueryString &= bboxQueryString

        baseQueryString &= "&max=" & _numberFilesToQuery.ToString()

        ' Unknown adds no format or dataset filter.
        Select Case dataType
            Case dataType.Unknown

            Case dataType.ElevationModel
                baseQueryString &= "&prodFormats=GeoTIFF"
                baseQueryString &= "&datasets="
                baseQueryString &= String.Join(",", _elevationModelDatasetToDatasetName.Values)
            Case dataType.TopoMap
                baseQueryString &= "&prodFormats=GeoTIFF"
                baseQueryString &= "&datasets="
                baseQueryString &= String.Join(",", _topoMapDatasetToDatasetName.Values)
        End Select

        Dim t_Response As HttpResponseMessage = Nothing
        Try
            t_Response = Await _client.GetAsync(baseQueryString)
            If t_Response.IsSuccessStatusCode Then
                Dim t_Data As String = Await t_Response.Content.ReadAsStringAsync()
                Dim _settings As New JsonSerializerSettings()
                _settings.NullValueHandling = NullValueHandling.Ignore
                _settings.MissingMemberHandling = MissingMemberHandling.Ignore
                Dim productQuery As ProductQueryJson = JsonConvert.DeserializeObject(Of ProductQueryJson)(t_Data, _settings)
                Dim results As New QueryResults(productQuery, dataType)
                ' More matches than the first page held, so the rest are fetched inside a
                ' cancellable progress window.
                If results.Products.Count < results.TotalResults Then
                    Await SimpleComputeWindow.ComputeAsync(Sub(prog As Global.Utility.Progress.ProgressReporter)
                                                               Dim ct As Integer = results.Products.Count
                                                               ' With 1000 of 2500 collected, this reports 40
                                                               ' percent.
                                                               prog.ReportProgress(CInt(100.0 * (CType(ct, Double) / results.TotalResults)))
                                                               prog.ReportMessage(ct.ToString() + " / " + results.TotalResults.ToString(), Global.Utility.Progress.MessageType.Debug)

                                                               ' A failed request or an empty page leaves ct
                                                               ' unchanged, so the next pass asks for the same
                                                               ' offset; only reaching TotalResults or cancelling
                                                               ' ends the loop.
                                                               Do While ct < results.TotalResults
                                                                   If prog.CancelRequested Then
                                                                       Exit Do
                                                                   End If
                                                                   Dim queryString As String = baseQueryString & "&offset=" & ct.ToString()
                                                                   ' Runs inside the synchronous progress delegate, so
                                                                   ' it waits with Result; the captured t_Response and
                                                                   ' productQuery are overwritten on each page.
                                                                   t_Response = _client.GetAsync(queryString).Result
                                                                   If t_Response.IsSuccessStatusCode Then
                                                                       t_Data = t_Response.Content.ReadAsStringAsync().Result
                                                                       productQuery = JsonConvert.DeserializeObject(Of ProductQueryJson)(t_Data, _settings)
                                                                       ct += results.CombineProductQuery(productQuery, dataType)
                                                                   End If
                                                                   prog.ReportProgress(CInt(100.0 * (CType(ct, Double) / results.TotalResults)))
                                                                   prog.ReportMessage(ct.ToString() + " / " + results.TotalResults.ToString(), Global.Utility.Progress.MessageType.Debug)
                                                               Loop
                                                           End Sub, "Querying USGS", parentWindow, True)
                End If
                ' Keeps only products whose extent touches at least one filtering polygon;
                ' products with no usable box are kept.
                If Not polygonRegionsForFiltering Is Nothing Then
                    Product.ComputeExtentMany(results.Products, projection)
                    ' The index covers the query extent, and each polygon is stored with its list
                    ' position as payload.
                    Dim idx As New SpatialIndex(Of Integer)(extent, 4096)
                    For i As Integer = 0 To polygonRegionsForFiltering.Count - 1
                        idx.Add(polygonRegionsForFiltering(i), i)
                    Next
                    Dim products As List(Of Product) = results.Products 'If a new List is not made, then _products gets modified by RemoveProduct() inside the loop.
                    ' Walking backwards means removing entry i never shifts an index still to be
                    ' visited, so the copy and the internal list stay aligned.
                    For i As Integer = products.Count - 1 To 0 Step -1
                        Dim prdExtent As Extent = Nothing
                        If products(i).TryGetExtent(projection, prdExtent) Then
                            Dim ret As List(Of Integer) = idx.GetElements(prdExtent, True)
                            If ret.Count = 0 Then
                                results.RemoveProduct(i)
                            End If
                        End If
                    Next
                End If
                Return results
            End If
        Catch e As Exception
            MessageBox.Show("Unable to query USGS." & Environment.NewLine & "Error message:" & Environment.NewLine & e.Message, "Unable to query USGS.", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Chooses which dataset names are sent with the query and whether results are sorted by cell
    ''' size; each product also derives its own type from its title.
    ''' </summary>
    Public Enum DataType
        Unknown
        ElevationModel
        TopoMap
    End Enum

    ''' <summary>
    ''' Keys of the two name maps; the request carries the mapped name strings, not these members.
    ''' </summary>
    Public Enum Dataset
        NED1ArcSecond
        NED1ThirdArcSecond
        DEM1Meter
        NED1NinthArcSecond
        NEDAlaska2ArcSecond
        IfsarDEMAlaska5Meter
        DEMOriginalProductResolution
        IfsarDSM
        NEDThirdArcSecondContours
        HistoricalTopoMaps
        USTopoCurrent
        USTopoHistorical
    End Enum


    ''' <summary>
    ''' Reports whether the service host answers a ping within 5000 ms; a failed ping or any
    ''' exception gives False.
    ''' </summary>
    Public Async Function ServerAvailable() As Task(Of Boolean)
        Using ping As New Net.NetworkInformation.Ping
        Try
            Dim result As Net.NetworkInformation.PingReply = Await ping.SendPingAsync(USGSRequests._domain, 5000)
            If result.Status = Net.NetworkInformation.IPStatus.Success Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        End Using
    End Function


End Class
