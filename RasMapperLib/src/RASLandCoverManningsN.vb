' Computes a Manning's n value for each map cell of a geometry by layering 2D flow area mesh
' values, land-cover codes with region overrides, and 1D cross-section n tables, with
' Single.MaxValue meaning "no value". EnsureCurrentData builds cached lookup tables from the
' land-cover and region layers, and GetManningsFromTable reads them for one cell. PlotLayer
' refreshes those tables, then Resample fills per-cell arrays that are colored onto the plot.
' HighlightPaint later reads the same arrays for its balloon text. Export repeats the mesh and
' table steps tile by tile to write a float TIFF.
Imports System.ComponentModel
Imports Geospatial.GDALAssist
Imports RasMapperLib.Utility
Imports TiffAssist

Public Class RASLandCoverManningsN
    Inherits Layer
    Implements IGeometryLayer

    Public Const HDFGroupName As String = "Geometry/Land Cover (Manning's n)"
    Public Const RegionAttributeName As String = "Manning's n Region Data Date"
    Public Const ValuesAttributeName As String = "Manning's n Values Data Date"

    ''' <summary>
    ''' Holds the SourceFileDate used for the last table build; Date.MinValue guarantees the first
    ''' EnsureCurrentData call rebuilds.
    ''' </summary>
    Private _dataReadTime As Date = Date.MinValue
    Private _landCoverNames As String() = Nothing
    Private _lcBaseManningsN As Single() = Nothing
    ''' <summary>
    ''' Indexed (land-cover row, region FID); cells left at Single.MaxValue mean the region gives no
    ''' override for that row.
    ''' </summary>
    Private _regionManningsN As Single(,) = Nothing
    Private _landCoverLayer As LandCover = Nothing

    Protected _bmp As Bitmap = Nothing
    ''' <summary>
    ''' Per-cell n for the last plotted raster, filled by Resample and read by HighlightPaint.
    ''' </summary>
    Private _nValues As Single()

    Private _regionFIDRaster As Integer()
    Private _landCoverID As Byte()
    ''' <summary>
    ''' Maps every possible byte land-cover code (0 to 255) to its row in _landCoverNames, or -1
    ''' when the layer does not define that code.
    ''' </summary>
    Private _landCoverIDtoRow(255) As Integer

    Private _Geometry As RASGeometry
    Private _UsesSurfaceFill As Boolean = True

    Public Const sLandCoverManningsN As String = "Final n values"

    Sub New(ByVal geometry As RASGeometry)
        MyBase.New("Final n values", geometry.SourceFilename)
        _Geometry = geometry
    End Sub

    ''' <summary>
    ''' The interface property is private because the public constant already uses the name
    ''' HDFGroupName.
    ''' </summary>
    Private ReadOnly Property HDFGroupName_IGeometryLayer As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property

    Public Overrides ReadOnly Property UsesSurfaceFill As Boolean
        Get
            Return _UsesSurfaceFill
        End Get
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return sLandCoverManningsN
        End Get
    End Property

    Public Sub HDFLoadFeatureTable(ByVal hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
    End Sub

    Public Sub HDFSaveFeatureTable(ByVal hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    End Sub

    Protected Overrides Sub LoadContextMenuItems(ByVal sender As Object, ByVal e As CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        'Insert the View Table menu item right after the Properties
        With ContextMenuStrip
            ' Places the table viewer item at index 1 of the context menu.
            .Items.Insert(1, ContextMenuStrip.Items.Add("View Complete Manning's n Table ...",
                                                        My.Resources.Table,
                                                        AddressOf ViewTable))
        End With

        Dim landCoverLayer = Geometry.LandCover
        If landCoverLayer IsNot Nothing AndAlso landCoverLayer.SourceFileExists Then
            ' The TIFF export is offered only when the land-cover source file exists, because
            ' Export opens it with GDAL.
            _mnuExport.DropDownItems.Add("Tiff Raster", Nothing,
                                             Sub(ob As Object, ev As EventArgs)
                                                 Dim ct As New CreateTiff()
                                                 ct.GetParameters(landCoverLayer.Extent)
                                                 If ct.DialogResult = Windows.Forms.DialogResult.OK Then
                                                     Dim fn As String = ct.Filename
                                                     Dim cellsize As Double = ct.Cellsize
                                                     ' A zero or negative size is rejected here, before
                                                     ' Export divides the extent by it.
                                                     If cellsize <= 0 Then
                                                         MessageBox.Show("Invalid Cell-Size " & cellsize.ToString.InParentheses())
                                                         Exit Sub
                                                     End If
                                                     Dim sw As Stopwatch = Stopwatch.StartNew()
                                                     Using New WaitCursor(SharedData.RasMapper)
                                                         Export(fn, cellsize)
                                                     End Using
                                                     sw.Stop()
                                                     ' Milliseconds are turned into seconds rounded to
                                                     ' two places; for example, 1234 ms is reported as
                                                     ' 1.23s.
                                                     ReportMessage(fn & " exported in " & System.Math.Round(sw.ElapsedMilliseconds / 1000.0F, 2).ToString & "s", False, False)
                                                 End If
                                             End Sub)
        End If


    End Sub

    Public Sub ViewTable(ByVal sender As Object, ByVal e As EventArgs)
        EnsureCurrentData()
        Dim lcTable As New RasLandCoverManningsNTable
        Dim rgNames() = Geometry.LandCoverRegions.RegionNames
        lcTable.ShowTable(Me,
                          _landCoverNames,
                          _lcBaseManningsN,
                          rgNames,
                          _regionManningsN)
    End Sub

    ''' <summary>
    ''' The grid covers the land-cover extent; for example, 1000 units wide at cell size 2 gives 500
    ''' columns, written as two 256-cell tiles across. The last tile reaches past the extent.
    ''' </summary>
    Public Sub Export(ByVal tiffFilename As String, ByVal cellSize As Double)
        Const tileSize As Integer = 256
        Dim landCover As LandCover = Geometry.LandCover
        If landCover Is Nothing OrElse landCover.SourceFileExists = False Then
            MessageBox.Show("No associated land-cover layer found")
            Exit Sub
        End If

        EnsureCurrentData()
        Dim ext As Extent = landCover.Extent
        Dim d2FlowArea As RASD2FlowArea = Geometry.D2FlowArea

        Dim w As Integer = CInt(ext.Width / cellSize)
        Dim h As Integer = CInt(ext.Height / cellSize)
        Using lcds As New GDALRaster(landCover.SourceFilename)
            ' -9999 is the nodata value, and mnTile uses the same value for cells that get no n.
            Dim tm As New TiffMetadata(Of Single)(-9999, RoundTo.None)
            Using tw As New FloatTiffWriter(tiffFilename, w, h, True, tm, "", True)
                Dim ntx As Integer = tw.GetNumTilesWide
                For ty As Integer = 0 To tw.GetNumTilesTall - 1
                    For tx As Integer = 0 To ntx - 1
                        ' Tiles are numbered row by row; with 3 tiles across, tile tx=1, ty=2 is
                        ' index 7.
                        Dim tileIndex As Integer = ty * ntx + tx
                        Dim l As Integer = tx * tileSize
                        Dim t As Integer = ty * tileSize
                        Dim tileLeft As Double = ext.Left + l * cellSize
                        ' Map Y decreases down the grid, so tile row 1 at cell size 2 starts 512
                        ' units below the extent top.
                        Dim tileTop As Double = ext.Top - t * cellSize
                        Dim tileRight As Double = tileLeft + tileSize * cellSize
                        Dim tileBottom As Double = tileTop - tileSize * cellSize
                        Dim rm As New RasterM(tileSize, tileSize,
                                              tileRight, tileLeft, tileTop, tileBottom)
                        Dim mnTile(tileSize * tileSize - 1) As Single
                        Utility.Math.ArraySetAll(mnTile, -9999)
                        ' Mesh base values are painted first, so any land-cover table value found
                        ' below overwrites them.
                        For fid As Integer = 0 To d2FlowArea.FeatureCount - 1
                            Dim mesh As MeshFV2D = d2FlowArea.Mesh(fid)
                            If mesh.IsComplete Then
                                Dim mn As Single = d2FlowArea.GetManningsN(fid)
                                ' Unlike goodValue in EnsureCurrentData, a mesh value of zero is
                                ' accepted here.
                                If mn >= 0 AndAlso mn <> Single.MaxValue AndAlso Not Single.IsNaN(mn) Then
                                    mesh.Perimeter.RasterizeOnto(rm, mnTile, mn)
                                End If
                            End If
                        Next

                        Dim landCoverID() As Byte = Nothing
                        Dim landCoverExt As Rectangle
                        landCover.Rasterize(lcds, rm, landCoverID, landCoverExt)
                        ' Regions are rasterized onto the same tile grid, so index i in regionFIDs
                        ' and landCoverID refers to the same cell.
                        Dim regionFIDs() As Integer = Geometry.LandCoverRegions.Rasterize(rm)

                        For i As Integer = 0 To regionFIDs.Length - 1
                            Dim landcoverCode As Byte = landCoverID(i)
                            Dim regionFID As Integer = regionFIDs(i)
                            Dim mn As Single = GetManningsFromTable(landcoverCode, regionFID)
                            ' A MaxValue lookup leaves the mesh value or the -9999 nodata value in
                            ' place.
                            If mn <> Single.MaxValue Then
                                mnTile(i) = mn
                            End If
                        Next
                        tw.WriteTile(tileIndex, mnTile)
                    Next
                Next
            End Using
        End Using

        ' Georeferencing is added after the writer has been disposed and the file is closed.
        InterpolatedLayer.AddSRSGeorefAddo(tiffFilename, w, h, ext.Left, ext.Top, cellSize, False, Nothing, Nothing, Nothing)
    End Sub


    ''' <summary>
    ''' Rebuilds the cached tables only when the source file exists and either the land-cover layer
    ''' instance or the source file date has changed; otherwise the earlier tables stay as they are.
    ''' </summary>
    Public Sub EnsureCurrentData()
        If IO.File.Exists(SourceFilename) = False Then Exit Sub

        If _landCoverLayer Is Geometry.LandCover AndAlso
                _dataReadTime = SourceFileDate Then Exit Sub

        ' The date is stored before the layer is checked, so a null land-cover layer is not
        ' checked again until the file date changes.
        _dataReadTime = SourceFileDate

        _landCoverLayer = Geometry.LandCover
        If _landCoverLayer Is Nothing Then
            _landCoverNames = Nothing
            _lcBaseManningsN = Nothing
            _regionManningsN = Nothing
            Exit Sub
        End If

        'data sources
        _landCoverNames = _landCoverLayer.GetNames()
        _lcBaseManningsN = _landCoverLayer.GetManningsNs()
        ' With no names, the method returns here and the region table and code map keep their
        ' earlier contents.
        If _landCoverNames Is Nothing Then
            Exit Sub
        End If

        If _lcBaseManningsN Is Nothing OrElse
            _lcBaseManningsN.Count <> _landCoverNames.Count Then
            ' ReDim without Preserve zeroes the array, so each row's base n is 0 unless the region
            ' data overrides it below.
            ReDim _lcBaseManningsN(_landCoverNames.Count - 1)
        End If

        ' Accepts only strictly positive values that are neither NaN nor the MaxValue marker, so
        ' 0, negative and empty entries never replace a table value.
        Dim goodValue = Function(v As Single) As Boolean
                            If v <= 0 OrElse v = Single.MaxValue OrElse Single.IsNaN(v) Then
                                Return False
                            End If
                            Return True
                        End Function

        Dim regionLCNames As String() = Geometry.LandCoverRegions.GetLCNames()
        Dim regionLCValues = Geometry.LandCoverRegions.GetOverriddenNValues()
        Dim numRegions = Geometry.LandCoverRegions.FeatureCount

        ' Null lists become empty arrays so the matching loop runs zero times.
        If regionLCNames Is Nothing Then regionLCNames = {}
        If regionLCValues Is Nothing Then regionLCValues = {}

        ' The matrix is rebuilt each time with one column per region; with zero regions the second
        ' dimension is empty.
        ReDim _regionManningsN(_landCoverNames.Count - 1,
                               numRegions - 1)

        'Init to value that LandCoverLayer understands as empty;
        For lcID = 0 To _landCoverNames.Count - 1
            For fid = 0 To numRegions - 1
                _regionManningsN(lcID, fid) = Single.MaxValue
            Next
        Next

        If regionLCNames IsNot Nothing Then
            ' Each name from the region layer is matched to the first land-cover name equal to it,
            ' ignoring case; a good value replaces that row's base n, and each region's mapping
            ' can then override the same row.
            For nameID As Integer = 0 To regionLCNames.Count - 1
                Dim locationName As String = regionLCNames(nameID)
                ' The value list is read at the same index as the names, so both lists must have
                ' the same length.
                Dim locationValue = regionLCValues(nameID)

                For landCoverIdx As Integer = 0 To _landCoverNames.Count - 1 'find in landcover
                    Dim landCoverName As String = _landCoverNames(landCoverIdx)
                    If String.Equals(locationName, landCoverName, StringComparison.CurrentCultureIgnoreCase) Then

                        If goodValue(locationValue) Then
                            _lcBaseManningsN(landCoverIdx) = locationValue
                        End If

                        ' For example, with a row named Forest and a mapping of 0.15 under that
                        ' name in region 2, cell (row, 2) becomes 0.15, while other regions stay
                        ' MaxValue and fall back to the row's base n.
                        For region As Integer = 0 To numRegions - 1 'assing values for every region
                            Dim dict As Dictionary(Of String, Single) = Geometry.LandCoverRegions.
                                                                            GetLandCoverMapping(region)
                            Dim regionValue As Single = 0
                            If dict.TryGetValue(locationName, regionValue) AndAlso
                                goodValue(regionValue) Then
                                _regionManningsN(landCoverIdx, region) = regionValue
                            End If
                        Next
                        Exit For
                    End If
                Next
            Next
        End If

        'init land cover ids to find in user layer
        Dim LCCode As Byte()
        Dim userNames As String()
        With Geometry.LandCover
            LCCode = .GetIDs
            userNames = .GetNames
        End With

        '-1 = value not set
        Utility.Math.ArraySetAll(_landCoverIDtoRow, -1)

        For n = 0 To LCCode.Count - 1
            Dim userCode As Integer = LCCode(n)
            Dim userName As String = userNames(n)

            ' Array.IndexOf compares names exactly, including case, and gives -1 when the name is
            ' missing.
            Dim rowIdx = Array.IndexOf(_landCoverNames, userName)
            _landCoverIDtoRow(userCode) = rowIdx
        Next

    End Sub

    ''' <summary>
    ''' Resolves one cell in order: code 0 outside all regions gives no value; otherwise the code's
    ''' row gives a region override when one is set and positive, or else the row's base n. For
    ''' example, code 5 on row 2 in region 1, where cell (2,1) is MaxValue, returns the base n of
    ''' row 2.
    ''' </summary>
    Public Function GetManningsFromTable(ByVal landCoverID As Byte, ByVal regionFID As Integer) As Single
        If landCoverID = 0 AndAlso regionFID = -1 Then
            Return Single.MaxValue
        End If

        Dim row As Integer = _landCoverIDtoRow(landCoverID)

        ' Without a region table, the row's base n is returned directly.
        If _regionManningsN Is Nothing Then
            Return _lcBaseManningsN(row)
        End If

        If row = -1 Then 'in land cover no.123 is not set
            Return Single.MaxValue
        End If

        ' Negative FIDs, meaning -1 outside any region and -2 for cross-section pixels set by
        ' Resample, use the base n.
        If regionFID < 0 Then
            Return _lcBaseManningsN(row)
        End If

        'get value from region table
        Dim value As Single = _regionManningsN(row, regionFID)
        If value = Single.MaxValue OrElse
           value <= 0 Then
            value = _lcBaseManningsN(row)
        End If
        Return value

    End Function

    ''' <summary>
    ''' Fills nValues in layers: every cell starts as MaxValue, mesh perimeters paint their base n,
    ''' then table lookups overwrite cells. Pixels mapped to 1D cross sections are marked and skip
    ''' the table step, and they get values from the cross-section n tables at the end. The arrays
    ''' are ByRef so the caller's fields receive any newly allocated arrays.
    ''' </summary>
    Private Sub Resample(ByVal landCover As LandCover,
                         ByVal raster As RasterM,
                         ByRef nValues() As Single,
                         ByRef landCoverIDRaster As Byte(),
                         ByRef regionFIDRaster As Integer())

        ' The existing buffer is reused when its length already matches the raster.
        If nValues Is Nothing OrElse
           nValues.Length <> raster.CellCount Then
            ReDim nValues(raster.CellCount - 1)
        End If
        Utility.Math.ArraySetAll(nValues, Single.MaxValue)

        'land cover layer and source extent
        Dim ext As Rectangle
        landCover.Rasterize(raster, landCoverIDRaster, ext)

        'regions
        regionFIDRaster = Geometry.LandCoverRegions.Rasterize(raster)

        'geometry polygons of mesh's FID
        'paint over land cover with polygons
        Dim d2FlowArea As RASD2FlowArea = Geometry.D2FlowArea
        For fid = 0 To d2FlowArea.FeatureCount - 1
            Dim mesh As MeshFV2D = d2FlowArea.Mesh(fid)
            If mesh.IsComplete = False Then Continue For
            Dim mn As Single = d2FlowArea.GetManningsN(fid) 'get manning from tin
            If mn < 0 OrElse mn = Single.MaxValue OrElse Single.IsNaN(mn) Then Continue For
            mesh.Perimeter.RasterizeOnto(raster, nValues, mn)
        Next

        ' The interpolation surface is loaded for non-result geometries before ComputeFor1D relies
        ' on it.
        If Geometry.IsResultFile = False Then
            Geometry.XSInterpolationSurface.EnsureInterpolationSurface() 'load xs mask if necessary
        End If

        'resample land cover and region polygons from lat-long to projection grid
        Dim rmp As New RASGeometryMapPoints(Geometry)
        ' ComputeFor1D finds the pixels that fall in cross-section interpolation areas
        ' (MappedPixels) and the map points used below.
        rmp.ComputeFor1D(raster)

        Dim mappedPixels As BitArray = rmp.MappedPixels
        ' Local copies are needed because a VB lambda cannot use ByRef parameters.
        Dim lcIDRaster As Byte() = landCoverIDRaster
        Dim rgFIDRaster As Integer() = regionFIDRaster
        Dim nVals As Single() = nValues

        ' Each index is written by only one iteration, and GetManningsFromTable only reads the
        ' cached tables, so the 4000-cell chunks can run in parallel.
        Parallel.SmartFor(raster.CellMaxIndex,
                          Sub(start As Integer, fin As Integer)
                              'get manningsN values from tables
                              For i As Integer = start To fin
                                  If mappedPixels IsNot Nothing AndAlso mappedPixels(i) Then
                                      ' -2 together with code 0 marks a cross-section pixel, which
                                      ' HighlightPaint reports as such.
                                      rgFIDRaster(i) = -2
                                      lcIDRaster(i) = 0
                                      Continue For
                                  End If
                                  Dim mn = GetManningsFromTable(lcIDRaster(i),
                                                                        rgFIDRaster(i))
                                  If mn <> Single.MaxValue AndAlso
                                  mn >= 0 Then
                                      nVals(i) = mn
                                  End If
                              Next
                          End Sub, 4000)

        'get manningsN values from cross sections' table

        Dim xs As RASXS = Geometry.XS
        Dim xsis As RASXSInterpolationSurface = Geometry.XSInterpolationSurface
        ' Builds one (global station, n) table per cross section so that table stations can be
        ' compared with map point M values.
        Dim xsManningsN As Point2DCollection() = New Point2DCollection(xs.FeatureCount - 1) {}
        For xsid = 0 To xs.FeatureCount - 1
            Dim manningsn As Point2DCollection = xs.GetManningsN(xsid)
            xsManningsN(xsid) = New Point2DCollection(manningsn.Count)
            'get global m value from local m value
            For i = 0 To manningsn.Count - 1
                Dim localM = manningsn(i).X
                Dim globalM = xs.ComputeM(xsid, localM)
                xsManningsN(xsid).Add(New Point2D(globalM, manningsn(i).Y))
            Next
            'add an element for stabilizing interpolation
            xsManningsN(xsid).Add(New Point2D(Single.MaxValue, 0.0F))
        Next

        'set the closest value from manningsN table
        For Each ms As RasMapperLib.Mapping.MappedXSIS In rmp.MappedXSISs

            Dim xsid = ms.ID
            Dim upstreamxsid = xsis.GetUpstreamXSID(xsid)
            Dim downstreamxsid = xsis.GetDownstreamXSID(xsid)

            For i = 0 To ms.MapPoints.Count - 1
                Dim mp = ms.MapPoints(i)

                ' Z above 0.5 takes the upstream section's table; otherwise the downstream
                ' section's table is used.
                If mp.Z > 0.5 Then 'in upstream xs
                    Dim xts = xsManningsN(upstreamxsid)
                    ' Each table holds at least the end marker; with only that entry, the search
                    ' loop does not run and the cell keeps its earlier value.
                    If xts.Count = 0 Then
                        Continue For
                    End If
                    For m = 1 To xts.Count - 1
                        If xts(m).X > mp.M Then
                            nValues(mp.Index) = xts(m - 1).Y
                            Exit For
                        End If
                    Next

                Else 'in downstream xs
                    Dim xts = xsManningsN(downstreamxsid)
                    If xts.Count = 0 Then
                        Continue For
                    End If
                    For m = 1 To xts.Count - 1
                        If xts(m).X > mp.M Then
                            nValues(mp.Index) = xts(m - 1).Y
                            Exit For
                        End If
                    Next
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' The checks set ErrorMessage and stop before any drawing. When they pass, the tables are
    ''' refreshed and the cached per-cell arrays are rebuilt for this plot raster.
    ''' </summary>
    Public Overrides Sub PlotLayer(ByVal plot As Plot, ByVal g As Graphics)
        Dim raster As RasterM = plot.Raster

        If Geometry.LandCoverFilename = "" Then
            ErrorMessage = "* Geometry not associated with a Manning's n Value layer"
            Exit Sub
        End If

        If Geometry.IsEditingData Then
            ErrorMessage = "Cannot display Final n Values in Edit Mode"
            Exit Sub
        End If

        Dim landCover As LandCover = Geometry.LandCover
        If landCover Is Nothing Then
            ErrorMessage = "Error loading associated Manning's n layer"
            Exit Sub
        End If
        ErrorMessage = ""

        ' This must come before Resample because GetManningsFromTable reads the tables built here.
        EnsureCurrentData()

        'resample land cover and region polygons from lat-long to projection grid
        Resample(landCover, plot.Raster, _nValues, _landCoverID, _regionFIDRaster)

        Dim fill As SurfaceFill = Me.SurfaceFill

        'add colors of underlying layers
        Dim mappedPixels = plot.BufferColors()

        'get Manning's color based on computed values
        Parallel.SmartFor(raster.CellMaxIndex,
                          Sub(start As Integer, fin As Integer)
                              For i As Integer = start To fin
                                  Dim nValue As Single = _nValues(i)
                                  If nValue <> Single.MaxValue Then
                                      mappedPixels(i) = fill.ColorARGB(nValue)
                                  End If
                              Next
                          End Sub, 4000)

        'write the colors we got into the graphic
        raster.EnsureBitmapSize(_bmp)
        plot.WriteColorsToGraphics(g, _bmp)
    End Sub

    Public Overrides Function HighlightMouseMove(ByVal row As Integer,
                                                 ByVal col As Integer,
                                                 ByVal point As PointM,
                                                 ByVal nearDistance As Double) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Builds balloon text from the arrays saved by the last PlotLayer. For example, code 5 whose
    ''' row is Forest, in region North with n 0.12, gives the code, the quoted name, the quoted
    ''' region name and "Mann n=0.12".
    ''' </summary>
    Public Overrides Function HighlightPaint(ByVal plot As Plot, ByVal g As Graphics, ByVal row As Integer, ByVal col As Integer, ByVal point As PointM, ByVal nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean

        If _landCoverID Is Nothing Then
            Return False
        End If

        If plot.Raster(row, col) = False Then Return False

        ' Arrays from an earlier raster of a different size are not used.
        If _nValues Is Nothing OrElse
            _nValues.Length <> plot.Raster.CellCount Then Return False

        Dim index As Integer = plot.Raster.CellIndex(row, col)
        Dim nVal As Single = _nValues(index)
        If nVal = Single.MaxValue Then Return False

        Dim lcID As Byte = _landCoverID(index)
        Dim regID As Integer = _regionFIDRaster(index)

        ' A nonzero code comes from land cover; code 0 means either a cross-section pixel (region
        ' -2) or a cell that has no land cover.
        If lcID <> 0 Then
            balloonText = lcID.ToString

            Dim lcIndex As Integer = _landCoverIDtoRow(lcID)
            If lcIndex <> -1 Then
                balloonText &= "=" & _landCoverNames(lcIndex).InSingleQuotes()
            End If
        Else
            If regID = -2 Then
                balloonText = "Cross Section,"
            Else
                balloonText = "Base 2D Flow Area,"
            End If

        End If

        ' The region name is added only for a real region FID, not for -1 or -2.
        If regID >= 0 Then
            balloonText &= " region=" &
                           Geometry.LandCoverRegions.GetFeatureName(regID).InSingleQuotes()
        End If
        balloonText &= " Mann n=" & nVal.ToString()

        Return True

    End Function

End Class
