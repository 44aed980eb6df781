' Manages a map layer of polygon features: it computes per-feature attributes, turns segment lists
' into closed rings, merges every polygon into one multi-part feature, and burns a chosen
' attribute into a GeoTIFF. Each feature's attribute row holds Count, Length and Area, which
' ResetFeatureAttributes refreshes. The same row also caches a Delaunay development TIN that
' GetDevelopmentTin builds on first request and that ResetFeatureAttributes clears. Context-menu
' entries connect the user to these tools: the export menu runs filtered export, rasterizing and
' merging, and a right-clicked feature offers a copy of its largest part plus debug-only tests.
' Rasterizing first runs the external gdal_rasterize tool on the layer's source file, then reads
' the size of the written TIFF to add it as an overlay.
Imports System.ComponentModel, System.IO
Imports System.Globalization
Imports ClipperLib
Imports Geospatial.GDALAssist
Imports RasMapperLib.EditLayers
Imports TiffAssist

Public Class PolygonFeatureLayer
    Inherits FeatureLayer

    ''' <summary>
    ''' Column names used as keys into each feature's attribute row; the TIN column holds a cached
    ''' object rather than a displayed value.
    ''' </summary>
    Const sArea As String = "Area"
    Const sCount As String = "Count"
    Const sLength As String = "Length"
    Const sParts As String = "Parts"
    Const sDevelopmentTin As String = "Development TIN"

    Public Overrides Property SimpleFeatureTypeName As String = "Polygon"
    Public Overrides ReadOnly Property UsesPen As Boolean = True
    Public Overrides ReadOnly Property UsesBrush As Boolean = True

    Public Sub New()
        MyBase.New("Polygon Layer")
    End Sub

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    ''' <summary>
    ''' Adds three read-only (grayed) geometry columns filled by ResetFeatureAttributes, plus a
    ''' hidden column that GetDevelopmentTin uses as a per-feature cache.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        AddAttributeColumn(sCount, GetType(Integer),
                           _featureColumnGroup, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sLength, GetType(Double),
                           _featureColumnGroup, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sArea, GetType(Double),
                           _featureColumnGroup, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sDevelopmentTin, GetType(DevelopmentTin),
                           Nothing, DataColumnViewState.Invisible)
    End Sub

    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim options = MyBase.GetStaticPlotOptions()
        options.AddRange(RasMapperLib.Polygon.GetAvailablePlotOptions(SharedData.DebugMode))
        Return options
    End Function

    ''' <summary>
    ''' Default indexer, so layer(i) returns the same result as Polygon(i), including the
    ''' null-polygon fallback.
    ''' </summary>
    Default Public ReadOnly Property Item(index As Integer) As Polygon
        Get
            Return Me.Polygon(index)
        End Get
    End Property

    ''' <summary>
    ''' Typed wrapper so callers can only add a Polygon through this overload; storage is left to
    ''' the base layer.
    ''' </summary>
    Public Shadows Function AddFeature(poly As Polygon) As DataRow
        Return MyBase.AddFeature(poly)
    End Function

    ''' <summary>
    ''' Never returns Nothing: a missing feature or one that is not a Polygon yields the shared
    ''' NullPolygon, so callers can use the result without a null check.
    ''' </summary>
    Public Function Polygon(fid As Integer) As Polygon

        Dim g = TryCast(Me.Feature(fid), Polygon)
        If g Is Nothing Then Return RasMapperLib.Polygon.NullPolygon
        Return g

    End Function

    ''' <summary>
    ''' Any feature with a negative signed Area is replaced by its Reverse, so all features share
    ''' one winding convention.
    ''' </summary>
    Protected Sub EnsurePositivePolygonOrientations()
        For i As Integer = 0 To Me.FeatureCount - 1
            Dim poly = Polygon(i)
            If poly.Area < 0.0 Then
                SetFeature(i, poly.Reverse)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Lazily builds and caches the TIN in the feature row. Both Nothing and DBNull count as "not
    ''' cached". If ComputeDevelopmentTIN returns Nothing, nothing is really cached, so the TIN is
    ''' rebuilt on every call for that feature.
    ''' </summary>
    Public Function GetDevelopmentTin(fid As Integer) As DevelopmentTin

        Dim devTin = FeatureRow(fid).Item(sDevelopmentTin)
        If devTin Is Nothing OrElse IsDBNull(devTin) Then
            Dim dt = ComputeDevelopmentTIN(Polygon(fid))
            SetDevelopmentTin(fid, dt)
            Return dt
        Else
            Return TryCast(devTin, DevelopmentTin)
        End If

    End Function
    Private Sub SetDevelopmentTin(fid As Integer, devTin As DevelopmentTin)
        FeatureRow(fid).Item(sDevelopmentTin) = devTin
    End Sub

    ''' <summary>
    ''' Returns Nothing for a null polygon or one with two or fewer points. Deleted triangles are
    ''' kept in the result (removeDeletedTriangles:=False), and the factory tolerance scales with
    ''' the polygon's size through GetAreaTolerance.
    ''' </summary>
    Public Shared Function ComputeDevelopmentTIN(pgon As Polygon) As DevelopmentTin

        Dim sw As Stopwatch = Stopwatch.StartNew
        If pgon Is Nothing OrElse pgon.Count <= 2 Then Return Nothing
        Dim tol = GetAreaTolerance(pgon)
        Dim fac As New DelaunayTINFactory(tol)
        Dim result = fac.ComputeTIN(pgon, removeDeletedTriangles:=False)
        sw.Stop()

        Return result

    End Function

    ''' <summary>
    ''' Returns Nothing when IsValidPolygon rejects the feature, so callers must check the result
    ''' before querying it.
    ''' </summary>
    Public Function GetSegmentSpatialIndex(fid As Integer) As SpatialIndex(Of Integer)
        Dim pgon = Polygon(fid)
        If Not RasMapperLib.Polygon.IsValidPolygon(pgon) Then Return Nothing
        Return pgon.GenerateSegmentSpatialIndex
    End Function

    ''' <summary>
    ''' Chains the segments end to end (where they share an end point) into rings and returns the
    ''' closed rings of three or more points that overlap extent as polygons, keeping the points' Z.
    ''' </summary>
    Public Shared Function MakePolygonsWithSegmentList(extent As Extent, segments As List(Of SegmentM), reporter As Global.Utility.Progress.ProgressReporter) As List(Of Feature)
        Dim polygons As New List(Of Feature)
        If segments Is Nothing OrElse segments.Count = 0 Then Return polygons
        ' Maps each exact (X, Y) endpoint to the indexes of the segments touching it. Matching
        ' uses exact floating-point equality, so endpoints that differ by any rounding are not
        ' joined.
        Dim byEnd As New Dictionary(Of Tuple(Of Double, Double), List(Of Integer))
        For i = 0 To segments.Count - 1
            For Each pt In {segments(i).A, segments(i).B}
                Dim key = Tuple.Create(pt.X, pt.Y)
                If Not byEnd.ContainsKey(key) Then byEnd(key) = New List(Of Integer)
                byEnd(key).Add(i)
            Next
        Next
        ' Marks segments already placed in a chain, so each segment belongs to at most one ring,
        ' whether or not that ring closes.
        Dim used(segments.Count - 1) As Boolean
        For i = 0 To segments.Count - 1
            If used(i) Then Continue For
            used(i) = True
            Dim ring As New PointMs From {segments(i).A, segments(i).B}
            Dim startKey = Tuple.Create(segments(i).A.X, segments(i).A.Y)
            Dim current = segments(i).B
            Dim closed As Boolean = False
            ' Walks from the current end to the first unused segment sharing it, until the walk
            ' returns to the starting point or runs out of segments. Example: (0,0)-(1,0),
            ' (1,0)-(0,1), (0,1)-(0,0) yields points (0,0),(1,0),(0,1),(0,0) and closes.
            Do
                Dim key = Tuple.Create(current.X, current.Y)
                If key.Equals(startKey) Then closed = True : Exit Do
                Dim candidates = byEnd(key).Where(Function(n) Not used(n)).ToList
                If candidates.Count = 0 Then Exit Do
                Dim nextIdx = candidates(0)
                used(nextIdx) = True
                Dim seg = segments(nextIdx)
                ' Segments may be stored in either direction, so the next point is whichever end
                ' is not the shared one.
                current = If(seg.A.X = current.X AndAlso seg.A.Y = current.Y, seg.B, seg.A)
                ring.Add(current)
            Loop
            ' The ring repeats its first point at the end, so a triangle has 4 entries; "> 3"
            ' keeps triangles and larger. Open chains are dropped, but their segments stay marked
            ' as used.
            If closed AndAlso ring.Count > 3 Then
                Dim pg As New Polygon(ring)
                If extent Is Nothing OrElse extent.Overlaps(pg.GetExtent) Then polygons.Add(pg)
            End If
            ' Progress counts starting segments, so a run that chains most segments early jumps
            ' straight to 100 percent.
            If reporter IsNot Nothing Then reporter.ReportProgress(CInt(100.0 * (i + 1) / segments.Count))
        Next
        Return polygons
    End Function

    Public Function GetAreaTolerance(fid As Integer) As Double
        Return GetAreaTolerance(Polygon(fid))
    End Function
    ''' <summary>
    ''' Tolerance is sqrt(|area|) / 1e6. For example, an area of 1,000,000 gives 1000 / 1e6 = 0.001.
    ''' Fewer than three points gives NaN.
    ''' </summary>
    Public Shared Function GetAreaTolerance(pgon As Polygon) As Double
        If pgon Is Nothing OrElse pgon.Count <= 2 Then Return Double.NaN
        Return Math.Sqrt(Math.Abs(pgon.Area)) / 1000000.0
    End Function

    ''' <summary>
    ''' Linear scan over every feature index, testing containment through Polygon(fid).
    ''' </summary>
    Public Function HitTestIndexes(ptm As PointM) As IEnumerable(Of Integer)
        Return Enumerable.Range(0, Me.FeatureCount).Where(Function(fid) Polygon(fid).Contains(ptm))
    End Function

    Public Function HitTest(ptm As PointM) As IEnumerable(Of Polygon)
        Return Polygons.Where(Function(pgon) pgon IsNot Nothing AndAlso pgon.Contains(ptm))
    End Function

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        ' Writes the filtered export next to the source file, for example zones.shp becomes
        ' zones.filtered.shp.
        _mnuExport.DropDownItems.Add(
            "Filtered Polygons", Nothing,
            Sub(ob, ev)
                Dim outfile = Path.ChangeExtension(SourceFilename, ".filtered.shp")
                ExportFilteredPolygons.Export(Me, outfile)
            End Sub)

        _mnuExport.DropDownItems.Add(
            "Rasterize Polygon by Attribute", Nothing,
            Sub(ob, ev)
                RasterizePolygonAttributes()
            End Sub)

        ' Stops quietly if the user cancels the filename prompt or if the merge produces no
        ' polygons; otherwise the new layer is saved to the chosen file.
        _mnuExport.DropDownItems.Add(
            "Merge Polygons", Nothing,
            Sub(ob, ev)
                Dim path = Layer.GetExportFilename("Enter filename for merged features",
                                             "Shapefile (*.shp)|*.shp")
                If String.IsNullOrEmpty(path) Then Return
                Dim merged = Me.MergeAllPolygons()
                If merged Is Nothing Then Return
                merged.SourceFilename = path
                merged.Save()
            End Sub)

    End Sub

    Protected Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)

        ' Captured once when the menu is built; every handler below acts on this polygon, even if
        ' the feature changes later.
        Dim pgon As Polygon = Me.Polygon(fid)

        If SharedData.DebugMode Then
            Dim createOffsetFeaturesMenuItem As ToolStripMenuItem
            createOffsetFeaturesMenuItem = New ToolStripMenuItem("  Debug Tests/Exports")

            cms.Items.Add(createOffsetFeaturesMenuItem)

            createOffsetFeaturesMenuItem.DropDownItems.Add(
                "Part Point Count", Nothing,
                Sub(ob, ev)
                    ' Starts at Integer.MinValue, so a polygon with no parts reports that value.
                    Dim maxCount As Integer = Integer.MinValue
                    For i As Integer = 0 To pgon.PartsCount - 1
                        Dim ct = pgon.PointCountInPart(i)
                        If ct > maxCount Then
                            maxCount = ct
                        End If
                    Next
                    MessageBox.Show("Biggest Part has " & maxCount.ToString & " points")

                End Sub)

            createOffsetFeaturesMenuItem.DropDownItems.Add(
                "Self Intersection Check", Nothing,
                Sub(ob, ev)
                    MessageBox.Show(pgon.SelfIntersects.ToString)

                End Sub)

            createOffsetFeaturesMenuItem.DropDownItems.Add(
                "  Generate Offset Features (Debug)", Nothing,
                Sub(ob, ev)
                    ' Only whole numbers are accepted. The new layer gets two features: the
                    ' polygon buffered outward and buffered inward by the same amount.
                    Dim response = InputBox("Buffer size?", "Buffer Size", "10")
                    Dim bufferSize As Integer = 0
                    If Int32.TryParse(response, bufferSize) Then
                        Dim polyLayer As New PolygonFeatureLayer("Offset Polygons (Clipper)")
                        polyLayer.AddFeature(GeoProcessing.BufferPolygon(pgon, bufferSize, 1000.0))
                        polyLayer.AddFeature(GeoProcessing.BufferPolygon(pgon, -bufferSize, 1000.0))
                        SharedData.RasMapper.MapLayersGroup.Nodes.Add(polyLayer)
                    End If

                End Sub)

            createOffsetFeaturesMenuItem.DropDownItems.Add(
                "  Generate TIN (Debug)", Nothing,
                Sub(ob, ev)
                    Dim tinLayer As TinFeatureLayer
                    tinLayer = New TinFeatureLayer("TIN from " & Me.Text & ": " & fid.ToString)
                    ' The TIN factory puts its super points first in dt.Points; the loop below
                    ' draws those SUPER_POINT_COUNT points as their own polygon, shown alongside
                    ' the cleaned TIN.
                    Dim dt = New DelaunayTINFactory(GetAreaTolerance(pgon)).ComputeTIN(pgon)
                    tinLayer.AddFeature(dt.MakeCleanTin)

                    Dim superPolyLayer As PolygonFeatureLayer
                    superPolyLayer = New PolygonFeatureLayer("Super Polygon from " & Me.Text & ": " & fid.ToString)
                    Dim superPts As PointMs = New PointMs
                    For i As Integer = 0 To DelaunayTINFactory.SUPER_POINT_COUNT - 1
                        superPts.Add(dt.Points(i))
                    Next
                    superPolyLayer.AddFeature(New Polygon(superPts))

                    SharedData.RasMapper?.MapLayersGroup?.Nodes.Add(superPolyLayer)

                End Sub)

        End If

        Dim partsCount As Integer = pgon.PartsCount()
        If (partsCount > 1) Then
            cms.Items.Add(
                "  Copy Largest Part as Polygon", My.Resources.Copy_16,
                Sub(ob, ev)
                    ' Picks the part with the greatest PartArea; ties keep the earlier part. The
                    ' copy then replaces the shared copy buffer's contents.
                    Dim largestArea As Double = Double.MinValue
                    Dim largest As Integer = 0
                    For i As Integer = 0 To partsCount - 1
                        Dim ar = pgon.PartArea(i)
                        If ar > largestArea Then
                            largestArea = ar
                            largest = i
                        End If
                    Next
                    Dim prt As Polygon = pgon.GetPartAsPolygon(largest)
                    SharedData.CopiedFeatures.Clear()
                    SharedData.CopiedFeatures.Add(prt)
                End Sub)
        End If

    End Sub

    Public Overrides Function AvailableFeatureTypes() As List(Of Type)
        Return New Type() {GetType(Polygon)}.ToList
    End Function

    ''' <summary>
    ''' Recomputes the geometry columns, then clears the cached TIN so the next GetDevelopmentTin
    ''' rebuilds it from the current shape.
    ''' </summary>
    Protected Overrides Sub ResetFeatureAttributes(fid As Integer)
        Dim pgon = Me.Polygon(fid)
        If pgon Is Nothing Then
            FeatureRow(fid).Item(sCount) = 0
            FeatureRow(fid).Item(sLength) = 0.0
            FeatureRow(fid).Item(sArea) = 0.0
        Else
            FeatureRow(fid).Item(sCount) = pgon.Count
            FeatureRow(fid).Item(sLength) = pgon.Length
            FeatureRow(fid).Item(sArea) = pgon.Area
        End If

        SetDevelopmentTin(fid, Nothing)

    End Sub

    ''' <summary>
    ''' Clipper works in integer coordinates, so each point is scaled by 1000 and converted with
    ''' CLng. Worked example: 12.3456 becomes 12345.6, then 12346, then 12.346 on the way back, so
    ''' results are snapped to 0.001.
    ''' </summary>
    Public Function MergeAllPolygons() As PolygonFeatureLayer

        Dim cliper As New Clipper()
        Dim path As New List(Of ClipperLib.IntPoint)()

        Const scaleFactor As Double = 1000.0

        For featureIndex As Integer = 0 To FeatureCount - 1
            Dim feature = Me.Feature(featureIndex)
            If TypeOf (feature) Is Polygon Then
                Dim pgon = CType(feature, Polygon)
                For partIndex = 0 To pgon.PartsCount - 1
                    path.Clear()
                    For pointIndex As Integer = pgon.PartStartIndex(partIndex) To pgon.PartEndIndex(partIndex)
                        Dim pt As PointM = pgon.PointM(pointIndex)
                        path.Add(New ClipperLib.IntPoint(CLng(pt.X * scaleFactor), CLng(pt.Y * scaleFactor)))
                    Next
                    ' The very first part of feature 0 is the subject and every other part is a
                    ' clip path; the nonzero union merges them all together.
                    If featureIndex = 0 And partIndex = 0 Then
                        cliper.AddPath(path, PolyType.ptSubject, True)
                    Else
                        cliper.AddPath(path, PolyType.ptClip, True)
                    End If
                Next
            End If
        Next

        Dim mergedPolygons As New List(Of List(Of ClipperLib.IntPoint))

        ' A Clipper failure is shown to the user and leaves mergedPolygons empty, so the method
        ' then returns Nothing.
        Try
            cliper.Execute(ClipType.ctUnion, mergedPolygons, ClipperLib.PolyFillType.pftNonZero, ClipperLib.PolyFillType.pftNonZero)
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try

        ' All output rings go into one multi-part Polygon. prtIndices records where each ring
        ' starts in mergedPts, and each ring's points are added in reverse order.
        If mergedPolygons.Count > 0 Then
            Dim prtIndices = New List(Of Integer)
            Dim mergedPts As New PointMs
            For Each prt In mergedPolygons
                If prt.Count > 0 Then
                    prtIndices.Add(mergedPts.Count)
                    For i As Integer = prt.Count - 1 To 0 Step -1
                        Dim intpt As ClipperLib.IntPoint = prt(i)
                        mergedPts.Add(intpt.X / scaleFactor, intpt.Y / scaleFactor)
                    Next
                End If
            Next

            Dim output As New PolygonFeatureLayer("Merged")
            Dim merged = New Polygon(mergedPts, prtIndices.ToArray)
            output.AddFeature(merged)
            Return output
        Else
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Asks in turn for the output file, the attribute column and the cell size; cancelling or
    ''' giving invalid input at any step ends without writing anything.
    ''' </summary>
    Public Sub RasterizePolygonAttributes()
        Dim sTitle As String = "Rasterize Polygon Attributes"

        ' Get raster output filename
        Dim outfile As String = Layer.GetExportFilename("Enter filename for output raster", "GeoTif (*.tif)|*.tif")
        If String.IsNullOrEmpty(outfile) Then Return

        ' Get the table columns
        Dim cols() As String = RasMapperLib.Utility.Form.DataTableColumns(Me.FeatureTable).ToArray

        ' Choose the attribute column to burn in
        Dim slFrm As New SelectFromList
        Dim attColName As String = slFrm.SelectSingleItem(sTitle, "Select attribute column name to fill", cols)
        If String.IsNullOrEmpty(attColName) Then Return

        ' Get the data type of the column for raster output typing
        Dim attColType As Type = Nothing
        ' If the column cannot be found, attColType stays Nothing and GdalRasterizeArgs falls back
        ' to Int32 output.
        Dim attColumn As DataColumn = Me.FeatureTable.Columns.Item(attColName)
        If Not attColumn Is Nothing Then
            attColType = attColumn.DataType
        End If

        ' Get cell size
        Dim response = InputBox("Enter output cell size", sTitle, "5")
        Dim cellSize As Single
        If String.IsNullOrEmpty(response) OrElse Not Single.TryParse(response, cellSize) Then Return

        ' Run the conversion
        Me.ConvertFeaturesToRaster(outfile, attColName, attColType, cellSize)

    End Sub

    ''' <summary>
    ''' gdal_rasterize reads the layer's source file (SourceFilename), not the in-memory feature
    ''' table. The width and height of the first image in the written TIFF are then read back to
    ''' size the overlay.
    ''' </summary>
    Public Sub ConvertFeaturesToRaster(rasterFilename As String, attColname As String, attColType As Type, cellSize As Single)

        SharedData.RasMapper.StatusMessageAdd("Writing raster: " & rasterFilename)

        Dim args As String = GdalRasterizeArgs(SourceFilename, True, attColname, attColType, cellSize, rasterFilename)

        Dim outtxt As String = ""
        Dim errtxt As String = ""
        Executables.GdalRasterize(args, outtxt, errtxt)
        SharedData.RasMapper.StatusMessageAdd(outtxt)
        If errtxt <> "" Then SharedData.RasMapper.StatusMessageAdd(errtxt)

        ' Read image size
        Dim imgWidth As Integer, imgHeight As Integer
        Using tr As New FloatTiffReader(rasterFilename)
            imgWidth = tr.GetImageWidth(0)
            imgHeight = tr.GetImageHeight(0)
        End Using

        ' Add to RasMapper
        InterpolatedLayer.AddOverlays(rasterFilename, imgWidth, imgHeight, True, Nothing, Nothing, Nothing)

        SharedData.RasMapper.StatusMessageAdd(outtxt)

    End Sub

    ''' <summary>
    ''' Maps the column type to a GDAL output type: Single or Double becomes Float32 with nodata
    ''' -9999, Byte becomes BYTE and Short becomes Int16, and any other type becomes Int32; every
    ''' non-float type uses nodata 0.
    ''' </summary>
    Private Function GdalRasterizeArgs(inputfilename As String, isFloat As Boolean, attColname As String, attColType As Type, cellSize As Single, outputfilename As String) As String
        Dim dataType As String, noDataVal As String
        If attColType Is GetType(Single) OrElse attColType Is GetType(Double) Then
            dataType = "-ot Float32"
            noDataVal = " -a_nodata -9999"
        ElseIf attColType Is GetType(Byte) Then
            dataType = "-ot BYTE"
            noDataVal = " -a_nodata 0"
        ElseIf attColType Is GetType(Short) Then
            dataType = "-ot Int16"
            noDataVal = " -a_nodata 0"
        Else
            dataType = "-ot Int32"
            noDataVal = " -a_nodata 0"
        End If

        ' Double quotes are removed from names so they cannot break the quoted command-line
        ' arguments.
        Dim attString As String = " -a """ & attColname.Replace("""", "") & """"
        ' InvariantCulture keeps a '.' decimal separator whatever the system locale, for example "
        ' -tr 2.5 2.5".
        Dim cellSzStr As String = " -tr " & cellSize.ToString(CultureInfo.InvariantCulture) & " " & cellSize.ToString(CultureInfo.InvariantCulture)

        ' The layer name is the input file name without its extension, so C:\data\zones.shp gives
        ' -l "zones".
        Dim layerName As String = " -l """ & Path.GetFileNameWithoutExtension(inputfilename).Replace("""", "") & """"

        inputfilename = " """ & inputfilename & """"
        outputfilename = " """ & outputfilename & """"

        Return dataType & noDataVal & " -co COMPRESS=DEFLATE -co TILED=YES " & attString & cellSzStr & layerName & inputfilename & outputfilename

    End Function

    ''' <summary>
    ''' Returns Nothing when editing is not allowed, so callers must handle having no editor.
    ''' </summary>
    Public Overrides Function GetFeatureEditor() As FeatureEditor

        If Not AllowEditing Then Return Nothing
        Return New EditLayers.PolygonFeatureEditor(Me)

    End Function
    ''' <summary>
    ''' Lazy sequence of the features that are Polygons, taken from FeaturesOfType; HitTest filters
    ''' this sequence without building a list.
    ''' </summary>
    Public Iterator Function Polygons() As IEnumerable(Of Polygon)
        For Each pgon In Me.FeaturesOfType(Of Polygon)
            Yield pgon
        Next
    End Function

End Class
