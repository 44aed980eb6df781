' Builds the final Manning's n raster for a RAS geometry by layering several sources: the
' associated land-cover layer's n values, per-region overrides from the land-cover regions table,
' 2D flow area n values and cross-section n values. EnsureCurrentData caches three things: the
' land-cover base values, a land-cover-by-region override matrix and a map from land-cover ID to
' table row. GetManningsFromTable reads only that cache, so EnsureCurrentData must run first,
' which Resample and Export both do. Resample fills the display raster through ResampleInternal
' and keeps per-cell land-cover ID and region FID arrays, which HighlightPaint later reads for the
' hover balloon. The context menu opens the regions table and offers a TIFF export that layers the
' same sources per tile but without the cross-section step.
Imports H5Assist
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Utility.Extensions

Public Class FinalNValueLayer : Inherits InterpolatedLayer : Implements IGeometryLayer


    Public Const HDFGroupName As String = "Geometry/Land Cover (Manning's n)"
    Public Const RegionAttributeName As String = "Manning's n Region Data Date"
    Public Const ValuesAttributeName As String = "Manning's n Values Data Date"
    ''' <summary>
    ''' Written into the region FID raster for cells covered by a cross section. It is kept apart
    ''' from -1, which means no region, so HighlightPaint can label such cells as cross sections.
    ''' </summary>
    Const CrossSectionSentinal As Integer = -2

    Public Const sLandCoverManningsN As String = "Final n Values"

    ''' <summary>
    ''' Compared against SourceFileDate in EnsureCurrentData; a changed date forces the cached
    ''' tables to reload.
    ''' </summary>
    Dim _dataReadTime As DateTime = DateTime.MinValue
    Dim _landCoverNames As String() = Nothing
    Dim _lcBaseManningsN As Single() = Nothing
    ''' <summary>
    ''' Rows follow _landCoverNames and columns follow region FIDs. Single.MaxValue in a cell means
    ''' that region gives no override for that land cover.
    ''' </summary>
    Dim _regionManningsN(,) As Single = Nothing

    ''' <summary>
    ''' The n-value layer the cache was built from, so EnsureCurrentData notices when the geometry
    ''' switches to another layer.
    ''' </summary>
    Dim _landCoverLayer As LandCoverLayer = Nothing

    Protected _bmp As Bitmap = Nothing

    Dim _regionFIDRaster As Integer()
    Dim _landCoverID As Integer()
    ''' <summary>
    ''' Maps a land-cover raster ID in the range 0 to 255 to its row in _landCoverNames, or to -1
    ''' when the ID's name is not found.
    ''' </summary>
    Dim _landCoverIDtoRow(255) As Integer

    Dim _ForwardEditRequestsToParent As Boolean = True
    Dim _UsesSurfaceFill As Boolean = True
    Dim _Geometry As RASGeometry

    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
        Get
            Return _Geometry
        End Get
    End Property
    Public Overrides ReadOnly Property ForwardEditRequestsToParent As Boolean
        Get
            Return _ForwardEditRequestsToParent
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

    Public Sub New(geometry As RASGeometry)
        MyBase.New(sLandCoverManningsN, geometry.SourceFilename)

        _Geometry = geometry
    End Sub

    Public Overrides ReadOnly Property Extent As Extent
        Get
            Return Geometry.Extent
        End Get
    End Property

    ''' <summary>
    ''' Data exists only when the geometry has an associated n-value layer whose source file is
    ''' present; the reader argument is not used.
    ''' </summary>
    Public Overrides Function LayerHasData(Optional hr As H5Reader = Nothing) As Boolean
        Dim nValueLayer = Geometry.NValueLayer
        Return (nValueLayer IsNot Nothing AndAlso nValueLayer.SourceFileExists)
    End Function

    Private ReadOnly Property HDFGroupName_Interface() As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property

    Public Sub HDFLoadFeatureTable(hr As H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
    End Sub
    Public Sub HDFSaveFeatureTable(hw As H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
    End Sub

    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        Dim text As String = "View Manning's n Values ..."
        Dim icon As Image = My.Resources.Table

        If IsEditing Then
            text = "Edit Manning's n Values ..."
            icon = My.Resources.Edit_table_16
        End If

        ' The item is added and then inserted at index 1, so it ends up second in the menu, just
        ' after the base class's first entry.
        Dim mnu As ToolStripItem = ContextMenuStrip.Items.Add(text, icon, AddressOf ViewTable)
        ContextMenuStrip.Items.Insert(1, mnu)


        Dim nValueLayer = Geometry.NValueLayer
        If nValueLayer IsNot Nothing AndAlso nValueLayer.SourceFileExists Then
            ' The TIFF export item is only created when the associated n-value layer has its
            ' source file.
            Dim tiffMenu As New ToolStripMenuItem("Tiff Raster", Nothing,
                        Sub(ob As Object, ev As EventArgs)
                            Dim cfg As New CreateTiff(Nothing)
                            cfg.GetParameters(nValueLayer.Extent)
                            If cfg.DialogResult = DialogResult.OK Then
                                Dim tiffFilename As String = cfg.Filename
                                Dim cellsize As Double = cfg.Cellsize
                                ' A zero or negative cell size from the dialog is rejected before
                                ' any export work starts.
                                If cellsize <= 0 Then
                                    MessageBox.Show("Invalid Cell-Size " & cellsize.ToString.InParentheses)
                                    Exit Sub
                                End If
                                Dim swatch As Stopwatch = Stopwatch.StartNew
                                ' The wait cursor covers only the export; the stopwatch time is
                                ' reported in seconds rounded to two places.
                                Using New WaitCursor(SharedData.RasMapper)
                                    Export(tiffFilename, cellsize)
                                End Using
                                swatch.Stop()
                                SharedData.ReportMessage(tiffFilename & " exported in " & Math.Round(swatch.ElapsedMilliseconds / 1000.0F, 2).ToString & "s", False, False)
                            End If
                        End Sub)

            _mnuExport.DropDownItems.Add(tiffMenu)
            ' An n-value layer without an extent has nothing to rasterize, so the item stays
            ' visible but disabled.
            If nValueLayer.Extent Is Nothing Then
                tiffMenu.Enabled = False
                tiffMenu.Text = "Tiff Raster (No data)"
            End If
        Else
            ' Without an associated n-value layer, the view/edit table item is shown disabled.
            mnu.Enabled = False
        End If
    End Sub

    Sub ViewTable(sender As Object, e As EventArgs)
        ' The -1 argument and the read-only flag (set when the layer is not being edited) are
        ' passed straight to the regions editor.
        RasMapperLib.EditLayers.RegionsOverridesEditor.EditRegionsInTable(Geometry.LandCoverRegions, -1, Not IsEditing)
    End Sub

    Private Sub Export(tiffFilename As String, cellSize As Double)
        Dim lcLayer = Geometry.NValueLayer
        If lcLayer Is Nothing Then
            MessageBox.Show("No associated land-cover layer found")
            Exit Sub
        End If

        If Not lcLayer.AllSourceFilesExist Then
            MessageBox.Show("Associated land-cover has missing files.")
            Exit Sub
        End If

        ' GetManningsFromTable inside the tile callback reads the cached tables, so they must be
        ' current before the export starts.
        EnsureCurrentData()

        ' For each tile, start from the land cover n values, paint the 2D flow area n, then let
        ' table values win wherever the lookup is not Single.MaxValue, -9999 or below zero.
        lcLayer.Export(tiffFilename, cellSize, Function(mann As Single(), tile As RasterM)
                                                   'start with base manning's n values from this FinalNValue array
                                                   Dim mValues As Single() = mann

                                                   'override with regionals table
                                                   Dim d2 = Geometry.D2FlowArea
                                                   For i = 0 To d2.FeatureCount - 1
                                                       Dim mesh = d2.Mesh(i)
                                                       ' Meshes that are not complete are skipped, and so
                                                       ' are invalid n values (negative, MaxValue or NaN).
                                                       ' The tile then keeps the land-cover value there.
                                                       If Not mesh.IsComplete Then Continue For

                                                       Dim m As Single = d2.GetManningsN(i)
                                                       If m < 0 OrElse m = Single.MaxValue OrElse Single.IsNaN(m) Then
                                                           Continue For
                                                       End If
                                                       mesh.Perimeter.RasterizeOnto(tile, mValues, m)

                                                   Next

                                                   'get the landcover and region FID layers
                                                   Dim lcLayerIDRaster As Int32() = Nothing
                                                   ' If the land cover cannot be rasterized for this
                                                   ' tile, the tile is returned with only the 2D flow
                                                   ' area values painted.
                                                   If lcLayer.Rasterize(tile, lcLayerIDRaster) = False Then Return mValues
                                                   Dim regionFIDRaster As Int32() = Geometry.LandCoverRegions.Rasterize(tile)
                                                   For i = 0 To regionFIDRaster.Length - 1
                                                       Dim lcID As Integer = lcLayerIDRaster(i)
                                                       Dim regionFID As Integer = regionFIDRaster(i)

                                                       Dim n As Single = GetManningsFromTable(lcID, regionFID)
                                                       If n <> Single.MaxValue AndAlso n >= 0 Then
                                                           mValues(i) = n
                                                       End If
                                                   Next

                                                   Return mValues
                                               End Function)

    End Sub


    ''' <summary>
    ''' Reads all the data from HDF and ensures it is always current
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub EnsureCurrentData()
        ' Without the source file nothing is read, and the previous cache, if any, stays in place.
        If Not Global.Utility.Files.Paths.FileExistsLong(SourceFilename) Then Exit Sub
        If _landCoverLayer Is Geometry.NValueLayer AndAlso _dataReadTime = SourceFileDate Then
            ' Even when the layer and file date match, the cache reloads if the base values no
            ' longer equal the regions table's overridden values. If _lcBaseManningsN is Nothing,
            ' the null-conditional comparison yields Nothing and the If is not taken.
            If Not _lcBaseManningsN?.SequenceEqual(_Geometry.LandCoverRegions.GetOverriddenNValues()) Then GoTo LoadData
            Exit Sub
        End If

LoadData:
        ' The date and layer are recorded before loading, so the next call can tell whether this
        ' cache is still current.
        _dataReadTime = SourceFileDate
        _landCoverLayer = Geometry.NValueLayer

        If _landCoverLayer Is Nothing Then
            _landCoverNames = Nothing
            _lcBaseManningsN = Nothing
            _regionManningsN = Nothing
            Exit Sub
        End If

        _landCoverNames = _landCoverLayer.GetNames()
        _lcBaseManningsN = _landCoverLayer.TryGetManningsOverrideValues()

        If _landCoverNames IsNot Nothing Then
            ' When the layer gives no override values, or a count that differs from the names, the
            ' base array is resized to one entry per name, which leaves new entries at zero.
            If _lcBaseManningsN Is Nothing OrElse _lcBaseManningsN.Count <> _landCoverNames.Count Then
                ReDim _lcBaseManningsN(_landCoverNames.Count - 1)
            End If
            Dim checkIsValid As Func(Of Single, Boolean) = Function(v As Single)
                                                               ' Only positive, finite values that are not MaxValue
                                                               ' count as real n values. Zero, negative, NaN and
                                                               ' MaxValue leave the existing value alone.
                                                               Return (v > 0 AndAlso v <> Single.MaxValue AndAlso Single.IsNaN(v) = False)
                                                           End Function

            Dim regionNames As String() = Geometry.LandCoverRegions.GetLCNames()
            Dim regionNValues As Single() = Geometry.LandCoverRegions.GetOverriddenNValues()
            Dim numRegions As Integer = Geometry.LandCoverRegions.FeatureCount()
            If regionNames Is Nothing Then regionNames = {}
            If regionNValues Is Nothing Then regionNValues = {}
            ' Sized land covers by regions. Every cell is then reset to MaxValue, so a pair with
            ' no mapping falls back to the base value in GetManningsFromTable.
            ReDim _regionManningsN(_landCoverNames.Count - 1, numRegions - 1)

            For i As Integer = 0 To _landCoverNames.Count - 1
                For j As Integer = 0 To numRegions - 1
                    _regionManningsN(i, j) = Single.MaxValue
                Next
            Next

            If regionNames IsNot Nothing Then
                For iCount As Integer = 0 To regionNames.Count - 1
                    Dim regionName As String = regionNames(iCount)
                    ' regionNValues must hold at least as many entries as regionNames, because
                    ' they are indexed together.
                    Dim mannVal As Single = regionNValues(iCount)

                    For lcID As Integer = 0 To _landCoverNames.Count - 1
                        Dim lcName As String = _landCoverNames(lcID)
                        ' Region table rows are matched to land-cover names ignoring case. For
                        ' example, if names are {"Grass","Forest"} and the table has "forest" with
                        ' 0.08, then _lcBaseManningsN(1) becomes 0.08. If region 0 maps "forest"
                        ' to 0.1, then _regionManningsN(1,0) becomes 0.1.
                        If String.Equals(regionName, lcName, StringComparison.CurrentCultureIgnoreCase) Then
                            If checkIsValid.Invoke(mannVal) Then
                                _lcBaseManningsN(lcID) = mannVal
                            End If
                            For iRegion As Integer = 0 To numRegions - 1
                                ' Each region's own mapping is searched with the table's spelling
                                ' of the name; only valid values are stored.
                                Dim lcNDictionary As Dictionary(Of String, Single) = Geometry.LandCoverRegions.GetLandCoverMapping(iRegion)
                                Dim rMannsVal As Single = 0
                                If lcNDictionary.TryGetValue(regionName, rMannsVal) Then
                                    If checkIsValid(rMannsVal) Then
                                        _regionManningsN(lcID, iRegion) = rMannsVal
                                    End If
                                End If
                            Next
                            'match found
                            Exit For
                        End If
                    Next
                Next
            End If


            Dim lcLayer As LandCoverLayer = Geometry.NValueLayer
            Dim ids As Integer() = lcLayer.GetIDs
            Dim names As String() = lcLayer.GetNames
            ' Every slot is reset to -1 first, so IDs missing from the current layer do not keep
            ' rows from an earlier load.
            Utility.Math.ArraySetAll(_landCoverIDtoRow, -1)
            For i As Integer = 0 To ids.Count - 1
                Dim id As Integer = ids(i)
                Dim name As String = names(i)
                ' The row comes from matching names, not positions, because the ID list and the
                ' cached names list may be ordered differently.
                Dim index As Integer = Array.IndexOf(_landCoverNames, name)
                _landCoverIDtoRow(id) = index
            Next

        End If
    End Sub

    Public Function GetManningsFromTable(landCoverID As Integer, regionFID As Integer) As Single
        ' ID 0 outside any region is treated as no data.
        If landCoverID = 0 AndAlso regionFID = -1 Then Return NoData

        Dim index As Integer = _landCoverIDtoRow(landCoverID)
        If _regionManningsN Is Nothing Then
            Return _lcBaseManningsN(index)
        End If

        If index = -1 Then
            Return NoData
        End If

        ' Negative region FIDs, including -1 and the cross-section sentinel -2, use the base
        ' land-cover value. For example, if row 1 has base 0.08 and region 0 gives 0.1, then FID 0
        ' returns 0.1, while an unmapped or non-positive region cell falls back to 0.08.
        If regionFID < 0 Then Return _lcBaseManningsN(index)
        Dim region_nmanns As Single = _regionManningsN(index, regionFID)
        If region_nmanns = Single.MaxValue OrElse region_nmanns <= 0 Then
            region_nmanns = _lcBaseManningsN(index)
        End If
        Return region_nmanns
    End Function

    Private Sub ResampleInternal(landCover As LandCoverLayer, raster As RasterM, ByRef nValues As Single(), ByRef landCoverIDRaster As Int32(), ByRef regionFIDRaster As Int32())

        ' The output array is sized to the raster and filled with NoData. Cells that no later step
        ' reaches stay NoData.
        Global.Utility.Math.EnsureArraySize(nValues, raster.CellCount)
        Utility.Math.ArraySetAll(nValues, NoData)

        'Setup Land Cover Stuff First
        If landCover.Rasterize(raster, landCoverIDRaster) = False Then
            'This will happen if the NoTiling! is in effect and there is no data for this part of the raster data 
            'We just leave the Land Cover ID array that has been passed in.
            Me.ErrorMessage = "Error resampling associated Land Cover Layer: " & landCover.ErrorMessage
            Exit Sub
        End If

        regionFIDRaster = Geometry.LandCoverRegions.Rasterize(raster)

        Dim d2 = Geometry.D2FlowArea
        ' 2D flow area n values are painted before the table pass, so any valid land-cover table
        ' value later overwrites them inside the perimeter.
        For i = 0 To d2.FeatureCount - 1
            Dim mesh = d2.Mesh(i)
            If Not mesh.IsComplete Then Continue For

            Dim m As Single = d2.GetManningsN(i)
            If m < 0 OrElse m = Single.MaxValue OrElse Single.IsNaN(m) Then
                Continue For
            End If
            mesh.Perimeter.RasterizeOnto(raster, nValues, m)

        Next

        If Geometry.IsResultFile = False Then
            ' The cross-section interpolation surface is built here when the geometry is not a
            ' result file, before the 1D mapping that follows.
            Geometry.XSInterpolationSurface.EnsureInterpolationSurface()
        End If

        'ok now setup crossSections
        Dim map As New RASGeometryMapPoints(Geometry)
        ' Maps cross sections onto the raster. MappedPixels marks covered cells, and MappedXSISs
        ' holds each mapped point's index, M and Z.
        map.ComputeFor1D(raster)

        '  Now that we have all the mapping info set the values on the upstream and downstream sides of the transition
        Dim isPaintedArray As BitArray = map.MappedPixels


        '  Here is another idea ....
        '   Cross section nvalues should be the only think that like at the same time ... let's go.

        Dim lcLayerIDRaster As Int32() = landCoverIDRaster
        Dim regionFIDRasterCopy As Integer() = regionFIDRaster
        Dim finalNValues As Single() = nValues

        Utility.Parallel.SmartFor(raster.CellMaxIndex,
                          Sub(start, fin)
                              For ic As Integer = start To fin
                                  If isPaintedArray IsNot Nothing AndAlso isPaintedArray.Get(ic) = True Then
                                      'This cell is fully covered by a cross section
                                      regionFIDRasterCopy(ic) = CrossSectionSentinal
                                      lcLayerIDRaster(ic) = 0

                                  Else
                                      Dim ivalManningsN As Single = GetManningsFromTable(lcLayerIDRaster(ic), regionFIDRasterCopy(ic))
                                      ' Only valid table values replace what is already in the
                                      ' cell, which may be a 2D flow area value or NoData.
                                      If ivalManningsN <> Single.MaxValue AndAlso ivalManningsN <> NoData AndAlso ivalManningsN >= 0 Then
                                          finalNValues(ic) = ivalManningsN
                                      End If
                                  End If
                              Next
                          End Sub, 4000)


        ' Now do Cross Section Material setup and get initial nvalues set the table can work with it

        Dim xSections As RASXS = Geometry.XS
        Dim interpolationSurface As RASXSInterpolationSurface = Geometry.XSInterpolationSurface

        ' For each cross section, its n-value stations are converted to M values through ComputeM,
        ' in the same units as the mapped points' M.
        Dim upstreamComputeValues(xSections.FeatureCount - 1) As Point2DCollection
        For i = 0 To xSections.FeatureCount - 1
            Dim crossSectionNValues As Point2DCollection = xSections.GetManningsN(i)
            upstreamComputeValues(i) = New Point2DCollection(crossSectionNValues.Count)

            For iStation As Integer = 0 To crossSectionNValues.Count - 1
                '  Convert the m value to a p value at the upstream side of this cross section
                Dim pval As Single = xSections.ComputeM(i, crossSectionNValues.Item(iStation).X)
                upstreamComputeValues(i).Add(New Point2D(pval, crossSectionNValues.Item(iStation).Y))
            Next

            ' Add a value at the end that is the largest possible value to catch the end of our searches
            upstreamComputeValues(i).Add(New Point2D(Single.MaxValue, 0))
        Next

        For Each xs As RasMapperLib.Mapping.MappedXSIS In map.MappedXSISs

            Dim xSectionIndex As Integer = xs.ID

            Dim upstreamXSIndex As Integer = interpolationSurface.GetUpstreamXSID(xSectionIndex)
            Dim downstreamXSIndex As Integer = interpolationSurface.GetDownstreamXSID(xSectionIndex)

            For iPoint As Integer = 0 To xs.MapPoints.Count - 1
                Dim pointM As RasMapperLib.Mapping.XSISMapPoint = xs.MapPoints.Item(iPoint)

                ' Points with Z above 0.5 take values from the upstream cross section, and the
                ' rest take them from the downstream one.
                If pointM.Z > 0.5 Then
                    'Intermediate Value
                    Dim useValues As Point2DCollection = upstreamComputeValues(upstreamXSIndex)
                    If useValues.Count = 0 Then Continue For
                    ' n is held constant from one station to the next. For stations at M 0→0.06
                    ' and 50→0.035 plus the end point, M 30 gives 0.06 and M 60 gives 0.035. An M
                    ' before the first station still gets the first value, because the search
                    ' starts at index 1.
                    For iXSValue As Integer = 1 To useValues.Count - 1
                        If useValues.Item(iXSValue).X > pointM.M Then
                            nValues(pointM.Index) = useValues(iXSValue - 1).Y
                            Exit For
                        End If
                    Next
                Else
                    'Exterior Value
                    Dim useValues As Point2DCollection = upstreamComputeValues(downstreamXSIndex)
                    If useValues.Count = 0 Then Continue For
                    For iXSValue As Integer = 1 To useValues.Count - 1
                        If useValues.Item(iXSValue).X > pointM.M Then
                            nValues(pointM.Index) = useValues(iXSValue - 1).Y
                            Exit For
                        End If
                    Next
                End If
            Next
        Next

    End Sub

    Public Overrides Function Resample(raster As RasterM, ByRef values As Single()) As Boolean
        ' With no surface fill nothing is drawn, and no error message is set.
        If Me.SurfaceFill Is Nothing Then Return False
        If Not Geometry.NValueAssociation.HasAssociation Then
            Me.ErrorMessage = "* Geometry not associated with a Manning's n Value layer"
            Return False
        End If

        ' The final values are not shown while the geometry is being edited.
        If Geometry.IsEditingData Then
            ErrorMessage = "Cannot display Final n Values in Edit Mode"
            Return False
        End If

        Dim landCover = Geometry.NValueLayer
        If landCover Is Nothing Then
            Me.ErrorMessage = "Error loading associated Manning's n layer"
            Return False
        End If

        ErrorMessage = ""

        EnsureCurrentData()
        ' Stores the per-cell land-cover IDs and region FIDs in fields so HighlightPaint can
        ' explain each drawn cell.
        ResampleInternal(landCover, raster, values, _landCoverID, _regionFIDRaster)

        Return True
    End Function

    Public Overrides Function HighlightMouseMove(row As Integer, col As Integer, point As PointM, nearDistance As Double) As Boolean
        Return True
    End Function

    Public Overrides Function HighlightPaint(plot As Plot, g As IGraphics, row As Integer, col As Integer, point As PointM, nearDistance As Double, Optional ByRef balloonText As String = "") As Boolean
        If _landCoverID Is Nothing Then Return False
        If plot.Raster(row, col) = False Then Return False
        ' The balloon is shown only when the plotted values match the current raster size, so the
        ' cell index lines up with the cached ID arrays.
        If _currentPlottedValues Is Nothing OrElse _currentPlottedValues.Length <> plot.Raster.CellCount Then
            Return False
        End If

        Dim cellID As Integer = plot.Raster.CellIndex(row, col)
        Dim nValue As Single = _currentPlottedValues(cellID)
        If nValue = Single.MaxValue OrElse nValue = NoData Then Return False
        Dim lcValue As Integer = _landCoverID(cellID)
        Dim regionFID As Integer = _regionFIDRaster(cellID)
        ' A non-zero land-cover ID is shown with its name when it has a table row. ID 0 is shown
        ' as a cross section when the region holds the sentinel, and otherwise as the 2D flow area
        ' base.
        If lcValue <> 0 Then
            balloonText = lcValue.ToString
            Dim rowIndex As Integer = _landCoverIDtoRow(lcValue)
            If rowIndex <> -1 Then
                balloonText &= "=" & _landCoverNames(rowIndex).InSingleQuotes
            End If
        ElseIf regionFID = CrossSectionSentinal Then
            balloonText = "Cross Section,"
        Else
            balloonText = "Base 2D Flow Area,"
        End If

        ' Only real region FIDs (zero or above) add a region name. The sentinel and -1 add
        ' nothing.
        If regionFID >= 0 Then
            balloonText = balloonText & " region=" & Geometry.LandCoverRegions.GetFeatureName(regionFID).InSingleQuotes
        End If

        balloonText &= " Mann n=" & nValue.ToString
        Return True
    End Function
End Class
