' Presents a plan's HDF5 results file as a map layer whose children are one geometry layer and any
' number of result map layers, and answers reads from that file. LoadFileStructure works out which
' run type the file holds (unsteady, quasi-unsteady, steady or uncertainty) and loads the time
' profiles that the profile properties read. It keys on the file's write time, so repeated calls
' reopen the file only after it changes. A file watcher reloads structure and geometry on the UI
' thread, clears shared caches and pulls child map profile indices back into range. Map values
' come from renderer classes chosen by map type, and unsteady time series are read from a
' post-processed companion file that is generated the first time a dataset is asked for.
Imports System.IO
Imports Geospatial.GDALAssist
Imports H5Assist
Imports Utility.Extensions.LINQ
Imports RasMapperLib.Extensions
Imports RasMapperLib.Render
Imports Utility.Progress
Imports RasMapperLib.Utility
Imports RasMapperLib.Mapping
Imports RasMapperLib.Names.ResultsDatasets.Unsteady

Partial Public Class RASResults
    Inherits RasMapperLib.Layer

#Region " Results/Attributes and Dataset Names "

    ' environment
    Public Const sWaterSurface As String = "/Water Surface"
    ''' <summary>
    ''' The leading-slash names are suffixes that the path constants below join onto a group and a
    ''' feature kind. For example, sUnsteadySummaryXSMaxWaterSurface becomes
    ''' Results/Unsteady/Output/Output Blocks/Base Output/Summary Output/Cross Sections/Maximum
    ''' Water Surface.
    ''' </summary>
    Public Const sMaxWaterSurface As String = "/Maximum Water Surface"
    Public Const sMinWaterSurface As String = "/Minimum Water Surface"
    Public Const sMaxChannelVelocity As String = "/Maximum Channel Velocity"
    ''' <summary>
    ''' Unlike the suffixes around them, these three names have no leading slash, and no path
    ''' constant in this file is built from them.
    ''' </summary>
    Public Const sIncreasingValues As String = "Increasing Regions Values"
    Public Const sIncreasingInfo As String = "Increasing Regions Info"
    Public Const sIncreasingMinMaxWS As String = "Increasing Regions Min Max WS"
    Public Const sDepth As String = "/Depth"
    Public Const sFlow As String = "/Flow"
    Public Const sFaceVelocity As String = "/Face Velocity"
    Public Const sMaxFaceVelocity As String = "/Maximum Face Velocity"
    Public Const sMinFaceVelocity As String = "/Minimum Face Velocity"
    Public Const sNodeXVelocity As String = "/Node X Vel"
    Public Const sNodeYVelocity As String = "/Node Y Vel"
    Public Const sCrossSections As String = "/Cross Sections"
    Public Const sSedXS As String = "/Cross Section SE"
    Public Const sStorageAreas As String = "/Storage Areas"
    Public Const sD2FlowAreas As String = "/2D Flow Areas"

    ''' <summary>
    ''' Group paths are relative to the HDF root and have no leading slash. LoadFileStructure tests
    ''' sResultsUnsteady, then Results/Sediment, then sResultsSteady, then sUncertaintyAnalysisGroup
    ''' to decide the run type.
    ''' </summary>
    Public Const sResults As String = "Results"
    Public Const sResultsUnsteady As String = "Results/Unsteady"
    Public Const sResultsSteady As String = "Results/Steady"
    Public Const sResultsUnsteadySummary As String = "Results/Unsteady/Summary"
    Public Const sResultsSteadySummary As String = "Results/Steady/Summary"
    Public Const sUnsteadyOutputBlocks As String = "Results/Unsteady/Output/Output Blocks"
    Public Const sUnsteadyBaseOutput As String = "Results/Unsteady/Output/Output Blocks/Base Output"
    Public Const sUnsteadyDSSHydrographOutput As String = "Results/Unsteady/Output/Output Blocks/DSS Hydrograph Output"
    Public Const sUnsteadyDSSProfileOutput As String = "Results/Unsteady/Output/Output Blocks/DSS Profile Output"
    Public Const sSteadyBaseGroup As String = "Results/Steady/Output/Output Blocks/Base Output"

    ''' <summary>
    ''' This holds the same path as sUnsteadyOutputBlocks. LoadFileStructure reads unsteady sediment
    ''' profile times from the base group on the next line, and the presence of that group is what
    ''' marks a file as unsteady sediment.
    ''' </summary>
    Public Const sUnsteadySedimentOutputBlocksGroup As String = "Results/Unsteady/Output/Output Blocks"
    Public Const sUnsteadySedimentBaseGroup As String = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series"
    Public Const sUnsteadySedimentCrossSectionsAll As String = "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series/Cross Sections"
    Public Const sUnsteadySedimentXSBaseGroup As String = "Results/Unsteady/Output/Output Blocks/Sediment SE/Sediment Time Series"
    ''' <summary>
    ''' The concatenation gives Results/Unsteady/Output/Output Blocks/Sediment SE/Sediment Time
    ''' Series/Cross Section SE.
    ''' </summary>
    Public Const sUnsteadySedimentXSOutput As String = sUnsteadySedimentXSBaseGroup + "/Cross Section SE"

    Public Const sQuasiSedimentOutputBlockGroup As String = "Results/Sediment/Output Blocks"
    Public Const sQuasiSedimentBaseGroup As String = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series"
    ''' <summary>
    ''' This points at the Sediment SE time series group. LoadFileStructure reads it as the
    ''' quasi-unsteady cross-section profile times. FillTreeViewSediment uses a separate literal
    ''' path for the quasi-unsteady Cross Sections group.
    ''' </summary>
    Public Const sQuasiSedimentCrossSectionsAll As String = "Results/Sediment/Output Blocks/Sediment SE/Sediment Time Series"
    Public Const sQuasiSedimentXSOutput As String = sQuasiSedimentCrossSectionsAll + "/Cross Section SE"

    ''' <summary>
    ''' Summary datasets hang off the base output block. The constants below append a feature kind
    ''' and then a variable to this group.
    ''' </summary>
    Public Const sUnsteadySummaryGroup As String = sUnsteadyBaseOutput + "/Summary Output"

    ''' <summary>
    ''' Readers in this file always take row 0 of these summary datasets and pick the feature by
    ''' column. For example, ReadXS_WSEL with Integer.MaxValue reads column xsID of row 0 here.
    ''' </summary>
    Public Const sUnsteadySummaryXSMaxWaterSurface As String = sUnsteadySummaryGroup + sCrossSections + sMaxWaterSurface
    Public Const sUnsteadySummaryXSMinWaterSurface As String = sUnsteadySummaryGroup + sCrossSections + sMinWaterSurface
    Public Const sUnsteadySummaryXSMaxVelocity As String = sUnsteadySummaryGroup + sCrossSections + sMaxChannelVelocity
    Public Const sUnsteadySummarySAMaxWaterSurface As String = sUnsteadySummaryGroup + sStorageAreas + sMaxWaterSurface
    Public Const sUnsteadySummarySAMinWaterSurface As String = sUnsteadySummaryGroup + sStorageAreas + sMinWaterSurface
    Public Const sUnsteadySummaryD2Group As String = sUnsteadySummaryGroup + sD2FlowAreas

    ''' <summary>
    ''' Time series datasets store a profile per row and a feature per column. XSOutputVariables
    ''' relies on this layout when it keeps only datasets sized profile count by cross-section
    ''' count.
    ''' </summary>
    Public Const sUnsteadyProfileGroup As String = sUnsteadyBaseOutput + "/Unsteady Time Series"
    Public Const sUnsteadyProfileXSWaterSurface As String = sUnsteadyProfileGroup + sCrossSections + sWaterSurface
    Public Const sUnsteadyProfileSAWaterSurface As String = sUnsteadyProfileGroup + sStorageAreas + sWaterSurface
    Public Const sUnsteadyProfileSAFlow As String = sUnsteadyProfileGroup + sStorageAreas + sFlow
    Public Const sUnsteadyProfileD2Group As String = sUnsteadyProfileGroup + sD2FlowAreas
    Public Const sUnsteadyProfileXSFlow As String = sUnsteadyProfileGroup + sCrossSections + sFlow
    Public Const sUncertaintyAnalysisGroup As String = "Results/Uncertainty Analysis"
    ''' <summary>
    ''' When the uncertainty group is present, this cross-section path is passed to
    ''' TimeProfile.ReadUncertainty to obtain the profiles.
    ''' </summary>
    Public Const sUncertaintyAnalysisXSWaterSurface As String = sUncertaintyAnalysisGroup + sCrossSections

    ''' <summary>
    ''' Steady results keep one row per profile. ReadXS_WSEL reads row profileIdx of
    ''' sSteadyProfileXSWaterSurface for a steady plan.
    ''' </summary>
    Public Const sSteadyProfileGroup As String = sSteadyBaseGroup + "/Steady Profiles"
    Public Const sSteadyProfileXSWaterSurface As String = sSteadyProfileGroup + sCrossSections + sWaterSurface
    Public Const sSteadyProfileSAWaterSurface As String = sSteadyProfileGroup + sStorageAreas + sWaterSurface
    ''' <summary>
    ''' &amp; and + give the same string here because both operands are String constants.
    ''' </summary>
    Public Const sSteadyProfileD2Group As String = sSteadyProfileGroup & sD2FlowAreas
    Public Const sSteadyProfileXSFlow As String = sSteadyProfileGroup + sCrossSections + sFlow


    ''' <summary>
    ''' H5ReadStringColumn reads this dataset into _sedimentGrainClasses whenever either sediment
    ''' group is found.
    ''' </summary>
    Public Const sSedimentGrainClassNames As String = "Event Conditions/Sediment/Grain Class Names"


    ''' <summary>
    ''' The plan information group supplies the plan name, short ID, computation time step and the
    ''' attribute list shown in the properties window. The two attribute names are read from the
    ''' unsteady cross-section water surface dataset by TryGetMinMaxWS.
    ''' </summary>
    Private Const sPlanInformationGroupName As String = "Plan Data/Plan Information"
    Private Const MinimumCrossSectionWSAttribute As String = "Minimum Value of Data Set"
    Private Const MaximumCrossSectionWSAttribute As String = "Maximum Value of Data Set"

#End Region

    ' Initial Conditions
    Public UseInitialConditions As Boolean = False, ApproachFactor As Single = 0.5, NumberIterations As Integer = 1000

    Public Shared MinWSPlotTolerance As Single = 0.001



    ' Temporary toggle here to try out face centroid adjustment in DepthRenderer
    Public Shared UseFaceCentroidAdjustment As Boolean = False

    ''' <summary>
    ''' Shared by every results layer. The debug context menu flips this flag and shows its current
    ''' value in the item text.
    ''' </summary>
    Public Shared UsePixelByPixelDV As Boolean = True

    ''' <summary>
    ''' Holds the source file's last write time from the last successful structure load.
    ''' LoadFileStructure compares against it to skip re-reading. Every failed load resets it to the
    ''' default Date, so the next call retries.
    ''' </summary>
    Private _structureTime As Date = Nothing

    ''' <summary>
    ''' Run type flags, set by LoadFileStructure. Only the branch taken for the detected group sets
    ''' its flag, and the sediment check that follows can also set the quasi-unsteady flag. The
    ''' profile index rules, AddMap, AvailableMapTypes and the public flag properties read them.
    ''' </summary>
    Private _steadyHydraulics As Boolean = False
    Private _quasiUnsteadyHydraulics As Boolean = False
    Private _unsteadyHydraulics As Boolean = False
    Private _unsteadySediment As Boolean = False
    Private _uncertaintyAnalysis As Boolean = False

    ''' <summary>
    ''' Time profiles read from the file. _timeProfiles backs ProfileNames, ProfileCount, the dates
    ''' and the simulation times. UnsetTimeProfiles replaces all five with new, empty instances
    ''' whenever a load fails.
    ''' </summary>
    Private _timeProfiles As TimeProfile
    Private _dssHydrographTimes As TimeProfile
    Private _dssProfileTimes As TimeProfile
    Private _sedimentProfiles As TimeProfile
    Private _sedimentXSProfiles As TimeProfile

    ''' <summary>
    ''' EnsureGeometry creates the geometry and inserts it as the first child node.
    ''' OnSourceFileChanged removes and clears it so that a fresh one is built from the changed
    ''' file.
    ''' </summary>
    Property Geometry As RASGeometry

    ''' <summary>
    ''' Time Series output information as written into the results file
    '''  </summary>
    ''' <remarks>
    ''' The time series output may have been subsampled from the actual unsteady
    ''' computation time.  So this information indicates actual intervals and
    ''' times stored in the results for display.
    ''' </remarks>
    Public ReadOnly Property BaseOutputTimes As TimeProfile
        Get
            Return _timeProfiles
        End Get
    End Property

    ''' <summary>
    ''' Only the unsteady branch of LoadFileStructure assigns the DSS hydrograph and profile times.
    ''' Other run types keep the previous value, which is Nothing on a layer whose first load
    ''' succeeded as steady.
    ''' </summary>
    Public ReadOnly Property DSSHydrographOutputTimes As TimeProfile
        Get
            Return _dssHydrographTimes
        End Get
    End Property

    Public ReadOnly Property DSSProfileOutputTimes As TimeProfile
        Get
            Return _dssProfileTimes
        End Get
    End Property

    ''' <summary>
    ''' For quasi-unsteady files this returns the same object as BaseOutputTimes.
    ''' </summary>
    Public ReadOnly Property SedimentProfiles As TimeProfile
        Get
            Return _sedimentProfiles
        End Get
    End Property

    Public ReadOnly Property SedimentXSProfiles As TimeProfile
        Get
            Return _sedimentXSProfiles
        End Get
    End Property

    ''' <summary>
    ''' Only ReadUnitsSystem assigns this flag, and it only ever sets it to True, so it stays False
    ''' until a label of SI or SI Units is read.
    ''' </summary>
    Private _SIUnits As Boolean

    ''' <summary>
    ''' An empty label means the units attribute hasn't been read yet. UnitsSystemLabel and SIUnits
    ''' call ReadUnitsSystem on every access while it stays empty.
    ''' </summary>
    Private _UnitsSystemLabel As String = ""

    ''' <summary>
    ''' FlowDistributionData for steady profile results.
    ''' </summary>
    ''' <remarks>Flow distribution certainly is more than just these member variables 
    ''' but these are the most commonly used.  If we add more abilities over time 
    ''' like incremental distributions or something then this is the place that needs 
    ''' to change to access those so that the class interface can remain low y ada yada
    ''' like it's doing now.</remarks>
    Private _flowDistribution As RasMapperLib.Render.FlowDistributionData = Nothing

    ''' <summary>
    ''' Grain class names, indexed from 0. FillTreeViewSediment looks up grain class number g at
    ''' index g - 1.
    ''' </summary>
    Private _sedimentGrainClasses As String() = Nothing

    Private _fileUpToDate As Boolean

#Region " Layer Specification "
    ''' <summary>
    ''' Created on first use by GetPostProcessor and then reused for the life of the layer.
    ''' </summary>
    Private _postProcessor As PostProcessor

    ''' <summary>
    ''' Parameterless constructor for layers restored from XML. It does no setup; XMLLoadMetadata
    ''' loads the structure, and XMLLoadChildren adds the geometry, the default maps and the
    ''' watcher.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(filename As String)
        ' The layer name is the plan short ID stored in the file, or an empty string when the file
        ' is missing or unreadable.
        MyBase.New(PlanShortID(filename), filename)

        ' Order matters here. The structure load may set ErrorMessage, then EnsureGeometry can
        ' overwrite it with the geometry's error, and only then are the tooltip and the watcher
        ' set.
        LoadFileStructure()

        EnsureGeometry()

        ToolTipText = PlanTitle(SourceFilename)

        AttachFileSystemWatcher()
    End Sub

    Private _watcher As IO.FileSystemWatcher

    ''' <summary>
    ''' Any previous watcher is unhooked and disposed first, so calling this again after XML loading
    ''' doesn't leave two watchers firing reloads. The new watcher filters on the exact file name in
    ''' its folder and reacts to Changed and Created, so either rewriting or recreating the results
    ''' file triggers OnSourceFileChanged. Nothing is watched when the filename is empty or its
    ''' folder doesn't exist.
    ''' </summary>
    Private Sub AttachFileSystemWatcher()
        If _watcher IsNot Nothing Then
            RemoveHandler _watcher.Changed, AddressOf OnSourceFileChanged
            RemoveHandler _watcher.Created, AddressOf OnSourceFileChanged
            _watcher.EnableRaisingEvents = False
            _watcher.Dispose()
            _watcher = Nothing
        End If

        If Not String.IsNullOrEmpty(SourceFilename) Then
            Dim dirname = IO.Path.GetDirectoryName(SourceFilename)
            If IO.Directory.Exists(dirname) Then
                _watcher = New System.IO.FileSystemWatcher()
                _watcher.Path = dirname
                _watcher.Filter = IO.Path.GetFileName(SourceFilename)
                _watcher.EnableRaisingEvents = True
                AddHandler _watcher.Changed, AddressOf OnSourceFileChanged
                AddHandler _watcher.Created, AddressOf OnSourceFileChanged
            End If
        End If
    End Sub

    ''' <summary>
    ''' FileSystemWatcher raises its events on a thread-pool thread, so the reload is marshalled
    ''' through SharedData.RasMapper.Invoke. It is skipped entirely when RasMapper is Nothing. A
    ''' single rewrite can raise several Changed events, and each one runs this whole block.
    ''' </summary>
    Private Sub OnSourceFileChanged(src As Object, e As IO.FileSystemEventArgs)
        SharedData.RasMapper?.Invoke(
            Sub()
                '1. Reload metadata and geometries
                Nodes.Remove(Geometry)
                ' Clearing Geometry makes EnsureGeometry build a new RASGeometry from the changed
                ' file and insert it at position 0, replacing the node just removed.
                Geometry = Nothing
                ' An error of the file as it stood before (e.g. not yet computed) is not kept.
                ErrorMessage = ""
                LoadFileStructure()
                EnsureGeometry()

                '3. Clear all caches
                SharedData.ClearAllCaches()

                '2. Check each child layer of this result (RASResultsMap) for active profiles.
                '   Reset invalid profile indicies:
                '   - profileindex = profilecount (12345 = 5)
                '   - Lowest profileindex is 0.
                '   - int.MinValue => min
                '   - int.MaxValue => max
                '   - If results are steady, there is no Min/Max.
                For Each layer In ChildrenOfType(Of RASResultsMap)
                    Dim pIndex = layer.ProfileIndex
                    ' The Max and Min sentinels are kept unless the results are steady. -1 and any
                    ' other index at or past the new profile count go back to profile 0. For
                    ' example, with 5 profiles an index of 5 becomes 0.
                    Dim isMinMax = (pIndex = Integer.MinValue) OrElse (pIndex = Integer.MaxValue)
                    If (isMinMax AndAlso _steadyHydraulics) OrElse (pIndex = -1) OrElse (Not isMinMax AndAlso pIndex >= ProfileCount) Then
                        'setting the properties will fire events... tree views, viewing extents, animation toolbars will update automatically.
                        layer.ProfileIndex = 0
                    End If
                Next

                ' This refresh runs only after every child map's ProfileIndex is final, so the
                ' animation controls see the reset indices.
                SharedData.RasMapper.RefreshAnimationAndOverlays()

                '4. Refresh everything in all maps.
                SharedData.RASMapperReplot(Nothing)
            End Sub
            )
    End Sub

    ''' <summary>
    ''' Get Post Processor for this plan
    ''' </summary>
    Public Function GetPostProcessor() As PostProcessor
        ' Created on first call; every ReadUnsteadyTimeSeries overload shares this one post
        ' processor and its output file.
        If _postProcessor Is Nothing Then
            _postProcessor = New PostProcessor(Me)
        End If
        Return _postProcessor
    End Function

    Public Overrides ReadOnly Property DefaultLayerName As String = "Result"
#End Region

#Region " XML Loading Routines "

    ''' <summary>
    ''' The structure is loaded here rather than in the parameterless constructor. A layer restored
    ''' from XML therefore reads its run type and profiles once the base metadata and symbology are
    ''' in place.
    ''' </summary>
    Protected Overrides Sub XMLLoadMetadata(xmlLayer As Xml.XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)

        Me.Symbology = Symbology.GetUserDefinedSymbology(Me)

        LoadFileStructure()
    End Sub

    Protected Overrides Sub XMLLoadChildren(xmlEl As Xml.XmlElement)
        ' Each child is dispatched on its XML type name. Result maps are rebuilt with this layer
        ' as their parent, the geometry element is held back until after the loop, and anything
        ' else goes to the generic layer factory. A child that throws is dropped silently so the
        ' remaining children still load.
        Dim layers As Xml.XmlNodeList = xmlEl.SelectNodes("Layer")
        Dim xmlGeom As Xml.XmlNode = Nothing
        For Each layerEl As Xml.XmlNode In layers
            Try
                Select Case GetTypeNameFromXML(layerEl).ToLowerInvariant
                    Case "rasresultsmap"
                        Dim mapLayer As New RASResultsMap(Me)
                        mapLayer.XMLLoad(layerEl)
                        Nodes.Add(mapLayer)
                    Case "rasgeometry"
                        xmlGeom = layerEl
                    Case Else
                        Dim l As RasMapperLib.Layer = LoadLayerNew(layerEl)  ' unknown child type, go to base factory
                        If l IsNot Nothing Then Nodes.Add(l)
                End Select
            Catch ex As Exception
            End Try
        Next
        ' The geometry is restored from its saved element only if none exists yet. Default maps
        ' are then added for any of the three standard types the saved project lacked.
        EnsureGeometry(xmlGeom)
        EnsureDefaultMaps()
        ToolTipText = PlanTitle(SourceFilename)

        AttachFileSystemWatcher()
    End Sub

    ''' <summary>
    ''' Scans only direct children of type RASResultsMap and adds at most one map for each type
    ''' found missing. For example, a project holding only a depth map gains a velocity map and an
    ''' elevation map.
    ''' </summary>
    Public Sub EnsureDefaultMaps()
        Dim needsDepth As Boolean = True
        Dim needsVelocity As Boolean = True
        Dim needsTerrain As Boolean = True

        For Each mapLayer As RASResultsMap In ChildrenOfType(Of RASResultsMap)()
            Dim mt As Mapping.MapTypes = mapLayer.MapType
            If mt = MapTypes.Depth Then
                needsDepth = False
            ElseIf mt = MapTypes.Velocity Then
                needsVelocity = False
            ElseIf mt = MapTypes.Elevation Then
                needsTerrain = False
            End If
        Next

        'if RAS Results HDF doesn't have a map for one of these types, add it.
        If needsDepth Then AddMap(Mapping.MapTypes.Depth)
        If needsVelocity Then AddMap(Mapping.MapTypes.Velocity)
        If needsTerrain Then AddMap(Mapping.MapTypes.Elevation)

    End Sub

    ''' <summary>
    ''' A new map starts at profile 0 for steady results and at the maximum profile for every other
    ''' run type.
    ''' </summary>
    Private Sub AddMap(mt As Mapping.MapTypes)
        Dim mapLayer As New RASResultsMap(Me, mt)

        If _steadyHydraulics Then
            'Steady always shows profile index "0" apparently
            mapLayer.ProfileIndex = 0
        Else
            'Default to max profile
            mapLayer.SetToMaxProfile()
        End If

        Nodes.Add(mapLayer)
    End Sub

#End Region

#Region " Load Structure of Results "

    ''' <summary>
    ''' Geometry must already exist here; it is brought up to date before the results structure.
    ''' </summary>
    Public Sub EnsureDataMatchesCurrentFileData()
        'Note: LoadFileStructure() will check with SourceFileDate before re-loading.
        '      (ie, avoid loading the structure if it hasn't changed)
        Geometry.EnsureDataMatchesCurrentFileData()
        LoadFileStructure()
    End Sub

    ''' <summary>
    ''' Called on every failed load so the profile properties read empty TimeProfile objects rather
    ''' than profiles left over from an earlier load.
    ''' </summary>
    Private Sub UnsetTimeProfiles()
        _timeProfiles = New TimeProfile
        _sedimentProfiles = New TimeProfile
        _sedimentXSProfiles = New TimeProfile
        _dssHydrographTimes = New TimeProfile
        _dssProfileTimes = New TimeProfile
    End Sub

#Region " ReadingTimeProfiles and geometry stored in the HDF "

    ''' <summary>
    ''' Make sure there is one geometry object for this results data.  If not, look for it in the file itself, and
    ''' if it doesn't exist, just create a default blank one.
    ''' </summary>
    ''' <param name="xml"></param>
    ''' <remarks>
    ''' The programmer should make sure to call this whenever the data structure changes such as when
    ''' new refs are added or something.
    ''' </remarks>
    Private Sub EnsureGeometry(Optional xml As Xml.XmlElement = Nothing)
        ' A geometry is built only once. When an XML element is supplied it is restored from that
        ' element; otherwise it is left as its constructor made it.
        If Geometry Is Nothing Then
            Geometry = New RASGeometry(Me)
            If xml IsNot Nothing Then
                Geometry.XMLLoad(xml)
            End If
        End If

        ' Inserting at index 0 puts the geometry above every result map in the child list.
        If Not Nodes.Contains(Geometry) Then
            Nodes.Insert(0, Geometry)
        End If
        ' A non-empty geometry error replaces the layer's error message; an empty one leaves the
        ' current message untouched.
        If Geometry.ErrorMessage <> "" Then
            Me.ErrorMessage = Geometry.ErrorMessage
        End If
    End Sub

    ''' <summary>
    ''' Reads out the basic structure of this results file data, and sets member variables to indicate
    ''' what kind of file structure it is.  Different from just calling EnsureDataMatches... or constructor,
    ''' this doesn't call the geometry reading part, it just looks at the basic structure of the results
    ''' time series outputs.
    ''' </summary>
    ''' <remarks>
    ''' Will just silently ignore when there is no result to load.  Mainly to avoid exceptions or crashes when the
    ''' results file is just missing, before giving the programmer a chance to check and print a nice message to 
    ''' the user in some meaningful location in the UI.
    ''' </remarks>
    Public Function LoadFileStructure() As Boolean
        ' A missing file clears the recorded write time and every time profile, and reports the
        ' missing path through ErrorMessage.
        If Not SourceFileExists Then
            _structureTime = Nothing
            UnsetTimeProfiles()
            ErrorMessage = SourceFilename + " does not exist."
            Return False
        End If

        ' Cheap early exit: the structure is re-read only when the file's last write time differs
        ' from the one recorded by the last successful load. After a failure the recorded value is
        ' the default Date, which doesn't match the existing file's time, so the load runs again.
        If _structureTime = File.GetLastWriteTime(SourceFilename) Then Return True
        Using reader As New H5Reader(SourceFilename)
            Try
                ' The display name falls back to a bad-file label when the plan information group
                ' is missing.
                Dim planName As String = "Unknown Result (Bad file)"
                If reader.ExistsAsGroup(sPlanInformationGroupName) Then
                    reader.ReadAttributeScalar(Of String)(sPlanInformationGroupName, "Plan Name", planName)
                End If
                SetDisplayName(planName)

                ' 'Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series'

                If reader.ExistsAsGroup(sResultsUnsteady) Then
                    _unsteadyHydraulics = True
                    ' Only the base output times are required. The DSS and sediment times below
                    ' are stored without a Nothing check.
                    _timeProfiles = TimeProfile.ReadUnsteady(reader, sUnsteadyProfileGroup)
                    If _timeProfiles Is Nothing Then
                        Throw New BadFileException("Malformed Unsteady Results dataset (couldn't read 'Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series').")
                    End If

                    _dssHydrographTimes = TimeProfile.ReadUnsteady(reader, sUnsteadyDSSHydrographOutput + "/Unsteady Time Series")
                    _dssProfileTimes = TimeProfile.ReadUnsteady(reader, sUnsteadyDSSProfileOutput + "/Unsteady Time Series")

                    _sedimentProfiles = TimeProfile.ReadUnsteady(reader, sUnsteadySedimentBaseGroup)
                    _sedimentXSProfiles = TimeProfile.ReadUnsteady(reader, sUnsteadySedimentXSBaseGroup)

                ElseIf reader.ExistsAsGroup("Results/Sediment") Then
                    ' For quasi-unsteady runs the sediment time series group serves as the base
                    ' profile times, so SedimentProfiles and BaseOutputTimes share one object.
                    _quasiUnsteadyHydraulics = True
                    _timeProfiles = TimeProfile.ReadUnsteady(reader, sQuasiSedimentBaseGroup)
                    If _timeProfiles Is Nothing Then Throw New BadFileException("Malformed Quasi-Unsteady Results dataset.")
                    _sedimentProfiles = _timeProfiles
                    _sedimentXSProfiles = TimeProfile.ReadUnsteady(reader, sQuasiSedimentCrossSectionsAll)

                ElseIf reader.ExistsAsGroup(sResultsSteady) Then
                    _steadyHydraulics = True
                    ' Steady files read their profiles with ReadSteady. As in the other branches,
                    ' a Nothing result throws BadFileException, and the Catch below turns that
                    ' into a failed load.
                    _timeProfiles = TimeProfile.ReadSteady(reader, sSteadyProfileGroup)

                    If _timeProfiles Is Nothing Then
                        Throw New BadFileException("Malformed Steady Results dataset.")
                    End If

                ElseIf reader.ExistsAsGroup(sUncertaintyAnalysisGroup) Then
                    _uncertaintyAnalysis = True
                    _timeProfiles = TimeProfile.ReadUncertainty(reader, sUncertaintyAnalysisXSWaterSurface)
                    If _timeProfiles Is Nothing Then
                        Throw New BadFileException("Malformed Uncertainty Results dataset.")
                    End If
                End If
                ' Sediment detection runs independently of the hydraulics branch above. The grain
                ' class names start as a one-element array holding Nothing, and they stay that way
                ' when the names dataset is absent.
                If reader.ExistsAsGroup(sUnsteadySedimentBaseGroup) Then
                    _unsteadySediment = True
                    ReDim _sedimentGrainClasses(0)
                    If reader.ExistsAsDataset(sSedimentGrainClassNames) Then
                        H5ReadStringColumn(reader, sSedimentGrainClassNames, _sedimentGrainClasses)
                    End If
                ElseIf reader.ExistsAsGroup(sQuasiSedimentBaseGroup) Then
                    _quasiUnsteadyHydraulics = True
                    ReDim _sedimentGrainClasses(0)
                    If reader.ExistsAsDataset(sSedimentGrainClassNames) Then
                        H5ReadStringColumn(reader, sSedimentGrainClassNames, _sedimentGrainClasses)
                    End If
                End If

                ' Only these four run types record the write time and report success. Every other
                ' structure clears the time profiles and sets ErrorMessage.
                If _unsteadyHydraulics OrElse _steadyHydraulics OrElse _quasiUnsteadyHydraulics OrElse _uncertaintyAnalysis Then
                    ' The write time is recorded only on this success path, so the early exit
                    ' above applies to recognised structures alone.
                    _structureTime = File.GetLastWriteTime(SourceFilename)
                    Return True
                End If

                _structureTime = Nothing
                UnsetTimeProfiles()
                ErrorMessage = "Unknown structure in " + SourceFilename
                Return False

            Catch exc As Exception
                ' Any read failure or BadFileException ends here. Its message becomes
                ' ErrorMessage, and the structure is reset so the next call re-reads the file.
                ErrorMessage = exc.Message
                _structureTime = Nothing
                UnsetTimeProfiles()
                Return False
            End Try
        End Using
    End Function

    ''' <summary>
    ''' A read failure is swallowed and leaves the label empty. That empty label makes every later
    ''' access to UnitsSystemLabel or SIUnits try the read again.
    ''' </summary>
    Private Sub ReadUnitsSystem()
        Using reader As New H5Reader(SourceFilename)
            Try
                reader.ReadAttributeScalar(Of String)("/", "Units System", _UnitsSystemLabel)
            Catch exc As Exception

            End Try
        End Using

        ' Only the exact labels SI and SI Units switch to SI. Any other label, including an empty
        ' one, leaves _SIUnits False.
        If _UnitsSystemLabel = "SI" OrElse _UnitsSystemLabel = "SI Units" Then _SIUnits = True
    End Sub

    ''' <summary>
    ''' "Encroached" cross section station = top width states ( 2 for each XS )
    ''' Tuple(XS)=(Station Left, Station Right)    ' index by these values.
    ''' </summary>
    ''' <param name="profile"></param>
    ''' <returns></returns>
    Public Function ReadXSEncroachments(Optional profile As Integer = 0) As Tuple(Of Single, Single)()
        ' Steady encroachments vary by profile: each dataset has one row per profile and one
        ' column per cross section. Row profile therefore gives the station pairs for every cross
        ' section. Nothing is returned when either dataset is missing.
        If SteadyHydraulics Then
            'The configuration here may not be the same as unsteady.
            Dim leftDatasetPath As String = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Additional Variables/Encroachment Station Left"
            Dim rightDatasetPath As String = "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles/Cross Sections/Additional Variables/Encroachment Station Right"
            Using reader As New H5Reader(SourceFilename)
                If Not reader.ExistsAsDataset(leftDatasetPath) Then Return Nothing
                If Not reader.ExistsAsDataset(rightDatasetPath) Then Return Nothing

                Dim leftHdfValues(,) As Single = Nothing
                Dim rightHdfValues(,) As Single = Nothing

                reader.ReadRow(leftDatasetPath, profile, leftHdfValues)
                reader.ReadRow(rightDatasetPath, profile, rightHdfValues)

                ' One entry per column of the row read, in the order of the geometry's cross
                ' sections.
                Dim res(leftHdfValues.GetLength(1) - 1) As Tuple(Of Single, Single)
                For xsIndex = 0 To res.Length - 1
                    ' Stations are shifted by the cross section's stationing offset when that
                    ' offset is a nonzero number. For example, a left station of 100 with an
                    ' offset of 50 becomes 150. A zero or NaN offset keeps the file values.
                    Dim offset = Geometry.XS.GetStationingOffset(xsIndex)
                    If offset <> 0 AndAlso Not Single.IsNaN(offset) Then
                        res(xsIndex) = Tuple.Create(leftHdfValues(0, xsIndex) + offset, rightHdfValues(0, xsIndex) + offset)
                    Else
                        res(xsIndex) = Tuple.Create(leftHdfValues(0, xsIndex), rightHdfValues(0, xsIndex))
                    End If
                Next

                Return res
            End Using
        ElseIf UnsteadyHydraulics Then
            ' Unsteady plans store fixed encroachments in plan data: one row per cross section,
            ' with the left station in column 0 and the right in column 1. The profile argument
            ' plays no part in this branch.
            Dim datasetPath As String = "Plan Data/Fixed Encroachments"
            Using reader As New H5Reader(SourceFilename)
                If Not reader.ExistsAsDataset(datasetPath) Then Return Nothing

                Dim hdfVals As Single(,) = Nothing

                reader.ReadDataset(datasetPath, hdfVals)

                Dim res(hdfVals.GetLength(0) - 1) As Tuple(Of Single, Single)
                For xsIndex = 0 To res.Length - 1
                    Dim offset = Geometry.XS.GetStationingOffset(xsIndex)
                    If offset <> 0 AndAlso Not Single.IsNaN(offset) Then
                        res(xsIndex) = Tuple.Create(hdfVals(xsIndex, 0) + offset,
                                                    hdfVals(xsIndex, 1) + offset)
                    Else
                        res(xsIndex) = Tuple.Create(hdfVals(xsIndex, 0),
                                                    hdfVals(xsIndex, 1))
                    End If
                Next

                Return res
            End Using
        Else
            ' Quasi-unsteady and uncertainty results return Nothing, since neither branch above
            ' reads them.
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' Only a path to an existing file yields a result, opened as a new layer. Blank input, a
    ''' missing file or any exception returns Nothing, and so does the RasMapFolder check.
    ''' </summary>
    Public Shared Function TryIdentifyResultsFile(resultIdentifier As String) As RASResults
        Try
            If String.IsNullOrWhiteSpace(resultIdentifier) Then Return Nothing
            If File.Exists(resultIdentifier) Then Return New RASResults(resultIdentifier)

            If String.IsNullOrEmpty(SharedData.RasMapFolder) Then Return Nothing

        Catch exc As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Parses the plan's Computation Time Step attribute as a number followed by SEC or MIN; for
    ''' example, 30SEC gives 30 and 2MIN gives 120. The return type is Single, so each Return
    ''' Nothing yields 0. That happens for a missing attribute, an unknown suffix or an unparsable
    ''' number.
    ''' </summary>
    Public Function GetComputationTimestepSeconds() As Single
        Using r As New H5Reader(SourceFilename)

            'See if the plan contains a computation timestep setting.
            Dim ctstring As String = ""
            ' "Plan Information" is a string attribute but could be an integer.  I suspect that
            ' ras just wrote out this attribute incorrectly for the timestep... the string written
            ' into the HDF is something like "5SEC" - totally unclear if that's really supposed to
            ' be 5 seconds or 5 minutes.  And what if it is a Courant style timestep in the HDF? 
            ' that would be NOT EVEN a string.
            If r.TryReadAttributeScalar(Of String)(sPlanInformationGroupName, "Computation Time Step", ctstring) Then
                Dim multiplier As Single = 0.0F, valuestring As String = ""
                If ctstring.Substring(ctstring.Length - 3) = "SEC" Then
                    valuestring = ctstring.Substring(0, ctstring.Length - 3)
                    multiplier = 1
                ElseIf ctstring.Substring(ctstring.Length - 3) = "MIN" Then
                    valuestring = ctstring.Substring(0, ctstring.Length - 3)
                    multiplier = 60
                Else
                    Return Nothing
                End If
                Dim time As Single
                If Not Single.TryParse(valuestring, time) Then Return Nothing
                Return time * multiplier
            End If

            'Seems "Plan Information" lacks this attribute in many/most cases, although it IS
            'shown in each plan file.

            Return Nothing
        End Using
    End Function

    ''' <summary>
    ''' For each 2D flow area name, reads the compute time step series from the dataset path that
    ''' Names builds from that name. Areas without the dataset, or whose read throws, are left out
    ''' of the dictionary, so callers must test for the key.
    ''' </summary>
    Public Function GetMeshComputationTimestepSeconds() As Dictionary(Of String, Single())
        Dim res As New Dictionary(Of String, Single())

        Using r As New H5Reader(SourceFilename)
            Dim fa As RASD2FlowArea = Geometry.D2FlowArea
            For i = 0 To fa.FeatureCount() - 1
                Try
                    Dim FAName = fa.GetFeatureName(i)
                    Dim CTSeries As Single() = Nothing, ctstsName = RasMapperLib.Names.ResultsDatasets.Unsteady.TimeSeriesOutput.FlowAreas.ComputeTimeStep(FAName)
                    If r.ExistsAsDataset(ctstsName) Then
                        r.ReadDataset(ctstsName, CTSeries)
                        res(FAName) = CTSeries
                    End If
                Catch exc As Exception

                End Try
            Next
        End Using

        Return res
    End Function

    ''' <summary>
    ''' Prefers the end of the run time window in the unsteady or steady summary attributes, and
    ''' falls back to the file's date otherwise. The window text is split on ' to ' and must give
    ''' exactly two parts; the second part is parsed as the end. A missing file returns the default
    ''' DateTime.
    ''' </summary>
    Public Function GetBestAvailableComputeTimestamp() As DateTime
        If Not SourceFileExists Then Return Nothing

        Dim summaryOutput As Dictionary(Of String, Object) = Nothing
        Using r As New H5Reader(SourceFilename)
            If UnsteadyHydraulics Then
                summaryOutput = r.ReadAllAttributes(sResultsUnsteadySummary + "/")
            ElseIf SteadyHydraulics Then
                summaryOutput = r.ReadAllAttributes(sResultsSteadySummary + "/")
            End If
        End Using
        If summaryOutput Is Nothing Then Return SourceFileDate

        Dim tw As Object = Nothing
        If summaryOutput.TryGetValue("Run Time Window", tw) Then
            Dim stw = TryCast(tw, String)
            If String.IsNullOrEmpty(stw) Then Return SourceFileDate
            Dim et = stw.Split(New String() {" to "}, StringSplitOptions.RemoveEmptyEntries)
            If et.Length <> 2 Then Return SourceFileDate
            Dim d As Date
            If Date.TryParse(et(1), d) Then Return d
        End If

        Return SourceFileDate
    End Function

#Region " Reading the unsteady aggregated timeseries, and ensuring that it's pre-PROCESSED that way. "

    ''' <summary>
    ''' Reads one column of an unsteady dataset from the post processor's file, not the results
    ''' file. If that file or dataset doesn't exist, the dataset is post-processed first, with a
    ''' progress window when asked, and the read is retried. If the dataset is still absent, values
    ''' is left as passed in. EnsurePostProcessPopup always runs before any of this.
    ''' </summary>
    Public Sub ReadUnsteadyTimeSeries(datasetName As String, col As Integer, ByRef values As Single(,), Optional showProgressBar As Boolean = False)
        Dim pp = GetPostProcessor()
        pp.EnsurePostProcessPopup()
        Dim needsCache = True

        If IO.File.Exists(pp.Filename) Then
            Using r As New H5Reader(pp.Filename)
                If r.ExistsAsDataset(datasetName) Then
                    r.ReadColumn(datasetName, col, values)
                    needsCache = False
                Else
                    needsCache = True
                End If
            End Using
        End If

        If needsCache Then
            If showProgressBar Then
                SimpleComputeWindow.Compute(
                    Sub(rep) pp.PostProcessWithVerticalChunking(datasetName, False, rep),
                    "Post Processing Dataset", SharedData.RasMapper, False)
            Else
                pp.PostProcessWithVerticalChunking(datasetName, False, Nothing)
            End If

            Using r As New H5Reader(pp.Filename)
                If r.ExistsAsDataset(datasetName) Then
                    r.ReadColumn(datasetName, col, values)
                End If
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Single-column overload that always shows the progress window when post-processing is needed.
    ''' It copies column 0 of the two-dimensional result into a one-dimensional array, one entry per
    ''' row.
    ''' </summary>
    Public Sub ReadUnsteadyTimeSeries(datasetName As String, col As Integer, ByRef values As Single())
        Dim vals As Single(,) = Nothing
        ReadUnsteadyTimeSeries(datasetName, col, vals, True)
        ReDim values(vals.GetLength(0) - 1)
        For i = 0 To values.Length - 1
            values(i) = vals(i, 0)
        Next
    End Sub

    ''' <summary>
    ''' For reading vector data using AGPV we read two columns at a time.
    ''' </summary>
    ''' <param name="datasetName"></param>
    ''' <param name="cols"></param>
    ''' <param name="values"></param>
    Public Sub ReadUnsteadyTimeSeries(datasetName As String, cols As List(Of Integer), ByRef values As Single(,))
        ' Same flow as the single-column reader (read from cache, otherwise post-process and read
        ' again), but it takes several columns at once and never shows a progress window.
        Dim pp = GetPostProcessor()
        pp.EnsurePostProcessPopup()
        Dim needsCache = True
        If IO.File.Exists(pp.Filename) Then
            Using r As New H5Reader(pp.Filename)
                If r.ExistsAsDataset(datasetName) Then
                    r.ReadColumns(datasetName, cols, values)
                    needsCache = False
                Else
                    needsCache = True
                End If
            End Using
        End If

        If needsCache Then
            pp.PostProcessWithVerticalChunking(datasetName, False, Nothing)

            Using r As New H5Reader(pp.Filename)
                If r.ExistsAsDataset(datasetName) Then
                    r.ReadColumns(datasetName, cols, values)
                End If
            End Using
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Lists the unsteady cross-section datasets whose shape is profile count by cross-section
    ''' count. With 100 profiles and 40 cross sections, for example, only 100 x 40 datasets qualify.
    ''' Steady and other run types return an empty list.
    ''' </summary>
    Public Function XSOutputVariables() As List(Of String)
        Dim res As New List(Of String)

        Dim cnt = Geometry.XS.FeatureCount, profCnt = ProfileNames.Count
        ' watch for errors here like read failures and dtype mismatch
        Using hr As New H5Reader(SourceFilename)
            If SteadyHydraulics Then
            ElseIf UnsteadyHydraulics Then
                Dim parentGrpName As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/"
                For Each dsetName As String In hr.GetDatasetNames(parentGrpName)
                    ' parentGrpName ends with '/', so Path.Combine appends the dataset name
                    ' without inserting a backslash, and the result stays a valid HDF path.
                    dsetName = System.IO.Path.Combine(parentGrpName, dsetName)
                    Dim dims = hr.GetDatasetDimensions(dsetName)
                    If dims IsNot Nothing AndAlso dims.Length = 2 AndAlso dims(0) = profCnt AndAlso dims(1) = cnt Then
                        res.Add(dsetName)
                    End If
                Next
            End If
        End Using

        Return res
    End Function

    ''' <summary>
    ''' Integer.MaxValue and Integer.MinValue read row 0 of the unsteady summary max or min dataset,
    ''' whatever the run type. Any other index reads that row of the steady or unsteady profile
    ''' dataset. Column xsID selects the cross section.
    ''' </summary>
    Public Function ReadXS_WSEL(xsID As Integer, profileIdx As Integer) As Single
        If profileIdx = Integer.MaxValue Then
            Return Read(sUnsteadySummaryXSMaxWaterSurface, 0, xsID)
        ElseIf profileIdx = Integer.MinValue Then
            Return Read(sUnsteadySummaryXSMinWaterSurface, 0, xsID)
        ElseIf SteadyHydraulics Then
            Return Read(sSteadyProfileXSWaterSurface, profileIdx, xsID)
        Else
            Return Read(sUnsteadyProfileXSWaterSurface, profileIdx, xsID)
        End If
    End Function


    ''' <summary>
    ''' Reads the whole row and picks one column. A missing file, a missing dataset or any
    ''' exception, including an out-of-range row or column, gives NaN.
    ''' </summary>
    Private Function Read(dsetName As String, row As Integer, col As Integer) As Single
        If Not File.Exists(SourceFilename) Then Return Single.NaN
        Dim hdfVals(,) As Single = Nothing
        Try
            Using reader As New H5Reader(SourceFilename)
                If reader.ExistsAsDataset(dsetName) Then
                    reader.ReadRow(dsetName, row, hdfVals)
                    Return hdfVals(0, col)
                Else
                    Return Single.NaN
                End If
            End Using
        Catch ex As Exception
            Return Single.NaN
        End Try
    End Function

    ''' <summary>
    ''' Retrieve the global minimum and maximum water surface elevations out of the 1D and 2D results of the HDF
    ''' </summary>
    Public Sub GetGlobalMinMaxWSEL(ByRef min As Double, ByRef max As Double)
        ' The ByRef outputs are left untouched when the file or the geometry is missing.
        If Not File.Exists(Me.SourceFilename) Then Return
        Dim geom = Me.Geometry
        If geom Is Nothing Then Return
        Dim XS = geom.XS, SA = geom.StorageArea, D2 = geom.D2FlowArea
        ' Starting from opposite extremes lets the first value read replace them. If no summary
        ' dataset exists, the caller gets Double.MaxValue as min and Double.MinValue as max.
        Dim globalMin As Double = Double.MaxValue, globalMax As Double = Double.MinValue

        Using hr As New H5Reader(Me.SourceFilename)
            ' Cross sections and storage areas each contribute their summary max row to the
            ' maximum and their summary min row to the minimum.
            If XS IsNot Nothing Then
                Dim name As String = sUnsteadySummaryXSMaxWaterSurface, profile As Integer = 0
                If hr.ExistsAsDataset(name) Then
                    Dim hdfValues2(,) As Single = Nothing
                    hr.ReadRow(name, profile, hdfValues2)
                    For i = 0 To hdfValues2.GetLength(1) - 1
                        globalMax = System.Math.Max(globalMax, hdfValues2(0, i))
                    Next
                End If

                name = sUnsteadySummaryXSMinWaterSurface
                profile = 0
                If hr.ExistsAsDataset(name) Then
                    Dim hdfValues2(,) As Single = Nothing
                    hr.ReadRow(name, profile, hdfValues2)
                    For i = 0 To hdfValues2.GetLength(1) - 1
                        globalMin = System.Math.Min(globalMin, hdfValues2(0, i))
                    Next
                End If
            End If

            If SA IsNot Nothing Then
                Dim name As String = sUnsteadySummarySAMaxWaterSurface, profile As Integer = 0
                If hr.ExistsAsDataset(name) Then
                    Dim hdfValues2(,) As Single = Nothing
                    hr.ReadRow(name, profile, hdfValues2)
                    For i = 0 To hdfValues2.GetLength(1) - 1
                        globalMax = System.Math.Max(globalMax, hdfValues2(0, i))
                    Next
                End If
                name = sUnsteadySummarySAMinWaterSurface
                profile = 0
                If hr.ExistsAsDataset(name) Then
                    Dim hdfValues2(,) As Single = Nothing
                    hr.ReadRow(name, profile, hdfValues2)
                    For i = 0 To hdfValues2.GetLength(1) - 1
                        globalMin = System.Math.Min(globalMin, hdfValues2(0, i))
                    Next
                End If
            End If

            If D2 IsNot Nothing Then
                Dim cnt = D2.FeatureCount()
                Dim names As New List(Of String)
                For i = 0 To cnt - 1
                    names.Add(D2.GetFeatureName(i))
                Next

                Dim profile As Integer = 0
                ' Each 2D flow area name maps to its own summary dataset, and names whose dataset
                ' is missing are skipped.
                For Each name As String In SummaryOutput.FlowAreas.MaxWaterSurface.Name(names)
                    If hr.ExistsAsDataset(name) Then
                        Dim hdfValues2(,) As Single = Nothing
                        hr.ReadRow(name, profile, hdfValues2)
                        For i = 0 To hdfValues2.GetLength(1) - 1
                            globalMax = System.Math.Max(globalMax, hdfValues2(0, i))
                        Next
                    End If
                Next

                profile = 0
                For Each name As String In SummaryOutput.FlowAreas.MinWaterSurface.Name(names)
                    If hr.ExistsAsDataset(name) Then
                        Dim hdfValues2(,) As Single = Nothing
                        hr.ReadRow(name, profile, hdfValues2)
                        For i = 0 To hdfValues2.GetLength(1) - 1
                            globalMin = System.Math.Min(globalMin, hdfValues2(0, i))
                        Next
                    End If
                Next

            End If
        End Using

        min = globalMin
        max = globalMax
    End Sub

#Region " other private helper methods to compute maps before the refactoring works its way criss cross and all around "

    ''' <summary>
    ''' Raises every entry below val up to val, leaving -9999 entries alone. With val 0.1, for
    ''' example, 0.05, 0.3 and -9999 become 0.1, 0.3 and -9999. A Nothing array is ignored, as in
    ''' the helpers below.
    ''' </summary>
    Private Shared Sub CapMinimumDataValuesTo(values As Single(), val As Single)
        If values IsNot Nothing Then
            For i = 0 To values.Length - 1
                If values(i) <> -9999 Then values(i) = System.Math.Max(values(i), val)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets every entry other than -9999 to val, so only the positions of the -9999 entries remain
    ''' distinguishable.
    ''' </summary>
    Private Shared Sub ReplaceDataValuesWith(values As Single(), val As Single)
        If values IsNot Nothing Then
            For i = 0 To values.Length - 1
                If values(i) <> -9999 Then values(i) = val
            Next
        End If
    End Sub

    ''' <summary>
    ''' The reverse test of the previous helper: only -9999 entries become val.
    ''' </summary>
    Private Shared Sub ReplaceNoDataWithValue(values As Single(), val As Single)
        If values IsNot Nothing Then
            For i = 0 To values.Length - 1
                If values(i) = -9999 Then values(i) = val
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each element of the jagged array is one point's series, and its -9999 entries become val.
    ''' </summary>
    Private Shared Sub ConditionalReplaceWithValue(timeSeriesValues As Single()(), val As Single)
        For col = 0 To timeSeriesValues.Length - 1
            ReplaceNoDataWithValue(timeSeriesValues(col), val)
        Next
    End Sub

    ''' <summary>
    ''' Prefers the terrain value at the same index and uses fallBackValue only where the terrain is
    ''' also -9999. For example, -9999 over terrain 12.5 becomes 12.5. terrain must be at least as
    ''' long as values.
    ''' </summary>
    Private Shared Sub ReplaceNoDataWithTerrain(values As Single(), terrain As Single(), Optional fallBackValue As Single = 0)
        If values IsNot Nothing Then
            For i = 0 To values.Length - 1
                If values(i) = -9999 Then
                    If terrain(i) = -9999 Then
                        values(i) = fallBackValue
                    Else
                        values(i) = terrain(i)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The outer index is the point, so every -9999 in point col's series becomes that point's
    ''' single terrain value, terrain(col). terrain needs one entry per series.
    ''' </summary>
    Private Shared Sub ConditionalReplaceWithTerrain(timeSeriesValues As Single()(), terrain As Single())
        For col = 0 To timeSeriesValues.Length - 1
            ReplaceNoDataWithValue(timeSeriesValues(col), terrain(col))
        Next
    End Sub

#End Region


    ''' <summary>
    ''' Fills values for one profile of the given map. The map supplies its type, its depth
    ''' threshold and its arrival time settings, and the renderer chosen by type writes into values.
    ''' When convertToGraphableData is set, -9999 entries are replaced so plots get plain numbers.
    ''' Returns False only for map types without a case here.
    ''' </summary>
    Public Function ComputeSwitch(
                          map As RASResultsMap,
                          mps As RASGeometryMapPoints,
                          profile As Integer,
                          terrain As Single(), cache As CacheCollection, ByRef values As Single(),
                          Optional convertToGraphableData As Boolean = False) As Boolean

        Dim mapType As MapTypes = map.MapType
        Dim depthThreshold As Double = map.DepthThreshold
        Dim arrivalIsHours = map.UseHours
        Dim arrivalStartingSimulationTime = map.ArrivalStartingSimulationTime
        Dim arrivalAsDelta As Boolean = map.ArrivalAsDelta

        ' Turns off H5Reader logging for the reads that follow; this method doesn't turn it back
        ' on.
        H5Reader.SetLogging(False)
        ' Get Cache
        If cache Is Nothing Then cache = New CacheCollection

        Dim sw As Stopwatch = Stopwatch.StartNew

        Select Case mapType
            Case MapTypes.Elevation
                WaterSurfaceRenderer.Compute(Me, profile, mps, values, terrain, cache)
                ' For elevation, gaps fall back to the terrain at each point, so a dry point plots
                ' at ground level.
                If convertToGraphableData Then ReplaceNoDataWithTerrain(values, terrain)
            Case MapTypes.Depth
                DepthRenderer.Compute(Me, profile, mps, terrain, values, cache, False, 0)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.LaplacianU
                LaplaceRenderer.Compute(Me, profile, mps, terrain, values, True, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.LaplacianV
                LaplaceRenderer.Compute(Me, profile, mps, terrain, values, False, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.CellWet
                DepthRenderer.Compute(Me, profile, mps, terrain, values, cache, True, depthThreshold)
                ' After the wet-cell render, every valued entry below the depth threshold is
                ' raised to the threshold.
                CapMinimumDataValuesTo(values, depthThreshold)  ' we capped at depth threshold which is necessary for other maps but not cell wet.
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.Velocity
                Render.VelocityRenderer.Compute(Me, profile, mps, terrain, Nothing, Nothing, values, cache, Nothing)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.DepthTimesVelocity
                DVRenderer.Compute(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.DepthTimesVelocitySquared
                DVSqRenderer.Compute(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.ArrivalTime
                ArrivalTimeRenderer.ComputeArrivalTime(Me, mps, terrain, depthThreshold, arrivalIsHours, arrivalAsDelta,
                                                         arrivalStartingSimulationTime, values, cache)
                ' Gaps in arrival time are filled with the span from the arrival start to the last
                ' simulation time, times 24 when hours are shown. For example, a last time of 2.5
                ' and a start of 0.5 give 2, or 48 in hours. A point that never arrives therefore
                ' plots at the end of the run.
                Dim grid_value = CSng(ProfileSimulationTimes.Last)
                Dim offset = CSng(arrivalStartingSimulationTime)
                Dim simulation_delta = (grid_value - offset)
                If arrivalIsHours Then simulation_delta *= 24
                If convertToGraphableData Then ReplaceNoDataWithValue(values, simulation_delta)
            Case MapTypes.ArrivalTimeMax
                ArrivalTimeRenderer.ComputeArrivalTimeMax(Me, mps, terrain, depthThreshold, arrivalIsHours,
                                                          arrivalStartingSimulationTime, values, cache)
                ' Uses the same end-of-run fill as arrival time, from the same last simulation
                ' time and start offset.
                Dim grid_at_max = CSng(ProfileSimulationTimes.Last)
                Dim offset = CSng(arrivalStartingSimulationTime)
                Dim simulation_delta = (grid_at_max - offset)
                If arrivalIsHours Then simulation_delta *= 24
                If convertToGraphableData Then ReplaceNoDataWithValue(values, simulation_delta)
            Case MapTypes.Recession
                ArrivalTimeRenderer.ComputeRecessionGrid(Me, mps, terrain, depthThreshold, arrivalIsHours, arrivalAsDelta, values, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.Duration
                ArrivalTimeRenderer.ComputeDurationGrid(Me, mps, terrain, depthThreshold, arrivalIsHours, arrivalStartingSimulationTime, values, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.Flow
                Render.FlowRenderer.Compute(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.Courant
                Render.CourantRenderer.Compute(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.Froude
                DepthAndVelocityRenderer.Compute(Me, profile, mps, terrain, values, DepthVelocityMethod.Froude, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.ResidenceTime
                Render.CourantRenderer.ComputeResidenceTime(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.ShearStress
                Render.ShearRenderer.Compute(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.StreamPower
                Render.StreamPowerRenderer.Compute(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.VelocityRange
                Render.VelocityMC.Compute(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.FractionInundated
                ' Fraction inundated is computed from the arrival start time and the threshold,
                ' without the profile argument.
                FractionInundatedRenderer.Compute(Me, mps, terrain, arrivalStartingSimulationTime, depthThreshold, values, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.DepthRange
                DepthMC.ComputeDepthRange(Me, profile, mps, terrain, values, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case MapTypes.ArrivalRange
                ArrivalTimeMC.ComputeArrivalTimeRange(Me, mps, terrain, depthThreshold, arrivalIsHours, arrivalStartingSimulationTime, values, cache)
                If convertToGraphableData Then ReplaceNoDataWithValue(values, 0)
            Case Else
                Return False
        End Select

        sw.Stop()

        Return True
    End Function

    ' Make sure to see the top of these functions.  Radio buttons 
    ' determine functionality before the function is called, but this
    ' Accomodates a bit better to new additions by making the work
    ' stay in one place - inside the class that actually acceses the
    ' hdf file.
    ' We will have to add more cases as more maps and things get 
    ' added.
    Public Function ComputeSwitchTimeSeries(
                          maptype As MapTypes,
                          mps As RASGeometryMapPoints,
                          terrain As Single(), cache As CacheCollection, ByRef pointTimeSeries As Single()(),
                          convertToGraphableData As Boolean,
                          Optional UsePopupProgressIfComputeNeeded As Boolean = False) As Boolean

        H5Reader.SetLogging(False)

        ' Only elevation, depth and velocity have time-series computations. Every other type
        ' returns False, so callers must check the result before using pointTimeSeries.
        Select Case maptype
            Case MapTypes.Elevation
                WaterSurfaceTimeSeries.Compute(Me, mps, pointTimeSeries, cache, terrain)
                ' Elevation gaps take each point's terrain value; depth and velocity gaps take 0.
                If convertToGraphableData Then ConditionalReplaceWithTerrain(pointTimeSeries, terrain)
            Case MapTypes.Depth
                DepthTimeSeries.Compute(Me, mps, terrain, pointTimeSeries, cache)
                If convertToGraphableData Then ConditionalReplaceWithValue(pointTimeSeries, 0)
            Case MapTypes.Velocity
                Render.VelocityTimeSeries.Compute(Me, mps, terrain, pointTimeSeries, Nothing, Nothing, cache, Nothing)
                If convertToGraphableData Then ConditionalReplaceWithValue(pointTimeSeries, 0)
            Case MapTypes.DepthTimesVelocity
                ' not yet implemented refactored version
                Return False
            Case MapTypes.DepthTimesVelocitySquared
                ' not yet implemented refactored version
                Return False
            Case MapTypes.Flow
                ' flow is not supported as a time series here yet.
                Return False
            Case Else
                Return False
        End Select

        Return True
    End Function

#End Region      ' Load Structure of Results

    ''' <summary>
    ''' The dataset path is relative to the root of the results file, which is opened anew on each
    ''' call.
    ''' </summary>
    Public Function CheckDatasetExists(datasetName As String) As Boolean
        Using f As New H5Reader(SourceFilename)
            If f.ExistsAsDataset(datasetName) Then
                Return True
            Else
                Return False
            End If
        End Using
    End Function

    ''' <summary>
    ''' Handles both layouts of a string dataset. A one-dimensional dataset is read whole; a
    ''' two-dimensional one contributes its first row, one entry per column. Entries are trimmed of
    ''' padding. Any other rank leaves col unchanged.
    ''' </summary>
    Private Shared Sub H5ReadStringColumn(hr As H5Reader, ds As String, ByRef col As String())
        Select Case hr.GetDatasetNDims(ds)
            Case 1
                ReDim col(0)
                hr.ReadDataset(ds, col)
                For i = 0 To col.Count - 1
                    col(i) = col(i).Trim
                Next
            Case 2
                Dim tmp(0, 0) As String
                hr.ReadDataset(ds, tmp)
                ReDim col(tmp.GetUpperBound(1))
                For i = 0 To tmp.GetUpperBound(1)
                    col(i) = tmp(0, i).Trim
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Returns an empty string when the group or dataset is missing or lacks the attribute. The
    ''' attribute names are checked first so that a missing attribute never reaches
    ''' ReadAttributeScalar.
    ''' </summary>
    Public Function ReadStringAttribute(groupOrDatasetName As String, attributeName As String) As String
        Using hr As New H5Reader(SourceFilename)
            If hr.ExistsAsDataset(groupOrDatasetName) OrElse hr.ExistsAsGroup(groupOrDatasetName) Then
                If hr.GetAttributeNames(groupOrDatasetName).Contains(attributeName) Then
                    Dim res As String = ""
                    hr.ReadAttributeScalar(groupOrDatasetName, attributeName, res)
                    Return res
                End If
            End If
        End Using

        Return ""
    End Function

    ''' <summary>
    ''' The projection is stored as an attribute on the root group of the results file.
    ''' </summary>
    Public Function GetProjectionString() As String
        Dim groupPath As String = "/"
        Dim projectionPropertyName As String = "Projection"

        Return ReadStringAttribute(groupPath, projectionPropertyName)
    End Function

    ''' <summary>
    ''' Parses the root projection attribute as WKT. An empty attribute or a parse error gives
    ''' Nothing.
    ''' </summary>
    Public Function GetProjection() As Projection
        Dim wkt = GetProjectionString()
        If String.IsNullOrEmpty(wkt) Then Return Nothing

        Try
            Return New WKTProjection(wkt)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the dataset-wide min and max attributes of the unsteady cross-section water surface
    ''' series. min and max are written before they are checked, so they can change even when False
    ''' is returned for NaN or for min greater than max.
    ''' </summary>
    Public Function TryGetMinMaxWS(ByRef min As Single, ByRef max As Single) As Boolean
        If Not File.Exists(SourceFilename) Then Return False

        Const dsPath As String = sUnsteadyProfileXSWaterSurface,
              MinWSAttName As String = MinimumCrossSectionWSAttribute,
              MaxWSAttName As String = MaximumCrossSectionWSAttribute

        Using h5 As New H5Reader(SourceFilename)
            If h5.ExistsAsDataset(dsPath) Then
                Dim attList = h5.GetAttributeNames(dsPath)
                If attList.Contains(MinWSAttName) AndAlso attList.Contains(MaxWSAttName) Then
                    h5.ReadAttributeScalar(dsPath, MinWSAttName, min)
                    h5.ReadAttributeScalar(dsPath, MaxWSAttName, max)
                    If Single.IsNaN(min) OrElse Single.IsNaN(max) OrElse min > max Then Return False

                    Return True
                End If
            End If
        End Using

        Return False
    End Function

    ''' <summary>
    ''' A reader on this plan's results file; the caller disposes it.
    ''' </summary>
    Public Function OpenH5Reader() As H5Reader
        Return New H5Reader(SourceFilename)
    End Function

    ''' <summary>
    ''' True when this plan's file holds a successfully finished compute.
    ''' </summary>
    Public Function HasBeenRun() As Boolean
        Return ComputeCompleted(SourceFilename)
    End Function

    ''' <summary>
    ''' A missing file gives False without opening a reader.
    ''' </summary>
    Public Shared Function ComputeCompleted(hdfFilename As String) As Boolean
        If Not File.Exists(hdfFilename) Then Return False
        Using r As New H5Reader(hdfFilename)
            Return ComputeCompleted(r)
        End Using
    End Function

    ''' <summary>
    ''' The unsteady summary is checked first and wins when both summaries exist. Its trimmed
    ''' Solution attribute must equal the finished-successfully text for that run type. A missing
    ''' group or attribute gives False.
    ''' </summary>
    Public Shared Function ComputeCompleted(hr As H5Reader) As Boolean

        If hr.ExistsAsGroup(sResultsUnsteadySummary) Then
            Dim names = hr.GetAttributeNames(sResultsUnsteadySummary)
            If names.Contains("Solution") Then
                Dim sln As String = ""
                hr.ReadAttributeScalar(sResultsUnsteadySummary, "Solution", sln)
                Return sln.Trim = "Unsteady Finished Successfully"
            End If
        ElseIf hr.ExistsAsGroup(sResultsSteadySummary) Then
            Dim names = hr.GetAttributeNames(sResultsSteadySummary)
            If names.Contains("Solution") Then
                Dim sln As String = ""
                hr.ReadAttributeScalar(sResultsSteadySummary, "Solution", sln)
                Return sln.Trim = "Steady Finished Successfully"
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Results go out through the ByRef arguments. rtfText gets the first string of the compute
    ''' messages dataset; otherwise rtfError describes a missing file, a missing dataset or a read
    ''' error. Neither argument is cleared first.
    ''' </summary>
    Public Shared Sub ComputeMessagesRTF(hdfFilename As String, ByRef rtfText As String, ByRef rtfError As String)
        If Not File.Exists(hdfFilename) Then
            rtfError = "Results file: '" & hdfFilename & "' does not exist"
            Return
        End If
        Try
            Using r As New H5Reader(hdfFilename)
                Dim msgs As String = "Results/Summary/Compute Messages (rtf)"
                If r.ExistsAsDataset(msgs) Then
                    Dim msgs1(0) As String
                    r.ReadDataset(msgs, msgs1)
                    rtfText = msgs1(0)
                Else
                    rtfError = "Compute Messages do not exist in the results file: '" + hdfFilename + "'"
                End If
            End Using
        Catch ex As Exception
            rtfError = "Error loading compute messages from results file: '" + hdfFilename + "'"
        End Try
    End Sub

    Public Shared Function PlanLayerName(hdfFilename As String) As String
        Return PlanShortID(hdfFilename)
    End Function

    ''' <summary>
    ''' Returns the Plan ShortID attribute passed through EnsureFileCharacters. The result is empty
    ''' when the file is missing or invalid, or lacks the group. If an exception occurs after the
    ''' read, the raw attribute is returned unfiltered.
    ''' </summary>
    Public Shared Function PlanShortID(hdfFilename As String) As String
        Dim group As String = "Plan Data/Plan Information"
        Dim res As String = ""
        Try
            If Not File.Exists(hdfFilename) Then Return ""
            If Not H5Reader.IsValid(hdfFilename) Then Return ""

            Using r As New H5Reader(hdfFilename)
                If r.ExistsAsGroup(group) Then
                    r.ReadAttributeScalar(group, "Plan ShortID", res)
                End If
            End Using
            Return Utilities.Path.EnsureFileCharacters(res)
        Catch ex As Exception
            Return res
        End Try
    End Function

    Public Function PlanShortID() As String
        Return PlanShortID(Me.SourceFilename)
    End Function

    ''' <summary>
    ''' Returns the Plan Name attribute. It is empty when the file is missing or invalid, or lacks
    ''' the group, and is Result Error when reading throws.
    ''' </summary>
    Public Shared Function PlanTitle(hdfFilename As String) As String
        Dim group As String = "Plan Data/Plan Information"
        Dim res As String = ""
        Try
            If Not File.Exists(hdfFilename) Then Return ""
            If Not H5Reader.IsValid(hdfFilename) Then Return ""

            Using r As New H5Reader(hdfFilename)
                If r.ExistsAsGroup(group) Then
                    r.ReadAttributeScalar(group, "Plan Name", res)
                End If
            End Using

        Catch exc As Exception
            Return "Result Error"
        End Try

        Return res
    End Function

    Private Shared Function PlanAttributeNames(hr As H5Reader) As String()
        If hr.ExistsAsGroup(sPlanInformationGroupName) Then
            Return hr.GetAttributeNames(sPlanInformationGroupName).ToArray
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Max and Min map to Integer.MaxValue and Integer.MinValue, with case matched exactly. Any
    ''' other name returns its position in ProfileNames, or -1 when absent.
    ''' </summary>
    Public Function ProfileIndex(name As String) As Integer
        If name = "Max" Then
            Return Integer.MaxValue
        ElseIf name = "Min" Then
            Return Integer.MinValue
        Else
            Dim names = ProfileNames
            For i = 0 To names.Count - 1
                If name = names(i) Then Return i
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' The inverse of ProfileIndex. A non-sentinel index outside 0 to ProfileCount - 1 ends up at
    ''' the final Return, where the String return type turns -1 into the text -1.
    ''' </summary>
    Public Function ProfileName(index As Integer) As String
        If index = Integer.MaxValue Then
            Return "Max"
        ElseIf index = Integer.MinValue Then
            Return "Min"
        Else
            For i = 0 To ProfileCount - 1
                If index = i Then Return ProfileNames(i)
            Next
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Picks the profile to restore from saved XML. Steady and other non-unsteady runs pass the
    ''' saved index through Bound with 0 and the last profile index. Unsteady runs keep the Max and
    ''' Min sentinels and otherwise match the saved name to the nearest DSS date among the current
    ''' profiles. Without a saved name, or if matching throws, the index is bounded instead.
    ''' </summary>
    Public Function SelectBestProfileIndex(indexFromXML As Integer, nameFromXML As String) As Integer

        If _timeProfiles Is Nothing OrElse ProfileNames Is Nothing Then Return indexFromXML

        If _steadyHydraulics Then
            Return indexFromXML.Bound(0, ProfileNames.Count - 1)
        ElseIf _unsteadyHydraulics Then
            'Dig into the XML file a little bit more if necessary
            If indexFromXML = Integer.MaxValue Then Return indexFromXML   ' the "Max" index so just use it.
            If indexFromXML = Integer.MinValue Then Return indexFromXML   ' the "Min" index so just use it.
            If String.IsNullOrEmpty(nameFromXML) Then Return indexFromXML.Bound(0, ProfileNames.Count - 1)
            Try
                ' With no profiles, or a Nothing first name, the Max sentinel is chosen.
                If Me.ProfileCount = 0 OrElse ProfileNames.First Is Nothing Then Return (Integer.MaxValue)

                Return DSS.NearestDSSDateIndex(ProfileNames, nameFromXML)
            Catch ex As Exception
                'handle goofy datetime formats, but still allow others to blow up - because it's readible in xml and
                'we can add support later for something else.
                Return indexFromXML.Bound(0, ProfileNames.Count - 1)
            End Try
        Else
            'Quasi-unsteady or something else.
            Return indexFromXML.Bound(0, ProfileNames.Count - 1)
        End If
    End Function

    ''' <summary>
    ''' Max and Min match case-insensitively here. Unsteady names resolve to the nearest DSS date.
    ''' Other run types need an exact name match and fall back to profile 0.
    ''' </summary>
    Public Function ClosestProfileIndex(profileName As String) As Integer
        If _timeProfiles Is Nothing OrElse _timeProfiles.ProfileNames Is Nothing Then
            Return -1
        End If

        If profileName.ToLowerInvariant = "Max".ToLowerInvariant Then Return Integer.MaxValue
        If profileName.ToLowerInvariant = "Min".ToLowerInvariant Then Return Integer.MinValue

        If _unsteadyHydraulics Then
            Return DSS.NearestDSSDateIndex(ProfileNames, profileName)
        Else
            Dim nearestName = ProfileNames.IndexOf(profileName)
            If nearestName = -1 Then nearestName = 0
            Return nearestName
        End If
    End Function

    ''' <summary>
    ''' values is left unchanged when the dataset is absent.
    ''' </summary>
    Public Sub ReadProfileData(datasetName As String, row As Integer, ByRef values As Single(,))
        Using reader As New H5Reader(SourceFilename)
            If reader.ExistsAsDataset(datasetName) Then
                reader.ReadRow(datasetName, row, values)
            End If
        End Using
    End Sub

    'This is only populated once. Therefore, something like a dictionary will not add to the performance of the running of the program.
    Public Sub FillTreeViewSediment(tvw As TreeView)

        Dim R As Integer
        Dim TSreader As String
        ' Looks first in the unsteady sediment cross-section group and falls back to the
        ' quasi-unsteady one when that group is missing.
        TSreader = sUnsteadySedimentCrossSectionsAll

        Using reader As New H5Reader(SourceFilename)
            If Not reader.ExistsAsGroup(TSreader) Then TSreader = "Results/Sediment/Output Blocks/Sediment/Sediment Time Series/Cross Sections"

            If reader.ExistsAsGroup(TSreader) Then
                Dim DSNAMES = reader.GetDatasetNames(TSreader)
                ' Each dataset holds a variable for one grain class or for all of them. Datasets
                ' whose Grain Class attribute is None, All or empty become a top-level node keyed
                ' by Base Type. The rest become children of their Base Type node, which is created
                ' on first use.
                For Each grainclass In DSNAMES

                    Dim theXSGrainParentGroup As String = TSreader + "/" + grainclass
                    Dim BT As String = ""
                    reader.ReadAttributeScalar(Of String)(theXSGrainParentGroup, "Base Type", BT)

                    Dim GC As String = ""
                    reader.ReadAttributeScalar(Of String)(theXSGrainParentGroup, "Grain Class", GC)
                    If GC = "None" OrElse GC = "All" OrElse GC = "" Then
                        tvw.Nodes.Add(BT, BT)

                    Else
                        R = tvw.Nodes.IndexOfKey(BT)
                        If R = -1 Then
                            tvw.Nodes.Add(BT, BT)
                            R = tvw.Nodes.Count - 1

                        End If
                        Dim TN = tvw.Nodes(R)
                        Dim g As Integer
                        ' Children stay sorted by the grain class number kept in Tag. A new class
                        ' is inserted before the first child with a larger number, or appended
                        ' otherwise; adding 3 to children 1, 2 and 5, for example, places it
                        ' before 5. The label is the grain class name at index g - 1. A
                        ' non-numeric class string leaves g at 0.
                        Integer.TryParse(GC, g)
                        Dim childNode As TreeNode = Nothing
                        For k = 0 To TN.Nodes.Count - 1
                            If CInt(TN.Nodes(k).Tag) > g Then
                                childNode = TN.Nodes.Insert(k, GC, GrainClassName(g - 1))
                                Exit For
                            End If
                        Next
                        If childNode Is Nothing Then childNode = TN.Nodes.Add(GC, GrainClassName(g - 1))
                        childNode.Tag = g
                    End If

                Next
            End If
        End Using
    End Sub


    Public Enum TreeViewGeometryMode
        Reaches = 0
        XS = 1
    End Enum
    ''' <summary>
    ''' Rebuilds the tree from the geometry's feature tables. XS mode nests River, Reach and River
    ''' Station; Reaches mode nests River and Reach. Nodes are keyed by name, so repeated rivers and
    ''' reaches share one node. selectedXS is a row index into the table used by the chosen mode,
    ''' and that row's node is selected.
    ''' </summary>
    Public Sub FillTreeViewGeometry(tvw As TreeView, mode As TreeViewGeometryMode, Optional selectedXS As Integer = -1)
        Dim geom As RASGeometry = Me.Geometry
        tvw.Nodes.Clear()
        Dim selNode As TreeNode = Nothing
        If mode = TreeViewGeometryMode.XS Then
            Dim XS As RASXS = geom.XS
            Dim R As String = "", RCH As String = "", RS As String = ""
            Dim dg As DataTable = XS.FeatureTable
            For I = 0 To dg.Rows.Count - 1
                Dim dgrow As DataRow = dg.Rows(I)
                R = dgrow.Item("River")
                RCH = dgrow.Item("Reach")
                RS = dgrow.Item("River Station")
                Dim x = tvw.Nodes.IndexOfKey(R)
                If x = -1 Then
                    tvw.Nodes.Add(R, R)
                    x = tvw.Nodes.Count - 1
                End If
                Dim y = tvw.Nodes(x).Nodes.IndexOfKey(RCH)
                If y = -1 Then
                    tvw.Nodes(x).Nodes.Add(RCH, RCH)
                    y = tvw.Nodes(x).Nodes.Count - 1
                End If
                Dim z = tvw.Nodes(x).Nodes(y).Nodes.Add(RS)
                If I = selectedXS Then selNode = z
            Next
        ElseIf mode = TreeViewGeometryMode.Reaches Then
            Dim r As RASRiver = geom.River
            Dim rn As String = "", rch As String = ""
            Dim dg As DataTable = r.FeatureTable
            For i = 0 To dg.Rows.Count - 1
                Dim dgrow As DataRow = dg.Rows(i)
                rn = dgrow.Item("River")
                rch = dgrow.Item("Reach")
                Dim x = tvw.Nodes.IndexOfKey(rn)
                If x = -1 Then
                    tvw.Nodes.Add(rn, rn)
                    x = tvw.Nodes.Count - 1    'should just be the count actually
                End If
                Dim z = tvw.Nodes(x).Nodes.Add(rch, rch)    'now add
                If i = selectedXS Then selNode = z
            Next
        End If

        Dim sa As RASStorageArea = geom.StorageArea
        Dim d2 As RASD2FlowArea = geom.D2FlowArea

        If selNode IsNot Nothing Then
            tvw.SelectedNode = selNode
        End If

    End Sub

    ''' <summary>
    ''' Indexes directly into the grain class names read from the file, with no range check.
    ''' </summary>
    Public Function GrainClassName(gc As Integer) As String
        Return _sedimentGrainClasses(gc)
    End Function

    ''' <summary>
    ''' Compares names exactly, case included, over the first 20 entries; returns -1 when none
    ''' match.
    ''' </summary>
    Public Function GrainClassIndex(gc_called As String) As Integer
        For K As Integer = 0 To 19
            If _sedimentGrainClasses(K).Equals(gc_called) Then Return K
        Next
        Return (-1)
    End Function

    ''' <summary>
    ''' Builds a profile-specific dataset name and reads row XSIndex of its info dataset as two
    ''' integers. It then reads rows of the matching values dataset, passing those two integers as
    ''' the row arguments of ReadRows. A missing info dataset raises ApplicationException.
    ''' </summary>
    Public Sub ReadSedXS(datasetName As String, XSIndex As Integer, profile As String, ByRef values As Single(,))
        Dim hdfVals(0, 0) As Integer

        Using reader As New H5Reader(SourceFilename)
            datasetName = datasetName + "/Station Elevation (" + profile + ")"
            If Not reader.ExistsAsDataset(datasetName + " info") Then
                Throw New ApplicationException("No Data Set By This name: " + datasetName)
            End If

            reader.ReadRow(datasetName + " info", XSIndex, hdfVals)
            reader.ReadRows(datasetName + " values", hdfVals(0, 0), hdfVals(0, 1), values)
        End Using
    End Sub


    ''' <summary>
    ''' Adds an arbitrary 2D map for a dataset path the user types in. The path becomes the layer
    ''' name, and the new map is checked at once.
    ''' </summary>
    Private Sub mnuAddArbitraryVar()
        Dim datasetName As String = ShowPrompt.GetUserInput("Add Sediment Variable", "Enter HDF5 dataset name", "")
        If Not String.IsNullOrEmpty(datasetName) Then
            Dim dv As New RASResultsMap(Me, MapTypes.Arbitrary2D, ColorScales.Depth.ToSurfaceFill(New Double() {0, 1.0}, True))
            dv.LayerName = datasetName
            Me.Nodes.Add(dv)
            dv.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Collects maps whose output mode can animate. Unchecked nodes, along with their whole
    ''' subtrees, are skipped unless includeUncheckedNodes is set.
    ''' </summary>
    Public Function AnimatableMaps(includeUncheckedNodes As Boolean) As List(Of RasMapperLib.RASResultsMap)
        Dim MapsWithAnimation As New List(Of RASResultsMap)
        RecurseNodesForAnimateableMaps(Nodes, includeUncheckedNodes, MapsWithAnimation)
        Return MapsWithAnimation
    End Function

    Private Sub RecurseNodesForAnimateableMaps(treeNodes As TreeNodeCollection, includeUncheckedNodes As Boolean, maps As List(Of RASResultsMap))
        For Each n As TreeNode In treeNodes
            If includeUncheckedNodes OrElse n.Checked Then
                If TypeOf n Is RASResultsMap Then
                    Dim b = TryCast(n, RASResultsMap)
                    If b.OutputModeAnimateable Then
                        maps.Add(b)
                    End If
                End If
                If includeUncheckedNodes OrElse n.Checked Then
                    RecurseNodesForAnimateableMaps(n.Nodes, includeUncheckedNodes, maps)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Collects every RASResultsMap at any depth, checked or not.
    ''' </summary>
    Public Function FindAllMaps() As List(Of RASResultsMap)
        Dim MapsWithAnimation As New List(Of RASResultsMap)
        FindMaps(Nodes, MapsWithAnimation)
        Return MapsWithAnimation
    End Function

    Private Sub FindMaps(treeNodes As TreeNodeCollection, maps As List(Of RASResultsMap))
        For Each n As TreeNode In treeNodes
            If TypeOf n Is RASResultsMap Then
                Dim b = TryCast(n, RASResultsMap)
                maps.Add(b)
            End If
            ' Count is converted to Boolean, so any nonzero count recurses.
            If n.Nodes.Count Then
                FindMaps(n.Nodes, maps)
            End If
        Next
    End Sub

#End Region      ' Layer

    ''' <summary>
    ''' Elevation maps stretch the colour scale between the min and max water surface attributes
    ''' when those are valid. Every other type, and elevation without valid attributes, uses the map
    ''' type's default values.
    ''' </summary>
    Private Sub SetDefaultMapSurfaceFill(mapLayer As RASResultsMap)
        Dim cs = mapLayer.MapType.DefaultColorScale
        Dim defaultValues = mapLayer.MapType.DefaultValues
        If mapLayer.MapType = MapTypes.Elevation Then
            Dim valueMin As Double = 0, valueMax As Double = 0
            If Me.TryGetMinMaxWS(valueMin, valueMax) Then
                mapLayer.SurfaceFill = New SurfaceFill(cs, New Double() {valueMin, valueMax}, True, False)
            Else
                mapLayer.SurfaceFill = New SurfaceFill(cs, defaultValues, True, False) ' Just use defaults
            End If
        Else
            mapLayer.SurfaceFill = cs.ToSurfaceFill(defaultValues, True)
        End If
    End Sub

    ''' <summary>
    ''' Quasi-unsteady results, and files with no recognised structure, get an empty list.
    ''' </summary>
    Public Function AvailableMapTypes() As List(Of Mapping.MapTypes)
        Dim res As List(Of Mapping.MapTypes)

        Dim availableDatasets As New List(Of String)
        If _unsteadyHydraulics Then
            res = MapTypes.UnsteadyTypes
        ElseIf _steadyHydraulics Then
            res = MapTypes.SteadyTypes
        ElseIf _uncertaintyAnalysis Then
            res = MapTypes.UncertaintyAnalysisTypes
        Else
            res = New List(Of Mapping.MapTypes)
        End If

        Return res
    End Function

    ''' <summary>
    ''' The debug-only block adds a stored-map sample, the pixel-by-pixel DV toggle, post
    ''' processing, arbitrary 2D variables and the initial condition settings after the regular
    ''' items.
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)

        Dim cm As ContextMenuStrip = ContextMenuStrip

        _mnuPropertiesTSI.Text = "RAS Results Information"
        cm.Items.Add("Show Compute Messages ...", Nothing, Sub() SharedData.RasMapperCom.ShowComputeMessages(SourceFilename))

        ' Remove the right click option that exports the HDF as an HDF, 
        ' that is confusing to users and has no relevance to the current zoomed in 
        ' study area but just the entire results file as they usually are.
        _mnuExport.Visible = _mnuExport.HasDropDownItems

        cm.Items.Add("-", Nothing, Nothing)
        cm.Items.Add("Add New Results Map Layer ...", My.Resources.RASResults, Sub() AddNewResultsMapLayer())
        cm.Items.Add("Manage Results Map Layers ...", Nothing, Sub() ManageResultsMaps.ShowWindow(Me))

        If SharedData.DebugMode Then
            cm.Items.Add("Sample Stored Map (Debug)", Nothing, Sub()
                                                                   Dim script As New RasMapperLib.Scripting.StoreMapCommand
                                                                   script.OutputBaseFilename = "SampleDepthMap"
                                                                   script.MapType = RasMapperLib.Mapping.MapTypes.Depth
                                                                   script.ProfileName = "Max"
                                                                   script.Result = SourceFilename
                                                                   script.Execute(Nothing)
                                                               End Sub)
            ' The item text shows the value captured when the menu was built, so the new value
            ' appears only the next time the menu is loaded.
            cm.Items.Add("Pixel By Pixel DV: " & UsePixelByPixelDV.ToString(), Nothing, Sub() UsePixelByPixelDV = Not UsePixelByPixelDV)
            cm.Items.Add("Post Process", Nothing, Sub() GetPostProcessor.EnsurePostProcessPopup())


            cm.Items.Add("Add 2D Variable", Nothing, Sub() mnuAddArbitraryVar())
            Dim icMenu = CType(cm.Items.Add("Initial Conditions", Nothing), ToolStripMenuItem)
            Dim toggleWselItem = CType(icMenu.DropDownItems.Add("Toggle Initial Condition WSEL", Nothing, Sub()
                                                                                                 UseInitialConditions = Not UseInitialConditions
                                                                                             End Sub), ToolStripMenuItem)
            ' The check mark reflects UseInitialConditions as it stood when the menu was built.
            toggleWselItem.Checked = UseInitialConditions
            icMenu.DropDownItems.Add("Approach Factor (" & ApproachFactor.ToString() & ")", Nothing, Sub()
                                                                                                      Dim userValue As String = InputBox("How rapidly should cells transfer water (0-1)?", "Approach Factor?", ApproachFactor.ToString())
                                                                                                      Dim val As Single = 0I

                                                                                                      ' Unparsable input leaves ApproachFactor unchanged.
                                                                                                      If Not Single.TryParse(userValue, val) Then Return
                                                                                                      ApproachFactor = val
                                                                                                  End Sub)
            icMenu.DropDownItems.Add("Iterations (" & NumberIterations.ToString() & ")", Nothing, Sub()
                                                                                                   Dim userValue As String = InputBox("How many Initial Condition iterations should run?", "Initial Condition iterations?", NumberIterations.ToString())
                                                                                                   Dim val As Integer = 0I

                                                                                                   If Not Single.TryParse(userValue, val) Then Return
                                                                                                   NumberIterations = val
                                                                                               End Sub)

        End If

    End Sub

    ''' <summary>
    ''' Lists every plan information attribute as a key = value line, or shows a file-missing or
    ''' invalid-file message instead. The layer's ErrorMessage is shown alongside.
    ''' </summary>
    Public Overloads Overrides Sub ShowPropertiesWindow(Optional ByVal layerTab As LayerProperties.LayerPropertyTab = LayerProperties.LayerPropertyTab.SymbologyTab)
        Dim f As New RASResultsInformation()
        Dim s As String = ""
        If Not SourceFileExists Then
            s = "Results HDF file: " + SourceFilename.InSingleQuotes + " was not found."
        ElseIf Not H5Reader.IsValid(SourceFilename) Then
            s = "Error opening HDF file: " + SourceFilename
        Else
            s += "Plan Information for results file: '" + SourceFilename + "'" + vbCrLf
            Using reader As New H5Reader(SourceFilename)
                Dim att As Dictionary(Of String, Object) = reader.ReadAllAttributes(sPlanInformationGroupName)
                For Each pair In att
                    s += "  " & pair.Key & " = " & pair.Value.ToString & vbCrLf
                Next
            End Using
        End If

        f.SetText(s)
        f.SetError(ErrorMessage)
        f.Show()
    End Sub

    ''' <summary>
    ''' Adds a new results map layer to the results file on the raster node.  Why is this on
    ''' the results layer?  That may not be desired.  Move it later to wherever it needs
    ''' to go, but this makes results pass back up to the base node and it should get serialized
    ''' </summary>
    Public Function AddNewResultsMapLayer() As Boolean
        ' The map is added only when the parameter dialog returns OK. Its colour fill is set from
        ' its map type before it is attached and checked.
        Dim mapLayer As New RASResultsMap(Me)
        Dim res As New RASResultsMapParameters()
        If res.ShowParameters(Me, mapLayer, False) = DialogResult.OK Then
            SetDefaultMapSurfaceFill(mapLayer)
            Me.Nodes.Add(mapLayer)
            mapLayer.Checked = True
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' This layer draws nothing itself.
    ''' </summary>
    Public Overrides Sub PlotLayer(plot As Plot, g As Graphics)
    End Sub
#Region " news "

    ''' <summary>
    ''' A folder beside the results file named by the plan short ID, or an empty string when that ID
    ''' is empty.
    ''' </summary>
    Public ReadOnly Property OutputFolder As String
        Get
            Dim shortID As String = Me.PlanShortID()
            If String.IsNullOrEmpty(shortID) Then Return ""
            Return IO.Path.GetDirectoryName(SourceFilename) + IO.Path.DirectorySeparatorChar + shortID
        End Get
    End Property
#End Region

    Public Overrides ReadOnly Property AllowMoveToAnotherLevel As Boolean = False
    Public Overrides ReadOnly Property AllowNameToChange As Boolean = False
    Public Overrides ReadOnly Property BaseGroupType As Type = GetType(ResultsGroup)


    Public ReadOnly Property UnitsSystemLabel As String
        Get
            If _UnitsSystemLabel = "" Then ReadUnitsSystem()
            Return _UnitsSystemLabel
        End Get
    End Property

    Public ReadOnly Property SIUnits As Boolean
        Get
            If _UnitsSystemLabel = "" Then ReadUnitsSystem()
            Return _SIUnits
        End Get
    End Property

    Public Overrides ReadOnly Property Extent As Extent
        Get
            ' Computed once from Geometry.Extent and reused on later calls.
            If _extent Is Nothing Then _extent = Geometry.Extent
            Return _extent
        End Get
    End Property

    ''' <summary>
    ''' Built once, when the geometry has cross sections and the file exists. A missing file or a
    ''' failed construction stores the message in ErrorMessage and returns Nothing. With no cross
    ''' sections it stays Nothing.
    ''' </summary>
    Public ReadOnly Property FlowDistribution As FlowDistributionData
        Get
            Try
                If _flowDistribution Is Nothing AndAlso Geometry.XS.FeatureCount > 0 Then
                    If File.Exists(SourceFilename) Then
                        _flowDistribution = New FlowDistributionData(Me)
                    Else
                        Throw New Exception("Results file '" + System.IO.Path.GetFileName(SourceFilename) + "' doesn't exist.")
                    End If
                End If
                Return _flowDistribution
            Catch ex As Exception
                ErrorMessage = ex.Message
                Return Nothing
            End Try
        End Get
    End Property

    Public ReadOnly Property SteadyHydraulics As Boolean
        Get
            Return _steadyHydraulics
        End Get
    End Property

    Public ReadOnly Property QuasiUnsteadyHydraulics As Boolean
        Get
            Return _quasiUnsteadyHydraulics
        End Get
    End Property

    Public ReadOnly Property UnsteadyHydraulics As Boolean
        Get
            Return _unsteadyHydraulics
        End Get
    End Property

    Public ReadOnly Property UnsteadySediment As Boolean
        Get
            Return _unsteadySediment
        End Get
    End Property

    Public ReadOnly Property UncertaintyAnalysis As Boolean
        Get
            Return _uncertaintyAnalysis
        End Get
    End Property

    Public ReadOnly Property ProfileNames As String()
        Get
            ' ProfileNames, ProfileDates and ProfileSimulationTimes read _timeProfiles directly,
            ' with no Nothing check.
            Return _timeProfiles.ProfileNames
        End Get
    End Property

    Public ReadOnly Property ProfileSedNames As String()
        Get
            Return _sedimentProfiles.ProfileNames
        End Get
    End Property

    Public ReadOnly Property ProfileSedXSNames As String()
        Get
            Return _sedimentXSProfiles.ProfileNames
        End Get
    End Property


    Public ReadOnly Property ProfileCount As Integer
        Get
            ' Unlike ProfileNames, this tolerates a Nothing profile set or name list and returns
            ' 0.
            If _timeProfiles Is Nothing Then Return 0
            If _timeProfiles.ProfileNames Is Nothing Then Return 0
            Return _timeProfiles.ProfileNames.Count
        End Get
    End Property

    Public ReadOnly Property FirstProfileName As String
        Get
            If _timeProfiles.ProfileNames IsNot Nothing Then
                Return _timeProfiles.ProfileNames.First
            Else
                Return ""
            End If
        End Get
    End Property


    Public ReadOnly Property ProfileSimulationTimes As Double()
        Get
            Return _timeProfiles.SimulationTimes
        End Get
    End Property

    Public ReadOnly Property SimulationStart As DateTime
        Get
            ' Start and end are parsed as DSS date strings from the first and last profile names.
            ' An empty name list gives the default DateTime.
            If ListExtensionMethods.IsNullOrEmpty(_timeProfiles.ProfileNames) Then Return Nothing
            Return DSS.ConvertFromDSSDateTime(_timeProfiles.ProfileNames.First)
        End Get
    End Property

    Public ReadOnly Property SimulationEnd As DateTime
        Get
            If ListExtensionMethods.IsNullOrEmpty(_timeProfiles.ProfileNames) Then Return Nothing
            Return DSS.ConvertFromDSSDateTime(_timeProfiles.ProfileNames.Last)
        End Get
    End Property

    Public ReadOnly Property ProfileDates As Double()
        Get
            Return _timeProfiles.ProfileDates
        End Get
    End Property

    Public ReadOnly Property ProfileDateTimes As DateTime()
        Get
            ' All three date-time lists are anchored on SimulationStart from the base output
            ' profiles, the DSS time profiles included.
            Return _timeProfiles.GetDateTimes(SimulationStart)
        End Get
    End Property

    Public ReadOnly Property DSSHydrographDateTimes As DateTime()
        Get
            Return _dssHydrographTimes.GetDateTimes(SimulationStart)
        End Get
    End Property

    Public ReadOnly Property DSSProfileDateTimes As DateTime()
        Get
            Return _dssProfileTimes.GetDateTimes(SimulationStart)
        End Get
    End Property

    Public ReadOnly Property MappingDTSeconds As Single
        Get
            ' The mapping interval in seconds, from the first two profile dates, which are in
            ' days. A difference of 1/24, for example, gives 3600 seconds. It needs at least two
            ' profile dates.
            Return CSng(((ProfileDates(1) - ProfileDates(0)) * 24 * 60 * 60))
        End Get
    End Property

End Class
