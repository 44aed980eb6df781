' Represents a terrain kept as an HDF5 index file that lists one or more tiled float GeoTIFFs,
' each with pyramid levels, plus per-tile masks and perimeter values, level-0 stitch segments and
' a stitch TIN in the same HDF5 file. The file list is read lazily and cached in RasterFilesInfo;
' that read also sets the extent, creates a VRT when none exists and loads the histogram used for
' the default colours. Every sampling path (Resample, ComputePointElevations, ComputeProfiles)
' walks the files in that list order, interpolates render blocks inside the level-0 or
' chosen-level tiles, and then brings in stitch-TIN values. Debug obstructions (circles,
' rectangles and a linked terrain modification layer) and the modification group are applied on
' top of the terrain values. A small LRU tile cache shared by resampling threads, debug plot
' overlays, GeoTIFF and shapefile exports, renaming, and XML persistence of the obstructions make
' up the rest of the layer.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Globalization

Imports H5Assist
Imports RasMapperLib.TinHelpers
Imports RasMapperLib.Terrain
Imports TiffAssist
Imports Utility.Progress
Imports System.Windows.Forms
Imports System.Threading

Public Class TerrainLayer
    Inherits RasMapperLib.InterpolatedLayer

    ''' <summary>
    ''' Uses "Terrain" as the layer name; like the name-only constructor it neither resets the
    ''' surface fill nor loads modifications, since there is no terrain file yet.
    ''' </summary>
    Public Sub New()
        Me.New("Terrain")
    End Sub
    ''' <summary>
    ''' Only prepares the tile cache; no terrain file is opened here.
    ''' </summary>
    Public Sub New(name As String)
        MyBase.New(name)
        InitializeInternal()
    End Sub
    ''' <summary>
    ''' With a file the order matters: the tile cache must exist before anything resamples, the
    ''' default surface fill then comes from the file's histogram or statistics (which reads the
    ''' file info on first use), and last the modification group is inserted as the first child and
    ''' read from the file.
    ''' </summary>
    Public Sub New(name As String, terrainFilename As String)
        MyBase.New(name, terrainFilename)
        InitializeInternal()
        ResetSurfaceFillToDefault()
        LoadModifications()
    End Sub
    Private Sub InitializeInternal()
        ' Cache of tile values, perimeters and masks keyed by file, pyramid level and tile index;
        ' shared by all resampling threads under a lock in ResampleInternal and trimmed by
        ' ClearLRUTiles.
        _tileCache = New Dictionary(Of TileDescriptor, TileData)
    End Sub

    ''' <summary>
    ''' Adds debug-only items to the map's right-click menu: clearing all obstructions and adding a
    ''' circular or rectangular obstruction centred on the clicked point. Outside debug mode nothing
    ''' is added.
    ''' </summary>
    Public Overrides Sub RightClickContextMenuStripItems(row As Integer, col As Integer, point As PointM, nearDistance As Double, cms As System.Windows.Forms.ContextMenuStrip)
        If SharedData.DebugMode Then
            ' The clear item appears only when at least one circle or rectangle exists; its label
            ' shows that count and the linked layer name, and clearing also unlinks the terrain
            ' modification layer.
            Dim cnt As Integer = _obstructionCircles.Count + _obstructionRects.Count
            If cnt > 0 Then
                Dim s = "Clear All Obstructions " & cnt.ToString.InParentheses & " " & _obstructionLayerName.InParentheses & "(DEBUG)"
                Dim tss = New ToolStripMenuItem(s, Nothing, Sub(ob, ev)
                                                                _obstructionCircles.Clear()
                                                                _obstructionRects.Clear()
                                                                _obstructionLayerName = ""
                                                            End Sub)
                cms.Items.Add(tss)
            End If

            cms.Items.Add(New ToolStripMenuItem("Circular Obstruction (DEBUG)", Nothing,
                                                Sub(ob, ev)
                                                    ' This causes a mod which is undoable
                                                    Dim sRadius = InputBox("Input the radius", "Circlular Obstruction", CStr(1))
                                                    ' InputBox returns an empty string when cancelled,
                                                    ' which fails TryParse and ends the handler with a
                                                    ' message, so cancelling at any prompt adds nothing.
                                                    Dim r As Single = 1.0
                                                    If Not Single.TryParse(sRadius, r) Then
                                                        MessageBox.Show("Couldn't parse radius")
                                                        Exit Sub
                                                    End If
                                                    ' A cell is inside a circle only when its centre is
                                                    ' strictly closer than the radius, so a zero or
                                                    ' negative radius could never mark a cell; it is
                                                    ' refused here and again when loading from XML.
                                                    If r <= 0 Then
                                                        MessageBox.Show("Bad radius value")
                                                        Exit Sub
                                                    End If
                                                    ' The elevation has no range check; any parsable
                                                    ' value, negative included, becomes the height
                                                    ' written into covered cells.
                                                    Dim sElev = InputBox("Input the elevation", "Circular Obstruction", CStr(0))
                                                    Dim elev As Single = 1.0
                                                    If Not Single.TryParse(sElev, elev) Then
                                                        MessageBox.Show("Couldn't parse elevation")
                                                        Exit Sub
                                                    End If
                                                    ' The clicked map point becomes the centre. The
                                                    ' obstruction shows on the next resample, profile or
                                                    ' point query, because the obstruct routines read
                                                    ' the lists each time they run.
                                                    AddObstructionCircleALPHA(New Point2Double(point), r, elev)
                                                End Sub))
            cms.Items.Add(New ToolStripMenuItem("Rectangular Obstruction (DEBUG)", Nothing,
                                                Sub(ob, ev)
                                                    ' This causes a mod which is undoable
                                                    Dim sW = InputBox("Input the width", "Rectangular Obstruction", CStr(1))
                                                    Dim w As Single = 1.0
                                                    If Not Single.TryParse(sW, w) Then
                                                        MessageBox.Show("Couldn't parse width")
                                                        Exit Sub
                                                    End If
                                                    ' Width must be positive, the same rule
                                                    ' XMLLoadMetadata applies when reading saved
                                                    ' rectangles.
                                                    If w <= 0 Then
                                                        MessageBox.Show("Bad width value")
                                                        Exit Sub
                                                    End If
                                                    Dim sH = InputBox("Input the height", "Rectangular Obstruction", CStr(1))
                                                    Dim h As Single = 1.0
                                                    If Not Single.TryParse(sH, h) Then
                                                        MessageBox.Show("Couldn't parse height")
                                                        Exit Sub
                                                    End If
                                                    ' Height is checked the same way as width; both are
                                                    ' full side lengths centred on the clicked point,
                                                    ' not half-sizes.
                                                    If h <= 0 Then
                                                        MessageBox.Show("Bad height value")
                                                        Exit Sub
                                                    End If
                                                    Dim sElev = InputBox("Input the elevation", "Rectangular Obstruction", CStr(0))
                                                    Dim elev As Single = 1.0
                                                    If Not Single.TryParse(sElev, elev) Then
                                                        MessageBox.Show("Couldn't parse elevation")
                                                        Exit Sub
                                                    End If
                                                    ' Width runs along X and height along Y when the
                                                    ' extent is built in ObstructRasterALPHA.
                                                    AddObstructionRectALPHA(New Point2Double(point), w, h, elev)
                                                End Sub))
        End If
    End Sub

    Private Const ALLOW_OBSTRUCTIONS = True
    ''' <summary>
    ''' Upper bound on cached tiles; each TileData holds one tile's values, perimeter and mask, and
    ''' once the count passes 50 the five least recently used entries are dropped.
    ''' </summary>
    Private Const MaxTileCount As Integer = 50

    ''' <summary>
    ''' These labels are also the keys PlotTheOptions passes to SelectedPlotOptions, so a label and
    ''' its lookup must stay identical.
    ''' </summary>
    Public Const sPlotRasterFileOutlines As String = "Plot raster file outlines"
    Public Const sPlotRasterFilenames As String = "Plot raster file names"
    Public Const sPlotTileOutlines As String = "Plot tile outlines"
    Public Const sPlotCellOutlines As String = "Plot cell outlines (when zoomed in)"
    Public Const sPlotCellValues As String = "Plot cell values (when zoomed in)"
    Public Const sPlotStitchTIN As String = "Plot stitch TIN edges"
    Public Const sPlotLevel0StitchTIN As String = "Plot Level0 stitch TIN edges"
    Public Const sPlotRemoveStitches As String = "Remove Stitch Rendering"


    ''' <summary>
    ''' Extends the base options with eight debug overlays, all off by default.
    ''' </summary>
    Public Overrides Function GetStaticPlotOptions() As List(Of PlotOption)
        Dim plotOps As List(Of PlotOption) = MyBase.GetStaticPlotOptions()

        plotOps.Add(New PlotOption(sPlotRasterFileOutlines, "", False))
        plotOps.Add(New PlotOption(sPlotRasterFilenames, "", False))
        plotOps.Add(New PlotOption(sPlotTileOutlines, "", False))
        plotOps.Add(New PlotOption(sPlotCellOutlines, "", False))
        plotOps.Add(New PlotOption(sPlotCellValues, "", False))
        plotOps.Add(New PlotOption(sPlotStitchTIN, "", False))
        plotOps.Add(New PlotOption(sPlotLevel0StitchTIN, "", False))
        plotOps.Add(New PlotOption(sPlotRemoveStitches, "", False))

        Return plotOps
    End Function


    ''' <summary>
    ''' Timestamp source for the tile cache: each access stamps the tile with the current value and
    ''' then increments it, so a smaller TimeLastUsed means an older use. Changed only inside the
    ''' cache lock.
    ''' </summary>
    Private _tileCount As Long = 0
    Private _tileCache As Dictionary(Of TileDescriptor, TileData)
    ''' <summary>
    ''' Level-0 stitch TIN read once by Level0StitchTIN; stays Nothing when the file has none or
    ''' reading failed.
    ''' </summary>
    Private _level0StitchTIN As Tin = Nothing
    ''' <summary>
    ''' Level-0 stitch segments read lazily by Level0Stitches; in this class only the debug segment
    ''' export reads them.
    ''' </summary>
    Private _level0Stitches As List(Of SegmentM) = Nothing
    ''' <summary>
    ''' Set before the first read attempt so Level0StitchTIN never tries again, even when the file
    ''' lacks a stitch TIN or the read throws. ReadMaskedTileInternal refuses to run until this is
    ''' True.
    ''' </summary>
    Private _triedStitchReading As Boolean = False
    ''' <summary>
    ''' Spatial index of the level-0 stitch TIN's triangle extents, built together with the TIN; it
    ''' finds the triangles touching a tile or the plot view.
    ''' </summary>
    Private _stitchTINSpatialIndex As DistinctSpatialIndex
    ''' <summary>
    ''' Stitch segments gathered by the last parameterless Resample; the list is cleared and
    ''' refilled on each call and is drawn and exported by the debug options.
    ''' </summary>
    Private _stitches As List(Of SegmentM) = Nothing
    ''' <summary>
    ''' Stitch TIN built from _stitches by the last parameterless Resample, or Nothing when there
    ''' were no stitches.
    ''' </summary>
    Private _stitchTIN As Tin = Nothing

    ''' <summary>
    ''' Saves obstructions and the linked layer name as child elements of the layer element. Both
    ''' elements are left out when there is nothing to save, which XMLLoadMetadata reads back as no
    ''' obstructions and no link.
    ''' </summary>
    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, xmlLayer As XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)

        If _obstructionCircles.Count + _obstructionRects.Count > 0 Then
            Dim xmlObstructions = doc.CreateElement("Obstructions")
            xmlLayer.AppendChild(xmlObstructions)
            For Each obstr In _obstructionCircles
                Dim xmlObstruction = doc.CreateElement("Obstruction")
                xmlObstruction.SetAttribute("Type", "Circular")
                ' The centre uses the invariant culture so a decimal comma can never clash with
                ' the comma separating X and Y; radius, width, height and elevation are written
                ' with the current culture and parsed back with it.
                xmlObstruction.SetAttribute("Center", obstr.Item1.X.ToString(CultureInfo.InvariantCulture) & "," & obstr.Item1.Y.ToString(CultureInfo.InvariantCulture))
                xmlObstruction.SetAttribute("Radius", obstr.Item2.ToString)
                xmlObstruction.SetAttribute("Elevation", obstr.Item3.ToString)
                xmlObstructions.AppendChild(xmlObstruction)
            Next
            For Each obstr In _obstructionRects
                Dim xmlObstruction = doc.CreateElement("Obstruction")
                xmlObstruction.SetAttribute("Type", "Rectangular")
                xmlObstruction.SetAttribute("Center", obstr.Item1.X.ToString(CultureInfo.InvariantCulture) & "," & obstr.Item1.Y.ToString(CultureInfo.InvariantCulture))
                xmlObstruction.SetAttribute("Width", obstr.Item2.ToString)
                xmlObstruction.SetAttribute("Height", obstr.Item3.ToString)
                xmlObstruction.SetAttribute("Elevation", obstr.Item4.ToString)
                xmlObstructions.AppendChild(xmlObstruction)
            Next
        End If

        If Not String.IsNullOrEmpty(_obstructionLayerName) Then
            Dim xmlObstructionLayer = doc.CreateElement("ObstructionLayer")
            xmlLayer.AppendChild(xmlObstructionLayer)
            xmlObstructionLayer.SetAttribute("Name", _obstructionLayerName)
        End If
    End Sub
    ''' <summary>
    ''' Restores what XMLSaveMetadata wrote. An entry is skipped without notice when an attribute is
    ''' missing, the centre does not split into exactly two parts, a number does not parse, or a
    ''' radius, width or height is not positive.
    ''' </summary>
    Protected Overrides Sub XMLLoadMetadata(xmlLayer As XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)

        ' A saved fill equal to the user default or the base default is taken as never customised
        ' and replaced by the terrain default, so only a fill the user actually changed survives
        ' loading.
        If Me.Symbology.SurfaceFill.Matches(RasMapperLib.Symbology.GetUserDefinedSymbology(Me).SurfaceFill) OrElse _
           Me.Symbology.SurfaceFill.Matches(DefaultSettings.Symbologies.Base.SurfaceFill) Then
            ResetDefaultSymbology()
        End If

        ' The lists are recreated before reading, so loading replaces rather than adds to
        ' obstructions already held, including ones added through the debug menu.
        _obstructionCircles = New List(Of Tuple(Of Point2Double, Single, Single))
        _obstructionRects = New List(Of Tuple(Of Point2Double, Single, Single, Single))

        Dim xmlObstructions = xmlLayer.SelectSingleNode("Obstructions")
        If Not xmlObstructions Is Nothing Then
            Dim xmlObstructionList = xmlObstructions.SelectNodes("Obstruction")
            For Each xmlObstruction As XmlNode In xmlObstructionList
                Dim xmlObstructionType As XmlAttribute = xmlObstruction.Attributes.Item("Type")
                If Not xmlObstructionType Is Nothing Then
                    Select Case xmlObstructionType.Value
                        Case "Circular"
                            Dim xmlObstructionCenter As XmlAttribute = xmlObstruction.Attributes.Item("Center")
                            Dim xmlObstructionRadius As XmlAttribute = xmlObstruction.Attributes.Item("Radius")
                            Dim xmlObstructionElevation As XmlAttribute = xmlObstruction.Attributes.Item("Elevation")
                            If Not xmlObstructionCenter Is Nothing AndAlso
                                Not xmlObstructionRadius Is Nothing AndAlso
                                Not xmlObstructionElevation Is Nothing Then
                                Dim strCenter = xmlObstructionCenter.Value
                                Dim strr = xmlObstructionRadius.Value
                                Dim stre = xmlObstructionElevation.Value
                                ' Example: "1000.5,2000.25" splits into two parts and gives the
                                ' centre (1000.5, 2000.25); "1000.5" alone gives one part and the
                                ' entry is dropped. Empty parts are removed, so "1000.5,,2000.25"
                                ' still yields two.
                                Dim xy() = strCenter.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                                If xy.Length = 2 Then
                                    Dim strx = xy(0)
                                    Dim stry = xy(1)
                                    Dim x As Single, y As Single, radius As Single, elev As Single
                                    ' Coordinates are parsed into Single before being widened to
                                    ' Point2Double, so a saved centre comes back with single
                                    ' precision.
                                    If Single.TryParse(strx, NumberStyles.Float, CultureInfo.InvariantCulture, x) AndAlso
                                        Single.TryParse(stry, NumberStyles.Float, CultureInfo.InvariantCulture, y) AndAlso
                                        Single.TryParse(strr, radius) AndAlso radius > 0 AndAlso
                                        Single.TryParse(stre, elev) Then
                                        AddObstructionCircleALPHA(New Point2Double(x, y), radius, elev)
                                    End If
                                End If
                            End If
                        Case "Rectangular"
                            Dim xmlObstructionCenter As XmlAttribute = xmlObstruction.Attributes.Item("Center")
                            Dim xmlObstructionWidth As XmlAttribute = xmlObstruction.Attributes.Item("Width")
                            Dim xmlObstructionHeight As XmlAttribute = xmlObstruction.Attributes.Item("Height")
                            Dim xmlObstructionElevation As XmlAttribute = xmlObstruction.Attributes.Item("Elevation")
                            If Not xmlObstructionCenter Is Nothing AndAlso
                                Not xmlObstructionWidth Is Nothing AndAlso
                                Not xmlObstructionHeight Is Nothing AndAlso
                                Not xmlObstructionElevation Is Nothing Then
                                Dim strCenter = xmlObstructionCenter.Value
                                Dim strW = xmlObstructionWidth.Value
                                Dim strH = xmlObstructionHeight.Value
                                Dim stre = xmlObstructionElevation.Value
                                Dim xy() = strCenter.Split(New String() {","}, StringSplitOptions.RemoveEmptyEntries)
                                If xy.Length = 2 Then
                                    Dim strx = xy(0)
                                    Dim stry = xy(1)
                                    Dim x As Single, y As Single, wd As Single, ht As Single, elev As Single
                                    If Single.TryParse(strx, NumberStyles.Float, CultureInfo.InvariantCulture, x) AndAlso
                                        Single.TryParse(stry, NumberStyles.Float, CultureInfo.InvariantCulture, y) AndAlso
                                        Single.TryParse(strW, wd) AndAlso wd > 0 AndAlso
                                        Single.TryParse(strH, ht) AndAlso ht > 0 AndAlso
                                        Single.TryParse(stre, elev) Then
                                        AddObstructionRectALPHA(New Point2Double(x, y), wd, ht, elev)
                                    End If
                                End If
                            End If
                    End Select
                End If
            Next
        End If

        ' The linked modification layer is kept by name only and is looked up among the map layers
        ' each time obstructions are drawn, so it may be loaded before or after this layer.
        Dim xmlObstructionLayer = xmlLayer.SelectSingleNode("ObstructionLayer")
        If xmlObstructionLayer IsNot Nothing Then
            Dim xmlObstructionType As XmlAttribute = xmlObstructionLayer.Attributes.Item("Name")
            If xmlObstructionType IsNot Nothing Then
                _obstructionLayerName = xmlObstructionType.Value
            End If
        End If
    End Sub


    Public Const shdfFilter = "Terrain (*.hdf)|*.hdf"

    Private _modifications As ElevationModificationGroup
    ''' <summary>
    ''' The elevation modifications kept in this terrain's file (under /Modifications). They are
    ''' applied to resampled rasters, profiles and (with obstructions) point elevations.
    ''' </summary>
    Public ReadOnly Property Modifications As ElevationModificationGroup
        Get
            ' Created on first read and kept afterwards, so every caller sees the same group;
            ' before this getter runs, _modifications is Nothing and the sampling paths skip
            ' modifications.
            If _modifications Is Nothing Then _modifications = New ElevationModificationGroup(Me)
            Return _modifications
        End Get
    End Property

    ''' <summary>
    ''' The modification group is the terrain's first child and is read again from the file.
    ''' </summary>
    Private Sub LoadModifications()
        ' The Contains check stops a repeat call, such as after the source file changes, from
        ' inserting the group twice; index 0 keeps it first among the children.
        If Not Nodes.Contains(Modifications) Then Nodes.Insert(0, Modifications)
        Modifications.LoadModificationsFromHDF5()
    End Sub

    ''' <summary>
    ''' A new source file brings a different /Modifications group, so the group is read again once
    ''' the base has taken the new name.
    ''' </summary>
    Protected Overrides Sub OnSourceFilenameChanged(oldName As String)
        MyBase.OnSourceFilenameChanged(oldName)
        LoadModifications()
    End Sub

    ''' <summary>
    ''' The saved modification group element goes to the group this terrain made for its file.
    ''' </summary>
    Protected Overrides Function XMLLoadChild(xmlEl As XmlElement) As Boolean
        ' Returning False for any other element type leaves that element unconsumed by this
        ' override.
        If Not String.Equals(GetTypeNameFromXML(xmlEl), GetType(ElevationModificationGroup).Name) Then Return False
        ' Makes sure the group is a child even when XML loading runs before any source filename
        ' has loaded it.
        If Not Nodes.Contains(Modifications) Then Nodes.Insert(0, Modifications)
        Modifications.XMLLoad(xmlEl)
        Return True
    End Function

    ''' <summary>
    ''' Brings the terrain file's metadata up to date (its file type) before modifications are
    ''' written into it.
    ''' </summary>
    Public Shared Sub HDFWriteLatestVersion(hw As H5Writer)
        ' Writes the terrain file-type marker through SharedData into the open writer.
        SharedData.HDFWriteFileType(hw, SharedData.sHecTerrain)
    End Sub


    ''' <summary>
    ''' Builds the layer's own context menu on top of the base one: the image info item is removed,
    ''' a rename item and resample/export items are added, and debug mode adds stitch exports,
    ''' explode-to-GeoTIFF items and modification-layer linking.
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        ContextMenuStrip.Items.Remove(_mnuImageInfo)

        ContextMenuStrip.Items.Add(New ToolStripSeparator)
        ' Renaming goes through the TerrainRename dialog, which ends up in Rename below.
        ContextMenuStrip.Items.Add("Rename Terrain", Nothing, Sub(ob, ev) TerrainRename.Run(Me))

        _mnuExport.DropDownItems.Add(New ToolStripSeparator)

        ' Resampling to a new terrain is handled by TerrainExport; the two items after it stay in
        ' this class.
        _mnuExport.DropDownItems.Add("Resample to new RAS Terrain", Nothing, Sub(ob, ev) TerrainExport.Run(Me))

        _mnuExport.DropDownItems.Add("Resample entire terrain to single GeoTiff ...", Nothing, AddressOf mnuResampleToSingleFile)
        _mnuExport.DropDownItems.Add("Current view as flt ...", Nothing, AddressOf PromptExportCurrentViewToFLT)

        If SharedData.DebugMode Then
            _mnuExport.DropDownItems.Add(New ToolStripSeparator)
            _mnuExport.DropDownItems.Add("Level-0 stitch segments polyline shapefile (DEBUG)", Nothing, AddressOf mnuExportStitchSegments)
            _mnuExport.DropDownItems.Add("Level-0 stitch TIN as multipatch polygon shapefile (DEBUG)", Nothing, AddressOf mnuExportStitchTIN)
            _mnuExport.DropDownItems.Add(New ToolStripSeparator)
            _mnuExport.DropDownItems.Add("Current stitch segments polyline shapefile (DEBUG)", Nothing, AddressOf mnuExportCurrentStitchSegments)
            _mnuExport.DropDownItems.Add("Current stitch TIN as multipatch polygon shapefile (DEBUG)", Nothing, AddressOf mnuExportCurrentStitchTIN)
            _mnuExport.DropDownItems.Add(New ToolStripSeparator)
            _mnuExport.DropDownItems.Add("Explode files to individual GeoTiffs (DEBUG)", Nothing, AddressOf mnuExplodeToGeotiffs)
            _mnuExport.DropDownItems.Add("Explode masks to individual GeoTiffs (DEBUG)", Nothing, AddressOf mnuExplodeMasksToGeotiffs)


            ContextMenuStrip.Items.Add("Associate Terrain Modification Layer (DEBUG)", Nothing,
                                       Sub(ob, ev)
                                           ' Choosing nothing clears the link; otherwise the
                                           ' chosen name is stored and matched case-insensitively
                                           ' whenever obstructions are drawn.
                                           Dim dlg As New SelectFromList
                                           Dim atmls = SharedData.RasMapper.MapLayersGroup.ChildrenOfType(Of TerrainModificationLayer).ToList
                                           Dim s = dlg.SelectSingleItem("Terrain Modification Layers", "Select a terrain modification layer",
                                                                        atmls.Select(Function(lyr) lyr.Name).ToArray)
                                           If String.IsNullOrEmpty(s) Then
                                               _obstructionLayerName = ""
                                           Else
                                               _obstructionLayerName = s
                                           End If
                                       End Sub)

            ContextMenuStrip.Items.Add(New ToolStripSeparator)

            ContextMenuStrip.Items.Add("Create Contour Bands (NOT IMPLEMENTED, DEBUG)", Nothing, AddressOf GenerateContours)
        End If
    End Sub


    ''' <summary>
    ''' Returns the info for one file, reading the whole file list first if it has not been read
    ''' yet.
    ''' </summary>
    Public Function RasterFileInfo(rastIndex As Integer) As RasterFileInfo
        Return RasterFilesInfo(rastIndex)
    End Function

    ''' <summary>
    ''' Per-file info in the order of the HDF5 Terrain group's subgroups, which is the priority
    ''' order used when resampling. Nothing means not yet read; an empty array means the terrain
    ''' file was missing or unreadable, and the getter does not retry then.
    ''' </summary>
    Private _rasterFilesInfo As RasterFileInfo() = Nothing
    Private ReadOnly Property RasterFilesInfo As RasterFileInfo()
        Get
            If _rasterFilesInfo Is Nothing Then
                ReadRasterFilesInfo()
            End If
            Return _rasterFilesInfo
        End Get
    End Property

    ''' <summary>
    ''' Builds the file list from the subgroups of the Terrain group, unions their extents into
    ''' _extent, writes a VRT of all files when none exists beside the terrain file, and loads the
    ''' histogram from that VRT.
    ''' </summary>
    Private Sub ReadRasterFilesInfo()
        If Not File.Exists(SourceFilename) Then
            ' An empty array rather than Nothing marks the read as done, so callers see zero files
            ' along with the message.
            ErrorMessage = "Terrain file: '" & SourceFilename & "' not found."
            _rasterFilesInfo = {}
            Exit Sub
        End If

        Using hr As New H5Reader(SourceFilename)
            Try
                ' Cleared first so the extent is the union of only the files read in this pass.
                _extent = Nothing
                Dim folder = Path.GetDirectoryName(SourceFilename)
                Dim groupnames As List(Of String) = hr.GetGroupNames("Terrain")
                If groupnames.Count = 0 Then
                    Throw New Exception("Terrain doesn't point to any raster files.")
                End If

                ReDim _rasterFilesInfo(groupnames.Count - 1)
                Dim baseNameWOExt = Path.GetFileNameWithoutExtension(SourceFilename)
                For i = 0 To groupnames.Count - 1
                    _rasterFilesInfo(i) = New RasterFileInfo(hr, folder, baseNameWOExt, groupnames(i))

                    _extent = Utilities.Vector.MaximumExtent(_extent, _rasterFilesInfo(i).Extent)
                Next

                ' An existing VRT is kept as it is, so the histogram comes from the files that VRT
                ' already lists.
                If (Not File.Exists(VRTFilename)) AndAlso (groupnames.Count > 0) Then
                    Dim filenames(groupnames.Count - 1) As String
                    For i = 0 To groupnames.Count - 1
                        filenames(i) = _rasterFilesInfo(i).Filename
                    Next
                    CreateVRT(filenames, VRTFilename, Nothing)
                End If

                ' The histogram feeds SurfaceHistogram and through it the default surface fill.
                _histogram = GetVRTHistogram(VRTFilename, Nothing)
            Catch ex As Exception
                ' Any failure leaves zero files; in debug mode the message also carries the
                ' exception text and stack trace.
                ReDim _rasterFilesInfo(-1)
                Dim s = "Error reading terrain file: '" & SourceFilename & "'"
                If SharedData.DebugMode Then
                    s = s & vbCr & ex.Message & vbCr & ex.StackTrace
                End If
                ErrorMessage = s
            End Try
        End Using
    End Sub

    Public ReadOnly Property RasterFileCount As Integer
        Get
            Return RasterFilesInfo.Count
        End Get
    End Property
    ''' <summary>
    ''' RenderBlockTiles(0) is a raster with one cell per level-0 tile, so its CellCount is that
    ''' file's tile count; the sum covers all files.
    ''' </summary>
    Public ReadOnly Property RasterFilesTileCount() As Integer
        Get
            Dim cnt As Integer = 0
            For i = 0 To RasterFilesInfo.Count - 1
                cnt += RasterFilesInfo(i).RenderBlockTiles(0).CellCount
            Next
            Return cnt
        End Get
    End Property
    ''' <summary>
    ''' Same per file, in file-list order, one entry per file.
    ''' </summary>
    Public ReadOnly Property RasterFilesIndividualTileCount() As Integer()
        Get
            Dim cnts(RasterFilesInfo.Count - 1) As Integer
            For i = 0 To cnts.Count - 1
                cnts(i) = RasterFilesInfo(i).RenderBlockTiles(0).CellCount
            Next
            Return cnts
        End Get
    End Property

    ''' <summary>
    ''' Default property, so Me(r) elsewhere in this class gives the path of file r.
    ''' </summary>
    Default Public ReadOnly Property RasterFilename(index As Integer) As String
        Get
            Return RasterFilesInfo(index).Filename
        End Get
    End Property
    Public ReadOnly Property RasterBaseName(index As Integer) As String
        Get
            Return RasterFilesInfo(index).BaseName
        End Get
    End Property
    Public ReadOnly Property RasterFileExtent(index As Integer) As Extent
        Get
            Return RasterFilesInfo(index).Extent
        End Get
    End Property
    ''' <summary>
    ''' NaN when the info is missing or holds no cell sizes; otherwise the level-0 cell size.
    ''' </summary>
    Public ReadOnly Property RasterFileCellSize(index As Integer) As Double
        Get
            Dim rfi = RasterFilesInfo(index)
            If rfi Is Nothing Then Return Double.NaN
            If rfi.CellSize.IsNullOrEmpty Then
                Return Double.NaN
            End If
            Return rfi.CellSize(0)
        End Get
    End Property
    ''' <summary>
    ''' Tile side length in cells at the given pyramid level.
    ''' </summary>
    Public ReadOnly Property RasterFileTileSize(index As Integer, level As Integer) As Integer
        Get
            Return RasterFilesInfo(index).TileSize(level)
        End Get
    End Property
    Public ReadOnly Property RasterFileRounding(index As Integer) As String
        Get
            Return RasterFilesInfo(index).Rounding
        End Get
    End Property

    ''' <summary>
    ''' Fills the caller's tileRaster with the geometry of one tile from the plain tile grid at the
    ''' given level, so loops can reuse a single RasterM instead of allocating one per tile.
    ''' </summary>
    Public Sub RasterFilePlainTile(fileIndex As Integer, level As Integer, tileIndex As Integer, tileRaster As RasterM)
        Dim fi = RasterFilesInfo(fileIndex)
        fi.TileRasters(level).SetCellTileRasterM(tileIndex, fi.TileSize(level), tileRaster)
    End Sub
    ''' <summary>
    ''' Same as the Sub above but returns a new RasterM on each call.
    ''' </summary>
    Public Function RasterFilePlainTile(fileIndex As Integer, level As Integer, tileIndex As Integer) As RasterM
        Dim fi = RasterFilesInfo(fileIndex)
        Dim tileRaster As New RasterM
        fi.TileRasters(level).SetCellTileRasterM(tileIndex, fi.TileSize(level), tileRaster)
        Return tileRaster
    End Function
    ''' <summary>
    ''' Same as RasterFilePlainTile but takes the tile geometry from the render-block tile grid.
    ''' </summary>
    Public Sub RasterFileRenderTile(fileIndex As Integer, level As Integer, tileIndex As Integer, tileRaster As RasterM)
        Dim fi = RasterFilesInfo(fileIndex)
        fi.RenderBlockTiles(level).SetCellTileRasterM(tileIndex, fi.TileSize(level), tileRaster)
    End Sub


    ''' <summary>
    ''' Statistics come from GDAL over the VRT; without a VRT all four outputs are NaN, which
    ''' GetDefaultSurfaceFill then spreads into its colour stops.
    ''' </summary>
    Public Sub GetStatistics(ByRef min As Double, ByRef max As Double, ByRef mean As Double, ByRef stdDev As Double)
        Dim vrt = VRTFilename
        If Not File.Exists(vrt) Then
            min = Double.NaN : max = Double.NaN : mean = Double.NaN : stdDev = Double.NaN
        Else
            GDALAssist.GDALRaster.GetStats(vrt, min, max, mean, stdDev, False)
        End If
    End Sub

    ''' <summary>
    ''' Picks a pyramid level for each file counted down from its coarsest level, then delegates to
    ''' ComputeGeneric. Example: a file with Levels = 5 and targetDirFromTop = 1 uses level 5 - 1 -
    ''' 1 = 3; targetDirFromTop = 9 clamps to level 0.
    ''' </summary>
    Public Sub ComputeGenericFromTop(targetDirFromTop As Integer, ByVal perTileAction As Action(Of RasterM, Single()), Optional ByVal mustOverlapWith As List(Of Extent) = Nothing, Optional ByVal ReportProgress As Action(Of Integer) = Nothing)
        ' Each file may have a different number of Pyramid levels
        ' Filter by bounds
        ' Determine the largest cellcount layer that has no more than Z layers.  Sum this to find the total number of cells
        Dim rfcount = RasterFileCount
        Dim targetDirectoryLevels(rfcount - 1) As Integer
        For i = 0 To rfcount - 1
            targetDirectoryLevels(i) = Math.Max(RasterFilesInfo(i).Levels - targetDirFromTop - 1, 0)
        Next
        ComputeGeneric(perTileAction, mustOverlapWith, targetDirectoryLevels, ReportProgress)
    End Sub

    ''' <summary>
    ''' Counts up from level 0 instead, clamped to the coarsest level. Example: target 2 on a
    ''' five-level file uses level 2; target 7 uses level 4.
    ''' </summary>
    Public Sub ComputeGenericFromBottom(targetDirFromBottom As Integer, ByVal perTileAction As Action(Of RasterM, Single()), Optional ByVal mustOverlapWith As List(Of Extent) = Nothing, Optional ByVal ReportProgress As Action(Of Integer) = Nothing)
        ' Each file may have a different number of Pyramid levels
        ' Filter by bounds
        ' Determine the largest cellcount layer that has no more than Z layers.  Sum this to find the total number of cells
        Dim rfcount = RasterFileCount
        Dim targetDirectoryLevels(rfcount - 1) As Integer
        For i = 0 To rfcount - 1
            targetDirectoryLevels(i) = Math.Min(targetDirFromBottom, RasterFilesInfo(i).Levels - 1)
        Next
        ComputeGeneric(perTileAction, mustOverlapWith, targetDirectoryLevels, ReportProgress)
    End Sub


    ''' <summary>
    ''' Compute some value using the tile data like min or max, e.g.
    ''' 1) We will only traverse tiles that intersect mustIntesctWith raster
    ''' 2) We will pass a tile that has a lower cellcount that still intersects mustIntersectWith
    ''' </summary>
    ''' <param name="perTileAction"></param>
    ''' <param name="mustOverlapWith"></param>
    ''' <param name="targetDirectoryLevels"></param>
    ''' <param name="ReportProgress"></param>
    ''' <remarks></remarks>
    Public Sub ComputeGeneric(ByVal perTileAction As Action(Of RasterM, Single()), Optional ByVal mustOverlapWith As List(Of Extent) = Nothing, Optional ByVal targetDirectoryLevels() As Integer = Nothing, Optional ByVal ReportProgress As Action(Of Integer) = Nothing)
        Dim startTime = Stopwatch.StartNew
        Dim rfcount = RasterFileCount

        Dim temptile = New RasterM
        Dim tileValues As Single() = Nothing
        Dim directoryLevels(rfcount - 1) As Integer
        Dim cellCounts(rfcount - 1) As Integer
        For i = 0 To rfcount - 1
            ' Without a level array holding exactly one entry per file, level 0 is used for every
            ' file, since Min(0, Levels - 1) is 0 whenever a file has at least one level.
            If targetDirectoryLevels Is Nothing OrElse targetDirectoryLevels.Count <> rfcount Then
                directoryLevels(i) = Math.Min(0, RasterFilesInfo(i).Levels - 1)
            Else
                directoryLevels(i) = Math.Min(targetDirectoryLevels(i), RasterFilesInfo(i).Levels - 1)
            End If
            ' Number of tiles at the chosen level, which is both the loop bound below and the
            ' file's weight in the progress.
            cellCounts(i) = RasterFilesInfo(i).RenderBlockTiles(directoryLevels(i)).CellCount
        Next
        Dim totalCells As Integer = cellCounts.Sum


        ' A no-op reporter lets the code below report progress without checking for Nothing.
        If ReportProgress Is Nothing Then
            ReportProgress = Sub(i)
                             End Sub
        End If
        Dim pctComplete As Single = 0

        ' Each file's share of the 0–100 progress range is its tile count over the total. Example:
        ' files with 30 and 70 tiles get 0.3 and 0.7, so skipping the first file jumps progress to
        ' 30.
        Dim scorepercents(rfcount - 1) As Single
        For r = 0 To rfcount - 1
            scorepercents(r) = cellCounts(r) / totalCells
        Next

        For r = 0 To RasterFileCount - 1
            Dim tilePCounts As New List(Of Integer)

            Dim tile = RasterFileExtent(r)
            ' A file whose extent overlaps none of the requested extents is skipped whole, but
            ' progress still advances by its share.
            If Not mustOverlapWith Is Nothing AndAlso Not mustOverlapWith.Any(Function(ext As Extent) tile.Overlaps(ext)) Then
                pctComplete += 100 * scorepercents(r)
                ReportProgress(CInt(pctComplete))
                Continue For
            End If

            ' Me(r) is the default RasterFilename property, so the reader opens file r's GeoTIFF.
            Using ftr As New FloatTiffReader(Me(r))
                Dim cellCount = 0
                Dim tileCount = cellCounts(r)
                Dim level = directoryLevels(r)
                For t = 0 To tileCount - 1
                    ' The plain tile: its cell centres are where the tile's values stand.
                    RasterFilePlainTile(r, level, t, temptile)
                    ' With a filter, only tiles overlapping at least one extent are read and
                    ' passed on. temptile is the same RasterM for every tile, so perTileAction
                    ' must copy any geometry it wants to keep.
                    If mustOverlapWith Is Nothing OrElse mustOverlapWith.Any(Function(ext As Extent) temptile.Overlaps(ext)) Then
                        ftr.GetTile(level, t, tileValues)
                        perTileAction(temptile, tileValues)
                    End If
                    cellCount += 1
                    ' Progress is reported every 20 tiles. Example: in the second file above, 40
                    ' of 70 tiles done gives 30 + 100 × (40/70) × 0.7 = 70.
                    If cellCount Mod 20 = 0 Then
                        Dim pctCellsComplete As Single = cellCount / cellCounts(r)
                        ReportProgress(CInt(pctComplete + 100 * pctCellsComplete * scorepercents(r)))
                    End If
                Next
                pctComplete += 100 * scorepercents(r)
                ReportProgress(CInt(pctComplete))
            End Using
        Next
        startTime.Stop()
    End Sub


    ''' <summary>
    ''' Only appends; radius validation is done by the menu handler and the XML loader before
    ''' calling this.
    ''' </summary>
    Private Sub AddObstructionCircleALPHA(ByVal center As Point2Double, ByVal radius As Single, ByVal elev As Single)
        _obstructionCircles.Add(New Tuple(Of Point2Double, Single, Single)(center, radius, elev))
    End Sub
    Private Sub AddObstructionRectALPHA(ByVal center As Point2Double, ByVal wd As Single, ByVal ht As Single, ByVal elev As Single)
        _obstructionRects.Add(New Tuple(Of Point2Double, Single, Single, Single)(center, wd, ht, elev))
    End Sub
    ''' <summary>
    ''' Obstructs both the tile's own cells and its perimeter entries, so interpolation across the
    ''' tile's right and bottom edges sees the same obstructed heights as the inside.
    ''' </summary>
    Private Sub ObstructTileALPHA(tileRaster As RasterM, values As Single(), perim As Single(,))
        ObstructRasterALPHA(tileRaster, values)
        ObstructPerimeterALPHA(tileRaster, perim)
    End Sub
    Private Sub ObstructProfile(hr As H5Reader, cellsize As Double, polylines As List(Of Polyline), profiles As Profile(), filterTol As Single)
        ' Get all the obstructions
        ' Circles
        ' For each profile
        ' If the profile extent overlaps the circle
        ' if profile is in circle, lower it
        For pi = 0 To polylines.Count - 1
            Dim pp = polylines(pi)
            Dim p = profiles(pi)
            Dim polylineExtent = pp.ComputeExtent
            If p Is Nothing Then
                p = New Profile(DataUnits, DataUnits)
                profiles(pi) = p
            End If
            If Not _obstructionCircles Is Nothing Then
                For Each circle In _obstructionCircles
                    Dim ctr = circle.Item1
                    Dim radius = circle.Item2
                    Dim elev = circle.Item3
                    Dim ext As New Extent(ctr.ToPointM, radius * 2, radius * 2)
                    polylineExtent.Overlaps(ext)
                Next
            End If
            If Not _obstructionRects Is Nothing Then
                For Each rect In _obstructionRects
                    Dim ctr = rect.Item1
                    Dim wd = rect.Item2
                    Dim ht = rect.Item3
                    Dim elev = rect.Item4
                    Dim ext As New Extent(ctr.ToPointM, wd, ht)
                Next
            End If
        Next
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' Each circle is (centre, radius, elevation) and each rectangle (centre, width, height,
    ''' elevation) in map units; covered cells take that elevation outright.
    ''' </summary>
    Private _obstructionCircles As New List(Of Tuple(Of Point2Double, Single, Single))
    Private _obstructionRects As New List(Of Tuple(Of Point2Double, Single, Single, Single))

    ''' <summary>
    ''' Name of the linked terrain modification layer; Nothing or empty means no layer is used as an
    ''' obstruction.
    ''' </summary>
    Private _obstructionLayerName As String

    Public Overrides ReadOnly Property AllowMoveToAnotherLevel As Boolean = False
    Public Overrides ReadOnly Property BaseGroupType As Type = GetType(TerrainsGroup)
    ''' <summary>
    ''' Balloon values show three decimals.
    ''' </summary>
    Public Overrides ReadOnly Property BalloonHighlightStringFormat As String = "0.000"
    Public ReadOnly Property DataType As String = "Elevation"

    ''' <summary>
    ''' Both the X and Y units of new profiles come from the shared length units.
    ''' </summary>
    Public ReadOnly Property DataUnits As String
        Get
            Return SharedData.LengthUnits
        End Get
    End Property

    ''' <summary>
    ''' Reading the file info sets _extent as a side effect, so the first access may open the HDF5
    ''' file and build the VRT.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            If _extent Is Nothing Then
                ReadRasterFilesInfo()
            End If
            Return _extent
        End Get
    End Property

    ''' <summary>
    ''' Empty when no source file is set; otherwise the file name without folder or extension.
    ''' </summary>
    Public ReadOnly Property TerrainName As String
        Get
            If String.IsNullOrEmpty(SourceFilename) Then
                Return ""
            Else
                Return Path.GetFileNameWithoutExtension(SourceFilename)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Overwrites values with obstruction elevations: a circle sets cells whose centres lie
    ''' strictly inside its radius, a rectangle sets every cell in the row-col range of its extent,
    ''' and each valid polygon of the linked layer with a non-NaN elevation sets the cells
    ''' RasterizePolygon selects. Circles go first, then rectangles, then the linked layer, and a
    ''' later one overwrites an earlier one where they overlap.
    ''' </summary>
    Private Sub ObstructRasterALPHA(ByVal raster As RasterM, ByVal values As Single())

        ' Get the list of obstructions
        ' Draw their intersection with the terrain
        ' For each obstruction, see the extent of relevance
        ' Get the rowcol range of the given extents
        ' For each cell if it has center within the obstruction,
        ' modify that cell
        ' The perimeter values are handled separately in ObstructPerimeterALPHA.

        If _obstructionCircles IsNot Nothing Then
            For Each circle In _obstructionCircles
                Dim ctr = circle.Item1
                Dim radius = circle.Item2
                Dim elev = circle.Item3
                ' The circle's bounding square of side 2 × radius limits the cells tested.
                ' Example: radius 5 at (100, 200) tests cells within x 95–105 and y 195–205 and
                ' keeps those whose centres are less than 5 from the centre.
                Dim ext As New Extent(ctr.ToPointM, radius * 2, radius * 2)
                If raster.Overlaps(ext) Then
                    Dim cellRange = raster.RowColRange(ext, True)
                    For r = cellRange.MinRow To cellRange.MaxRow
                        For c = cellRange.MinCol To cellRange.MaxCol
                            If raster.CellCenter(r, c).DistanceTo(ctr) < radius Then
                                values(raster.CellIndex(r, c)) = elev
                            End If
                        Next
                    Next
                End If
            Next
        End If
        If _obstructionRects IsNot Nothing Then
            For Each rect In _obstructionRects
                Dim ctr = rect.Item1
                Dim w = rect.Item2
                Dim h = rect.Item3
                Dim elev = rect.Item4
                Dim ext As New Extent(ctr.ToPointM, w, h)
                If raster.Overlaps(ext) Then
                    Dim cellRange = raster.RowColRange(ext, True)
                    For r = cellRange.MinRow To cellRange.MaxRow
                        For c = cellRange.MinCol To cellRange.MaxCol
                            ' Unlike circles, rectangles need no per-cell test because the range
                            ' already is the rectangle.
                            values(raster.CellIndex(r, c)) = elev
                        Next
                    Next
                End If
            Next
        End If
        ' Also handle Terrain Modification layer
        ' Each MTM to a Single Elevation, so it'll be Done as above
        If Not String.IsNullOrEmpty(_obstructionLayerName) AndAlso Not SharedData.RasMapper Is Nothing Then
            ' For now, just find the map/terrainmod layer and use it
            Dim atm As TerrainModificationLayer = Nothing
            ' The first map layer whose name matches, ignoring case, is used; when none matches,
            ' no layer obstruction is applied.
            For Each atm_ In SharedData.RasMapper.MapLayersGroup.ChildrenOfType(Of TerrainModificationLayer)
                If String.Equals(_obstructionLayerName, atm_.Name, StringComparison.CurrentCultureIgnoreCase) Then
                    atm = atm_
                    Exit For
                End If
            Next
            If atm IsNot Nothing Then
                Dim rp As New RasterizePolygon(raster)
                For a = 0 To atm.FeatureCount - 1
                    Dim poly As Polygon = atm.Polygon(a)
                    ' Invalid polygons and polygons with a NaN elevation are passed over so they
                    ' cannot write NaN into the terrain.
                    If Polygon.IsValidPolygon(poly) Then
                        Dim e = atm.GetElevation(a)
                        If Not Single.IsNaN(e) Then
                            Dim ext = poly.ComputeExtent()
                            If raster.Overlaps(ext) Then
                                rp.ComputeCells(poly, Sub(n) values(n) = e)
                            End If
                        End If
                    End If
                Next
            End If
        End If

    End Sub
    ''' <summary>
    ''' Obstructs the perimeter array that extends a tile by one column on the right and one row at
    ''' the bottom. It holds 2 × tileSize + 1 values: the extra column for rows 0 to tileSize - 1,
    ''' then the extra row for columns 0 to tileSize - 1, then the bottom-right corner; for a 256
    ''' tile that is indexes 0–255, 256–511 and 512.
    ''' </summary>
    Private Sub ObstructPerimeterALPHA(tileRaster As RasterM, perim As Single(,))
        ' Expand the tileRaster 
        Dim rasterX = New RasterM(tileRaster.Rows + 1, tileRaster.Cols + 1,
                                  tileRaster.MaxX + tileRaster.CellSize, tileRaster.MinX, tileRaster.MaxY, tileRaster.MinY - tileRaster.CellSize)
        ' rasterX, built above, has one more row and column, grown to the right past MaxX and
        ' downward past MinY, so its last column and last row are exactly the perimeter cells.
        If Not _obstructionCircles Is Nothing Then
            For Each circle In _obstructionCircles
                Dim ctr = circle.Item1
                Dim radius = circle.Item2
                Dim elev = circle.Item3
                Dim ext As New Extent(ctr.ToPointM, radius * 2, radius * 2)
                If rasterX.Overlaps(ext) Then
                    ' rowL equals the tile's row count, which is why rowL + col lands on the start
                    ' of the perimeter's bottom-row block.
                    Dim rowL = rasterX.Rows - 1
                    Dim colL = rasterX.Cols - 1
                    ' Set the left and right of the upper cells
                    For rowX = 0 To rowL - 1
                        ' Rows 0 to rowL - 1 of the extra column fill the perimeter's first
                        ' tileSize entries, each kept only when its cell centre is inside the
                        ' circle.
                        Dim pt = rasterX.CellCenter(rowX, colL)
                        If pt.DistanceTo(ctr) < radius Then
                            perim(0, rowX) = elev
                        End If
                    Next
                    ' Set the top of the left cells and bottom of right cell
                    For col = 0 To colL - 1
                        ' The extra row's cells go to entries rowL + col; the corner cell is
                        ' handled separately after this loop.
                        If rasterX.CellCenter(rowL, col).DistanceTo(ctr) < radius Then
                            perim(0, rowL + col) = elev
                        End If
                    Next
                    ' If the bottom right is inside
                    If rasterX.CellCenter(rowL, colL).DistanceTo(ctr) < radius Then
                        perim(0, perim.GetLength(1) - 1) = elev
                    End If
                End If
            Next
        End If
        If Not _obstructionRects Is Nothing Then
            For Each rect In _obstructionRects
                Dim ctr = rect.Item1
                Dim wd = rect.Item2
                Dim ht = rect.Item3
                Dim elev = rect.Item4
                Dim ext As New Extent(ctr.ToPointM, wd, ht)
                If rasterX.Overlaps(ext) Then
                    ' For a rectangle the extra column is written only when the range reaches
                    ' rasterX's last column, and the extra row only when it reaches the last row.
                    Dim cellRange = rasterX.RowColRange(ext, True)
                    If cellRange.MaxCol = rasterX.Cols - 1 Then
                        For row = cellRange.MinRow To cellRange.MaxRow
                            perim(0, row) = elev
                        Next
                    End If
                    Dim rowL = rasterX.Rows - 1
                    If cellRange.MaxRow = rasterX.Rows - 1 Then
                        For col = cellRange.MinCol To cellRange.MaxCol
                            perim(0, rowL + col) = elev
                        Next
                    End If
                    If cellRange.MaxRow = rasterX.Rows - 1 AndAlso cellRange.MaxCol = rasterX.Cols - 1 Then
                        perim(0, perim.GetLength(1) - 1) = elev
                    End If
                End If
            Next
        End If

        ' Also handle Terrain Modification layer
        ' Each MTM to a Single Elevation, so it'll be Done as above
        If Not String.IsNullOrEmpty(_obstructionLayerName) AndAlso Not SharedData.RasMapper Is Nothing Then
            ' For now, just find the map/terrainmod layer and use it
            Dim atm As TerrainModificationLayer = Nothing
            For Each atm_ In SharedData.RasMapper.MapLayersGroup.ChildrenOfType(Of TerrainModificationLayer)
                If String.Equals(_obstructionLayerName, atm_.Name, StringComparison.CurrentCultureIgnoreCase) Then
                    atm = atm_
                    Exit For
                End If
            Next
            If atm IsNot Nothing Then
                Dim rp As New RasterizePolygon(rasterX)
                For a = 0 To atm.FeatureCount - 1
                    Dim poly As Polygon = atm.Polygon(a)
                    If Polygon.IsValidPolygon(poly) Then
                        Dim e = atm.GetElevation(a)
                        If Not Single.IsNaN(e) Then
                            Dim ext = poly.ComputeExtent()
                            If rasterX.Overlaps(ext) Then
                                Dim rowL = rasterX.Rows - 1
                                Dim colL = rasterX.Cols - 1
                                ' Here containment is tested against the polygon's development TIN
                                ' at each perimeter cell centre, rather than rasterising the
                                ' polygon as ObstructRasterALPHA does.
                                Dim rasterXCellCenterTin As DevelopmentTin = atm.GetDevelopmentTin(a)
                                ' Set the left and right of the upper cells
                                For rowX = 0 To rowL - 1
                                    Dim pt = rasterX.CellCenter(rowX, colL)
                                    If rasterXCellCenterTin.ContainsPoint(pt) Then
                                        perim(0, rowX) = e
                                    End If
                                Next
                                ' Set the top of the left cells and bottom of right cell
                                For col = 0 To colL - 1
                                    Dim pt = rasterX.CellCenter(rowL, col)
                                    If rasterXCellCenterTin.ContainsPoint(pt) Then
                                        perim(0, rowL + col) = e
                                    End If
                                Next
                                ' If the bottom right is inside
                                Dim pt_ = rasterX.CellCenter(rowL, colL)
                                If rasterXCellCenterTin.ContainsPoint(pt_) Then
                                    perim(0, perim.GetLength(1) - 1) = e
                                End If
                            End If
                        End If
                    End If
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Samples all files into values and keeps the stitch segments and stitch TIN in _stitches and
    ''' _stitchTIN for the debug overlays and exports.
    ''' </summary>
    Public Overrides Function Resample(ByVal raster As RasterM, ByRef values As Single()) As Boolean
        Return ResampleInternal(raster, values, _stitches, _stitchTIN, 0, True)
    End Function

    ''' <summary>
    ''' As Resample, but only the files from startRasterPriority on (in priority order) fill cells;
    ''' 0 uses every file.
    ''' </summary>
    Public Overloads Function Resample(ByVal raster As RasterM, ByRef values As Single(), startRasterPriority As Integer) As Boolean
        ' Example: startRasterPriority 2 with four files lets only the third and fourth files fill
        ' cells.
        Return ResampleInternal(raster, values, _stitches, _stitchTIN, startRasterPriority, True)
    End Function

    ''' <summary>
    ''' Variant for callers that hold their own HDF5 reader and one open FloatTiffReader per file
    ''' path. It does not check that files exist, has no start priority, does not keep the stitch
    ''' TIN, and builds the TIN with a fixed 0.01 factory cell size.
    ''' </summary>
    Public Overloads Sub Resample(ByVal raster As RasterM, ByRef values() As Single, ByRef stitches As List(Of SegmentM), ByVal hr As H5Reader, ByVal readers As Dictionary(Of String, FloatTiffReader))
        If values Is Nothing OrElse values.Count <> raster.Cols * raster.Rows Then
            values = Array.CreateInstance(GetType(Single), raster.Cols * raster.Rows)
        End If
        ' Every cell starts as NoData, and the per-file pass writes only cells still at NoData, so
        ' the first file in list order wins where files overlap.
        Utility.Math.ArraySetAll(values, NoData)

        Dim tileRas As New RasterM
        ' Reusing and clearing the caller's list keeps its contents limited to this call.
        If stitches Is Nothing Then
            stitches = New List(Of SegmentM)
        Else
            stitches.Clear()
        End If

        For Each rfi In RasterFilesInfo
            If raster.Overlaps(rfi.Extent) Then
                Dim ftr = readers(rfi.Filename)
                If ftr Is Nothing Then
                    Throw New ArgumentException("TerrainLayer.Resample: Reader " & rfi.Filename & " does not exist.")
                End If
                ResampleInternal(raster, values, stitches, rfi, tileRas, ftr, hr)
            End If
        Next

        ' Make the stitch TIN out of the stitches
        If stitches.Count > 1 Then
            ' A TIN is attempted only from two or more segments; with fewer, nothing is
            ' rasterised.
            Dim stitchTin As DevelopmentTin = Nothing
            Dim factory As New DelaunayTINFactory(0.01)
            stitchTin = factory.ComputeTIN(Nothing, Nothing, Nothing, New StitchCache(stitches), True, Double.NaN, Nothing, Nothing, Nothing, Nothing, Double.NaN)
            If Not stitchTin Is Nothing Then
                stitchTin.Rasterize(raster, values)
            End If
        End If

        ' Obstructions and modifications come after the stitch TIN so they overwrite it too.
        ObstructRasterALPHA(raster, values)
        _modifications?.ObstructRaster(raster, values)

    End Sub


    ''' <summary>
    ''' Shared path of the Resample overloads: opens the terrain's HDF5 file once and one
    ''' FloatTiffReader per overlapping file, samples files from startRasterPriority on, then builds
    ''' and draws a stitch TIN and applies obstructions and modifications. Returns False only when
    ''' the terrain file itself is missing; a missing GeoTIFF only sets ErrorMessage and is skipped.
    ''' </summary>
    Private Function ResampleInternal(ByVal raster As RasterM, ByRef values() As Single,
                                      Optional ByRef stitches As List(Of SegmentM) = Nothing,
                                      Optional ByRef stitchTIN As Tin = Nothing,
                                      Optional startRasterPriority As Integer = 0,
                                      Optional resampleWithStitches As Boolean = True) As Boolean
        If Not File.Exists(SourceFilename) Then
            Return False
        End If

        ' The caller's array is reused when it already has one entry per cell, which avoids
        ' reallocating on every redraw.
        If values Is Nothing OrElse values.Count <> raster.Cols * raster.Rows Then
            values = Array.CreateInstance(GetType(Single), raster.Cols * raster.Rows)
        End If
        Utility.Math.ArraySetAll(values, NoData)

        Dim tileRas As New RasterM
        If stitches Is Nothing Then
            stitches = New List(Of SegmentM)
        Else
            stitches.Clear()
        End If

        Using hr = New H5Reader(SourceFilename)
            For rasterIndex = startRasterPriority To RasterFilesInfo.Count - 1
                Dim rfi = RasterFilesInfo(rasterIndex)
                If Not File.Exists(rfi.Filename) Then
                    ErrorMessage = "Error resampling terrain. File '" & rfi.Filename & "' does not exist."
                ElseIf raster.Overlaps(rfi.Extent) Then
                    Using tr = New FloatTiffReader(rfi.Filename)
                        ResampleInternal(raster, values, stitches, rfi, tileRas, tr, hr)
                    End Using
                End If
            Next
        End Using

        ' With no stitches, or with stitch resampling turned off, the ByRef stitchTIN is reset so
        ' no TIN from an earlier call is left behind.
        If stitches.Count = 0 OrElse resampleWithStitches = False Then
            stitchTIN = Nothing
        Else

            ' Work out a cellsize to use in computing the stitch TIN
            ' To do this compute the min side length of all the stitches
            ' Then take 10% of that as our resampleCellSize
            Dim minSide As Double = Double.MaxValue
            ' The factory cell size is the smaller of 0.01 and a tenth of the smallest M value on
            ' the stitches' start points. Example: a smallest M of 0.05 gives 0.005; a smallest M
            ' of 2 keeps 0.01.
            For Each seg In stitches
                minSide = Math.Min(minSide, seg.A.M)
            Next
            Dim resampleCellSize As Double = 0.01
            resampleCellSize = Math.Min(resampleCellSize, minSide * 0.1)
            Dim factory As New DelaunayTINFactory(resampleCellSize)
            Dim devtin As DevelopmentTin = factory.ComputeTIN(Nothing, Nothing, Nothing, New StitchCache(stitches), True, Double.NaN, Nothing, Nothing, Nothing, Nothing, Double.NaN)
            If devtin Is Nothing Then
                stitchTIN = Nothing
            Else
                ' Only the cleaned TIN is returned and drawn onto values; if cleaning yields
                ' Nothing, values keep the file samples alone.
                stitchTIN = devtin.MakeCleanTin()
                If Not stitchTIN Is Nothing Then
                    stitchTIN.Rasterize(raster, values)
                End If
            End If
        End If

        ' Obstructions and modifications come last so they overwrite terrain and stitch values
        ' alike; _modifications is Nothing until the Modifications property is first read, and
        ' then no modification is applied.
        ObstructRasterALPHA(raster, values)
        _modifications?.ObstructRaster(raster, values)

        Return True
    End Function


    ''' <summary>
    ''' Looks up the file's per-tile data flags at the given level; True means the tile holds at
    ''' least some data.
    ''' </summary>
    Public Function TileHasData(rasteridx As Integer, pLevel As Integer, tileIdx As Integer) As Boolean
        Return RasterFilesInfo(rasteridx).TileHasAnyData(pLevel)(tileIdx)
    End Function

    ''' <summary>
    ''' Reads a level-0 tile masked to its data area; only pyramid level 0 is accepted. Returns
    ''' False, leaving values untouched, when the tile has no data. Level0StitchTIN must have been
    ''' called first, since ReadMaskedTileInternal checks for it.
    ''' </summary>
    Public Function ReadMaskedTile(rasterIdx As Integer, pyramidLevel As Integer, tileIdx As Integer,
                                   ByRef values() As Single,
                                   hr As H5Reader, tr As FloatTiffReader,
                                   Optional ByVal H5Lock As Object = Nothing, Optional FTRLock As Object = Nothing) As Boolean
        If Not pyramidLevel = 0 Then
            Throw New NotImplementedException
        End If

        Dim rfi = RasterFilesInfo(rasterIdx)
        Dim cellcount As Integer = rfi.TileSize(pyramidLevel) * rfi.TileSize(pyramidLevel)

        If Not rfi.TileHasAnyData(pyramidLevel)(tileIdx) Then
            Return False
        End If

        If values Is Nothing OrElse values.Length <> cellcount Then
            ReDim values(cellcount - 1)
        End If
        ReadMaskedTileInternal(rfi, pyramidLevel, tileIdx, values, hr, tr, H5Lock, FTRLock)
        Return True
    End Function
    Public Function ReadMaskedTileLocked(rasterIdx As Integer, pyramidLevel As Integer, tileIdx As Integer, ByRef values() As Single, hr As H5Reader, tr As FloatTiffReader,
                                   H5Lock As Object, FTRLock As Object) As Boolean
        If Not pyramidLevel = 0 Then
            Throw New NotImplementedException
        End If

        Dim rfi = RasterFilesInfo(rasterIdx)
        Dim cellcount As Integer = rfi.TileSize(pyramidLevel) * rfi.TileSize(pyramidLevel)

        If Not rfi.TileHasAnyData(pyramidLevel)(tileIdx) Then
            Return False
        End If

        If values Is Nothing OrElse values.Length <> cellcount Then
            ReDim values(cellcount - 1)
        End If
        ReadMaskedTileInternalLocked(rfi, pyramidLevel, tileIdx, values, hr, tr, H5Lock, FTRLock)
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Samples one file into values. It first maps every output column to a tile column, a
    ''' render-block column inside that tile and a fraction across it, and each output row likewise,
    ''' grouping consecutive output cells that share a tile and render block. Then, in parallel over
    ''' tile rows, it reads each needed tile through the cache and interpolates only cells still at
    ''' NoData, collecting stitch segments from the render blocks.
    ''' </summary>
    Private Sub ResampleInternal(ByVal raster As RasterM, ByRef values() As Single,
                                       ByRef stitches As List(Of SegmentM),
                                       ByVal rfi As RasterFileInfo, ByRef tile As RasterM, ByVal tr As FloatTiffReader, ByVal hr As H5Reader)
        ' Compute the level of detail
        Dim rasterLevel As Integer = rfi.ComputeLevel(raster.CellSize)
        ' The level comes from the file info for the output cell size, so a zoomed-out view reads
        ' a coarser pyramid level; the render-block tile grid of that level is then used
        ' throughout.
        Dim renderBlockTileRaster As RasterM = rfi.RenderBlockTiles(rasterLevel)
        ' For each raster cell, determine which render block column it corresponds to
        Dim renderRCRange = raster.RowColRange(rfi.Extent, True)
        Dim curTileColumn As TileColumn = Nothing
        Dim tileColumns As New List(Of TileColumn)
        Dim curRenderBlockColumn As RenderBlockColumn = Nothing
        For renderCol = renderRCRange.MinCol To renderRCRange.MaxCol
            Dim centerX As Double = raster.CellCenterX(renderCol)
            ' Output columns whose centres fall outside the tile grid are skipped; the row-col
            ' range above already limits the scan to the file's extent.
            Dim renderTileCol = renderBlockTileRaster.Col(centerX)
            If renderTileCol < 0 OrElse renderTileCol >= renderBlockTileRaster.Cols Then
                Continue For
            End If
            ' Columns are visited left to right, so all columns inside one tile form one run and a
            ' new TileColumn starts whenever the tile index changes.
            If curTileColumn Is Nothing OrElse curTileColumn.Index <> renderTileCol Then
                curTileColumn = New TileColumn(renderTileCol)
                tileColumns.Add(curTileColumn)
                ' The tile at row 0 of this tile column is used only for its X geometry, which is
                ' the same for every row; ColAndFraction then gives the render-block column and
                ' the fraction across it.
                renderBlockTileRaster.SetCellTileRasterM(0, renderTileCol, rfi.TileSize(rasterLevel), tile)
                curRenderBlockColumn = Nothing
            End If
            Dim renderBlockCol As Integer
            Dim fracX As Single
            tile.ColAndFraction(centerX, renderBlockCol, fracX)
            If curRenderBlockColumn Is Nothing OrElse curRenderBlockColumn.index <> renderBlockCol Then
                curRenderBlockColumn = New RenderBlockColumn(renderBlockCol)
                curTileColumn.RenderBlockColumns.Add(curRenderBlockColumn)
            End If
            ' Each output column is stored once, under exactly one render-block column of one tile
            ' column.
            curRenderBlockColumn.RasterColumns.Add(New RasterColumn(renderCol, fracX))
        Next
        Dim curTileRow As TileRow = Nothing
        Dim tileRows As New List(Of TileRow)
        Dim curRenderBlockRow As RenderBlockRow = Nothing
        ' Rows get the same grouping as columns, scanning top to bottom.
        For renderRow = renderRCRange.MinRow To renderRCRange.MaxRow
            Dim centerY As Double = raster.CellCenterY(renderRow)
            Dim renderTileRow = renderBlockTileRaster.Row(centerY)
            If renderTileRow < 0 OrElse renderTileRow >= renderBlockTileRaster.Rows Then
                Continue For
            End If
            If curTileRow Is Nothing OrElse curTileRow.Index <> renderTileRow Then
                curTileRow = New TileRow(renderTileRow)
                tileRows.Add(curTileRow)
                ' Column 0 of this tile row supplies the Y geometry, which every tile in the row
                ' shares.
                renderBlockTileRaster.SetCellTileRasterM(renderTileRow, 0, rfi.TileSize(rasterLevel), tile)
                curRenderBlockRow = Nothing
            End If
            Dim renderBlockRrow As Integer
            Dim fracY As Single
            tile.RowAndFraction(centerY, renderBlockRrow, fracY)
            If curRenderBlockRow Is Nothing OrElse curRenderBlockRow.index <> renderBlockRrow Then
                curRenderBlockRow = New RenderBlockRow(renderBlockRrow)
                curTileRow.RenderBlockRows.Add(curRenderBlockRow)
            End If
            curRenderBlockRow.RasterRows.Add(New RasterRow(renderRow, fracY))
        Next

        ' The cache, the shared tiff reader and the HDF5 reader are used only under tilerdrLock,
        ' and the shared stitch list under stitchLock. values needs no lock because each output
        ' cell belongs to one output row and one output column, and so is written by a single
        ' iteration.
        Dim tilerdrLock As New Object
        Dim stitchLock As New Object
        ' Local copies are needed because a VB lambda cannot capture ByRef parameters.
        Dim vals = values
        Dim stitchList = stitches

        Parallel.ForEach(tileRows, Sub(tRow As TileRow)
                                       Dim tr0 = New RasterM
                                       Dim stitches0 As New List(Of SegmentM)
                                       Dim tileRowIndex = tRow.Index
                                       For Each tileCol In tileColumns
                                           Dim tileColIndex = tileCol.Index
                                           Dim tileIndex = renderBlockTileRaster.CellIndex(tileRowIndex, tileColIndex)

                                           ' Skip tiles that have no data
                                           If Not rfi.TileHasAnyData(rasterLevel)(tileIndex) Then
                                               Continue For
                                           End If

                                           renderBlockTileRaster.SetCellTileRasterM(tileIndex, rfi.TileSize(rasterLevel), tr0)

                                           ' Tile data is cached
                                           Dim key = New TileDescriptor(rfi.Filename, rasterLevel, tileIndex)
                                           Dim rtd As TileData
                                           ' Reads happen inside the lock because the tiff reader
                                           ' and HDF5 reader are shared by every thread.
                                           SyncLock tilerdrLock
                                               If _tileCache.Keys.Contains(key) Then
                                                   rtd = _tileCache(key)
                                               Else
                                                   rtd = New TileData
                                                   tr.GetTile(rasterLevel, tileIndex, rtd.tileValues)
                                                   ' Perimeter and Mask are stored per level under the
                                                   ' file's group, one dataset row per tile index.
                                                   hr.ReadRows(Of Single)(rfi.Groupname & "/" & Format(rasterLevel) & "/" & "Perimeter",
                                                        tileIndex, 1, rtd.perimeterValues)
                                                   hr.ReadRows(Of Byte)(rfi.Groupname & "/" & Format(rasterLevel) & "/" & "Mask",
                                                        tileIndex, 1, rtd.mask)
                                                   _tileCache.Add(key, rtd)
                                               End If
                                               rtd.TimeLastUsed = _tileCount
                                               _tileCount += 1
                                               ' Example: adding a 51st tile drops the five oldest,
                                               ' leaving 46 cached.
                                               If _tileCache.Count > MaxTileCount Then
                                                   ClearLRUTiles(5)
                                               End If
                                           End SyncLock
                                           ' Each thread gets its own RenderBlock set up on this
                                           ' tile, because SetRowCol and then Interpolate work on
                                           ' state held in the block.
                                           Dim rbLocal As New ThreadLocal(Of RenderBlock)(
                                               Function()
                                                   Dim rb As New RenderBlock
                                                   rb.SetTile(tr0, rtd.tileValues, rtd.perimeterValues, rtd.mask, New List(Of SegmentM))
                                                   Return rb
                                               End Function, True)
                                           Parallel.For(0, tRow.RenderBlockRows.Count,
                                                      Sub(rbrIdx As Integer)
                                                          Dim rbRow = tRow.RenderBlockRows(rbrIdx)
                                                          Dim renderBlockA As RenderBlock = rbLocal.Value
                                                          For Each rbc In tileCol.RenderBlockColumns
                                                              ' When SetRowCol returns False the block cannot be
                                                              ' used, and its output cells are left as they are
                                                              ' for a later file or the stitch TIN.
                                                              If renderBlockA.SetRowCol(rbRow.index, rbc.index) Then
                                                                  ' Interpolate points
                                                                  For Each rasRow In rbRow.RasterRows
                                                                      For Each rasCol In rbc.RasterColumns
                                                                          ' Output values are row-major, one row of
                                                                          ' raster.Cols cells after another.
                                                                          Dim n As Integer = rasCol.Index + rasRow.Index * raster.Cols
                                                                          ' Only NoData cells are filled, so a file earlier in
                                                                          ' the list keeps priority over later files for
                                                                          ' overlapping cells.
                                                                          If vals(n) = NoData Then
                                                                              vals(n) = renderBlockA.Interpolate(rasCol.Fraction, rasRow.Fraction)
                                                                          End If
                                                                      Next
                                                                  Next
                                                              End If
                                                          Next
                                                      End Sub)
                                           ' trackAllValues is True, so Values lists every
                                           ' thread's block and all their stitch segments are
                                           ' gathered before the ThreadLocal is disposed.
                                           For Each rb In rbLocal.Values
                                               stitches0.AddRange(rb.Stitches)
                                           Next
                                           rbLocal.Dispose()

                                       Next

                                       ' Keep the stitches, ready to be made into a stitch TIN
                                       SyncLock stitchLock
                                           stitchList.AddRange(stitches0)
                                       End SyncLock
                                   End Sub)

    End Sub

    Private Sub ReadMaskedTileInternalLocked(rfi As RasterFileInfo, pyramidLevel As Integer, tileIdx As Integer,
                                             ByRef values() As Single, hr As H5Reader, ftr As FloatTiffReader,
                                             H5Lock As Object, FTRLock As Object)
        If _triedStitchReading = False Then
            Throw New Exception("Must call Level0StitchTIN before this function")
        End If

        ' Read the tile, the mask, and use the level0 stitches
        Dim rawBytes As Byte()
        SyncLock FTRLock
            rawBytes = ftr.GetTileRaw(pyramidLevel, tileIdx)
        End SyncLock
        Dim lms As MemoryStream = New MemoryStream(rawBytes)
        Dim rtsize = rfi.TileSize(pyramidLevel)
        Dim cellcount As Integer = rtsize * rtsize
        If values Is Nothing OrElse values.Length <> cellcount Then
            ReDim values(cellcount - 1)
        End If
        Dim maskValues(,) As Byte = Nothing
        SyncLock H5Lock
            hr.ReadRows(Of Byte)(rfi.Groupname & "/" & Format(pyramidLevel) & "/" & "Mask", tileIdx, 1, maskValues)
        End SyncLock
        Dim maskarr(maskValues.GetLength(1) - 1) As Byte
        Utility.Parallel.SmartFor(maskarr.Length,
                 Sub(start, finish)
                     Dim isOnBottom = Math.Floor(start / 256) = 255
                     For q = start To finish - 1
                         If (maskValues(0, q) And 1) = 1 Then
                             maskarr(q) = 1
                             maskarr(q + 1) = 1
                             If Not isOnBottom Then
                                 maskarr(q + 256) = 1
                                 maskarr(q + 257) = 1
                             End If
                         End If
                     Next
                     If (maskValues(0, finish) And 1) = 1 Then
                         maskarr(finish) = 1
                         If Not isOnBottom Then
                             maskarr(finish + 256) = 1
                         End If
                     End If
                 End Sub, 256)

        Dim terrstitchTIN = Level0StitchTIN()
        If Not terrstitchTIN Is Nothing Then
            Dim fullrast As RasterM = rfi.TileRasters(0)
            Dim tileRas As New RasterM
            fullrast.SetCellTileRasterM(tileIdx, rfi.TileSize(0), tileRas)
            Dim triIndexes = _stitchTINSpatialIndex.GetDistinctElements(tileRas.ComputeExtent)
            For Each tidx In triIndexes
                Dim ext = terrstitchTIN.TriangleExtent(tidx)
                Dim rowcolrange = tileRas.RowColRange(ext, True)
                For r = rowcolrange.MinRow To rowcolrange.MaxRow
                    For c = rowcolrange.MinCol To rowcolrange.MaxCol
                        Dim index = r * tileRas.Cols + c
                        maskarr(index) = 2
                    Next
                Next
            Next
        End If

        Dim vals = values

        ' Set all values outside the mask to nodata
        Utility.Parallel.SmartFor(vals.Count,
                 Sub(start, finish)
                     For q = start To finish
                         If maskarr(q) = 0 Then
                             vals(q) = NoData
                         End If
                     Next
                 End Sub, 1024)

        Throw New NotImplementedException

    End Sub

    ''' <summary>
    ''' Reads one tile's values and mask and sets every cell outside the data area to NoData. The
    ''' mask is widened: a cell whose mask byte has bit 1 set also marks its right, lower and
    ''' lower-right neighbours, and every cell under the bounding box of a level-0 stitch triangle
    ''' touching the tile is kept as well (marked 2). Each lock is taken only when one is passed.
    ''' </summary>
    Private Sub ReadMaskedTileInternal(ByVal rfi As RasterFileInfo, ByVal pyramidLevel As Integer, ByVal tileIdx As Integer, ByRef values() As Single, ByVal hr As H5Reader, ByVal ftr As FloatTiffReader, _
                                       Optional ByVal H5Lock As Object = Nothing, Optional ByVal FTRLock As Object = Nothing)
        ' Level0StitchTIN sets this flag and builds _stitchTINSpatialIndex, which is needed below
        ' whenever a stitch TIN exists.
        If _triedStitchReading = False Then
            Throw New Exception("Must call Level0StitchTIN before this function")
        End If

        ' Read the tile, the mask, and use the level0 stitches
        If FTRLock Is Nothing Then
            ftr.GetTile(pyramidLevel, tileIdx, values)
        Else
            SyncLock FTRLock
                ftr.GetTile(pyramidLevel, tileIdx, values)
            End SyncLock
        End If
        Dim maskValues(,) As Byte = Nothing
        If H5Lock Is Nothing Then
            hr.ReadRows(Of Byte)(rfi.Groupname & "/" & Format(pyramidLevel) & "/" & "Mask", tileIdx, 1, maskValues)
        Else
            SyncLock H5Lock
                hr.ReadRows(Of Byte)(rfi.Groupname & "/" & Format(pyramidLevel) & "/" & "Mask", tileIdx, 1, maskValues)
            End SyncLock
        End If
        ' maskarr has one byte per tile cell; the offsets 1, 256 and 257 step to the right, lower
        ' and lower-right neighbour in a 256-wide tile.
        Dim maskarr(maskValues.GetLength(1) - 1) As Byte
        Utility.Parallel.SmartFor(maskarr.Length,
                 Sub(start, finish)
                     ' isOnBottom is true when the chunk starts in row 255, the last row of a
                     ' 256-wide tile; there the lower neighbours are not marked.
                     Dim isOnBottom = Math.Floor(start / 256) = 255
                     For q = start To finish - 1
                         If (maskValues(0, q) And 1) = 1 Then
                             maskarr(q) = 1
                             maskarr(q + 1) = 1
                             If Not isOnBottom Then
                                 maskarr(q + 256) = 1
                                 maskarr(q + 257) = 1
                             End If
                         End If
                     Next
                     ' The chunk's end index is handled after the loop, marking only that cell and
                     ' the one below it.
                     If (maskValues(0, finish) And 1) = 1 Then
                         maskarr(finish) = 1
                         If Not isOnBottom Then
                             maskarr(finish + 256) = 1
                         End If
                     End If
                 End Sub, 256)

        Dim terrstitchTIN = Level0StitchTIN()
        If Not terrstitchTIN Is Nothing Then
            Dim fullrast As RasterM = rfi.TileRasters(0)
            Dim tileRas As New RasterM
            fullrast.SetCellTileRasterM(tileIdx, rfi.TileSize(0), tileRas)
            ' Only triangles whose indexed extents meet this tile are visited.
            Dim triIndexes = _stitchTINSpatialIndex.GetDistinctElements(tileRas.ComputeExtent)
            For Each tidx In triIndexes
                Dim ext = terrstitchTIN.TriangleExtent(tidx)
                Dim rowcolrange = tileRas.RowColRange(ext, True)
                For r = rowcolrange.MinRow To rowcolrange.MaxRow
                    For c = rowcolrange.MinCol To rowcolrange.MaxCol
                        Dim index = r * tileRas.Cols + c
                        ' Cells under a triangle's bounding box keep their values even where the
                        ' file mask is empty.
                        maskarr(index) = 2
                    Next
                Next
            Next
        End If

        Dim vals = values

        ' Set all values outside the mask to nodata
        Utility.Parallel.SmartFor(vals.Count,
                 Sub(start, finish)
                     ' Cells never marked stay 0 and lose their values.
                     For q = start To finish
                         If maskarr(q) = 0 Then
                             vals(q) = NoData
                         End If
                     Next
                 End Sub, 1024)

    End Sub
    ''' <summary> Empty all data from the tile cache </summary>
    Public Sub ClearTileCache()
        ' Int32.MaxValue is clamped to the cache size in ClearLRUTiles, so every tile is removed.
        ClearLRUTiles(Int32.MaxValue)
    End Sub

    ''' <summary> Remove the least recently used tiles from the tile cache </summary>
    Private Sub ClearLRUTiles(count As Integer)
        If count > _tileCache.Count Then
            count = _tileCache.Count
        End If
        ' Ordering by TimeLastUsed ascending puts the oldest uses first, so Take(count) removes
        ' exactly the count least recently used tiles.
        Dim lruItems = (From kvp In _tileCache Order By kvp.Value.TimeLastUsed).Take(count).ToList
        For Each kvp In lruItems
            _tileCache.Remove(kvp.Key)
        Next
    End Sub

    ''' <summary>
    ''' Reads the min/max dataset for one file level; on failure it sets ErrorMessage and returns
    ''' Nothing instead of throwing.
    ''' </summary>
    Private Function ReadRasterMinMaxNoData(hr As H5Reader, rfi As RasterFileInfo, level As Integer) As Single(,)
        Try
            Dim minmaxvalues(0, 0) As Single
            hr.ReadDataset(HECTerrain.Terrain.GetMinMaxName(rfi.Filename, level), minmaxvalues)
            Return minmaxvalues
        Catch ex As Exception
            ErrorMessage = "Error reading terrain information. Try remaking the terrain file."
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The search extent is the bounding box of the points themselves.
    ''' </summary>
    Public Function ComputePointElevations(points As IPoints) As Single()
        Return ComputePointElevations(points.ComputeExtent, points)
    End Function
    ''' <summary>
    ''' Every point starts at NoData and keeps it when no tile or stitch triangle covers it.
    ''' </summary>
    Public Function ComputePointElevations(ext As Extent, points As IPoints) As Single()
        Dim z(points.PointMCount - 1) As Single
        Utility.Math.ArraySetAll(z, NoData)
        ComputePointElevations(ext, points, z)
        Return z
    End Function
    ''' <summary>
    ''' With useObstructions, each tile read gets the obstructions drawn on it first, as when
    ''' profiles are computed.
    ''' </summary>
    Public Function ComputePointElevations(points As IEnumerable(Of PointM), useObstructions As Boolean) As Single()
        ' Converts any sequence into PointMs only when it is not one already.
        Dim pts As PointMs = TryCast(points, PointMs)
        If pts Is Nothing Then pts = New PointMs(points)
        Dim z(pts.PointMCount - 1) As Single
        Utility.Math.ArraySetAll(z, NoData)
        ComputePointElevations(pts.ComputeExtent, pts, z, useObstructions)
        Return z
    End Function

    ''' <summary>
    ''' Fills z for points inside ext from level-0 tiles. Points go into a spatial index so each
    ''' tile looks only at points in nearby index cells, and a tile is read only when the first
    ''' point inside it is found. Afterwards the level-0 stitch TIN is given the points and, with
    ''' useObstructions, the modifications are applied. z is not reset here, so a point with no
    ''' value keeps what the caller put in.
    ''' </summary>
    Public Sub ComputePointElevations(ext As Extent, points As IPoints, z() As Single, Optional useObstructions As Boolean = False)

        ' When ext misses the terrain entirely, z is left exactly as passed in.
        If Not ext.Overlaps(Me.Extent) Then
            Exit Sub
        End If

        ' Index over ext with 4096 cells, holding point indexes rather than points.
        Dim cellIndex As New SpatialIndex(Of Integer)(ext, 4096)

        For n = 0 To points.PointMCount - 1
            cellIndex.Add(points.PointM(n), n)
        Next


        Dim tile As New RasterM
        Dim rb As New RenderBlock
        Dim tileValues() As Single = Nothing
        Dim perimeterValues(,) As Single = Nothing
        Dim maskValues(,) As Byte = Nothing

        ' Compute the interpolated value at the given point
        Dim stitchSegs As New List(Of SegmentM)

        Using hr = New H5Reader(SourceFilename)
            For Each rfi In RasterFilesInfo
                If Not ext.Overlaps(rfi.Extent) Then
                    Continue For
                End If
                Dim rtiles = rfi.RenderBlockTiles(0)
                ' Only the tiles whose extent meets ext are scanned.
                Dim tileRange As RowColRangeM = rtiles.RowColRange(ext, True)
                Using ftr As New FloatTiffReader(rfi.Filename)
                    For r = tileRange.MinRow To tileRange.MaxRow
                        For c = tileRange.MinCol To tileRange.MaxCol
                            Dim index = rtiles.CellIndex(r, c)
                            If Not rfi.TileHasAnyData(0)(index) Then
                                Continue For
                            End If
                            rtiles.SetCellTileRasterM(index, rfi.TileSize(0), tile)
                            ' Index cells overlapping this tile; they may reach beyond it, hence
                            ' the Contains test below.
                            Dim rowAndCols = cellIndex.Raster.RowColRange(tile, True)

                            Dim tileHasPoints As Boolean = False

                            For rr = rowAndCols.MinRow To rowAndCols.MaxRow
                                For cc = rowAndCols.MinCol To rowAndCols.MaxCol
                                    Dim pointIndexes = cellIndex(rr, cc)
                                    For Each pointIndex In pointIndexes
                                        Dim pointM = points.PointM(pointIndex)

                                        ' Points in an overlapping index cell can still lie
                                        ' outside this tile.
                                        If Not tile.Contains(pointM) Then
                                            Continue For
                                        End If

                                        ' The tile, perimeter and mask are read and the render
                                        ' block set up only once per tile, at its first point.
                                        If Not tileHasPoints Then

                                            ftr.GetTile(0, index, tileValues)
                                            hr.ReadRows(Of Single)(rfi.Groupname & "/" & Format(0) & "/" & "Perimeter", index, 1, perimeterValues)
                                            hr.ReadRows(Of Byte)(rfi.Groupname & "/" & Format(0) & "/" & "Mask", index, 1, maskValues)
                                            ' Obstructions are written into the tile values and
                                            ' perimeter before the render block is built, so
                                            ' interpolation blends toward obstruction heights.
                                            If useObstructions Then ObstructTileALPHA(tile, tileValues, perimeterValues)
                                            rb.SetTile(tile, tileValues, perimeterValues, maskValues, stitchSegs)
                                            tileHasPoints = True

                                        End If
                                        Dim zi = ComputePointElevationOnTile(tile, rb, pointM)
                                        ' A non-NoData value replaces any earlier one, so where
                                        ' files overlap the later file in list order supplies a
                                        ' point's elevation.
                                        If Not zi = NoData Then
                                            z(pointIndex) = zi
                                        End If
                                    Next
                                Next
                            Next

                        Next
                    Next
                End Using
            Next
        End Using

        ' The level-0 stitch TIN is read on first use here and then given the points and their
        ' current values.
        Dim stitchTIN = Level0StitchTIN()
        If Not stitchTIN Is Nothing Then
            stitchTIN.ComputePointElevationsIfNoData(points, z)
        End If
        ' Modifications run last and only with useObstructions; without it the result reflects the
        ' terrain files and stitches alone.
        If useObstructions Then _modifications?.ObstructPoints(points, z, Nothing)

    End Sub

    ' tile should be the raster tile of the render block
    ' make sure renderblock has been set 
    Private Function ComputePointElevationOnTile(tile As RasterM, rb As RenderBlock, pt As PointM) As Single
        ' Finds the render block under pt and the fractions across it, then interpolates there.
        ' Returns NoData when SetRowCol rejects the block, which callers treat as no value. The
        ' render block must already be set to this tile.
        Dim x As Integer : Dim fracx As Single
        tile.ColAndFraction(pt.X, x, fracx)
        Dim y As Integer : Dim fracy As Single
        tile.RowAndFraction(pt.Y, y, fracy)
        If rb.SetRowCol(y, x) Then
            Return rb.Interpolate(fracx, fracy)
        Else
            Return NoData
        End If
    End Function

    ''' <summary>
    ''' Profiles a single straight segment by turning it into a two-point polyline.
    ''' </summary>
    Public Function ComputeProfile(seg As SegmentM, Optional filterTol As Single = Single.NaN) As Profile
        Dim segpoints = New PointMs
        segpoints.Add(seg)
        Return ComputeProfile(segpoints, filterTol)
    End Function

    Public Function ComputeProfile(polylinePoints As PointMs, Optional filterTol As Single = Single.NaN) As Profile
        Return ComputeProfile(New Polyline(polylinePoints), filterTol)
    End Function

    ''' <summary>
    ''' Wraps ComputeProfiles for one polyline, without progress reporting.
    ''' </summary>
    Public Function ComputeProfile(polyline As Polyline, Optional filterTol As Single = Single.NaN, Optional useModifications As Boolean = True) As Profile
        Return ComputeProfiles({polyline}.ToList, filterTol, Nothing, useModifications)(0)
    End Function

    Public Function CutMeshProfiles(mesh As MeshFV2D) As List(Of Point2D)()
        Dim segs = mesh.ComputeFaceSpatialIndex
        Dim baseRas As RasterM = segs.Raster
        Dim profiles(mesh.FaceCount - 1) As List(Of Point2D)
        Using hr = New H5Reader(SourceFilename)
            For Each rfi In RasterFilesInfo
                Dim minlevelRas As RasterM = rfi.RenderBlockTiles(0)
                If minlevelRas.Overlaps(baseRas) Then
                    Dim rasterizer As New RasterizeSegment(minlevelRas)
                    Dim tilerange = minlevelRas.RowColRange(baseRas, True)
                    Using ftr = New FloatTiffReader(rfi.Filename)
                        For tr = tilerange.MinRow To tilerange.MaxRow
                            For tc = tilerange.MinCol To tilerange.MaxCol
                                Dim tileIndex = minlevelRas.CellIndex(tr, tc)
                                If Not rfi.TileHasAnyData(0)(tileIndex) Then
                                    Continue For
                                End If
                                ' Get the tile raster
                                Dim tileRas As RasterM = minlevelRas.GetCellRasterM(tileIndex, rfi.TileSize(0))
                                ' Get the faces that this tile may touch
                                ' For each face segment, test if it overlaps this tile
                                Dim faceIndexes = segs.GetElements(tileRas, True)
                                For Each faceIndex In faceIndexes
                                    Dim overlapCount = 0
                                    For Each faceSegment In mesh.FaceSegments(faceIndex)
                                        If faceSegment.MBROverlaps(tileRas) Then
                                            overlapCount += 1
                                        End If
                                    Next
                                Next
                            Next
                        Next
                    End Using
                End If

            Next
        End Using

        Throw New NotImplementedException

    End Function
    ''' <summary>
    ''' Profiles each polyline over all files: per file, the level-0 tiles each segment crosses are
    ''' sampled at the segment's ends and where it crosses render-block edges; then the level-0
    ''' stitch TIN adds its points, each profile is sorted by station, modifications are applied and
    ''' an optional filter thins the points. Progress runs 0–60% over the files, 60–80% for the
    ''' stitch TIN, then 100.
    ''' </summary>
    Public Function ComputeProfiles(polylines As List(Of Polyline),
                                    Optional filterTol As Single = Single.NaN, Optional reportProgress As Action(Of Integer) = Nothing,
                                    Optional useModifications As Boolean = True) As Profile()
        If reportProgress Is Nothing Then
            reportProgress = Sub(p)
                             End Sub
        End If
        Dim rp2 As Action(Of Integer) = Sub(p As Integer)
                                            reportProgress(CInt(0.6 * p))       '60%
                                        End Sub


        ' One empty profile per polyline, in the same order, so callers always get polylines.Count
        ' entries even when files are missing.
        Dim profileData(polylines.Count - 1) As Profile
        For i = 0 To polylines.Count - 1
            profileData(i) = New Profile(DataUnits, DataUnits)
        Next

        ' With any file missing, the empty profiles are returned at once.
        If Not AllSourceFilesExist() Then
            Return profileData
        End If

        Using hr = New H5Reader(SourceFilename)
            Dim cnt As Integer = RasterFileCount
            Dim cnt2 = 1
            ' cnt2 starts at 1, so file k of cnt reports its progress scaled by k/cnt and then by
            ' 0.6. Example: three files, 50% through the second gives CInt(2/3 × 50) = 33,
            ' reported as CInt(0.6 × 33) = 20.
            Dim rasterProgress As Action(Of Integer) = Sub(p) rp2(CInt(CSng(cnt2) / CSng(cnt) * p))
            For Each rfi In RasterFilesInfo
                ComputeProfilesOnRaster(hr, rfi, polylines, profileData, filterTol, rasterProgress)
                cnt2 += 1
            Next
        End Using

        ' From here progress maps 0–100 onto 60–80.
        rp2 = Sub(p As Integer)
                  reportProgress(60 + CInt(0.2 * p))
              End Sub
        rp2(0)

        'The stitches
        Dim stitchTIN = Level0StitchTIN()
        ' The stitch TIN is read on first use; without one the profiles keep only the file
        ' samples.
        If Not stitchTIN Is Nothing Then
            stitchTIN.ComputeProfilesParallel(polylines, profileData, 0)
        End If
        rp2(100)
        Utility.Math.ProgressMod(profileData.Count)

        ' Tiles are processed in parallel and merged per thread, so points arrive out of station
        ' order and must be sorted before modifications and filtering.
        For i = 0 To profileData.Count - 1
            profileData(i).SortByStation()
        Next
        If useModifications Then _modifications?.ObstructProfiles(polylines, profileData)

        ' The final filter runs only for a positive tolerance; NaN or zero keeps every point.
        If Not Single.IsNaN(filterTol) AndAlso filterTol > 0 Then
            Dim keeplist As New List(Of Integer)
            For i = 0 To profileData.Count - 1
                profileData(i) = profileData(i).Filter(filterTol, keeplist)
            Next
        End If
        reportProgress(100)

        Return profileData
    End Function

    ''' <summary>
    ''' Adds one file's profile points to profileData. Each polyline segment, clipped to the file's
    ''' tile grid, is rasterised against the level-0 tile grid to list the tiles it crosses together
    ''' with the segment's starting station. The masks and perimeters of those tiles are read in
    ''' chunks of 1000 rows; then tiles are processed in parallel with per-thread buffers,
    ''' obstructed and profiled, and the per-thread results are merged at the end.
    ''' </summary>
    Private Sub ComputeProfilesOnRaster(hr As H5Reader, rfi As RasterFileInfo, polylines As List(Of Polyline),
                                        profileData() As Profile, filterTol As Single, Optional reportProgress As Action(Of Integer) = Nothing)
        If reportProgress Is Nothing Then
            reportProgress = Sub(p)
                             End Sub
        End If
        Dim minlevelRas As RasterM = rfi.RenderBlockTiles(0)

        Dim tileAndPerims As New Dictionary(Of Integer, List(Of PolylineSegmentStartStation))
        Dim rasterizer As New RasterizeSegment(minlevelRas)

        For polylineIndex = 0 To polylines.Count - 1
            Dim StartingStation As Double = 0
            Dim pline = polylines(polylineIndex)
            For SegmentIndex = 0 To pline.SegmentCount - 1
                Dim segment = pline.Segment(SegmentIndex)
                ' The clipped copy only decides which tiles are visited; stations are later
                ' measured on the unclipped segment fetched again from the polyline.
                If segment.ClipToExtent(minlevelRas) Then
                    ' Compute raster cells it overlaps with
                    rasterizer.ComputeCells(segment,
                                             Sub(cellIndex)
                                                 ' Indexes outside the tile grid and tiles without
                                                 ' data are ignored.
                                                 If cellIndex < 0 OrElse cellIndex > minlevelRas.CellMaxIndex() Then
                                                     Exit Sub
                                                 End If
                                                 If Not rfi.TileHasAnyData(0)(cellIndex) Then
                                                     Exit Sub
                                                 End If
                                                 If Not tileAndPerims.ContainsKey(cellIndex) Then
                                                     tileAndPerims(cellIndex) = New List(Of PolylineSegmentStartStation)
                                                 End If
                                                 tileAndPerims(cellIndex).Add(
                                                     New PolylineSegmentStartStation(polylineIndex, SegmentIndex, StartingStation))
                                             End Sub)
                End If
                ' Stations accumulate full segment lengths, including segments that miss this
                ' file. Example: segments of length 10 and 15 start at stations 0 and 10.
                StartingStation += pline.Segment(SegmentIndex).Length
            Next
        Next

        ' Now use the tile index to compute the profiles
        If tileAndPerims.Count = 0 Then
            Exit Sub
        End If

        Dim tilePerimDataIndex As New Dictionary(Of Integer, Integer)
        Dim tilePerimeters()(,) As Byte = Nothing
        Dim tilePerimData()(,) As Single = Nothing
        Dim tileAndPerimTile = tileAndPerims.Select(Function(kvp) kvp.Key).ToList
        tileAndPerimTile.Sort()
        ' Example: 2345 tiles give three chunks of 1000, 1000 and 345 rows; the tile keys are
        ' sorted first so each chunk reads rows in ascending order.
        Dim tileSmallCount As Integer = CInt(Math.Ceiling(tileAndPerimTile.Count / 1000.0F))
        tilePerimeters = New Byte(tileSmallCount - 1)(,) {}
        tilePerimData = New Single(tileSmallCount - 1)(,) {}

        ' Read only a few small chunks of tiles at a time to save memory for the giant tile readers
        For chunk As Integer = 0 To tileSmallCount - 1
            Dim k = 1000 * chunk
            Dim l = Math.Min(tileAndPerimTile.Count - k, 1000)
            Dim smallTileList = tileAndPerimTile.GetRange(k, l)
            Dim maskdata(,) As Byte = Nothing
            Dim perimeterdata(,) As Single = Nothing
            ' Each chunk reads the mask and perimeter rows of its listed tiles in one call per
            ' dataset.
            hr.ReadRows(Of Byte)(rfi.Groupname & "/0/Mask", smallTileList, maskdata)
            hr.ReadRows(Of Single)(rfi.Groupname & "/0/Perimeter", smallTileList, perimeterdata)
            tilePerimeters(chunk) = maskdata
            tilePerimData(chunk) = perimeterdata
        Next

        ' Maps a tile index to its position in the sorted list, which also locates its chunk and
        ' row.
        For u = 0 To tileAndPerimTile.Count - 1
            tilePerimDataIndex(tileAndPerimTile(u)) = u
        Next

        Using ftr As New FloatTiffReader(rfi.Filename)
            Dim tileReadLock = New Object
            ' trackAllValues is True on each ThreadLocal so tlocal.Values can be merged after the
            ' loop; the buffers hold one 256 × 256 tile (65536 values), its mask, and 513
            ' perimeter values (2 × 256 + 1).
            Dim tlocal = New ThreadLocal(Of Dictionary(Of Integer, Profile))(Function() New Dictionary(Of Integer, Profile), True)
            Dim tmaskLocal = New ThreadLocal(Of Byte(,))(Function() New Byte(0, 65535) {}, True)
            Dim trloc = New ThreadLocal(Of Single(,))(Function() New Single(0, 512) {}, True)
            Dim tileDataLocal = New ThreadLocal(Of Single())(Function() New Single(65535) {}, True)

            Parallel.ForEach(tileAndPerims,
                Sub(t2p As KeyValuePair(Of Integer, List(Of PolylineSegmentStartStation)))
                    Dim tileIdx = t2p.Key
                    If Not rfi.TileHasAnyData(0)(tileIdx) Then
                        Exit Sub
                    End If
                    Dim myProfiles = tlocal.Value
                    Dim segstartstations = t2p.Value
                    Dim tileRas As New RasterM
                    minlevelRas.SetCellTileRasterM(tileIdx, rfi.TileSize(0), tileRas)

                    Dim tileRasterizer As New RasterizeSegment(tileRas)

                    Dim renderblockdata(,) As Single = trloc.Value
                    Dim tiledata() As Single = tileDataLocal.Value
                    Dim tileMask(,) As Byte = tmaskLocal.Value
                    ' Only the tiff read is locked; masks and perimeters were read before the
                    ' loop, so threads never touch the HDF5 reader.
                    SyncLock tileReadLock
                        ftr.GetTile(0, tileIdx, tiledata)
                    End SyncLock

                    ' Example: sorted position 1234 lies in chunk 1 at row 234 of that chunk.
                    Dim perimDataIdx As Integer = tilePerimDataIndex(tileIdx)
                    Dim maskChunk = tilePerimeters(CInt(Math.Floor(perimDataIdx / 1000)))
                    Dim perimChunk = tilePerimData(CInt(Math.Floor(perimDataIdx / 1000)))
                    perimDataIdx = perimDataIdx Mod 1000
                    ' Copy this tile's mask and perimeter out of the chunk
                    Buffer.BlockCopy(maskChunk, perimDataIdx * tileMask.Length,
                                     tileMask, 0, tileMask.Length)
                    ' BlockCopy counts bytes: the mask offset is row × 65536 bytes and the
                    ' perimeter offset row × 513 × 4 bytes, as a Single takes 4 bytes.
                    Buffer.BlockCopy(perimChunk, perimDataIdx * renderblockdata.Length * 4,
                                     renderblockdata, 0, renderblockdata.Length * 4)


                    ' Obstructions always apply here, whatever useModifications says; that flag
                    ' governs only the modification group.
                    ObstructTileALPHA(tileRas, tiledata, renderblockdata)

                    Dim renderblock0 As New RenderBlock
                    renderblock0.SetTile(tileRas, tiledata, renderblockdata, tileMask, Nothing)

                    For u = 0 To segstartstations.Count - 1
                        Dim segstartstation = segstartstations(u)
                        Dim polylineIdx = segstartstation.PolylineIndex
                        Dim segmentIdx = segstartstation.SegmentIndex
                        Dim myProfile As Profile = Nothing
                        ' Profiles are kept per polyline in a per-thread dictionary, so threads
                        ' never add to the same Profile.
                        If Not myProfiles.TryGetValue(polylineIdx, myProfile) Then
                            myProfile = New Profile

                            myProfiles(polylineIdx) = myProfile
                        End If
                        Dim segment = polylines(polylineIdx).Segment(segmentIdx)
                        Dim startingStation As Double = segstartstation.SegmentStartingStation

                        Dim myProfileData = ComputeProfilesOnTile(tileRas, tileRasterizer, renderblock0, segment, startingStation)

                        ' Check if filtering the values
                        If Single.IsNaN(filterTol) Or filterTol <= 0 Then
                            myProfile.AddRange(myProfileData)
                        Else
                            ' The same tolerance also thins each tile's points here, before the
                            ' final filter over the merged profile.
                            Dim myProfileKeepList = myProfileData.FilterKeepList(filterTol)
                            For Each segIdx In myProfileKeepList
                                myProfile.Add(myProfileData(segIdx))
                            Next
                        End If
                    Next
                End Sub)

            ' Merged points are unordered; ComputeProfiles sorts them afterwards.
            For Each myProfiles In tlocal.Values
                For Each kvp In myProfiles
                    profileData(kvp.Key).AddRange(kvp.Value)
                Next
            Next
        End Using

    End Sub

    Private Sub ComputeProfilesOnTile(tile As RasterM, tileRS As RasterizeSegment, rb As RenderBlock, segment As SegmentM, startingStation As Double, tileProfile As Profile)
        ' Set the renderblock of the TILE as well as the terrain renderblock,
        ' then compute the profile elevations of any terrain block overlapping it
        Dim pointSegmentCopy As SegmentM
        tileProfile.Clear()
        Dim segLength As Double = segment.Length
        ' Now compute the intersection with the render block sides
        If tile.Contains(segment.A) Then
            Dim val = ComputePointElevationOnTile(tile, rb, segment.A)
            If Not val = NoData Then
                tileProfile.Add(startingStation, val)
            End If
        End If
        If tile.Contains(segment.B) Then
            Dim val = ComputePointElevationOnTile(tile, rb, segment.B)
            If Not val = NoData Then
                tileProfile.Add(startingStation + segLength, val)
            End If
        End If

        Dim lambdaProfileAdd As Action(Of Integer, Integer) =
            Sub(rbRow As Integer, rbCol As Integer)
                ' Endpoints are in render block coordinates 
                Dim pointARB As PointM
                Dim pointBRB As PointM
                Dim pointCRB As PointM
                Dim pointDRB As PointM
                Dim pointERB As PointM
                Dim intersectX As Double
                Dim intersectY As Double
                Dim percentSegmentDistance As Double
                Dim percentCellDistance As Double
                If rb.SetRowCol(rbRow, rbCol) Then
                    ' pointA, pointB, pointC, pointD, centerpoint
                    pointARB = rb.PointA(rbRow, rbCol)
                    pointBRB = rb.PointB(rbRow, rbCol)
                    pointCRB = rb.PointC(rbRow, rbCol)
                    pointDRB = rb.PointD(rbRow, rbCol)
                    pointERB = rb.PointE(rbRow, rbCol)
                    For i = 0 To 7
                        Select Case i
                            Case 0
                                ' From Center To A
                                pointSegmentCopy.Assign(pointERB, pointARB)
                            Case 1
                                ' From Center To B
                                pointSegmentCopy.B = pointBRB
                            Case 2
                                ' From Center To C
                                pointSegmentCopy.B = pointCRB
                            Case 3
                                ' From Center To D
                                pointSegmentCopy.B = pointDRB
                            Case 4
                                ' From A To B
                                pointSegmentCopy.Assign(pointARB, pointBRB)
                            Case 5
                                ' From B To C
                                pointSegmentCopy.Assign(pointBRB, pointCRB)
                            Case 6
                                ' From C To D
                                pointSegmentCopy.Assign(pointCRB, pointDRB)
                            Case 7
                                ' From D To A
                                pointSegmentCopy.Assign(pointDRB, pointARB)
                        End Select
                        ' If we have intersection, add them
                        If segment.Intersects(pointSegmentCopy, intersectX, intersectY, percentSegmentDistance, percentCellDistance, 0.000001) Then
                            Dim pctElev As Single = CSng(pointSegmentCopy.ZAtFraction(percentCellDistance))
                            tileProfile.Add(CSng(startingStation + segLength * percentSegmentDistance), pctElev)
                        End If
                    Next
                End If
            End Sub
        tileRS.ComputeCells(segment, lambdaProfileAdd)
        tileProfile.SortByStation()
    End Sub

    ''' <summary>
    ''' Profiles one segment across one tile. The segment's end points that lie in the tile are
    ''' sampled directly; then for each render block the segment crosses, its intersections with the
    ''' four spokes from the centre E to the corners A–D and the four sides A–B, B–C, C–D, D–A are
    ''' added, each taking its elevation by interpolation along the crossed edge.
    ''' </summary>
    Private Function ComputeProfilesOnTile(tile As RasterM, tileRS As RasterizeSegment, rb As RenderBlock, segment As SegmentM, startingStation As Double) As Profile
        ' Set the renderblock of the TILE as well as the terrain renderblock,
        ' then compute the profile elevations of any terrain block overlapping it
        Dim pointSegmentCopy As SegmentM
        Dim myProfile As New Profile
        Dim segLength As Double = segment.Length
        ' Now compute the intersection with the render block sides
        If tile.Contains(segment.A) Then
            Dim val = ComputePointElevationOnTile(tile, rb, segment.A)
            If Not val = NoData Then
                myProfile.Add(startingStation, val)
            End If
        End If
        If tile.Contains(segment.B) Then
            Dim val = ComputePointElevationOnTile(tile, rb, segment.B)
            If Not val = NoData Then
                myProfile.Add(startingStation + segLength, val)
            End If
        End If

        Dim lambdaProfileAdd As Action(Of Integer, Integer) =
            Sub(rbRow As Integer, rbCol As Integer)
                ' Endpoints are in render block coordinates 
                Dim pointARB As PointM
                Dim pointBRB As PointM
                Dim pointCRB As PointM
                Dim pointDRB As PointM
                Dim pointERB As PointM
                Dim intersectX As Double
                Dim intersectY As Double
                Dim percentSegmentDistance As Double
                Dim percentCellDistance As Double
                If rb.SetRowCol(rbRow, rbCol) Then
                    ' pointA, pointB, pointC, pointD, centerpoint
                    pointARB = rb.PointA(rbRow, rbCol)
                    pointBRB = rb.PointB(rbRow, rbCol)
                    pointCRB = rb.PointC(rbRow, rbCol)
                    pointDRB = rb.PointD(rbRow, rbCol)

                    pointERB = rb.PointE(rbRow, rbCol)
                    For i = 0 To 7
                        ' The segment copy is reused: cases 1–3 change only B, keeping A at the
                        ' centre E set in case 0.
                        Select Case i
                            Case 0
                                ' From Center To A
                                pointSegmentCopy.Assign(pointERB, pointARB)
                            Case 1
                                ' From Center To B
                                pointSegmentCopy.B = pointBRB
                            Case 2
                                ' From Center To C
                                pointSegmentCopy.B = pointCRB
                            Case 3
                                ' From Center To D
                                pointSegmentCopy.B = pointDRB
                            Case 4
                                ' From A To B
                                pointSegmentCopy.Assign(pointARB, pointBRB)
                            Case 5
                                ' From B To C
                                pointSegmentCopy.Assign(pointBRB, pointCRB)
                            Case 6
                                ' From C To D
                                pointSegmentCopy.Assign(pointCRB, pointDRB)
                            Case 7
                                ' From D To A
                                pointSegmentCopy.Assign(pointDRB, pointARB)
                        End Select
                        ' If we have intersection, add them
                        If segment.Intersects(pointSegmentCopy, intersectX, intersectY, percentSegmentDistance, percentCellDistance, 0.000001) Then
                            ' percentCellDistance is the fraction along the crossed edge and
                            ' percentSegmentDistance the fraction along the profile segment.
                            ' Example: starting station 100, segment length 20 and fraction 0.25
                            ' give station 105.
                            Dim pctElev As Single = CSng(pointSegmentCopy.ZAtFraction(percentCellDistance))
                            myProfile.Add(CSng(startingStation + segLength * percentSegmentDistance), pctElev)
                        End If
                    Next
                End If
            End Sub
        tileRS.ComputeCells(segment, lambdaProfileAdd)
        ' End points are added first and crossings in rasterisation order, so the points are
        ' sorted before returning.
        myProfile.SortByStation()
        Return myProfile
    End Function


    ''' <summary>
    ''' Builds an elevation–volume table for the polygon. Its bounding box is resampled on a grid
    ''' that ComputeRasterM sizes for maxCellcount cells, elevations of cells inside the polygon go
    ''' into an area histogram, cumulative areas are scaled to the polygon's true area, and volumes
    ''' are integrated upward from the lowest elevation. Each output point is (volume /
    ''' volumeFactor, elevation), starting at (0, min), and the result is thinned with
    ''' VolumeElevationFilterTol.
    ''' </summary>
    Public Function ComputeElevationVolumeTable(polygon As Polygon, Optional VolumeElevationFilterTol As Double = 0.01, Optional volumeFactor As Double = 1.0, Optional maxCellcount As Integer = 1000000, Optional verticalHistogramCount As Integer = 65536) As Point2DCollection
        ' An invalid polygon gives Nothing rather than an empty table.
        If Not Polygon.IsValidPolygon(polygon) Then
            Return Nothing
        End If

        Dim exclusionMask(maxCellcount - 1) As Boolean
        Dim values(maxCellcount - 1) As Single
        Dim area As Double = Math.Abs(polygon.Area)


        Dim ras As RasterM = RasterM.ComputeRasterM(maxCellcount, polygon.MaxX, polygon.MinX, polygon.MaxY, polygon.MinY)

        ' Now compute the min and max of the vertical elevation cells
        Resample(ras, values)
        ' Cells marked True here are the ones inside the polygon and the only ones counted below.
        polygon.Rasterize(ras, exclusionMask)
        Dim max = Single.MinValue
        Dim min = Single.MaxValue
        For n = 0 To ras.Cols * ras.Rows - 1
            If exclusionMask(n) Then
                Dim z = values(n)
                If Not z = NoData Then
                    If z > max Then max = z
                    If z < min Then min = z
                End If
            End If
        Next
        Dim pointCollection = New Point2DCollection
        ' With no valid cells min stays Single.MaxValue, and with a single elevation min equals
        ' max; either way one point (0, min) is returned.
        If min < max Then
            Dim hist As New Histogram(min, max, verticalHistogramCount)
            Dim psquare = ras.CellSize * ras.CellSize

            ' For each cell, add this elevation with the area proportion of this elevation
            Dim lastZ As Single = Single.MinValue
            Dim lastCount As Integer = 0
            For n = 0 To ras.Cols * ras.Rows - 1
                Dim z = values(n)
                If Not exclusionMask(n) OrElse
                    z = NoData Then
                    Continue For
                End If
                ' Runs of equal consecutive elevations are added as one area. lastZ starts at
                ' Single.MinValue with a count of 0, so the first AddArea adds zero area. Example:
                ' cell size 2 and a run of three cells at 10.5 add 12 square units at 10.5.
                If z = lastZ Then
                    lastCount += 1
                Else
                    hist.AddArea(lastZ, psquare * lastCount)
                    lastZ = z
                    lastCount = 1
                End If
            Next
            hist.AddArea(lastZ, psquare * lastCount)

            ' Now hist has all the cells added at this value
            ' Now create a volumetric change function
            Dim p2dcVol As New Point2DCollection
            hist.ComputeCumulativeValues(p2dcVol)

            ' Scales cumulative areas so the last equals the polygon's area rather than the sum of
            ' whole cells. Example: cells summing to 1040 against a polygon area of 1000 scale
            ' every area by about 0.96.
            Dim yRatio As Single = CSng(area / p2dcVol.Last.X)
            p2dcVol.RatioX(yRatio)

            pointCollection.Clear()
            pointCollection.Add(0.0F, min)

            Dim lastVolumeSum As Single = 0.0F
            ' Trapezoid rule: each elevation step adds its height times the mean of the areas at
            ' its ends. Example: areas 0 and 100 across a rise of 1 add 50.
            For a = 1 To p2dcVol.Count - 1
                Dim avgArea As Single = CSng(0.5 * (p2dcVol(a - 1).X + p2dcVol(a).X))
                Dim deltaElev As Single = (p2dcVol(a).Y - p2dcVol(a - 1).Y)
                lastVolumeSum += deltaElev * avgArea
                pointCollection.Add(lastVolumeSum / volumeFactor, CDbl(p2dcVol(a).Y))
            Next
            pointCollection = pointCollection.Filter_UPSCALEDOUBLE(CSng(VolumeElevationFilterTol), Nothing)
        Else
            pointCollection = New Point2DCollection
            pointCollection.Add(0.0F, min)
        End If
        ' Caller is responsible for disposing of the points
        Return pointCollection
    End Function

    ''' <summary>
    ''' Reads and caches the level-0 stitch segments. A failure records the message, redraws the
    ''' node and returns Nothing; the cache stays empty, so the next call tries again.
    ''' </summary>
    Friend Function Level0Stitches() As List(Of SegmentM)
        If _level0Stitches Is Nothing Then
            Try
                _level0Stitches = ReadLevel0Stitches(SourceFilename)
            Catch ex As Exception
                ErrorMessage = ex.Message
                DrawNode(Nothing)
            End Try
        End If
        Return _level0Stitches
    End Function

    ''' <summary>
    ''' Each dataset row holds seven doubles: x, y, z of the start, x, y, z of the end, and one M
    ''' value given to both points. Rows are read in blocks of 25000 and the remainder last.
    ''' Example: 60000 rows read 0–24999 and 25000–49999, then 10000 rows from 50000. A file without
    ''' the dataset yields an empty list.
    ''' </summary>
    Public Shared Function ReadLevel0Stitches(terrainFilename As String) As List(Of SegmentM)
        Dim stitches As New List(Of SegmentM)
        Using hr As New H5Reader(terrainFilename)
            If Not hr.ExistsAsDataset(HECTerrain.Terrain.GetStitchesName()) Then
                Return stitches
            End If
            Dim data(0, 0) As Double
            Dim datasetName = HECTerrain.Terrain.GetStitchesName()
            Dim dims = hr.GetDatasetDimensions(datasetName)
            Dim chunkCount = CInt(Math.Floor(dims(0) / 25000))
            For chunk = 0 To chunkCount - 1
                Dim startRow = chunk * 25000
                hr.ReadRows(Of Double)(datasetName, startRow, 25000, data)
                For n = 0 To data.GetLength(0) - 1
                    Dim x0 = data(n, 0)
                    Dim y0 = data(n, 1)
                    Dim z0 = data(n, 2)
                    Dim x1 = data(n, 3)
                    Dim y1 = data(n, 4)
                    Dim z1 = data(n, 5)
                    Dim m = data(n, 6)
                    Dim seg As New SegmentM(New PointM(x0, y0, z0, m), New PointM(x1, y1, z1, m))
                    stitches.Add(seg)
                Next
            Next
            Dim readRowCount = chunkCount * 25000
            Dim remainder = CInt(dims(0) - readRowCount)
            If remainder <> 0 Then
                hr.ReadRows(Of Double)(datasetName, chunkCount * 25000, remainder, data)
                For n = 0 To data.GetLength(0) - 1
                    Dim x0 = data(n, 0)
                    Dim y0 = data(n, 1)
                    Dim z0 = data(n, 2)
                    Dim x1 = data(n, 3)
                    Dim y1 = data(n, 4)
                    Dim z1 = data(n, 5)
                    Dim m = data(n, 6)
                    Dim seg As New SegmentM(New PointM(x0, y0, z0, m), New PointM(x1, y1, z1, m))
                    stitches.Add(seg)
                Next
            End If
        End Using
        Return stitches
    End Function

    ''' <summary>
    ''' Reads the level-0 stitch TIN at most once and indexes its triangle extents for tile and view
    ''' queries.
    ''' </summary>
    Public Function Level0StitchTIN() As Tin
        If _level0StitchTIN Is Nothing AndAlso Not _triedStitchReading Then
            Try
                ' Set before reading, so an exception or a missing TIN ends all later attempts.
                _triedStitchReading = True
                _level0StitchTIN = ReadLevel0StitchTIN(SourceFilename)
                If _level0StitchTIN Is Nothing Then
                    ' With no TIN the method returns before building the spatial index, which
                    ' stays Nothing.
                    Return Nothing
                End If
                Dim tinExtent As Extent
                If _level0StitchTIN.TriangleCount > 0 Then
                    tinExtent = _level0StitchTIN.ComputeExtent
                Else
                    ' An empty TIN has no extent of its own, so a fixed small extent lets the
                    ' index still be built.
                    tinExtent = New Extent(1.0, 0.0, 1.0, 0.0)
                End If
                _stitchTINSpatialIndex = New DistinctSpatialIndex(tinExtent, _level0StitchTIN.TriangleCount, 4096)
                For t = 0 To _level0StitchTIN.TriangleCount - 1
                    _stitchTINSpatialIndex.Add(_level0StitchTIN.TriangleExtent(t), t)
                Next
            Catch ex As Exception
                ErrorMessage = ex.Message
            End Try
        End If
        Return _level0StitchTIN
    End Function

    ''' <summary>
    ''' Reads TIN points (X, Y, Z, M per row) and triangles (three point indexes per row) from two
    ''' datasets; returns Nothing when the points dataset does not exist.
    ''' </summary>
    Public Shared Function ReadLevel0StitchTIN(terrainFilename As String) As Tin
        Dim pt As PointM
        Using hr As New H5Reader(terrainFilename)
            If hr.ExistsAsDataset(HECTerrain.Terrain.GetStitchTinName() & " Points") Then
                Dim pts As New PointMs
                Dim triangles() As TriangleStruct
                Using pointReader As New HDFBufferedReader(Of Double)(hr, HECTerrain.Terrain.GetStitchTinName() & " Points")
                    For n = 0 To pointReader.Rows - 1
                        pointReader.ReadRow(pt.X, pt.Y, pt.Z, pt.M)
                        pts.Add(pt)
                    Next
                End Using
                Using triangleReader As New HDFBufferedReader(Of Integer)(hr, HECTerrain.Terrain.GetStitchTinName() & " Triangles")
                    ReDim triangles(triangleReader.Rows - 1)
                    For n = 0 To triangleReader.Rows - 1
                        triangleReader.ReadRow(triangles(n).p0, triangles(n).p1, triangles(n).p2)
                    Next
                End Using
                Return New Tin(pts, triangles)
            End If
            Return Nothing
        End Using
    End Function

    ''' <summary>
    ''' Draws the terrain for plot onto g with its own raster copy and bitmap, leaving the layer's
    ''' current plotted raster and values untouched.
    ''' </summary>
    Public Sub PlotLayerStateless(plot As Plot, g As Graphics)
        If plot.Raster.Overlaps(Me.Extent) Then
            Dim ras As New RasterM
            Dim bmp As New Bitmap(plot.Raster.Cols, plot.Raster.Rows)
            ras.Assign(plot.Raster)
            ras.EnsureBitmapSize(bmp)
            Dim plottedValues() As Single = Nothing
            ComputeBitmap(ras, plot.BufferBitmap, plot.BufferColors, plot.BufferValues(NoData), bmp, plottedValues)
            g.DrawImageUnscaled(bmp, 0, 0)
        End If
    End Sub

    Protected Overrides Sub PlotTheOptions(plot As Plot, g As Graphics)
        MyBase.PlotTheOptions(plot, g)
        If SelectedPlotOptions(sPlotCellOutlines) Or SelectedPlotOptions(sPlotTileOutlines) Or SelectedPlotOptions(sPlotCellValues) Then
            PlotCellAndTileValuesOrOutlines(plot, g)
        End If
        If SelectedPlotOptions(sPlotRasterFileOutlines) Then
            PlotRasterOutlines(plot, g)
        End If
        If SelectedPlotOptions(sPlotRasterFilenames) Then
            PlotRasterFilenames(plot, g)
        End If
        If SelectedPlotOptions(sPlotStitchTIN) Then
            PlotStitchTin(plot, g)
        End If
        If SelectedPlotOptions(sPlotLevel0StitchTIN) Then
            PlotLevel0StitchTin(plot, g)
        End If
    End Sub

    ''' <summary>
    ''' Uses the _rasterFilesInfo field directly, so it relies on the file info having been read
    ''' already, as drawing the terrain does.
    ''' </summary>
    Private Sub PlotRasterFilenames(plot As Plot, g As Graphics)
        Dim mask = plot.BufferMask
        Dim fnt = SharedData.RegularFont
        Dim br As Brush = Brushes.Black
        Dim ras = plot.Raster
        For Each rfi In _rasterFilesInfo
            Dim center = rfi.Extent.CenterPointM
            If plot.Raster.Contains(center) Then
                Dim px = ras.CreatePixelPoint(center)
                Dim fileLabel = Path.GetFileNameWithoutExtension(rfi.Filename)
                Utility.Drawing.DrawStringCheckOverlap(plot.Raster, mask, g, fnt, br, Utility.Drawing.StringPosition.Centered, px.X, px.Y, fileLabel)
            End If
        Next
    End Sub

    Private Sub PlotRasterOutlines(plot As Plot, g As Graphics)
        Using outlinePen As New Pen(Brushes.Black, 2)
            For Each rfi In _rasterFilesInfo
                rfi.Extent.PlotGraphic(plot.Raster, g, outlinePen)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Shows the stitch TIN edges and segments from the last Resample, not the level-0 ones stored
    ''' in the file.
    ''' </summary>
    Private Sub PlotStitchTin(plot As Plot, g As Graphics)
        Dim ras = plot.Raster
        If _stitchTIN IsNot Nothing Then
            Using tinPen As New Pen(Brushes.LightPink, 3)
                For n = 0 To _stitchTIN.EdgeCount - 1
                    Dim edge = _stitchTIN.Edge(n)
                    edge.PlotGraphic(ras, g, tinPen)
                Next
            End Using
        End If
        If _stitches IsNot Nothing Then
            Using segPen As New Pen(Brushes.Black, 1)
                For Each seg In _stitches
                    seg.PlotGraphic(ras, g, segPen)
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Only triangles indexed within the plot extent are drawn, each by its three edges.
    ''' </summary>
    Private Sub PlotLevel0StitchTin(plot As Plot, g As Graphics)
        If Level0StitchTIN() IsNot Nothing AndAlso _stitchTINSpatialIndex IsNot Nothing Then
            Dim triIndexes = _stitchTINSpatialIndex.GetDistinctElements(plot.Raster.ComputeExtent)
            Dim edgePen As New Pen(Brushes.LightCyan, 2)
            For Each tidx In triIndexes
                _level0StitchTIN.Edge(tidx, 0).PlotGraphic(plot.Raster, g, edgePen)
                _level0StitchTIN.Edge(tidx, 1).PlotGraphic(plot.Raster, g, edgePen)
                _level0StitchTIN.Edge(tidx, 2).PlotGraphic(plot.Raster, g, edgePen)
            Next
            edgePen.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Debug overlay drawn only when zoomed in: for files in view whose tiles exceed eight plot
    ''' pixels, tiles are labelled with their indexes and optionally outlined; when the file's cells
    ''' also exceed eight pixels, cell grid lines and cell indexes are drawn, with cell values added
    ''' only when cell outlines are also selected. Example: at 0.5 map units per pixel, cells of
    ''' size 5 qualify because 5 &gt; 4.
    ''' </summary>
    Private Sub PlotCellAndTileValuesOrOutlines(plot As Plot, g As Graphics)
        Dim colors = plot.BufferColors
        Dim ras = plot.Raster
        Dim plotCellSize = ras.CellSize
        Dim tileRas As New RasterM
        Dim tileColor = Color.Black.ToArgb
        Dim cellColor = Color.Gray.ToArgb
        Dim mask = plot.BufferMask
        Dim fnt = SharedData.RegularFont
        Dim br As Brush = Brushes.Black
        Dim tileValues() As Single = Nothing
        For Each rfi In RasterFilesInfo
            If plot.Raster.Overlaps(rfi.Extent) Then
                Dim tiles As RasterM = rfi.TileRasters(0)
                Dim ftr As FloatTiffReader = Nothing
                ' The tiff reader is opened only when cell values will be drawn, and disposed
                ' after this file.
                If SelectedPlotOptions(sPlotCellValues) AndAlso rfi.CellSize(0) > plotCellSize * 8 Then
                    ftr = New FloatTiffReader(rfi.Filename)
                End If
                If tiles.CellSize > plotCellSize * 8 Then
                    ' Label each tile with its index
                    Dim tileRange = tiles.RowColRange(plot.Raster, True)
                    For row = tileRange.MinRow To tileRange.MaxRow
                        For col = tileRange.MinCol To tileRange.MaxCol
                            Dim y = tiles.CellCenterY(row)
                            Dim x = tiles.CellCenterX(col)
                            ' A tile label is drawn only when the tile's centre X lies inside the
                            ' view.
                            If x > ras.MinX AndAlso x < ras.MaxX Then
                                Dim px = ras.CreatePixelPoint(x, y)
                                Utility.Drawing.DrawStringCheckOverlap(plot.Raster, mask, g, fnt, br, Utility.Drawing.StringPosition.Above, px.X, px.Y, tiles.CellIndex(row, col).ToString)
                            End If
                        Next
                    Next
                    If SelectedPlotOptions(sPlotCellOutlines) AndAlso rfi.CellSize(0) > plotCellSize * 8 Then
                        Dim cellTileRange = tiles.RowColRange(plot.Raster, True)
                        For tr = cellTileRange.MinRow To cellTileRange.MaxRow
                            For tc = cellTileRange.MinCol To cellTileRange.MaxCol
                                tiles.SetCellTileRasterM(tr, tc, rfi.TileSize(0), tileRas)
                                tileRas.PlotCellGridlines(ras, colors, cellColor)
                                ' Label each cell with its index
                                For r = 0 To tileRas.Rows - 1
                                    Dim cy = tileRas.CellCenterY(r)
                                    If cy > ras.MinY AndAlso cy < ras.MaxY Then
                                        For c = 0 To tileRas.Cols - 1
                                            Dim cx = tileRas.CellCenterX(c)
                                            If cx > ras.MinX AndAlso cx < ras.MaxX Then
                                                Dim px = ras.CreatePixelPoint(cx, cy)
                                                ' The cell label is the row-major index within the
                                                ' tile, not a global cell number.
                                                Dim cellLabel = (r * tileRas.Cols + c).ToString
                                                Utility.Drawing.DrawStringCheckOverlap(plot.Raster, mask, g, fnt, br, Utility.Drawing.StringPosition.Centered, px.X, px.Y, cellLabel)
                                            End If
                                        Next
                                    End If
                                Next
                                ' Values are read per tile at level 0, matching the tile grid used
                                ' for the labels.
                                If SelectedPlotOptions(sPlotCellValues) Then
                                    ftr.GetTile(0, tiles.CellIndex(tr, tc), tileValues)
                                    For r = 0 To tileRas.Rows - 1
                                        Dim cy = tileRas.CellCenterY(r)
                                        If cy > ras.MinY AndAlso cy < ras.MaxY Then
                                            For c = 0 To tileRas.Cols - 1
                                                Dim cx = tileRas.CellCenterX(c)
                                                If cx > ras.MinX AndAlso cx < ras.MaxX Then
                                                    Dim idx = tileRas.CellIndex(r, c)
                                                    ' NoData cells get no label.
                                                    If tileValues(idx) <> NoData Then
                                                        Dim px = ras.CreatePixelPoint(cx, cy)
                                                        Dim valueLabel = tileValues(idx).ToString
                                                        Utility.Drawing.DrawStringCheckOverlap(plot.Raster, mask, g, fnt, br, Utility.Drawing.StringPosition.Centered, px.X, px.Y, valueLabel)
                                                    End If
                                                End If
                                            Next
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    End If
                    If ftr IsNot Nothing Then
                        ftr.Dispose()
                    End If
                    If SelectedPlotOptions(sPlotTileOutlines) Then
                        tiles.PlotCellGridlines(ras, colors, tileColor)
                    End If
                End If
            End If
        Next
        ' Grid lines were drawn into plot.BufferColors, so they are written out to g at the end.
        plot.WriteColorsToGraphics(g)
    End Sub

    ''' <summary>
    ''' Resamples only when the requested raster differs from the last plotted one, reusing the
    ''' stored raster and values, and flags the bitmap to be rebuilt.
    ''' </summary>
    Public Sub EnsureCurrentPlot(raster As RasterM)
        Dim plottedRaster = CurrentPlottedRaster
        Dim plottedValues = CurrentPlottedValues
        If Not raster.EqualRasterM(plottedRaster) Then
            If plottedRaster Is Nothing Then
                plottedRaster = New RasterM
            End If
            plottedRaster.Assign(raster)
            Resample(plottedRaster, plottedValues)
            CurrentPlottedRaster = plottedRaster
            CurrentPlottedValues = plottedValues
            ResetBitmap = True
        End If
    End Sub

    ''' <summary>
    ''' Colours each value with the surface fill in parallel; NoData cells keep ARGB 0, which is
    ''' fully transparent.
    ''' </summary>
    Public Function ComputeBitmapSimple(data As Single(), width As Integer, height As Integer) As Bitmap
        Dim bmp As New Bitmap(width, height)
        Dim fill = DirectCast(Me.SurfaceFill, SurfaceFill)
        Dim argbs(data.Count - 1) As Integer
        Parallel.For(0, data.Count, Sub(n As Integer)
                                        If data(n) <> NoData Then
                                            argbs(n) = fill.ColorARGB(data(n))
                                        End If
                                    End Sub)
        Utility.Drawing.CopyARGBsToBitmap(argbs, bmp)
        Return bmp
    End Function

    Public Sub mnuExplodeToGeotiffs(sender As Object, e As EventArgs)
        Dim dlg As New FolderSelectDialog
        dlg.InitialDirectory = Path.GetDirectoryName(SourceFilename)
        If dlg.ShowDialog Then
            Dim folder = dlg.SelectedFolder
            If folder <> "" Then
                For Each rfi In RasterFilesInfo
                    Dim corners = GDALAssist.GDALRaster.GetFullNativeExtents(rfi.Filename)
                    For level As Integer = 0 To rfi.Levels - 1
                        Dim outFile = Path.Combine(folder, Path.GetFileNameWithoutExtension(rfi.Filename) & "_Level" & level.ToString & sGeoTiffExtension)
                        If File.Exists(outFile) Then
                            File.Delete(outFile)
                        End If
                        Using ftr As New FloatTiffReader(rfi.Filename)
                            Dim md As New TiffMetadata(Of Single)(ftr.GetNoData(0), RoundTo.None)
                            Using ftw As New FloatTiffWriter(outFile, ftr.GetImageWidth(level), ftr.GetImageHeight(level), False, md, "", True)
                                For t = 0 To ftr.GetNumTiles(level) - 1
                                    ftw.WriteRawTile(t, ftr.GetTileRaw(level, t))
                                Next
                            End Using
                        End Using
                        GDALAssist.GDALRaster.TransferProjectionInformation(rfi.Filename, outFile)
                        GDALAssist.Metadata.SetLocationInfo(outFile, corners.Left, corners.Top, rfi.CellSize(level))
                    Next
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same for masks: each level's mask dataset is written as byte GeoTIFF tiles with 255 as
    ''' NoData, one dataset row per tile, and its origin moved half a cell right and down from the
    ''' data's top-left corner.
    ''' </summary>
    Public Sub mnuExplodeMasksToGeotiffs(sender As Object, e As EventArgs)
        Dim dlg As New FolderSelectDialog
        dlg.InitialDirectory = Path.GetDirectoryName(SourceFilename)
        If dlg.ShowDialog Then
            Dim folder = dlg.SelectedFolder
            If folder <> "" Then
                Using hr As New H5Reader(SourceFilename)
                    For Each rfi In RasterFilesInfo
                        Dim corners = GDALAssist.GDALRaster.GetFullNativeExtents(rfi.Filename)
                        For level As Integer = 0 To rfi.Levels - 1
                            Dim outFile = Path.Combine(folder, Path.GetFileNameWithoutExtension(rfi.Filename) & "_MaskLevel" & level.ToString & sGeoTiffExtension)
                            If File.Exists(outFile) Then
                                File.Delete(outFile)
                            End If
                            Dim maskName = HECTerrain.Terrain.GetMaskName(rfi.Filename, level)
                            Dim maskData(,) As Byte = Nothing
                            hr.ReadDataset(Of Byte)(maskName, maskData)
                            Dim md As New TiffMetadata(Of Byte)(CByte(255), RoundTo.None)
                            Using ftr As New FloatTiffReader(rfi.Filename)
                                Dim tileBytes(maskData.GetLength(1) - 1) As Byte
                                Using btw As New ByteTiffWriter(outFile, ftr.GetImageWidth(level), ftr.GetImageHeight(level), md, True)
                                    For t = 0 To ftr.GetNumTiles(level) - 1
                                        ' Row t of the mask dataset holds tile t, so its bytes
                                        ' start at t × bytes per tile.
                                        Buffer.BlockCopy(maskData, t * tileBytes.Length, tileBytes, 0, tileBytes.Length)
                                        btw.WriteTile(t, tileBytes)
                                    Next
                                End Using
                            End Using
                            GDALAssist.Metadata.SetProjectionInfo(outFile, GDALAssist.Metadata.GetProjectionInfo(rfi.Filename))
                            GDALAssist.Metadata.SetLocationInfo(outFile, corners.Left + rfi.CellSize(level) * 0.5, corners.Top - rfi.CellSize(level) * 0.5, rfi.CellSize(level))
                        Next
                    Next
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Debug export of the stored level-0 stitch segments, each as a two-point polyline.
    ''' </summary>
    Public Sub mnuExportStitchSegments(sender As Object, e As EventArgs)
        Dim filename = Layer.GetExportFilename("Enter Polyline Shapefilename", "Shapefile (*.shp)|*.shp")
        If Not String.IsNullOrEmpty(filename) Then
            Dim lyr As New PolylineFeatureLayer("Terrain Stitch Segments")
            Dim stitches = Level0Stitches()
            Dim pts As New PointMs
            For Each seg In stitches
                pts.Clear()
                pts.Add(seg.A)
                pts.Add(seg.B)
                lyr.AddFeature(New Polyline(pts))
            Next
            lyr.SourceFilename = filename
            lyr.Save()
        End If
    End Sub

    ''' <summary>
    ''' Debug export of the level-0 stitch TIN as one multipatch feature.
    ''' </summary>
    Public Sub mnuExportStitchTIN(sender As Object, e As EventArgs)
        Dim filename = Layer.GetExportFilename("Enter Multipatch Shapefilename", "Shapefile (*.shp)|*.shp")
        If filename <> "" Then
            Dim lyr As New TinFeatureLayer("Terrain Stitches")
            lyr.AddFeature(Level0StitchTIN())
            lyr.SourceFilename = filename
            lyr.Save()
        End If
    End Sub

    ''' <summary>
    ''' Exports the segments from the last Resample rather than the stored level-0 ones.
    ''' </summary>
    Public Sub mnuExportCurrentStitchSegments(sender As Object, e As EventArgs)
        Dim filename = Layer.GetExportFilename("Enter Polyline Shapefilename", "Shapefile (*.shp)|*.shp")
        If filename <> "" Then
            Dim lyr As New PolylineFeatureLayer("Terrain Stitch Segments")
            Dim pts As New PointMs
            For Each seg In _stitches
                pts.Clear()
                pts.Add(seg.A)
                pts.Add(seg.B)
                lyr.AddFeature(New Polyline(pts))
            Next
            lyr.SourceFilename = filename
            lyr.Save()
        End If
    End Sub

    Public Sub mnuExportCurrentStitchTIN(sender As Object, e As EventArgs)
        Dim filename = Layer.GetExportFilename("Enter Multipatch Shapefilename", "Shapefile (*.shp)|*.shp")
        If filename <> "" Then
            Dim lyr As New TinFeatureLayer("Current Terrain Stitches")
            lyr.AddFeature(_stitchTIN)
            lyr.SourceFilename = filename
            lyr.Save()
        End If
    End Sub

    ''' <summary>
    ''' Resamples the whole terrain into one tiled GeoTIFF chosen in a dialog, 256 × 256 cells per
    ''' tile, then adds a histogram and reference data through AddSRSGeorefAddo. Each tile is
    ''' resampled on its own, so only one tile's values are held at a time.
    ''' </summary>
    Public Sub mnuResampleToSingleFile(sender As Object, e As EventArgs)
        Dim dlg As New CreateTiff
        dlg.GetParameters(Me.Extent)
        If dlg.DialogResult = DialogResult.OK Then
            Dim filename = dlg.Filename
            Dim exportCellSize = dlg.Cellsize
            Dim rows = dlg.Rows
            Dim cols = dlg.Cols
            Dim tileSize = 256
            Dim minX = Me.Extent.MinX
            Dim maxY = Me.Extent.MaxY
            Dim md As New TiffMetadata(Of Single)(NoData, RoundTo.None)
            md.DataType = DataType
            md.DataUnits = DataUnits
            ' SI units keep three decimals and other units two.
            If SharedData.Units = SharedData.EnumUnits.SIUnits Then
                md.Rounding = RoundTo.Thousandths
            Else
                md.Rounding = RoundTo.Hundredths
            End If
            md.TileHeight = tileSize
            md.TileWidth = tileSize
            SharedData.RasMapper.StatusMessageAdd("Exporting Terrain")
            Using ftw As New FloatTiffWriter(filename, cols, rows, True, md, "", True)
                Dim tilesWide = ftw.GetNumTilesWide
                Dim tilesTall = ftw.GetNumTilesTall
                ' The tile grid covers whole tiles, so it can reach past the requested columns and
                ' rows. Example: 4 tiles wide at cell size 2 spans 4 × 2 × 256 = 2048 map units
                ' from minX.
                Dim maxX = minX + tilesWide * exportCellSize * tileSize
                Dim minY = maxY - tilesTall * exportCellSize * tileSize
                Dim tileGrid As New RasterM(tilesTall, tilesWide, maxX, minX, maxY, minY)
                Dim tileRas As New RasterM
                Dim tileValues() As Single = Nothing
                For r = 0 To tilesTall - 1
                    For c = 0 To tilesWide - 1
                        Dim idx = tileGrid.CellIndex(r, c)
                        tileGrid.SetCellTileRasterM(idx, tileSize, tileRas)
                        Resample(tileRas, tileValues)
                        ftw.WriteTile(idx, tileValues)
                        SharedData.RasMapper.StatusMessageAdd("Exporting Terrain (tile " & Format(idx + 1) & "/" & Format(tilesWide * tilesTall) & ")", True)
                    Next
                Next
            End Using
            SharedData.RasMapper.StatusMessageAdd("Exporting Terrain (creating histogram)")
            AddHistogram(filename, Nothing, Nothing, Nothing)
            SharedData.RasMapper.StatusMessageAdd("Exporting Terrain (adding overlays)")
            AddSRSGeorefAddo(filename, cols, rows, minX, maxY, exportCellSize, False, Nothing, Nothing, Nothing)
            SharedData.RasMapper.StatusMessageAdd("Terrain Export (complete)")
        End If
    End Sub

    ''' <summary>
    ''' Non-interactive export: rows and columns come from the extent and cellSize rounded up, e.g.
    ''' a height of 1000.5 at cell size 1 gives 1001 rows. md defaults to the same settings as the
    ''' menu export, and progress is the share of tiles written.
    ''' </summary>
    Public Sub ExportResampleToSingleFile(newFilename As String, cellSize As Double, Optional md As TiffMetadata(Of Single) = Nothing, Optional prog As ProgressReporter = Nothing)
        If prog Is Nothing Then
            prog = ProgressReporter.None()
        End If
        Dim ext = Me.Extent
        Dim rows = CInt(Math.Ceiling(ext.Height / cellSize))
        Dim cols = CInt(Math.Ceiling(ext.Width / cellSize))
        Dim tileSize = 256
        Dim minX = Me.Extent.MinX
        Dim maxY = Me.Extent.MaxY
        If md Is Nothing Then
            md = New TiffMetadata(Of Single)(NoData, RoundTo.None)
            md.DataType = DataType
            md.DataUnits = DataUnits
            If SharedData.Units = SharedData.EnumUnits.SIUnits Then
                md.Rounding = RoundTo.Thousandths
            Else
                md.Rounding = RoundTo.Hundredths
            End If
            md.TileHeight = tileSize
            md.TileWidth = tileSize
        End If
        prog.ReportMessage("Exporting Terrain", MessageType.Status)
        Using ftw As New FloatTiffWriter(newFilename, cols, rows, True, md, "", True)
            Dim tilesWide = ftw.GetNumTilesWide
            Dim tilesTall = ftw.GetNumTilesTall
            Dim tileCount = tilesWide * tilesTall
            Dim maxX = minX + tilesWide * cellSize * tileSize
            Dim minY = maxY - tilesTall * cellSize * tileSize
            Dim tileGrid As New RasterM(tilesTall, tilesWide, maxX, minX, maxY, minY)
            Dim tileRas As New RasterM
            Dim tileValues() As Single = Nothing
            For r = 0 To tilesTall - 1
                For c = 0 To tilesWide - 1
                    Dim idx = tileGrid.CellIndex(r, c)
                    tileGrid.SetCellTileRasterM(idx, tileSize, tileRas)
                    Resample(tileRas, tileValues)
                    ftw.WriteTile(idx, tileValues)
                    prog.ReportProgress(CInt(100 * (idx + 1) / tileCount))
                Next
            Next
        End Using
        prog.ReportMessage("Exporting Terrain (creating histogram)", MessageType.Status)
        AddHistogram(newFilename, Nothing, Nothing, Nothing)
        prog.ReportMessage("Exporting Terrain (adding overlays)", MessageType.Status)
        AddSRSGeorefAddo(newFilename, cols, rows, minX, maxY, cellSize, False, Nothing, Nothing, Nothing)
        prog.ReportMessage("Terrain Export (complete)", MessageType.Status)
    End Sub

    Public Sub GenerateContours(sender As Object, e As EventArgs)
        Dim top, bottom As Double
        Dim processTime As Integer = 0
        If Double.TryParse(InputBox("Enter Top value"), top) AndAlso Double.TryParse(InputBox("Enter Bottom value"), bottom) Then
            Dim lyr As New PolygonFeatureLayer("Contour Band")
            lyr.Symbology = DefaultSettings.Symbologies.ContourBands
            ContourBand(lyr, top, bottom, processTime)
            SharedData.RasMapper.StatusMessageAdd("Contour band generation time: " & Utility.Form.MillisecondsToString(processTime), False)
            SharedData.RasMapper.MapLayersGroup.Nodes.Add(lyr)
            lyr.Checked = True
        End If
    End Sub

    Public Sub ContourBand(layer As PolygonFeatureLayer, rangeHi As Double, rangelo As Double, ByRef ProcessTimeMS As Integer)
        Dim startTicks = Environment.TickCount
        Try
            ProcessTimeMS = Environment.TickCount - startTicks
        Catch ex As Exception
        End Try
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' Renames the terrain HDF5 file and the GeoTIFFs it lists; tiffFilenameMap maps old to new
    ''' tiff names in the terrain's folder. Checks come before any file changes: each old file must
    ''' exist, no new name may exist, and each old name's base must be a subgroup of Terrain. Then
    ''' each matched group's File attribute is set and the group renamed, and last the files are
    ''' moved.
    ''' </summary>
    Public Sub Rename(newTerrainName As String, tiffFilenameMap As Dictionary(Of String, String), updateLayerName As Boolean)
        Dim folder = Path.GetDirectoryName(SourceFilename)
        For Each kvp In tiffFilenameMap
            If Not File.Exists(Path.Combine(folder, kvp.Key)) Then
                Throw New FileNotFoundException(kvp.Key & " wasn't found in " & folder)
            End If
            If File.Exists(Path.Combine(folder, kvp.Value)) Then
                Throw New ArgumentException(kvp.Value & " already exists in " & folder)
            End If
        Next
        If updateLayerName Then
            Name = Path.GetFileNameWithoutExtension(newTerrainName)
        End If
        Using hr As New H5Reader(SourceFilename)
            If Not hr.ExistsAsGroup("Terrain") Then
                Throw New Exception("Malformed terrain file.")
            End If
            Dim groupNames = hr.GetGroupNames("Terrain")
            If groupNames.Count = 0 Then
                Throw New Exception("Malformed terrain file.")
            End If
            For Each kvp In tiffFilenameMap
                If Not groupNames.Contains(Path.GetFileNameWithoutExtension(kvp.Key)) Then
                    Throw New ArgumentException("Requested filenames don't match terrain file references.")
                End If
            Next
        End Using
        Using hw As New H5Writer(SourceFilename, True, False)
            Dim groupNames = hw.GetGroupNames("Terrain")
            For Each groupName In groupNames
                Dim newTiffName = ""
                ' Groups are matched to map keys as group name plus the GeoTIFF extension, so a
                ' key must be written that way to be renamed.
                If tiffFilenameMap.TryGetValue(groupName & sGeoTiffExtension, newTiffName) Then
                    Dim oldGroup = "Terrain/" & groupName
                    Dim newBaseName = Path.GetFileNameWithoutExtension(newTiffName)
                    Dim newGroup = "Terrain/" & newBaseName
                    hw.WriteAttribute(Of String)(oldGroup, "File", newTiffName)
                    hw.RenameGroup(oldGroup, newGroup)
                End If
            Next
        End Using
        ' Example: "NewTerrain" becomes "NewTerrain.hdf"; a name already ending in ".hdf" is kept.
        If Not newTerrainName.EndsWith(".hdf") Then
            newTerrainName &= ".hdf"
        End If
        File.Move(SourceFilename, Path.Combine(folder, newTerrainName))
        For Each kvp In tiffFilenameMap
            File.Move(Path.Combine(folder, kvp.Key), Path.Combine(folder, kvp.Value))
        Next
    End Sub


    Public ReadOnly Property VRTFilename As String
        Get
            ' The VRT sits beside the terrain file with the same base name.
            Return Path.ChangeExtension(SourceFilename, ".vrt")
        End Get
    End Property
    Public ReadOnly Property TileDatabaseFilename() As String
        Get
            ' Path.ChangeExtension adds the dot, so terrain.hdf becomes terrain.tiles.db.
            Return Path.ChangeExtension(SourceFilename, "tiles.db")
        End Get
    End Property

    ''' <summary>
    ''' Reads the file info if needed; False when the terrain file or any listed GeoTIFF is missing.
    ''' </summary>
    Public Function AllSourceFilesExist() As Boolean
        If Not File.Exists(SourceFilename) Then Return False
        For Each rfi In RasterFilesInfo
            If Not File.Exists(rfi.Filename) Then Return False
        Next
        Return True
    End Function
    Public Overrides Sub ResetDefaultSymbology()
        Me.Symbology = RasMapperLib.Symbology.GetUserDefinedSymbology(Me.GetType).GetModified(GetDefaultSurfaceFill())
    End Sub

    Public Sub ResetSurfaceFillToDefault()
        Me.SurfaceFill = GetDefaultSurfaceFill()
    End Sub
    ''' <summary>
    ''' Built from the histogram when one exists; otherwise colour stops are spread evenly between
    ''' the VRT's min and max. Example: five colours with min 100 and max 200 give stops 100, 125,
    ''' 150, 175 and 200.
    ''' </summary>
    Public Function GetDefaultSurfaceFill() As SurfaceFill
        Dim csc = ColorScales.Terrain
        Dim hist = SurfaceHistogram()
        Dim min, max As Double
        If hist Is Nothing Then
            Dim mean As Double = 0.0, stdDev As Double = 0.0
            GetStatistics(min, max, mean, stdDev)
            Dim en(csc.Colors.Count - 1) As Double
            For n = 0 To en.Length - 1
                en(n) = min + n / (en.Length - 1) * (max - min)
            Next
            Return New SurfaceFill(csc, en, True, False)
        Else
            Return New SurfaceFill(csc, hist, True, False)
        End If
    End Function

    Private _histogram As Histogram

    ''' <summary>
    ''' File info is read only when neither the histogram nor the info exists, so after one read,
    ''' even a failed one, this returns the cached value, possibly Nothing.
    ''' </summary>
    Public Function SurfaceHistogram() As Histogram
        If _histogram Is Nothing AndAlso _rasterFilesInfo Is Nothing Then
            ReadRasterFilesInfo()
        End If
        Return _histogram
    End Function

    ''' <summary>
    ''' Draws the name and, when this node and all parents are checked, a note of contours and
    ''' hillshade plus the colour legend icon. The note is right-aligned to the legend's left edge
    ''' when the surface is drawn, else to its right edge. Example: contours and hillshade with the
    ''' surface off give " [&lt;interval&gt;&lt;units&gt; contour, hillshade]".
    ''' </summary>
    Protected Overrides Sub DrawNodeInternal(g As Graphics)
        ' Override to add contour/hillshade indicators
        If IsVisible Then
            DrawNodeText(g, Name)

            If NodeAndAllParentsChecked() Then

                Dim r = GetNodeSymbologyRectangle()
                Dim x As Integer
                If PlotSurface Then
                    x = r.Left
                Else
                    x = r.Right
                End If

                ' Contour indicator, only if plotting contours  
                Dim ContourPart = ""
                If ContourProperties.PlotContours Then
                    ContourPart = ContourProperties.Interval & SharedData.ShortLengthUnits & " contour"
                End If

                ' Hillshade indicator, only if plotting hillshade and Plot surface is off
                If HillshadeProperties.PlotHillshade AndAlso Not PlotSurface Then
                    ContourPart = Utility.Form.AppendStringWithComma(ContourPart, "hillshade")
                End If

                If ContourPart <> "" Then
                    ContourPart = " [" & Trim(ContourPart) & "]"
                    Dim textSize As SizeF = g.MeasureString(ContourPart, SharedData.RegularFont)
                    g.DrawString(ContourPart, SharedData.RegularFont, Brushes.Black, x - textSize.Width, Bounds.Top + 1)
                End If

                ' Plot my icon
                Dim bmp = Icon
                If PlotSurface And bmp IsNot Nothing Then
                    g.DrawImage(bmp, r)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The icon is the surface fill's legend drawn at the size of the node's symbology rectangle.
    ''' </summary>
    Protected Overrides Function CreateIcon() As Bitmap
        ' Create an icon with the color scale legend drawn on it
        Dim r = GetNodeSymbologyRectangle()
        Dim bmp As New Bitmap(r.Width, r.Height)
        Using g = Graphics.FromImage(bmp)
            DirectCast(SurfaceFill, SurfaceFill).PlotLegend(g, 0, 0, r.Width, r.Height)
        End Using
        Return bmp
    End Function


    ''' <summary>
    ''' Returns the rounding description from the first directory's metadata of a GeoTIFF; "(na)"
    ''' for other extensions, for BigTIFF files, or when reading the metadata throws.
    ''' </summary>
    Public Shared Function TiffFileRoundingPrecision(filename As String) As String
        Dim rp = "(na)"
        If Path.GetExtension(filename).ToLower = sGeoTiffExtension Then
            If TiffBase.IsBigTiff(filename) Then Return rp
            Using ftr As New FloatTiffReader(filename)
                Try
                    Return TiffBase.GetDescription(ftr.GetTiffMetadata(0).Rounding)
                Catch ex As Exception

                End Try
            End Using
        End If
        Return rp
    End Function

    Private Sub RecursiveDispose(tsi As ToolStripItem)
        Dim mnu = TryCast(ContextMenuStrip.Items(0), ToolStripMenuItem)
        If mnu IsNot Nothing Then
            If mnu.DropDownItems.Count > 0 Then
                While mnu.DropDownItems.Count > 0
                    RecursiveDispose(mnu.DropDownItems(0))
                End While
            End If
            mnu.Dispose()
            Exit Sub
        End If
        tsi.Dispose()
        Throw New NotImplementedException
    End Sub

    ''' <summary>
    ''' Holds one tile with its right column and bottom row of perimeter values as a (tileSize + 1)²
    ''' grid, NoData outside the widened mask, plus the five values of one render block: corners a–d
    ''' and their mean e. Construct with an HDF5 reader, call SetRaster with a file's reader and
    ''' info, then SetTile before SetRenderBlock. Buffers are sized for 256-cell tiles.
    ''' </summary>
    Public Class RenderTileData
        Private _hr As H5Reader
        Private _tr As FloatTiffReader
        Private _rfi As RasterFileInfo
        Private _tileRaster As New RasterM
        Private _tileValues As Single()
        Private _mask As Byte(,)
        Private _perimeterValues As Single(,)
        Public TileWithPerimeterRaster As RasterM
        Public TileWithPerimeterValues As Single()
        Private _tileWithPerimeterMask As Boolean()
        Public IsTileCompletelyMasked As Boolean = False
        Private _a As Single
        Private _b As Single
        Private _c As Single
        Private _d As Single
        Private _e As Single

        ''' <summary>
        ''' The perimeter buffer holds 2 × 256 + 1 values and the combined grid 257 × 257.
        ''' </summary>
        Public Sub New(hr As H5Reader)
            _hr = hr
            Dim tileSize = 256
            ReDim _tileValues(tileSize * tileSize - 1)
            ReDim _mask(0, tileSize * tileSize - 1)
            ReDim _perimeterValues(0, tileSize * 2)
            Dim perimCellCount = (tileSize + 1) * (tileSize + 1)
            ReDim TileWithPerimeterValues(perimCellCount - 1)
            ReDim _tileWithPerimeterMask(perimCellCount - 1)
        End Sub

        Public Sub SetRaster(tr As FloatTiffReader, rfi As RasterFileInfo)
            _tr = tr
            _rfi = rfi
        End Sub

        Public Function SetTile(pyramidLevel As Integer, tileIdx As Integer) As Boolean
            If Not _rfi.TileHasAnyData(pyramidLevel)(tileIdx) Then
                Return False
            End If
            _rfi.TileRasters(pyramidLevel).SetCellTileRasterM(tileIdx, _rfi.TileSize(pyramidLevel), _tileRaster)
            ' The extended raster's column count is the row stride of the combined grid used
            ' below.
            TileWithPerimeterRaster = _tileRaster.ExtendRaster(0, 1, 0, 1)
            _tr.GetTile(pyramidLevel, tileIdx, _tileValues)
            Dim groupPath = _rfi.Groupname & "/" & Format(pyramidLevel)
            _hr.ReadRows(Of Byte)(groupPath & "/Mask", tileIdx, 1, _mask)
            _hr.ReadRows(Of Single)(groupPath & "/Perimeter", tileIdx, 1, _perimeterValues)
            ' Merges the tile and its perimeter into the combined grid, whose extra column and row
            ' come from the perimeter.
            HECTerrain.Raster.CombineTileWithPerim(_tileValues, _perimeterValues, 256, 256, TileWithPerimeterValues)
            Utility.Math.ArraySetAll(_tileWithPerimeterMask, False)
            ' maskIdx walks the tile grid and perimIdx the grid one column wider, so perimIdx
            ' gains one extra step per row. Example: tile cell (1, 0) is maskIdx 256 and perimIdx
            ' 257.
            Dim maskIdx = 0
            Dim perimIdx = 0
            For r = 0 To _tileRaster.Rows - 1
                For c = 0 To _tileRaster.Cols - 1
                    If (_mask(0, maskIdx) And 1) <> 0 Then
                        _tileWithPerimeterMask(perimIdx) = True
                        _tileWithPerimeterMask(perimIdx + 1) = True
                        _tileWithPerimeterMask(perimIdx + TileWithPerimeterRaster.Cols) = True
                        _tileWithPerimeterMask(perimIdx + TileWithPerimeterRaster.Cols + 1) = True
                    End If
                    maskIdx += 1
                    perimIdx += 1
                Next
                perimIdx += 1
            Next
            ' Stays True only when no combined-grid cell survived the mask, so callers can skip
            ' the tile.
            IsTileCompletelyMasked = True
            For n = 0 To TileWithPerimeterValues.Count - 1
                If Not _tileWithPerimeterMask(n) Then
                    TileWithPerimeterValues(n) = NoData
                Else
                    IsTileCompletelyMasked = False
                End If
            Next
            Return True
        End Function

        ''' <summary>
        ''' Returns False for a masked-out cell; otherwise loads corners a (this cell), b (right), c
        ''' (below right) and d (below) from the combined grid and sets e to their mean, e.g. 10,
        ''' 12, 14 and 12 give 12.
        ''' </summary>
        Public Function SetRenderBlock(rbRow As Integer, rbCol As Integer) As Boolean
            If (_mask(0, _tileRaster.CellIndex(rbRow, rbCol)) And 1) = 0 Then
                Return False
            End If
            Dim idx = TileWithPerimeterRaster.CellIndex(rbRow, rbCol)
            _a = TileWithPerimeterValues(idx)
            _b = TileWithPerimeterValues(idx + 1)
            _c = TileWithPerimeterValues(idx + TileWithPerimeterRaster.Cols + 1)
            _d = TileWithPerimeterValues(idx + TileWithPerimeterRaster.Cols)
            _e = (_a + _b + _c + _d) * 0.25F
            Return True
        End Function
    End Class

End Class
