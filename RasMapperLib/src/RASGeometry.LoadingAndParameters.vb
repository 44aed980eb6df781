' Builds the geometry layer for an HEC-RAS HDF geometry or result file and keeps it in step with
' that file and with the project XML. The constructor runs CompleteLoadingLayer, which first reads
' the Geometry group attributes and land-cover n values, then creates every child layer. Each
' child is registered in the flat Layers (or Groups) list used by XML save/load and Refresh, and
' also in the Nodes tree that sets the display hierarchy. Read and Write methods move settings
' between fields and HDF attributes, using relative paths on disk and absolute paths in memory.
' Refresh and EnsureDataMatchesCurrentFileData re-read the file and drop cached extent, pixels and
' feature tables, and PlotLayer paints the mapped model region.
Imports RasMapperLib.Mapping
Imports RasMapperLib.Utility
Imports System.Runtime.InteropServices
Imports System.Linq
Imports System.Xml
Imports System.Drawing


Partial Public Class RASGeometry
    Inherits Layer

    ''' <summary>
    ''' Results must be stored before CompleteLoadingLayer runs, because the error handlers in
    ''' ReadParameters and ReadAutoUpdateParameters copy their message into Results when this
    ''' geometry comes from a result file.
    ''' </summary>
    Public Sub New(ByVal res As RASResults)
        MyBase.New("Geometry", res.SourceFilename)
        _Results = res
        Call CompleteLoadingLayer()
    End Sub

    ''' <summary>
    ''' Writes child layers first, then groups, each as a sibling element under xmlEl. A child whose
    ''' XMLSave returns Nothing is left out, and the null-conditional call also skips empty slots in
    ''' Groups.
    ''' </summary>
    Protected Overrides Sub XMLSaveChildren(ByVal doc As System.Xml.XmlDocument, ByVal xmlEl As System.Xml.XmlElement)

        Dim xmlChild As Xml.XmlElement
        For Each lyr As Layer In Me.Layers
            xmlChild = lyr.XMLSave(doc, False)
            If xmlChild IsNot Nothing Then
                xmlEl.AppendChild(xmlChild)
            End If
        Next

        For Each grp In Groups
            xmlChild = grp?.XMLSave(doc, False)
            If xmlChild IsNot Nothing Then
                xmlEl.AppendChild(xmlChild)
            End If
        Next

    End Sub

    Protected Overrides Sub XMLLoadMetadata(ByVal xmlLayer As Xml.XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        ' Runs after the base metadata load, so the user-defined symbology built from this layer
        ' replaces whatever the base class set.
        Me.Symbology = RasMapperLib.Symbology.GetUserDefinedSymbology(Me)
    End Sub

    Protected Overrides Sub XMLLoadChildren(ByVal xmlEl As System.Xml.XmlElement)
        Dim xmlLayerNodes = xmlEl.SelectNodes("Layer")
        ' The child layers must exist before their XML can be pushed into them, so they are built
        ' here if the constructor has not already done it.
        If Not _layerLoaded Then
            CompleteLoadingLayer()
        End If
        PushGeometryLayerXML(xmlLayerNodes)
    End Sub

    ''' <summary>
    ''' Matches saved XML to live children case-insensitively. Layers match by the type name in
    ''' GeometryLayerNameMap, and groups match by layer name. A layer takes only the first matching
    ''' node. A group is loaded from every node that matches, in document order.
    ''' </summary>
    Private Sub PushGeometryLayerXML(ByVal layerXMLNodes As System.Xml.XmlNodeList)
        Dim lyrName As String

        If Not layerXMLNodes Is Nothing Then
            For Each lyr In Layers
                lyrName = Me.GeometryLayerNameMap(lyr.GetType)

                For Each xmlLayer As Xml.XmlElement In layerXMLNodes
                    If Layer.GetTypeNameFromXML(xmlLayer).ToLowerInvariant = lyrName.ToLowerInvariant Then
                        lyr.XMLLoad(xmlLayer)
                        Exit For
                    End If
                Next
            Next

            ' Geometry Layer Groups
            For Each grp In Groups
                For Each xmlLayer As Xml.XmlElement In layerXMLNodes
                    If Layer.GetLayerNameFromXML(xmlLayer).ToLowerInvariant = grp?.Name.ToLowerInvariant Then
                        grp?.XMLLoad(xmlLayer)
                    End If
                Next
            Next
        End If

    End Sub

    ''' <summary>
    ''' Private function that has all code associated with creating the geometry layer
    ''' </summary>
    Private Sub CompleteLoadingLayer()


        ' Only the display tree is emptied here. Each child below is added to Nodes under its
        ' parent and separately to Layers, so the tree and the flat list must be kept in step when
        ' adding a layer.
        Nodes.Clear()

        Call ReadParameters()
        ' ReadAutoUpdateParameters clears ErrorMessage when it starts, so the ReadParameters error
        ' is saved and put back afterward. If both fail, the ReadParameters message is the one
        ' kept. If only the auto-update read fails, its message remains.
        Dim paramError As String = ErrorMessage
        Call ReadAutoUpdateParameters()
        If Not String.IsNullOrEmpty(paramError) Then ErrorMessage = paramError

        ' River Layers
        _River = New RASRiver(Me)
        Layers.Add(River)

        _Junctions = New RASJunction(Me)
        Layers.Add(Junctions)

        _BankLines = New RASBankLines(Me)
        Layers.Add(BankLines)

        _FlowPathLines = New FlowPaths(Me)
        Layers.Add(FlowPathLines)

        ' Add River Layers to Tree
        Me.Nodes.Add(River)
        River.Nodes.Add(Junctions)
        River.Nodes.Add(BankLines)
        River.Nodes.Add(FlowPathLines)

        _RiverStationing = New RiverStations(Me)
        River.Nodes.Add(RiverStationing)
        Layers.Add(RiverStationing)

        '  XS Layers
        _XS = New RASXS(Me)
        Layers.Add(XS)

        _EdgeLines = New RASEdgeLines(Me)
        Layers.Add(EdgeLines)

        _XSInterpolationSurface = New RASXSInterpolationSurface(Me)
        Layers.Add(XSInterpolationSurface)

        Me.Nodes.Add(XS)

        ' Takes the XS layer rather than this geometry, so XS must be created first.
        ' MeshPerimeterLayer below likewise needs D2FlowArea.
        _BankStationPoints = New BankStationLayer(XS)
        XS.Nodes.Add(BankStationPoints)
        Layers.Add(BankStationPoints)

        XS.Nodes.Add(EdgeLines)
        XS.Nodes.Add(XSInterpolationSurface)

        ' Storage Areas
        _StorageArea = New RASStorageArea(Me)
        Me.Nodes.Add(StorageArea)
        Layers.Add(StorageArea)

        ' D2 Mesh layers
        _D2FlowArea = New RASD2FlowArea(Me)
        Me.Nodes.Add(D2FlowArea)
        Layers.Add(D2FlowArea)

        _MeshPerimeters = New MeshPerimeterLayer(D2FlowArea)
        D2FlowArea.Nodes.Add(MeshPerimeters)
        Layers.Add(MeshPerimeters)

        _MeshPoints = New MeshPointLayer(Me)
        D2FlowArea.Nodes.Add(MeshPoints)
        Layers.Add(MeshPoints)

        _BreakLines = New RASBreakLines(Me)
        D2FlowArea.Nodes.Add(BreakLines)
        Layers.Add(BreakLines)

        _MeshRegions = New MeshRegionLayer(Me)
        D2FlowArea.Nodes.Add(MeshRegions)
        Layers.Add(MeshRegions)

        ' Structures
        _Structures = New StructureLayer(Me)
        Me.Nodes.Add(Structures)
        Layers.Add(Structures)

        _StructureTimeSeries = New TimeSeriesOutlet(Me)
        Structures.Nodes.Add(StructureTimeSeries)
        Layers.Add(StructureTimeSeries)

        _StructureRatingCurves = New RatingCurveOutlet(Me)
        Structures.Nodes.Add(StructureRatingCurves)
        Layers.Add(StructureRatingCurves)

        ' Culverts
        _CulvertGroups = New CulvertGroupLayer(Me)
        Structures.Nodes.Add(CulvertGroups)
        Layers.Add(CulvertGroups)
        _CulvertBarrels = New CulvertBarrelLayer(Me)
        CulvertGroups.Nodes.Add(CulvertBarrels)
        Layers.Add(CulvertBarrels)

        ' Gates
        _GateGroups = New GateGroupLayer(Me)
        Structures.Nodes.Add(GateGroups)
        Layers.Add(GateGroups)
        _GateOpenings = New GateOpeningLayer(Me)
        GateGroups.Nodes.Add(GateOpenings)
        Layers.Add(GateOpenings)

        ' Pump Stations
        _PumpStations = New PumpStationLayer(Me)
        Me.Nodes.Add(PumpStations)
        Layers.Add(PumpStations)
        _PumpGroups = New PumpGroupLayer(Me)
        PumpStations.Nodes.Add(PumpGroups)
        Layers.Add(PumpGroups)
        _Pumps = New PumpLayer(Me)
        PumpGroups.Nodes.Add(Pumps)
        Layers.Add(Pumps)

        ' Manning's n's
        _ManningsGroup = New ManningsGroupLayer(Me)
        Me.Nodes.Add(ManningsGroup)
        Layers.Add(ManningsGroup)
        _LandCoverRegions = New RasLandCoverRegions(Me)
        ManningsGroup.Nodes.Add(LandCoverRegions)
        Layers.Add(LandCoverRegions)
        _LandCoverManningsN = New RASLandCoverManningsN(Me)
        ManningsGroup.Nodes.Add(LandCoverManningsN)
        Layers.Add(LandCoverManningsN)

        ' BC Lines
        _BCGroup = New GroupLayer(Me, sBCGroup)
        Me.Nodes.Add(BCGroup)
        Groups.Add(BCGroup)
        _BoundaryConditionLines = New RASBoundaryConditionLines(Me)
        BCGroup.Nodes.Add(BoundaryConditionLines)
        Layers.Add(BoundaryConditionLines)

        ' Kept out of both Layers and Nodes, so it is not in the tree, not written or read by the
        ' XML methods, and not cleared by Refresh.
        _InitialConditionPoints = New RASInitialConditionPoints(Me)

        ' Errors Group
        _Errors = New RASErrors(Me)
        Layers.Add(Errors)
        Me.Nodes.Add(Errors)

        '--Editing Data
        _XSsIntersectsRivers = New XSLSIntersectionData(XS, River)

        _XSsIntersectsBanks = New XSLSIntersectionData(XS, BankLines)
        _XSsIntersectsEdges = New XSLSIntersectionData(XS, EdgeLines)
        _XSsIntersectsFlowPaths = New XSLSIntersectionData(XS, FlowPathLines)

        ' Set only after the whole build succeeds. If construction throws partway, XMLLoadChildren
        ' will attempt the build again.
        _layerLoaded = True
    End Sub
    Public Sub EnsureDataMatchesCurrentFileData()
        ' Any difference from the date recorded at the last successful open triggers a reload,
        ' whether the file is newer or older. If the file was missing at that read, no date was
        ' recorded.
        If (_hdfFileDateLastRead <> SourceFileDate) Then
            Call Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Re-reads only the main parameters, not the auto-update flags. Nulling the pixel map and
    ''' extent makes both be rebuilt lazily on next use, and clearing feature tables forces each
    ''' feature layer to re-read its features.
    ''' </summary>
    Public Sub Refresh()

        ErrorMessage = ""
        Call ReadParameters()
        _mapPixels = Nothing
        _extent = Nothing

        For Each featLyr In (From lyr In Layers Where TypeOf lyr Is FeatureLayer)
            CType(featLyr, FeatureLayer).ClearFeatureTable()
        Next

        SharedData.ClearAllCaches()
    End Sub

    Public Sub SetDefaultGeometryLayerDisplayProperties()

        ' Sets the default label field for each main layer: river station for cross sections,
        ' river and reach for the river lines, and the name field for junctions, storage areas and
        ' mesh perimeters.
        XS.SetLabelFeatures(sRiverStation)
        River.SetLabelFeatures(sRiver, sReach)
        Junctions.SetLabelFeatures("Name")
        StorageArea.SetLabelFeatures("Name")
        MeshPerimeters.SetLabelFeatures("Name")

    End Sub

    ''' <summary>
    ''' Fields are only ever overwritten, never reset, so an attribute absent from the file leaves
    ''' the earlier value in place. Errors are reported through ErrorMessage rather than thrown.
    ''' </summary>
    Public Sub ReadParameters()

        ErrorMessage = ""

        Try
            If Not IO.File.Exists(SourceFilename) Then
                ' Debug mode shows the full path, and normal mode shows only the file name.
                If SharedData.DebugMode Then
                    ErrorMessage = "Geometry file '" & SourceFilename & "' not found."
                Else
                    ErrorMessage = "Geometry file '" & IO.Path.GetFileName(SourceFilename) & "' not found."
                End If
                Return
            End If

            Using h5 As New H5Assist.H5Reader(SourceFilename)
                ' The date is recorded before the version check, so a file rejected just below
                ' still counts as read. EnsureDataMatchesCurrentFileData will not retry it until
                ' the file date changes.
                _hdfFileDateLastRead = SourceFileDate

                _isResult = h5.ExistsAsGroup("Results")

                Dim geomFolder = sGeometry
                If Not h5.ExistsAsGroup(geomFolder) Then Throw New BadFileException("Geometry/Result was computed from an older version of HEC-RAS and some functions may not work as intended. Please recompute.")

                ' Holds the geometry file's own path, not its folder. Relative terrain and
                ' land-cover paths are resolved against it.
                Dim curFolder As String = SourceFilename

                For Each s As String In h5.GetAttributeNames(geomFolder)
                    Select Case s
                        Case sSIUnits
                            Dim b = ""
                            h5.ReadAttributeScalar(geomFolder, sSIUnits, b)
                            ' If the text does not parse, Boolean.TryParse sets the field to
                            ' False.
                            Boolean.TryParse(b, _SIUnits)
                        Case sTerrainFilename
                            Dim tf As String = ""
                            h5.ReadAttributeScalar(geomFolder, sTerrainFilename, tf)
                            _terrainFilename = Utilities.Path.MakeAbsolute(tf, curFolder)
                        Case sTerrainLayername
                            h5.ReadAttributeScalar(geomFolder, sTerrainLayername, _terrainLayername)
                        Case sLandCoverFilename
                            Dim lcf As String = ""
                            h5.ReadAttributeScalar(geomFolder, sLandCoverFilename, lcf)
                            _landCoverFilename = Utilities.Path.MakeAbsolute(lcf, curFolder)
                        Case sLandCoverLayername
                            h5.ReadAttributeScalar(geomFolder, sLandCoverLayername, _landCoverLayername)
                        ' The extent attribute is read but ignored here, because Extent is
                        ' computed from the child layers instead.
                        Case sExtents
                        Case Else
                    End Select
                Next

                '--Read the Override n Values
                ' This works for newer versions
                Dim s2 As String = "Geometry/Land Cover (Manning's n)/Override n Values"
                ' Newer files keep one compound dataset of classifier and override n. Both columns
                ' are read by the same index, so they are assumed to be the same length.
                If h5.ExistsAsDataset(s2) Then

                    Dim vals = h5.ReadCompoundElements(s2)

                    Dim lcCats As Array = Nothing
                    Dim lcOh As Array = Nothing
                    For Each kvp In vals
                        If kvp.Key.Name = "LC Classifier" Then lcCats = kvp.Value
                        If kvp.Key.Name = "Override n Value" Then lcOh = kvp.Value
                    Next
                    If lcCats IsNot Nothing AndAlso lcOh IsNot Nothing Then
                        For i = 0 To lcCats.Length - 1
                            Dim lcCat = CStr(lcCats.GetValue(i))
                            Dim overN = CSng(lcOh.GetValue(i))
                            ' Single.MaxValue or any negative value means no override and is
                            ' stored as NaN. For example, -1 becomes NaN, while 0.035 is kept.
                            If overN = Single.MaxValue OrElse overN < 0 Then overN = Single.NaN
                            ' The indexer adds or replaces an entry. The dictionary is not
                            ' cleared, so a class dropped from the file keeps its earlier value.
                            _lcOverrideValues(lcCat) = overN
                        Next
                    End If

                Else

                    ' Older layout: names and base n values sit in two parallel datasets, and they
                    ' are used only when their lengths match.
                    Dim baseNPath = "Geometry/Land Cover (Manning's n)/Base Manning's n"
                    Dim lcNamesPath = "Geometry/Land Cover (Manning's n)/Land Cover Names"

                    If h5.ExistsAsDataset(baseNPath) AndAlso h5.ExistsAsDataset(lcNamesPath) Then
                        Dim baseNs() As Single = Nothing
                        Dim lcNames() As String = Nothing

                        h5.ReadDataset(baseNPath, baseNs)
                        h5.ReadDataset(lcNamesPath, lcNames)

                        If lcNames.Length = baseNs.Length Then
                            For i = 0 To lcNames.Count - 1
                                Dim n = baseNs(i)
                                If n = Single.MaxValue OrElse n < 0 Then n = Single.NaN
                                _lcOverrideValues(lcNames(i)) = n
                            Next
                        End If

                    End If

                End If
            End Using

        Catch ex As Exception
            ErrorMessage = "Error reading geometry parameters from file '" & IO.Path.GetFileName(SourceFilename) & "':  " & ex.Message
            ' For result files the same message is also copied to Results, so it shows up where
            ' result errors are reported.
            If IsResultFile AndAlso Results IsNot Nothing Then Results.ErrorMessage = ErrorMessage
        End Try
    End Sub

    ''' <summary>
    ''' Reads the editor auto-update flags from the Geometry group attributes. Missing-file handling
    ''' matches ReadParameters. The reader is not in a Using block, so the Finally below disposes it
    ''' on every path.
    ''' </summary>
    Public Sub ReadAutoUpdateParameters()

        Dim h5 As H5Assist.H5Reader = Nothing

        ErrorMessage = ""

        Try
            If Not IO.File.Exists(SourceFilename) Then
                If SharedData.DebugMode Then
                    ErrorMessage = "Geometry file '" & SourceFilename & "' not found."
                Else
                    ErrorMessage = "Geometry file '" & IO.Path.GetFileName(SourceFilename) & "' not found."
                End If
                Return
            End If

            h5 = New H5Assist.H5Reader(SourceFilename)

            Dim curFolder As String = SourceFilename

            For Each s As String In h5.GetAttributeNames(sGeometry)
                Select Case s
                    Case sUpdateXSElevations
                        Dim b As String = ""
                        h5.ReadAttributeScalar(sGeometry, sUpdateXSElevations, b)
                        ' A value that does not parse sets the flag to False, and a flag whose
                        ' attribute is absent keeps its current value.
                        Boolean.TryParse(b, Me.EditorSettings.UpdateXSElevations)
                    Case sUpdateXSRiverStations
                        Dim b As String = ""
                        h5.ReadAttributeScalar(sGeometry, sUpdateXSRiverStations, b)
                        Boolean.TryParse(b, Me.EditorSettings.UpdateXSRiverStations)
                    Case sUpdateXSBankStations
                        Dim b As String = ""
                        h5.ReadAttributeScalar(sGeometry, sUpdateXSBankStations, b)
                        Boolean.TryParse(b, Me.EditorSettings.UpdateXSBanksStations)
                    Case sUpdateXSReachLengths
                        Dim b As String = ""
                        h5.ReadAttributeScalar(sGeometry, sUpdateXSReachLengths, b)
                        Boolean.TryParse(b, Me.EditorSettings.UpdateXSReachLengths)
                    Case sUpdateSAEV
                        Dim b As String = ""
                        h5.ReadAttributeScalar(sGeometry, sUpdateSAEV, b)
                        Boolean.TryParse(b, Me.EditorSettings.UpdateSAEV)
                    Case Else

                End Select
            Next

        Catch ex As Exception
            ErrorMessage = "Error reading AutoUpdate parameters from file '" & IO.Path.GetFileName(SourceFilename) & "':  " & ex.Message
            If Me.IsResultFile AndAlso Me.Results IsNot Nothing Then Me.Results.ErrorMessage = Me.ErrorMessage
        Finally
            If h5 IsNot Nothing Then h5.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Built once from the river, cross section, interpolation surface, storage area and 2D flow
    ''' area extents. It is then cached until Refresh clears _extent.
    ''' </summary>
    Public Overrides ReadOnly Property Extent As Extent
        Get
            If _extent Is Nothing Then
                Dim geomExt As Extent = River.Extent
                Dim xsExt As Extent = XS.Extent
                Dim terrainExt As Extent = XSInterpolationSurface.Extent
                Dim saExt As Extent = StorageArea.Extent
                Dim d2Ext As Extent = D2FlowArea.Extent
                _extent = New Extent(New IExtent() {geomExt, xsExt, terrainExt, saExt, d2Ext})
            End If
            Return _extent
        End Get
    End Property

    Public Sub WriteParameters()

        ' Don't overwrite the RAS attributes while in Editing Mode, will
        ' be rewritten to Geom HDF file after Save Edits is run.
        If Me.IsEditingData Then Return

        Using h5 As New H5Assist.H5Writer(SourceFilename, True, False)
            Try
                ' Write the Geometry Attributes
                Dim saveText As String
                Dim geomFolder = sGeometry
                If Not h5.ExistsAsGroup(geomFolder) Then h5.CreateGroup(geomFolder)

                h5.WriteAttribute(geomFolder, sSIUnits, _SIUnits.ToString())

                ' Stored relative to the geometry file, which mirrors the MakeAbsolute step in
                ' ReadParameters so the project can be moved as a unit.
                saveText = Utilities.Path.MakeRelative(_terrainFilename, SourceFilename)
                h5.WriteAttribute(geomFolder, sTerrainFilename, saveText)
                h5.WriteAttribute(geomFolder, sTerrainFileDate, Me.TerrainFileDate)
                h5.WriteAttribute(geomFolder, sTerrainLayername, _terrainLayername)

                ' Empty strings are written in place of Nothing, and the fields themselves are set
                ' to "" as a side effect.
                If _landCoverFilename Is Nothing Then _landCoverFilename = ""
                saveText = Utilities.Path.MakeRelative(_landCoverFilename, SourceFilename)
                h5.WriteAttribute(geomFolder, sLandCoverFilename, saveText)
                h5.WriteAttribute(geomFolder, sLandCoverFileDate, Me.LandCoverFileDate)
                If _landCoverLayername Is Nothing Then _landCoverLayername = ""
                h5.WriteAttribute(geomFolder, sLandCoverLayername, _landCoverLayername)

                '--Write the landcover overrides
                Dim s As String = "Geometry/Land Cover (Manning's n)/Override n Values"
                ' The dataset is deleted and rebuilt so removed classes do not linger. When the
                ' dictionary is empty, no dataset is written, and the next ReadParameters then
                ' falls back to the Base Manning's n datasets.
                h5.Delete(s)
                If _lcOverrideValues.Count > 0 Then
                    Dim tDef As New H5Assist.Identifiers.CompoundTypeDefinition
                    ' The string field is sized to the longest key. For example, keys "Forest" and
                    ' "Open Water" give a width of 10. The Count check above keeps Max from
                    ' running on an empty sequence.
                    tDef.AddStringField("LC Classifier", _lcOverrideValues.Keys.Max(Function(k) k.Length))
                    tDef.AddField(Of Single)("Override n Value")
                    h5.Create1DCompoundDataset(s, 128, tDef)
                    For Each kvp In _lcOverrideValues
                        h5.AddCompoundElement(s, New Object() {kvp.Key, kvp.Value})
                    Next
                End If

            Catch ex As Exception
                ' Failures are only posted as a status message and are not rethrown, and the Using
                ' block still releases the file.
                If SharedData.RasMapper IsNot Nothing Then SharedData.RasMapper.StatusMessageAdd("Error writing geometry parameters to file: " & SourceFilename)
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Flags are written with Boolean.ToString, giving "True" or "False", which is the text
    ''' Boolean.TryParse in ReadAutoUpdateParameters reads back.
    ''' </summary>
    Public Sub WriteAutoUpdateParameters()

        Using h5 As New H5Assist.H5Writer(SourceFilename, True, False)
            Try
                ' Write the Geometry Attributes
                Dim geomFolder = sGeometry
                If Not h5.ExistsAsGroup(geomFolder) Then h5.CreateGroup(geomFolder)

                h5.WriteAttribute(geomFolder, sUpdateXSElevations, Me.EditorSettings.UpdateXSElevations.ToString)
                h5.WriteAttribute(geomFolder, sUpdateXSRiverStations, Me.EditorSettings.UpdateXSRiverStations.ToString)
                h5.WriteAttribute(geomFolder, sUpdateXSBankStations, Me.EditorSettings.UpdateXSBanksStations.ToString)
                h5.WriteAttribute(geomFolder, sUpdateXSReachLengths, Me.EditorSettings.UpdateXSReachLengths.ToString)
                h5.WriteAttribute(geomFolder, sUpdateSAEV, Me.EditorSettings.UpdateSAEV.ToString)

            Catch ex As Exception
                If SharedData.RasMapper IsNot Nothing Then SharedData.RasMapper.StatusMessageAdd("Error writing geometry parameters to file: " & SourceFilename)
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Reads the root "Units System" attribute. A missing file, a missing or non-string attribute,
    ''' empty text, or unrecognised text all give US Customary. Matching trims the text and ignores
    ''' case, so " us customary " gives US Customary.
    ''' </summary>
    Public Function ReadUnitSystem() As SharedData.EnumUnits

        If Not SourceFileExists Then Return SharedData.EnumUnits.USCustomary
        Using h5 As New H5Assist.H5Reader(Me.SourceFilename)
            Dim allAttributes = h5.ReadAllAttributes("/")
            Dim attr As Object = Nothing
            If allAttributes.TryGetValue("Units System", attr) Then
                Dim name = TryCast(attr, String)
                If String.IsNullOrEmpty(name) Then Return SharedData.EnumUnits.USCustomary
                name = name.Trim
                If String.Equals(name, "US Customary", StringComparison.CurrentCultureIgnoreCase) Then Return SharedData.EnumUnits.USCustomary
                If String.Equals(name, sSIUnits, StringComparison.CurrentCultureIgnoreCase) Then Return SharedData.EnumUnits.SIUnits
                Return SharedData.EnumUnits.USCustomary
            End If
            Return SharedData.EnumUnits.USCustomary
        End Using

    End Function

    Public Overrides Sub PlotLayer(ByVal plot As Plot, ByVal g As Graphics)

        Dim r As RasterM = plot.Raster

        ' The map pixels are computed whenever this option is on, even if nothing ends up visible,
        ' so the model region always has a non-empty area.
        If SelectedPlotOptions.Contains(sPlotModelRegion) Then
            ' only applies if there is no terrain, but alway calcing these to make sure
            ' that the model region has an !IsEmpty region
            Dim values As Integer() = plot.BufferColors()

            ' Each pixel index is drawn with a half-transparent colour (alpha 128). Storage areas
            ' are painted first, then mesh cells, then cross-section interpolation points, so a
            ' pixel covered by more than one takes the later colour.
            Dim rgm As RASGeometryMapPoints = Me.MapPixels(r)
            Dim mr As Color = Utility.Drawing.ChangeAlpha(128, Color.CornflowerBlue)
            Dim modelRegionColor As Integer = mr.ToArgb()
            Dim mc As Color = Utility.Drawing.ChangeAlpha(128, Color.Aquamarine)
            Dim meshCellColor As Integer = mc.ToArgb()
            Dim xc As Color = Utility.Drawing.ChangeAlpha(128, Color.Green)
            Dim xsInterpolationColor As Integer = xc.ToArgb()

            ' Mapped SAs
            For Each msa In rgm.MappedSAs
                For Each i In msa.MapPoints
                    ' Storage-area map points are plain pixel indexes, while interpolation-surface
                    ' map points below carry their pixel position in Index.
                    values(i) = modelRegionColor
                Next
            Next

            ' Mapped Mesh Cells
            For Each cellIndex As Integer In rgm.AllMappedMeshIndexes
                For Each cellMap As FlatCellMap In rgm.AllMappedCells(cellIndex)
                    For Each i In cellMap.MapPoints
                        values(i) = meshCellColor
                    Next
                Next
            Next

            ' Mapped XS IS Points
            For Each mappedXsis In rgm.MappedXSISs
                For Each mp In mappedXsis.MapPoints
                    values(mp.Index) = xsInterpolationColor
                Next
            Next
            ' The colour buffer is only pushed to the Graphics object after all three passes, so
            ' each pixel ends with its last assigned colour.
            plot.WriteColorsToGraphics(g)
        End If
    End Sub


End Class
