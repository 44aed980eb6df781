' A map layer whose cell values come from user script code. The script is compiled into a tile
' processor and fed arrays resampled from HEC-RAS results maps, terrain layers and GDAL raster
' files. Loading is lazy: EnsureDataLoaded compiles the script and builds one results map per
' definition, the profile list and the terrain lookups, and most properties and the render and
' export methods call it first. The profile index picks a named profile, Min, Max or none, and the
' drawn bitmap is reused until that index changes. Export walks every tile of a chosen terrain in
' parallel, writes GeoTIFFs plus a VRT, and stores the script in its own .rasscript file.
Imports System.CodeDom.Compiler
Imports Geospatial.GDALAssist
Imports H5Assist
Imports TiffAssist
Imports Utility
Imports Utility.Extensions
Imports Utility.Files
Imports Utility.Files.Paths
Imports Utility.RasterOperations
Imports RasMapperLib.Mapping
Imports RasMapperLib.Utilities

''' <summary>
''' Represents a layer in which cell values are calculated based on other map layer values and custom written code.
''' </summary>
Public Class CalculatedLayer
  Inherits InterpolatedLayer
  Implements IAnimatingLayer

#Region " Fields "

  ''' <summary>
  ''' Script source text. Nothing means no script could be read, and EnsureDataLoaded, Extent and
  ''' Resample all stop early in that state.
  ''' </summary>
  Private _codeBase As String
  ''' <summary>
  ''' Profile selector: -1 means none, Integer.MinValue means Min, Integer.MaxValue means Max, and
  ''' any other value is an index into _availableProfiles.
  ''' </summary>
  Private _profileIndex As Integer = -1
  ''' <summary>
  ''' Profile index used by the last successful Resample or GetValuesUsingTerrainValues.
  ''' NeedNewBitmap compares it with _profileIndex to force a redraw after a profile change.
  ''' </summary>
  Private _renderedLastWithIndex As Integer = -1
  ''' <summary>
  ''' Union of the profile names of all map results, built by BuildProfileList. CurrentProfileIndex
  ''' indexes into this list.
  ''' </summary>
  Private _availableProfiles As List(Of String)
  ''' <summary>
  ''' Item i of _mapLayers is built from item i of this list, so code that walks one list by index
  ''' relies on both having the same order and count.
  ''' </summary>
  Private _mapDefinitions As List(Of RasterMapDefinition)
  ''' <summary>
  ''' Terrain names are what gets saved to XML. _terrainLayers holds their lookups, resolved in
  ''' LoadData.
  ''' </summary>
  Private _terrainNames As New List(Of String)
  ''' <summary>
  ''' Entries may be relative; they are resolved against the folder of the .rasmap file before GDAL
  ''' opens them.
  ''' </summary>
  Private _rasterFilenames As New List(Of String)
  Private _terrainLayers As New List(Of TerrainLayer)
  Private _mapLayers As List(Of RASResultsMap)
  ''' <summary>
  ''' Filled by TileProcessor.Compile. Any entry makes both value methods return False without
  ''' running the script.
  ''' </summary>
  Private _errors As CompilerErrorCollection
  ''' <summary>
  ''' Compiled script delegate; it takes the ordered list of input arrays and returns the output
  ''' cell values.
  ''' </summary>
  Private _tileProcessor As TileProcessor.ProcessTileAction
  ''' <summary>
  ''' Set only after a successful LoadData, so a layer whose script is missing retries loading on
  ''' every access.
  ''' </summary>
  Private _hasDataLoaded As Boolean = False

#End Region

#Region " Properties "

  ''' <summary>
  ''' Cached union of the extents of every input: distinct results, terrain layers and raster files.
  ''' Update clears the cache.
  ''' </summary>
  Public Overrides ReadOnly Property Extent As Extent
    Get
      If _extent IsNot Nothing Then Return _extent

      'Ensures that _mapLayers is populated
      EnsureDataLoaded()

      ' Returns before caching, so a later call can still compute the real extent once a script is
      ' present.
      If _codeBase Is Nothing Then Return Extent.NullExtent

      ' Several map definitions can share one results object; Distinct keeps its extent from being
      ' added more than once.
      Dim results = From ml In _mapLayers Select mlResults = ml.Results Distinct
      Dim extents As List(Of Extent) = (From res In results Select resExtent = res.Extent).ToList

      ' Unresolved terrain lookups are added as Nothing entries and left for Extent.Combine to
      ' handle.
      extents.AddRange(From a In _terrainLayers Select If(a Is Nothing, Nothing, a.Extent))
      If _rasterFilenames.Count > 0 Then
        For i As Integer = 0 To _rasterFilenames.Count - 1
          Dim filename As String = _rasterFilenames(i)
          Dim parentdir As String = System.IO.Path.GetDirectoryName(SharedData.RasMapFilename)
          Dim gdalFilename As String = Path.MakeAbsolute(filename, parentdir)
          Try
            Using ds As New GDALRaster(gdalFilename)
              ' Rasters are reprojected into the project projection only when both the project and
              ' the file have one; otherwise native extents are used.
              If SharedData.SRSProjection Is Nothing OrElse ds.GetProjection Is Nothing Then
                extents.Add(New Extent(ds.GetFullNativeExtents))
              Else
                extents.Add(New Extent(ds.GetProjectedExtents(SharedData.SRSProjection)))
              End If
            End Using
          Catch ex As Exception
            'Couldn't read the file for extents.
          End Try
        Next
      End If
      ' Files that fail to open are skipped, so the extent covers only the readable inputs.
      _extent = Extent.Combine(extents)
      Return _extent
    End Get
  End Property

  Public ReadOnly Property CodeBase As String
    Get
      Return _codeBase
    End Get
  End Property

  ''' <summary>
  ''' A profile change since the last render always needs a new bitmap; otherwise the base class
  ''' decides.
  ''' </summary>
  Protected Overrides Function NeedNewBitmap(raster As RasterM) As Boolean
    Return If(_renderedLastWithIndex <> _profileIndex,
              True,
              MyBase.NeedNewBitmap(raster)
              )
  End Function

  Public ReadOnly Property RasterFilenames() As List(Of String)
    Get
      Return _rasterFilenames
    End Get
  End Property

  ''' <summary>
  ''' Reads and writes load the data first so that _availableProfiles exists before it is checked.
  ''' </summary>
  Public Property CurrentProfileIndex As Integer
    Get
      EnsureDataLoaded()
      Return _profileIndex
    End Get
    Set(ByVal value As Integer)
      EnsureDataLoaded()
      ' With no profiles at all, every assignment is ignored, including the Min and Max sentinels.
      If _availableProfiles.IsNullOrEmpty Then Exit Property
      'Prevents redraws due to these functions causing changes to profile.
      If value >= _availableProfiles.Count AndAlso value <> Integer.MaxValue Then Exit Property

      ' Values below zero always pass the checks, so -1 and Integer.MinValue are accepted. With 3
      ' profiles, 2 is stored, 3 is ignored and Integer.MaxValue is stored.
      _profileIndex = value
    End Set
  End Property

  Public ReadOnly Property CurrentProfileName As String
    Get
      EnsureDataLoaded()
      ' Sentinels are checked first, because Integer.MaxValue would fail the range test and return
      ' "None" instead of "Max".
      If IsMinProfile Then Return "Min"
      If IsMaxProfile Then Return "Max"
      If IsNullProfile Then Return "None"
      ' Guards against an index that was loaded from XML and no longer fits the current profile
      ' list.
      If _availableProfiles.IsNullOrEmpty OrElse _profileIndex >= _availableProfiles.Count Then Return "None"
      Return _availableProfiles(_profileIndex)
    End Get
  End Property

  Public ReadOnly Property IsMaxProfile As Boolean Implements IAnimatingLayer.IsMaxProfile
    Get
      Return CurrentProfileIndex = Integer.MaxValue
    End Get
  End Property

  Public ReadOnly Property IsMinProfile As Boolean Implements IAnimatingLayer.IsMinProfile
    Get
      Return CurrentProfileIndex = Integer.MinValue
    End Get
  End Property

  Public ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
    Get
      ' Any index that is not one of the three sentinels counts as a real profile.
      Return Not (IsMinProfile Or IsMaxProfile Or IsNullProfile)
    End Get
  End Property

  Public ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
    Get
      Return CurrentProfileIndex = -1
    End Get
  End Property

  Public ReadOnly Property NeedsProfile As Boolean
    Get
      ' True when any map definition follows the profile. Resample then refuses to draw while no
      ' profile is selected.
      Return If(CanProvideMinMax OrElse CanAnimate, True, False)
    End Get
  End Property

  Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
    Get
      EnsureDataLoaded()
      If _mapLayers.IsNullOrEmpty Then Return False
      ' Walks definitions by index and reads the map at the same index, relying on the one-to-one
      ' order set up in LoadData.
      For i As Integer = 0 To _mapDefinitions.Count - 1
        If _mapLayers(i).CanProvideMinMax Then
          ' Only maps that follow the layer's profile count; a Fixed map pins one profile, so its
          ' min and max are not offered.
          Select Case _mapDefinitions(i).DynamicBehavoir
            Case RasterMapBehavior.Dynamic, RasterMapBehavior.DynamicLag
              Return True
          End Select
        End If
      Next
      Return False
    End Get
  End Property

  Public ReadOnly Property CanAnimate As Boolean
    Get
      EnsureDataLoaded()
      If _mapDefinitions.IsNullOrEmpty Then Return False
      For Each mapDef In _mapDefinitions
        Select Case mapDef.DynamicBehavoir
          Case RasterMapBehavior.Dynamic, RasterMapBehavior.DynamicLag
            Return True
        End Select
      Next
      Return False
    End Get
  End Property

  Public ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
    Get
      'Ensures that _availableProfiles is populated
      EnsureDataLoaded()
      ' Returns a copy, or Nothing while no data has been loaded, so callers cannot change the
      ' internal list.
      Return _availableProfiles?.ToList
    End Get
  End Property

  Public ReadOnly Property MapLayers As List(Of RASResultsMap)
    Get
      'Ensures that _mapLayers is populated
      EnsureDataLoaded()

      ' A copy of the list; the map objects themselves are shared with the layer.
      Return New List(Of RASResultsMap)(_mapLayers)
    End Get
  End Property

  ''' <summary>
  ''' Returns a list of short (up to 18 characters) IDs used to identify individual results layers.
  ''' </summary>
  Public ReadOnly Property ResultsShortIDs As List(Of String)
    Get
      ' Does not load data; it reads whatever definitions are already set and returns an empty
      ' list before any are.
      If _mapDefinitions Is Nothing Then Return New List(Of String)
      ' The set collapses duplicates when several maps come from the same plan.
      Dim result As New HashSet(Of String)
      For Each mapDef In _mapDefinitions
        result.Add(mapDef.Result.PlanShortID)
      Next
      Return result.ToList
    End Get
  End Property

#End Region

#Region " Constructors "

  ''' <summary>
  ''' The same folder that GetMapBaseFileName uses for exported rasters.
  ''' </summary>
  Public Shared Function GetSaveFolder() As String
    Return System.IO.Path.Combine(SharedData.RasMapFolder, "Calculated Layers")
  End Function

  ''' <summary>
  ''' Leaves _codeBase and the definitions unset; XMLLoadMetadata supplies them later.
  ''' </summary>
  Public Sub New()
  End Sub

  Public Sub New(ByVal srcfilename As String, ByVal rasterDefinitions As IList(Of RasterMapDefinition),
                 ByVal terrainNames As IList(Of String), gdalFilenames As IList(Of String),
                 ByVal code As String)
    ' The layer name is the script file name without its extension, so "C:\x\Depth.rasscript"
    ' gives the name "Depth".
    MyBase.New(System.IO.Path.GetFileNameWithoutExtension(srcfilename))
    _codeBase = code
    _mapDefinitions = rasterDefinitions.ToList
    _terrainNames = terrainNames.ToList()
    _rasterFilenames = gdalFilenames.ToList
    SourceFilename = srcfilename
    ' Compiles the script and builds the maps right away, so a new layer is ready to draw.
    EnsureDataLoaded()
  End Sub

#End Region

#Region " Methods "

  ''' <summary>
  ''' Replaces every input of the layer. SourceFilename becomes outputLocation\lyrName.rasscript;
  ''' the script itself is written later, when the XML metadata is saved.
  ''' </summary>
  Public Sub Update(outputLocation As String, lyrName As String, rasterDefinitions As IList(Of RasterMapDefinition),
                    terrainNames As IList(Of String), gdalFilenames As IList(Of String),
                    ByVal code As String)
    _codeBase = code
    _mapDefinitions = rasterDefinitions.ToList
    _terrainNames = terrainNames.ToList()
    _rasterFilenames = gdalFilenames.ToList
    SourceFilename = System.IO.Path.Combine(outputLocation, lyrName & ".rasscript")
    ' Clearing the flag and the cached extent makes the next EnsureDataLoaded recompile the script
    ' and rebuild the maps. It also makes the next Extent read recombine the inputs.
    _hasDataLoaded = False
    _extent = Nothing
    EnsureDataLoaded()
    ' Forces the bitmap to be rebuilt even if the profile index is unchanged, then replots all
    ' layers.
    ResetBitmap = True
    SharedData.RasMapper.PlotLayers(Nothing)
  End Sub

  Private Function BuildProfileList() As List(Of String)
    ' Results with no profile names add nothing. Distinct keeps first-seen order, so maps with
    ' {P1,P2} and {P2,P3} give {P1,P2,P3}.
    Return _mapLayers.SelectMany(Function(m) If(m.Results.ProfileNames, {})).Distinct.ToList
  End Function

#Region " XML Loading "

  Protected Overrides Sub XMLSaveMetadata(doc As System.Xml.XmlDocument, xmlLayer As System.Xml.XmlElement)
    MyBase.XMLSaveMetadata(doc, xmlLayer)

    'This assumes that the file name is already what it'll be when it is subsequently saved.
    xmlLayer.SetAttribute("ProfileIndex", CurrentProfileIndex.ToString)

    ' The script is written to SourceFilename next to the XML, so the folder is created first when
    ' missing.
    Dim folder As String = System.IO.Path.GetDirectoryName(SourceFilename)
    If Not System.IO.Directory.Exists(folder) Then System.IO.Directory.CreateDirectory(folder)
    If _codeBase IsNot Nothing Then System.IO.File.WriteAllText(SourceFilename, _codeBase)

    'Write raster definitions
    RasterMapDefinition.XMLSaveAll(_mapDefinitions, doc, xmlLayer)

    ' One Terrain element per name and one Raster element per filename, in list order;
    ' XMLLoadMetadata rebuilds both lists in that order.
    For Each tName As String In _terrainNames
      Dim xmlTerrain As System.Xml.XmlElement = doc.CreateElement("Terrain")
      xmlLayer.AppendChild(xmlTerrain)
      xmlTerrain.SetAttribute("Name", tName)
    Next

    For Each rasterFilename As String In _rasterFilenames
      Dim xmlRaster As System.Xml.XmlElement = doc.CreateElement("Raster")
      xmlLayer.AppendChild(xmlRaster)
      xmlRaster.SetAttribute("Filename", rasterFilename)
    Next
  End Sub

  Protected Overrides Sub XMLLoadMetadata(ByVal xmlLayer As System.Xml.XmlElement)
    MyBase.XMLLoadMetadata(xmlLayer)
    ' A layer saved without an index opens on the Min profile.
    _profileIndex = XML.IntegerAttribute(xmlLayer, "ProfileIndex", Integer.MinValue)

    'Code
    If Paths.FileExistsLong(SourceFilename) Then
      ' When the script file is missing, _codeBase keeps its previous value, and EnsureDataLoaded
      ' reports the load error.
      _codeBase = System.IO.File.ReadAllText(SourceFilename)
    End If

    'load code and data
    _mapDefinitions = RasterMapDefinition.XMLLoadAll(xmlLayer)

    _terrainNames = New List(Of String)
    For Each xmlTerrain As System.Xml.XmlElement In (xmlLayer.SelectNodes("Terrain"))
      _terrainNames.Add(xmlTerrain.GetAttribute("Name"))
    Next

    _rasterFilenames = New List(Of String)
    For Each xmlRaster As System.Xml.XmlElement In (xmlLayer.SelectNodes("Raster"))
      _rasterFilenames.Add(xmlRaster.GetAttribute("Filename"))
    Next
  End Sub

#End Region

  ''' <summary>
  ''' Loads at most once per successful load. Update resets the flag to force a reload.
  ''' </summary>
  Private Sub EnsureDataLoaded()
    If _hasDataLoaded Then Exit Sub
    Dim loadErrorMessage As String = "Could not load script " & SourceFilename & " check to see if it's there."
    If _codeBase Is Nothing Then
      ' The flag stays False here, so each later call re-checks the script and reports the same
      ' message.
      ErrorMessage = loadErrorMessage
      Exit Sub
    Else
      ' Clears only this method's own message, leaving any other error text in place.
      If ErrorMessage = loadErrorMessage Then ErrorMessage = ""
    End If
    LoadData()
    _hasDataLoaded = True
  End Sub

  Private Sub LoadData()
    ' The script language is guessed from its text, and compile errors land in _errors instead of
    ' being thrown.
    _tileProcessor = TileProcessor.Compile(TryDetectLanguage(_codeBase), _codeBase, _errors)

    'load map layers
    _mapLayers = New List(Of RASResultsMap)
    For i As Integer = 0 To _mapDefinitions.Count - 1
      Dim mapDef As RasterMapDefinition = _mapDefinitions(i)
      Dim res As RASResults = mapDef.Result
      Dim mapType As Mapping.MapTypes = mapDef.MapType
      Dim map As New RASResultsMap(res, mapType)
      Dim mt = TryCast(mapType, Mapping.Generic2DMapType)
      ' Generic 2D map types read from a named output block, which the results map needs to know.
      If mt IsNot Nothing Then map.OutputBlockName = mt.OutputBlock
      ' Fixed maps are pinned to their stored profile once here. Dynamic maps are set to the
      ' layer's profile on each render.
      If mapDef.DynamicBehavoir = RasterMapBehavior.Fixed Then
        map.ProfileIndex = mapDef.ProfileIndex
      End If
      _mapLayers.Add(map)
    Next

    ' Built after all maps exist, since it reads each map's results.
    _availableProfiles = BuildProfileList()

    _terrainLayers = New List(Of TerrainLayer)
    For Each tName As String In _terrainNames
      ' With no mapper present, no terrains are resolved, and the terrain list can end up shorter
      ' than _terrainNames.
      If SharedData.RasMapper IsNot Nothing Then
        ' The lookup result is stored as returned. Both value methods return False when an entry
        ' is Nothing.
        _terrainLayers.Add(SharedData.RasMapper.TerrainsGroup.FindTerrainByName(tName))
      End If
    Next
  End Sub

  ''' <summary>
  ''' Builds the script inputs in a fixed order: map arrays in definition order, then terrain
  ''' arrays, then raster file arrays. A script's input positions depend on that order.
  ''' </summary>
  Public Overrides Function Resample(raster As RasterM, ByRef values() As Single) As Boolean
    'Ensures that _mapLayers is populated.
    EnsureDataLoaded()
    If _codeBase Is Nothing Then Return False
    ' With no profile selected, a profile-following layer has nothing to draw.
    If IsNullProfile AndAlso NeedsProfile Then Return False

    'We'll rebuild all the data based on the raster we got.
    Dim data As New List(Of Single())
    'First the maps
    If _errors.Count > 0 Then Return False
    For i As Integer = 0 To _mapLayers.Count - 1
      Dim mapDef As RasterMapDefinition = _mapDefinitions(i)
      Dim mapLayer As RASResultsMap = _mapLayers(i)
      If mapLayer.MapType.HasProfile Then
        Select Case mapDef.DynamicBehavoir
          Case RasterMapBehavior.Dynamic
            ' Passes the layer's profile name, which can also be "Min", "Max" or "None".
            mapLayer.TrySetProfile(CurrentProfileName)
          Case RasterMapBehavior.DynamicLag
            Throw New NotImplementedException
          Case RasterMapBehavior.Fixed
            'Already setup.
          Case Else
            Throw New NotImplementedException
        End Select
      End If
      Dim rasterMapData As Single() = Nothing
      ' Nothing as terrain values makes the map resample terrain on its own;
      ' GetValuesUsingTerrainValues passes already-read values instead.
      mapLayer.ResampleDynamic(raster, rasterMapData, Nothing)
      ' One map without data fails the whole render, because the script expects every input
      ' position to be filled.
      If rasterMapData.IsNullOrEmpty Then
        Return False
      Else
        data.Add(rasterMapData)
      End If
    Next

    For i As Integer = 0 To _terrainLayers.Count - 1
      Dim terrainMapData As TerrainLayer = _terrainLayers(i)
      If terrainMapData Is Nothing Then Return False
      terrainMapData.EnsureCurrentPlot(raster)
      ' The terrain's plotted values are copied into a new array before being queued for the
      ' script.
      data.Add(terrainMapData.CurrentPlottedValues.ToArray)
    Next


    'Finally the input raster layers
    For i As Integer = 0 To _rasterFilenames.Count - 1
      Dim filename As String = _rasterFilenames(i)
      Dim parentdir As String = System.IO.Path.GetDirectoryName(SharedData.RasMapFilename)
      ' Same relative-path rule as in Extent: paths are resolved against the folder of the .rasmap
      ' file.
      Dim gdalFilename As String = Path.MakeAbsolute(filename, parentdir)
      Try
        Using ds As New GDALRaster(gdalFilename)
          Dim rd As Geospatial.Rasters.RasterDefinition = raster.Convert
          ' With no project projection, band 1 is read straight onto the render grid; otherwise it
          ' is warped into the project projection.
          If SharedData.SRSProjection Is Nothing Then
            Dim arr = ds.ReadRaster(Of Single)(rd, {1}, NoData)
            data.Add(arr.Bands(0))
          Else
            Dim arr = ds.ReadWarpedRaster(Of Single)(SharedData.SRSProjection, rd, {1})
            data.Add(arr.Bands(0))
          End If
        End Using
      Catch ex As Exception
        'Something bad happened here so return no data.
        data.Add(Nothing)
      End Try
    Next

    'Now process the data through the tile processor.
    If data.Count > 0 Then values = _tileProcessor.Invoke(data)

    'If all's good set the application state so we don't need to recompute if the profile hasn't changed.
    _renderedLastWithIndex = CurrentProfileIndex

    ' Also returns True when there were no inputs and the processor was not run, leaving values
    ' untouched.
    Return True

  End Function

  ''' <summary>
  ''' Export variant of Resample that reuses terrain values the caller has already read for the
  ''' tile. Inputs are maps in definition order, then terrain layers.
  ''' </summary>
  Public Function GetValuesUsingTerrainValues(raster As RasterM, ByRef values() As Single, terrain As TerrainLayer, terrainValues As Single()) As Boolean
    'Ensures that _mapLayers is populated.
    EnsureDataLoaded()
    If IsNullProfile AndAlso NeedsProfile Then Return False
    'We'll rebuild all the data based on the raster we got.
    Dim data As New List(Of Single())
    'First the maps
    If _errors.Count > 0 Then Return False
    For i As Integer = 0 To _mapLayers.Count - 1
      Dim mapDef As RasterMapDefinition = _mapDefinitions(i)
      Dim mapLayer As RASResultsMap = _mapLayers(i)
      If mapLayer.MapType.HasProfile Then
        Select Case mapDef.DynamicBehavoir
          Case RasterMapBehavior.Dynamic
            mapLayer.TrySetProfile(CurrentProfileName)
          Case RasterMapBehavior.DynamicLag
            Throw New NotImplementedException
          Case RasterMapBehavior.Fixed
            'Already setup.
          Case Else
            Throw New NotImplementedException
        End Select
      End If
      Dim rasterMapData As Single() = Nothing

      'Check to see if this map useds the same terrain layer as this calculated layer...
      '  if it does then we want to pass in the terrainValues that we already just read.
      If ReferenceEquals(mapLayer.Results.Geometry.Terrain, terrain) Then
        mapLayer.ResampleDynamic(raster, rasterMapData, terrainValues)
      Else
        mapLayer.ResampleDynamic(raster, rasterMapData, Nothing)
      End If

      If rasterMapData.IsNullOrEmpty Then
        Return False
      Else
        data.Add(rasterMapData)
      End If
    Next

    For i As Integer = 0 To _terrainLayers.Count - 1
      Dim layer As TerrainLayer = _terrainLayers(i)
      If layer Is Nothing Then Return False
      'Check to see if this terrain Layer is the same terrain that is used by maps
      '  used in this calculated layer.  If it is, then we want to just use it, rather
      '  than resampling the raster geometry to the resampled terrain again.  This
      '  saves a bit of time.
      If ReferenceEquals(layer, terrain) Then
        ' Overwrites the terrain layer's shared plot state. During export this call runs under the
        ' tile-processing lock, so one tile at a time touches it.
        layer.CurrentPlottedRaster = raster
        layer.CurrentPlottedValues = terrainValues
      Else
        layer.EnsureCurrentPlot(raster)
      End If
      data.Add(layer.CurrentPlottedValues.ToArray)
    Next


    'Now process the data through the tile processor.
    values = _tileProcessor.Invoke(data)

    'If all's good set the application state so we don't need to recompute if the profile hasn't changed.
    _renderedLastWithIndex = CurrentProfileIndex

    Return True

  End Function

  ''' <summary>
  ''' A script containing "using System;" is treated as C#; any other script, such as one starting
  ''' with "Imports System", is compiled as VB.
  ''' </summary>
  Public Shared Function TryDetectLanguage(code As String) As Global.Utility.Systems.Language
    Return If(code.Contains("using System;"), Global.Utility.Systems.Language.CSharp, Global.Utility.Systems.Language.VB)
  End Function

  Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
    ' Goes through the CurrentProfileIndex setter, so it is ignored when the layer has no
    ' profiles.
    CurrentProfileIndex = Integer.MaxValue
  End Sub

  Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
    CurrentProfileIndex = Integer.MinValue
  End Sub

  ''' <summary>
  ''' A real profile named "Max" or "Min" wins over the sentinel because the list lookup comes
  ''' first. Any other unknown name clears the selection to -1.
  ''' </summary>
  Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
    Dim index As Integer = AvailableProfiles.IndexOf(profile)
    If index = -1 Then
      If profile = "Max" Then
        CurrentProfileIndex = Integer.MaxValue
      ElseIf profile = "Min" Then
        CurrentProfileIndex = Integer.MinValue
      Else
        CurrentProfileIndex = -1
      End If
    Else
      CurrentProfileIndex = index
    End If
  End Sub

#End Region

#Region " Context menu "

  Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
    ' Inserts after the first three base items. The two export entries go to the top of the
    ' existing export submenu.
    MyBase.LoadContextMenuItems(sender, e)
    '' Edit rasterScript 
    Dim ndx As Integer = 3
    ContextMenuStrip.Items.Insert(ndx, New ToolStripMenuItem("Edit Script", My.Resources.Edit_table_16, AddressOf EditRASterScript)) : ndx += 1

    ContextMenuStrip.Items.Insert(ndx, New ToolStripMenuItem("Save Calculated Layer As...", My.Resources.clone_16, AddressOf SaveLayerAs)) : ndx += 1
    ContextMenuStrip.Items.Insert(ndx, New ToolStripSeparator)
    ' Exports over the infinite extent, so the whole template terrain is used; the next item
    ' limits the export to the current map view.
    _mnuExport.DropDownItems.Insert(0, New ToolStripMenuItem("Export Raster", Nothing, Sub(ob, ev) ExportRaster(Extent.Infinite)))
    _mnuExport.DropDownItems.Insert(1, New ToolStripMenuItem("Export Raster Using View Extents", Nothing, Sub(ob, ev) ExportRaster(SharedData.RasMapper.Raster.ComputeExtent)))
  End Sub

  Public Sub EditRASterScript()
    ' The calculator is prefilled with the current script, name and folder. Cancelling leaves the
    ' layer unchanged, and the raster file list is kept as it was.
    Dim editRasForm As New RasterCalculator(SharedData.RasMapper.TerrainsGroup, SharedData.RasMapper.ResultsGroup, SharedData.RasMapper)
    editRasForm.rtfCode.Text = _codeBase
    editRasForm.txtName.Text = Name
    editRasForm.txtFilename.Text = System.IO.Path.GetDirectoryName(SourceFilename)
    If editRasForm.ShowDialog() <> DialogResult.OK Then Exit Sub
    ' The layer keeps its maps, with any added; its terrains are those left in the calculator's list.
    Update(editRasForm.txtFilename.Text, editRasForm.txtName.Text, _mapDefinitions.Concat(editRasForm.RasterMapDefinitions).ToList, editRasForm.TerrainNames, _rasterFilenames, editRasForm.rtfCode.Text)
  End Sub

  Public Sub SaveLayerAs()
    'Get a new name for  the layer
    Dim input As New ShowGetInput("Calculated Layer Name", "Enter a name for the new Layer", Name.ToString & "_2", ShowGetInput.TextOrNumber.Text,
                                  Function(tb, toolTip)
                                    Dim canExit As Boolean = False
                                    Dim newName As String = Trim(tb.Text)
                                    ' The dialog can close only when no .rasscript with the
                                    ' trimmed name exists in the layer's folder; otherwise a
                                    ' tooltip explains why.
                                    If Not FileExistsLong(System.IO.Path.Combine((System.IO.Path.GetDirectoryName(SourceFilename)), newName & ".rasscript")) Then canExit = True Else toolTip.SetToolTip(tb, "Name already exists, please choose another name.")
                                    Return canExit
                                  End Function, 0)
    input.ShowDialog()
    If input.Success Then
      Dim newLayerName As String = Trim(input.txtInput.Text)
      Dim newFilename As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(SourceFilename), newLayerName & ".rasscript")
      ' The new layer gets the same inputs and script and compiles them at once in its
      ' constructor.
      Dim newLayer As New CalculatedLayer(newFilename, _mapDefinitions, _terrainNames, _rasterFilenames, _codeBase)
      ' Goes through the setter, so an index that does not fit the new layer's profiles is
      ' ignored.
      newLayer.CurrentProfileIndex = CurrentProfileIndex
      newLayer.Symbology = Me.Symbology
      newLayer.Checked = True

      'Add it to the layers
      SharedData.RasMapper.MapLayersGroup.AddIfNotContains(newLayer)

      ' The script file is written right away, so the new layer's SourceFilename exists before the
      ' project is saved.
      System.IO.File.WriteAllText(newFilename, _codeBase)
    End If
  End Sub

  Private Sub ExportRaster(exportExtent As Extent)
    ' The template terrain sets the grid, tiling and files of the output.
    Dim allTerrainLayers As List(Of TerrainLayer) = SharedData.RasMapper.TerrainsGroup.FindAllTerrains
    ''Lets export this guy.  If has multiple terrain layers, we ask which one to use.
    If allTerrainLayers.Count = 0 Then
      MessageBox.Show("There are NO Terrain layers for output template - cannot export.", "No Terrain Found",
                      MessageBoxButtons.OK, MessageBoxIcon.Error)
      Exit Sub
    End If
    Dim doAsk As Boolean = True
    Dim templateTerrain As TerrainLayer = allTerrainLayers(0)
    Dim terrainsToChooseFrom As List(Of TerrainLayer) = allTerrainLayers
    ' Terrains used by the layer take priority. With exactly one there is no question; with none,
    ' the user picks among all project terrains, even when only one exists.
    If _terrainLayers.Count > 0 Then
      terrainsToChooseFrom = _terrainLayers
      templateTerrain = _terrainLayers(0)
      If _terrainLayers.Count = 1 Then doAsk = False
    End If
    If doAsk Then
      Dim choose As New SelectFromDropdown(Of String)((From a In terrainsToChooseFrom Select a.TerrainName).ToList, 0) With {.Text = "Select the Terrain layer as a template for output"}
      choose.ShowDialog()
      If Not choose.Success Then Exit Sub
      templateTerrain = terrainsToChooseFrom(choose.cbSelection.SelectedIndex)
    End If


    Dim userMessage As String = ""

    Dim gTiffBaseName As String
    Dim answer As DialogResult

    ' Repeats until the chosen name has no existing outputs or the user agrees to overwrite. "No"
    ' asks for a new name, and "Cancel" ends the export.
    Do
      Dim input As New ShowGetInput("Raster Name", "Enter name for raster:", ShowGetInput.CleanseText(Name, ShowGetInput.TextOrNumber.FileNameText), ShowGetInput.TextOrNumber.FileNameText, Nothing, 0)
      input.ShowDialog()
      If Not input.Success Then Exit Sub
      gTiffBaseName = input.txtInput.Text

      'check for existing files
      Dim existingGTiffFiles As New List(Of String)
      Dim mapBaseFilename As String = GetMapBaseFileName(input.txtInput.Text)
      For i As Integer = 0 To templateTerrain.RasterFileCount - 1
        ' One output per terrain raster file: terrain file "a" and name "Depth" give Calculated
        ' Layers\Depth.a plus the GeoTIFF extension.
        Dim gTiffFilename As String = mapBaseFilename & "." & templateTerrain.RasterFileInfo(i).BaseName & sGeoTiffExtension
        If FileExistsLong(gTiffFilename) Then existingGTiffFiles.Add(System.IO.Path.GetFileName(gTiffFilename))
      Next
      If FileExistsLong(mapBaseFilename & ".vrt") Then
        existingGTiffFiles.Add(System.IO.Path.GetFileName(mapBaseFilename & ".vrt"))
      End If
      If existingGTiffFiles.Count <= 0 Then Exit Do
      userMessage = "The following files already exist: "
      For i As Integer = 0 To existingGTiffFiles.Count - 1
        userMessage &= vbCrLf & existingGTiffFiles(i)
      Next
      userMessage &= vbCrLf & "Would you like to overwrite them?"
      answer = MessageBox.Show(userMessage, "Overwrite Files?", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
      If answer = System.Windows.Forms.DialogResult.Cancel Then
        Exit Sub
      End If
    Loop Until answer = System.Windows.Forms.DialogResult.Yes

    'Now that we have a filename, get the export extents.  
    Using New WaitCursor(SharedData.RasMapper)
      ' The wait cursor covers the modal compute run; the layer and map are redrawn afterwards.
      ExportRasterPopup(gTiffBaseName, exportExtent, templateTerrain)
    End Using

    DrawNode(Nothing)
    SharedData.RASMapperReplot(Nothing)
  End Sub

  ''' <summary>
  ''' Exports the calculated Layer to a tiff inside a modal compute window.
  ''' </summary>
  Public Function ExportRasterPopup(baseName As String, extent As Extent, terrain As TerrainLayer) As Boolean
    Dim success As Boolean = False
    ' The compute window runs the export with a progress reporter; the closure captures its
    ' result.
    SimpleComputeWindow.Compute(
      Sub(reporter)
        success = StoreCalculated(baseName, extent, terrain, reporter)
      End Sub,
      "Exporting Raster", SharedData.RasMapper, False)
    Return success
  End Function

  Private Function GetMapBaseFileName(baseFileName As String) As String
    Dim CalculatedLayersFolder As String = System.IO.Path.Combine(SharedData.RasMapFolder, "Calculated Layers")
    If Not System.IO.Directory.Exists(CalculatedLayersFolder) Then System.IO.Directory.CreateDirectory(CalculatedLayersFolder)
    ' The returned path has no extension; callers append the per-file suffix or ".vrt".
    Return CalculatedLayersFolder & System.IO.Path.DirectorySeparatorChar & baseFileName
  End Function

  ''' <summary>
  '''   Calculates data value for each cell they fall in the template
  '''   raster and store them to a set of GeoTIFF files.
  ''' </summary>
  Public Function StoreCalculated(baseFileName As String, extent As Extent, terrain As TerrainLayer, Optional reporter As Global.Utility.Progress.ProgressReporter = Nothing) As Boolean
    ' Clears ErrorMessage first, so the outcome depends only on whether the private overload sets
    ' a message.
    If reporter Is Nothing Then reporter = Global.Utility.Progress.ProgressReporter.None
    EnsureDataLoaded()
    ErrorMessage = ""
    If terrain Is Nothing Then
      ErrorMessage = "Associated terrain is undefined or unavailable."
      Return False
    End If
    Dim mapBaseFilename As String = GetMapBaseFileName(baseFileName)
    ' The private overload sets the shared pixel cutoff to zero; Finally restores it even when the
    ' export throws.
    Dim saveCutoff As Integer = MeshFV2D.PixelRenderingCutoff
    Try
      StoreCalculated(terrain, extent, mapBaseFilename, reporter)
    Finally
      MeshFV2D.PixelRenderingCutoff = saveCutoff
    End Try
    ' Both outcomes show a message box as well as a reporter message.
    If ErrorMessage = "" Then
      reporter.ReportMessage("Raster file '" & System.IO.Path.GetFileName(mapBaseFilename) & "' created.", Global.Utility.Progress.MessageType.Info)
      MessageBox.Show("Raster file '" & System.IO.Path.GetFileName(mapBaseFilename) & "' created.", "Success", MessageBoxButtons.OK, MessageBoxIcon.Information)
      Return True
    Else
      reporter.ReportMessage("Error Generating raster file: " & ErrorMessage, Global.Utility.Progress.MessageType.Info)
      MessageBox.Show("Error Generating raster file: " & ErrorMessage, "Failure", MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    End If
  End Function

  ''' <summary>
  ''' For each terrain raster file, computes every tile in parallel and writes a GeoTIFF of the same
  ''' size. It then adds a histogram and georeferenced overviews, and finally combines all files
  ''' into a VRT.
  ''' </summary>
  Private Sub StoreCalculated(terrain As TerrainLayer, exportExtent As Extent, mapBaseFilename As String, reporter As Global.Utility.Progress.ProgressReporter)

    'Make sure geometry feature tables are loaded.
    For Each mapAndValue In _mapLayers
      ' This loading runs once on the calling thread, so the parallel tile loop finds the tables
      ' already loaded.
      Dim results As RASResults = mapAndValue.Results
      Dim map2Dflow = results.Geometry.D2FlowArea
      map2Dflow.FeatureTable()
      Dim mapXSSurface = results.Geometry.XSInterpolationSurface
      mapXSSurface.FeatureTable()
      Dim mapXStorageArea = results.Geometry.StorageArea
      mapXStorageArea.FeatureTable()
    Next
    MeshFV2D.PixelRenderingCutoff = 0
    terrain.Level0StitchTIN()

    Dim mutex As Object = New Object

    ' Each file's progress share is its tile count over the total: 30 and 70 tiles give 0.3 and
    ' 0.7.
    Dim terrainFiles As Integer = terrain.RasterFilesTileCount
    Dim filesTileCount As Integer() = terrain.RasterFilesIndividualTileCount
    ''I want the steps here to be proportional to the number of tiles in a file, not the number of files.
    Dim fileProgress(filesTileCount.Count - 1) As Single
    For i As Integer = 0 To fileProgress.Count - 1
      fileProgress(i) = filesTileCount(i) / terrainFiles
    Next

    ' Pool of 65536-element buffers shared by the worker threads under one lock. A returned buffer
    ' is dropped once more than 256 are already pooled.
    Dim dataPools As New Stack(Of Single())
    Dim getArray As New Func(Of Single())(
            Function()
              SyncLock mutex
                If dataPools.Count > 0 Then Return dataPools.Pop
              End SyncLock
              Return New Single(65535) {}
            End Function)
    Dim recycleArray As New Action(Of Single())(
            Sub(buf)
              SyncLock mutex
                If dataPools.Count > 256 Then Return ' Total Dropping of buffer. 256 Tiles / Chunk
                dataPools.Push(buf)
              End SyncLock
            End Sub)

    ' Exporting over Extent.Infinite skips the per-tile extent test entirely.
    Dim doBoundsCheck As Boolean = Not exportExtent.EqualXY(Extent.Infinite)

    Dim e As Stopwatch = Stopwatch.StartNew()

    Dim madeTifs As New List(Of String)

    ' One HDF reader serves every tile read; reads are serialized by synclockTileRead.
    Using terrainH5 As New H5Reader(terrain.SourceFilename)
      For t As Integer = 0 To terrain.RasterFileCount - 1
        Dim terrainFilename As String = mapBaseFilename & "." & terrain.RasterBaseName(t) & sGeoTiffExtension
        If reporter.CancelRequested Then Exit For
        reporter.ReportMessage("Processing Terrain File " & (t + 1).ToString & " of " & terrain.RasterFileCount.ToString, Global.Utility.Progress.MessageType.Info)
        Dim thisFileStart As Integer = GetProgressStartingPoint(fileProgress, t)
        Dim thisChunkReporter As Global.Utility.Progress.ActionProgressReporter = reporter.WithProgressModifier(thisFileStart, fileProgress(t))
        Dim tileIndex As Integer = t
        Dim fileProgressMessage As String = "(Map Generation)"
        ' The handler reads fileProgressMessage when it fires, so later assignments change the
        ' phase label from map generation to histogram to overlays.
        AddHandler thisChunkReporter.ProgressReported, Sub(p) thisChunkReporter.ReportMessage("File " & (tileIndex + 1).ToString & " of " & terrain.RasterFileCount.ToString & ": " & p.ToString & "% processed " & fileProgressMessage, Global.Utility.Progress.MessageType.Verbose)
        Dim synclockTifWrite As Object = New Object
        Dim synclockTileRead As Object = New Object
        Dim synclockTileProcess As Object = New Object
        Dim hasData As Boolean = False
        Dim w As Integer
        Dim h As Integer
        Dim fileExtent As Extent
        ' The output uses the terrain file's width and height, so output tile n lines up with
        ' terrain tile n.
        Using tiffReader As New FloatTiffReader(terrain.RasterFileInfo(t).Filename)

          w = tiffReader.GetImageWidth(0)
          h = tiffReader.GetImageHeight(0)
          tiffReader.GetTileWidth(0)
          tiffReader.GetTileHeight(0)

          Dim numTiles As Integer = tiffReader.GetNumTiles(0)
          Dim noData As Single = tiffReader.GetNoData(0)
          fileExtent = terrain.RasterFileExtent(t)

          Dim tileProcessingComputations1 As TileProcessingEngine
          Dim metadata As New TiffMetadata(Of Single)(noData)
          metadata.Artist = "HEC-RAS"
          Using Writer = New FloatTiffWriter(terrainFilename, w, h, True, metadata, "8", True)

            ' The histogram and overviews get the next two 20% spans, starting at 60 and 80.
            Dim thisChunkTileWriteReporter = thisChunkReporter.WithProgressModifier(0, 0.6F) ' 60% of Raster Processing is actually writing 
            tileProcessingComputations1 = New TileProcessingEngine(Writer, recycleArray, thisChunkTileWriteReporter)
            tileProcessingComputations1.Start()
            Dim parOptions As New Threading.Tasks.ParallelOptions
            ' Up to 32 tile workers run at once; each finished tile goes to the writer engine.
            parOptions.MaxDegreeOfParallelism = 32
            Threading.Tasks.Parallel.For(0, numTiles, parOptions,
                     Sub(n)
                       ' After a cancel, the remaining iterations return at once without queuing
                       ' anything.
                       If reporter.CancelRequested Then Return

                       'The # of tiles that we calculated for each tile isn't sufficient in theory to deplete all data
                       '  since some tiles are nodata.  So, every time we pass a tile, to be safe, we'll wait for the
                       '  number of in process tiles to go low, then we'll be
                       '  guaranteed to have at least that many tiles who don't need work.
                       tileProcessingComputations1.WaitUntilBuffersDeplete(50)

                       ' Grid of tile n in this terrain file at level 0. It is both the
                       ' bounds-test input and the render grid for the script.
                       Dim r As RasterM = terrain.RasterFilePlainTile(tileIndex, 0, n)

                       'Quick bounds checks.  Better to do more expensive checks within the end processing.
                       If doBoundsCheck AndAlso Not r.Overlaps(exportExtent) Then
                         ' save never sending this tile to the raster workers 24% - 14% = 10% CPU savings
                         tileProcessingComputations1.QueueNoDataTile(n)
                         Return
                       End If
                       ' this is 'islandExtent.Intersect(tileRaster)', but does not create a temporary object for each tile, just to use Overlaps
                       If Not terrain.TileHasData(tileIndex, 0, n) OrElse
                          Not GeometryOverlapsTile(r) Then
                         ' Tiles without terrain data, or outside every results geometry, are
                         ' written as NoData without running the script.
                         tileProcessingComputations1.QueueNoDataTile(n)
                         Return ' Skip externally undefined areas
                       End If

                       Dim tileNum = n
                       ' A pooled buffer receives the masked terrain values for this tile.
                       Dim tileItem As Single() = getArray()
                       Dim stitchedTileData As Single() = Nothing
                       ' Both tasks are started and awaited back to back, so each tile reads and
                       ' then processes in order. The two locks let only one worker read and one
                       ' worker compute at any moment.
                       Dim readTileTask As New Threading.Tasks.Task(
                         Sub()
                           SyncLock synclockTileRead
                             terrain.ReadMaskedTile(tileIndex, 0, tileNum, tileItem, terrainH5, tiffReader, synclockTileProcess, Nothing)
                           End SyncLock
                         End Sub)
                       Dim processTileTask As New Threading.Tasks.Task(
                         Sub()
                           SyncLock synclockTileProcess
                             GetValuesUsingTerrainValues(r, stitchedTileData, terrain, tileItem)
                           End SyncLock
                         End Sub)
                       readTileTask.Start()
                       readTileTask.Wait()
                       processTileTask.Start()
                       processTileTask.Wait()
                       ' The terrain buffer goes back to the pool; the computed values are in
                       ' stitchedTileData, which is queued next.
                       recycleArray(tileItem)
                       tileProcessingComputations1.QueueTileForWriting(tileNum, stitchedTileData)
                     End Sub)
            ' Every queued tile must be written before the writer is disposed.
            tileProcessingComputations1.WaitForExit()
            ' Decides whether the file is kept and finished or deleted as empty.
            hasData = Writer.RasterHasData
          End Using
        End Using
        If reporter.CancelRequested Then
          ' The partial file is recorded so the cancel cleanup below deletes it.
          madeTifs.Add(terrainFilename)
          Exit For
        End If

        If hasData Then
          madeTifs.Add(terrainFilename)
          Dim addoReporter As Global.Utility.Progress.ActionProgressReporter = thisChunkReporter.WithProgressModifier(60, 0.2F)
          fileProgressMessage = "(Computing Histogram)"
          AddHistogram(terrainFilename, Nothing, addoReporter.AsAction, Function() addoReporter.CancelRequested)
          If reporter.CancelRequested Then
            Exit For
          End If
          'The ability to halt the progress reporter during GDAL execution occurs 
          '  automatically when using a GDAL console progress parser.
          Dim gdalProgress = thisChunkReporter.WithProgressModifier(80, 0.2F).ListenToGDALConsole
          fileProgressMessage = "(Adding Overlays)"
          'Synchronized and NotInheritable so that it cannot change mid call.  So, if you change the terrain to draw 3 sec data, when
          '   it checks to see if it can call it again, it won't be able to.
          SyncLock synclockTifWrite
            ' Georeferences from the file's top-left corner (MinX, MaxY) and cell size, and builds
            ' overviews.
            AddSRSGeorefAddo(terrainFilename, w, h, fileExtent.MinX, fileExtent.MaxY, terrain.RasterFileCellSize(t), False, AddressOf gdalProgress.ReportStdOut, Nothing, Nothing) 'AddressOF needed so that we don't implicitly have a Double Cast.
          End SyncLock
        Else
          thisChunkReporter.ReportMessage("File " & terrainFilename.InSingleQuotes & " has zero data, removing...", Global.Utility.Progress.MessageType.Info)
          ' Empty files are removed so that the VRT lists only files with data.
          System.IO.File.Delete(terrainFilename)
        End If
        thisChunkReporter.ReportProgress(100)
      Next
    End Using
    Dim vrtFilename As String = mapBaseFilename & ".vrt"


    If reporter.CancelRequested Then
      reporter.ReportMessage("Cancelling...", Global.Utility.Progress.MessageType.Info)
      ' Cancel cleanup deletes every output made so far, ignoring files that cannot be deleted.
      For Each gtfile In madeTifs
        Try
          If FileExistsLong(gtfile) Then System.IO.File.Delete(gtfile)
        Catch ex As Exception

        End Try
      Next
      Try
        If FileExistsLong(vrtFilename) Then System.IO.File.Delete(vrtFilename)
      Catch ex As Exception

      End Try
    Else
      If madeTifs.Count > 0 Then
        ' The VRT mosaics all kept tiles under the base name; the public overload reports success
        ' because ErrorMessage stays empty.
        InterpolatedLayer.CreateVRT(madeTifs.ToArray, vrtFilename, Nothing)
        madeTifs.Add(vrtFilename)
      Else
        ' This message makes the public overload report failure.
        ErrorMessage = "No files were created (all cells were NoData)"
      End If
      reporter.ReportProgress(100)
      e.Stop()
    End If
  End Sub

  ''' <summary>
  ''' Sums the rounded percentage shares of all earlier files: shares 0.3 and 0.7 give 0 for the
  ''' first file and 30 for the second.
  ''' </summary>
  Private Function GetProgressStartingPoint(fileProgress As Single(), t As Integer) As Integer
    Dim startingPoint As Integer = 0
    For i As Integer = 0 To t - 1
      startingPoint += CInt(fileProgress(i) * 100)
    Next
    Return startingPoint
  End Function

  ''' <summary>
  '''  Returns true if any of the results geometry overlaps the raster tile.  Used to determine if the raster tile will be calculated.
  ''' </summary>
  Public Function GeometryOverlapsTile(tileRaster As RasterM) As Boolean
    ' A layer of terrains and rasters only has no geometry to limit it, so every tile is calculated.
    If _mapLayers.Count = 0 Then Return True
    ' One overlapping results geometry is enough for the tile to be computed.
    For Each ml In _mapLayers
      If ml.Results.Geometry.Overlaps(tileRaster) Then Return True
    Next
    Return False
  End Function

#End Region

End Class
