' Holds one geometry as a Layer made of many sub-layers (reaches, cross sections, bank and edge
' lines, structures, pumps, storage areas, 2D flow areas, mesh layers, boundary conditions and
' errors). Each sub-layer lives in a private field and is exposed through a read-only property,
' alongside the public Layers and Groups lists. The string constants give the names of layers,
' groups and attributes. GetBasicInfo and GetDetailedInfo build text reports: the detailed one
' walks a river map from CreateRiverMap(True) and looks up each map ID in the matching sub-layer.
' A shared constructor records every IGeometryLayer type once per process, and the filename
' constructor sets up the base layer before CompleteLoadingLayer runs.
#Region "Imports"
Imports System.Data.OleDb
Imports RasMapperLib.Mapping
Imports System.ComponentModel
#End Region

Partial Public Class RASGeometry
    Inherits Layer

#Region "Members and Properties"

#Region "Constants"

    ''' <summary>
    ''' Names for layers, groups and attributes. Some constants share the same text, such as
    ''' sXSGroup and sXSLayerName, which are both "Cross Sections", so the constant chosen marks the
    ''' use and not the text.
    ''' </summary>
    Public Const sGeometry As String = "Geometry"
    Public Const sErrors As String = "Errors"
    Public Const sRiverGroup As String = "River Lines"
    ''' <summary>
    ''' Unlike its neighbours, this constant is declared without an As clause, so its type comes
    ''' from the string literal it is given.
    ''' </summary>
    Public Const sRiversLayerName = "Rivers"
    Public Const sBankLines As String = "Bank Lines"
    Public Const sJunction As String = "Junction"
    Public Const sJunctions As String = "Junctions"
    Public Const sFlowPaths As String = "Flow Paths"

    Public Const sRiverStationing As String = "River Station Markers"

    Public Const sXSGroup As String = "Cross Sections"
    Public Const sXSLayerName As String = "Cross Sections"

    Public Const sEdgeLine As String = "Edge Lines"
    Public Const sXSInterpolationSurface As String = "Interpolation Surface"

    Public Const sStorageAreas As String = "Storage Areas"

    Public Const s2DFlowArea As String = "2D Flow Areas"
    Public Const sSA2DFlowArea As String = "SA/2D Area"
    Public Const sMeshPerimeters As String = "Perimeters"
    Public Const sMeshPoints As String = "Computation Points"
    Public Const sBreakLines As String = "Break Lines"
    Public Const sMeshRegions As String = "Refinement Regions"

    Public Const sBCGroup As String = "Boundary Conditions"
    Public Const sBoundaryConditionLines As String = "Boundary Condition Lines"
    Public Const sInitialConditionPoints As String = "Initial Condition Points"

    ''' <summary>
    ''' Terrain and land-cover source keys pair a filename with a file date and a layer name, so the
    ''' three values for one source are kept under separate keys.
    ''' </summary>
    Public Const sTerrainFilename As String = "Terrain Filename"
    Public Const sTerrainFileDate As String = "Terrain File Date"
    Public Const sTerrainLayername As String = "Terrain Layername"

    Public Const sLandCoverFilename As String = "Land Cover Filename"
    Public Const sLandCoverFileDate As String = "Land Cover File Date"
    Public Const sLandCoverLayername As String = "Land Cover Layername"
    Public Const sPropertyTablesLCHash As String = "Property Tables LC Hash"
    Public Const sPropertyTablesTime As String = "Property Tables Last Computed"

    Public Const sExtents As String = "Extents"
    ''' <summary>
    ''' Keys for the auto-update options; each XS key covers one cross-section property (elevations,
    ''' river stations, bank stations, reach lengths), and the last covers storage-area
    ''' elevation-volume info.
    ''' </summary>
    Public Const sUpdateGeometry As String = "AutoUpdate Geometry"
    Public Const sUpdateXSElevations As String = "XS Elevations"
    Public Const sUpdateXSRiverStations As String = "XS River Stations"
    Public Const sUpdateXSBankStations As String = "XS Bank Stations"
    Public Const sUpdateXSReachLengths As String = "XS Reach Lengths"
    Public Const sUpdateSAEV As String = "SA Elev-Vol Info"

    Public Const sRiver As String = "River"
    Public Const sReach As String = "Reach"
    Public Const sRiverStation As String = "River Station"
    Public Const sNodeName As String = "Node Name"
    Public Const sNodeDescription As String = "Node Descriptions"
    Public Const sUSXSID As String = "USXSID"
    Public Const sDSXSID As String = "DSXSID"
    Public Const sTrackTerrain As String = "Track Terrain"
    Public Const sAutoUpdate As String = "Auto Update"
    ''' <summary>
    ''' The only Private constant here, so it can be used only inside this class.
    ''' </summary>
    Private Const sSIUnits As String = "SI Units"
    Public Const sGeometryCompleteAttribute As String = "Complete Geometry"

    Public Const sPlotModelRegion As String = "Plot Model Region"

    ''' <summary>
    ''' Name length limits of 16 characters for rivers, reaches and junctions; nothing in this code
    ''' checks a name against them.
    ''' </summary>
    Public Const MaxRiverNameLength As Integer = 16
    Public Const MaxReachNameLength As Integer = 16
    Public Const MaxJunctionNameLength As Integer = 16

#End Region

#Region "Member Variables"

    ''' <summary>
    ''' Backing field for HDFFileDateLastRead; until it is assigned it holds DateTime's default
    ''' value.
    ''' </summary>
    Private _hdfFileDateLastRead As System.DateTime

    ''' <summary>
    ''' Base terrain for interpolating cross sectional data... Normally a DEM, but could be a triangulation (like RAS2D) or
    ''' something else.
    ''' </summary>
    Private _terrainFilename As String = ""
    Private _terrainLayername As String = ""
    ''' <summary>
    ''' Terrain layer object; it stays Nothing until a terrain is attached, while the two name
    ''' fields above start as empty strings rather than Nothing.
    ''' </summary>
    Private _terrain As TerrainLayer = Nothing

#End Region

    ''' <summary>
    ''' Read-only from outside, so only this class can change the date it reports.
    ''' </summary>
    Public ReadOnly Property HDFFileDateLastRead As DateTime
        Get
            Return _hdfFileDateLastRead
        End Get
    End Property

    ''' <summary>
    ''' Public field with no default form; callers must check it for Nothing before use.
    ''' </summary>
    Public frmProperties As RasGeometryProperties = Nothing
    Public EditorSettings As New GeometryEditorProperties
    ''' <summary>
    ''' Land-cover override values keyed by string; it starts empty, not Nothing, so lookups need no
    ''' null check.
    ''' </summary>
    Private _lcOverrideValues As New Dictionary(Of String, Single)

    ''' <summary>
    ''' Layers is the list IsEditingData scans; Groups holds group layers separately from it.
    ''' </summary>
    Public Layers As New List(Of Layer)
    Public Groups As New List(Of GroupLayer)

#End Region

    Public Overrides ReadOnly Property AllowEditing As Boolean
        Get
            ' Result files can never be edited, whatever the state of their sub-layers.
            Return Not IsResultFile
        End Get
    End Property

    Public Overrides ReadOnly Property IsEditingData As Boolean
        Get
            ' Any returns False on an empty list, so a geometry with no layers reports that it is
            ' not editing.
            Return Layers.Any(Function(lyr) lyr.IsEditingData)
        End Get
    End Property

#Region "Layers"

#Region "Properties: Layers"

#Region "River and Cross Sections / Bank Lines"

    ''' <summary>
    ''' Every sub-layer property in these regions follows the same pattern: a read-only getter over
    ''' a private field, returning Nothing until the field is assigned.
    ''' </summary>
    Private _River As RASRiver
    Public ReadOnly Property River As RASRiver
        Get
            Return _River
        End Get
    End Property

    Private _XS As RASXS
    Public ReadOnly Property XS As RASXS
        Get
            Return _XS
        End Get
    End Property

    ''' <summary>
    ''' Both BankStationPoints and BankStations are of type BankStationLayer; they are separate
    ''' fields, so each can hold its own layer instance.
    ''' </summary>
    Private _BankStationPoints As BankStationLayer
    Public ReadOnly Property BankStationPoints As BankStationLayer
        Get
            Return _BankStationPoints
        End Get
    End Property

    Private _BankStations As BankStationLayer
    Public ReadOnly Property BankStations As BankStationLayer
        Get
            Return _BankStations
        End Get
    End Property

    Private _BankLines As RASBankLines
    Public ReadOnly Property BankLines As RASBankLines
        Get
            Return _BankLines
        End Get
    End Property

    Private _EdgeLines As RASEdgeLines
    Public ReadOnly Property EdgeLines As RASEdgeLines
        Get
            Return _EdgeLines
        End Get
    End Property

    Private _FlowPathLines As FlowPaths
    Public ReadOnly Property FlowPathLines As FlowPaths
        Get
            Return _FlowPathLines
        End Get
    End Property

    Private _XSInterpolationSurface As RASXSInterpolationSurface
    Public ReadOnly Property XSInterpolationSurface As RASXSInterpolationSurface
        Get
            Return _XSInterpolationSurface
        End Get
    End Property

    ''' <summary>
    ''' InterpolationSurfaceMLayer is not one of the types listed in RenderRank, unlike
    ''' RASXSInterpolationSurface.
    ''' </summary>
    Private _InterpolationSurfaceM As InterpolationSurfaceMLayer
    Public ReadOnly Property InterpolationSurfaceM As InterpolationSurfaceMLayer
        Get
            Return _InterpolationSurfaceM
        End Get
    End Property

    Private _RiverStationing As RiverStations
    Public ReadOnly Property RiverStationing As RiverStations
        Get
            Return _RiverStationing
        End Get
    End Property

#End Region

#Region "Junctions"

    Private _Junctions As RASJunction
    Public ReadOnly Property Junctions As RASJunction
        Get
            Return _Junctions
        End Get
    End Property

#End Region

#Region "Structures"

    Private _Structures As StructureLayer
    Public ReadOnly Property Structures As StructureLayer
        Get
            Return _Structures
        End Get
    End Property

    ''' <summary>
    ''' TimeSeriesOutlet and RatingCurveOutlet, like the three pump layer types below, do not appear
    ''' in RenderRank.
    ''' </summary>
    Private _StructureTimeSeries As TimeSeriesOutlet
    Public ReadOnly Property StructureTimeSeries As TimeSeriesOutlet
        Get
            Return _StructureTimeSeries
        End Get
    End Property

    Private _StructureRatingCurves As RatingCurveOutlet
    Public ReadOnly Property StructureRatingCurves As RatingCurveOutlet
        Get
            Return _StructureRatingCurves
        End Get
    End Property

    Private _CulvertGroups As CulvertGroupLayer
    Public ReadOnly Property CulvertGroups As CulvertGroupLayer
        Get
            Return _CulvertGroups
        End Get
    End Property

    Private _GateGroups As GateGroupLayer
    Public ReadOnly Property GateGroups As GateGroupLayer
        Get
            Return _GateGroups
        End Get
    End Property

    Private _CulvertBarrels As CulvertBarrelLayer
    Public ReadOnly Property CulvertBarrels As CulvertBarrelLayer
        Get
            Return _CulvertBarrels
        End Get
    End Property

    Private _GateOpenings As GateOpeningLayer
    Public ReadOnly Property GateOpenings As GateOpeningLayer
        Get
            Return _GateOpenings
        End Get
    End Property

    Private _PumpStations As PumpStationLayer
    Public ReadOnly Property PumpStations As PumpStationLayer
        Get
            Return _PumpStations
        End Get
    End Property

    Private _PumpGroups As PumpGroupLayer
    Public ReadOnly Property PumpGroups As PumpGroupLayer
        Get
            Return _PumpGroups
        End Get
    End Property

    Private _Pumps As PumpLayer
    Public ReadOnly Property Pumps As PumpLayer
        Get
            Return _Pumps
        End Get
    End Property

#End Region

#Region "Storage Area and Mesh"

    Private _StorageArea As RASStorageArea
    Public ReadOnly Property StorageArea As RASStorageArea
        Get
            Return _StorageArea
        End Get
    End Property

    Private _D2FlowArea As RASD2FlowArea
    Public ReadOnly Property D2FlowArea As RASD2FlowArea
        Get
            Return _D2FlowArea
        End Get
    End Property

    Private _MeshPerimeters As MeshPerimeterLayer
    Public ReadOnly Property MeshPerimeters As MeshPerimeterLayer
        Get
            Return _MeshPerimeters
        End Get
    End Property

    Private _MeshPoints As MeshPointLayer
    Public ReadOnly Property MeshPoints As MeshPointLayer
        Get
            Return _MeshPoints
        End Get
    End Property

    Private _BreakLines As RASBreakLines
    Public ReadOnly Property BreakLines As RASBreakLines
        Get
            Return _BreakLines
        End Get
    End Property

    Private _MeshRegions As MeshRegionLayer
    Public ReadOnly Property MeshRegions As MeshRegionLayer
        Get
            Return _MeshRegions
        End Get
    End Property

    ''' <summary>
    ''' ManningsGroupLayer is not in RenderRank, while the two land-cover layer types below are.
    ''' </summary>
    Private _ManningsGroup As ManningsGroupLayer
    Public ReadOnly Property ManningsGroup As ManningsGroupLayer
        Get
            Return _ManningsGroup
        End Get
    End Property

    Private _LandCoverRegions As RasLandCoverRegions
    Public ReadOnly Property LandCoverRegions As RasLandCoverRegions
        Get
            Return _LandCoverRegions
        End Get
    End Property

    Private _LandCoverManningsN As RASLandCoverManningsN
    Public ReadOnly Property LandCoverManningsN As RASLandCoverManningsN
        Get
            Return _LandCoverManningsN
        End Get
    End Property

#End Region

#Region "Boundary and Errors"

    Private _BoundaryConditionLines As RASBoundaryConditionLines
    Public ReadOnly Property BoundaryConditionLines As RASBoundaryConditionLines
        Get
            Return _BoundaryConditionLines
        End Get
    End Property

    ''' <summary>
    ''' RASInitialConditionPoints is absent from RenderRank, whereas RASBoundaryConditionLines ranks
    ''' second.
    ''' </summary>
    Private _InitialConditionPoints As RASInitialConditionPoints
    Public ReadOnly Property InitialConditionPoints As RASInitialConditionPoints
        Get
            Return _InitialConditionPoints
        End Get
    End Property

    Private _Errors As RASErrors
    Public ReadOnly Property Errors As RASErrors
        Get
            Return _Errors
        End Get
    End Property

#End Region

#End Region

#Region "Groups and New Create Layer"

    Private _XSGroup As GroupLayer
    ''' <summary>
    ''' The three group layers are private read-only properties, so code outside this class cannot
    ''' reach them.
    ''' </summary>
    Private ReadOnly Property XSGroup() As GroupLayer
        Get
            Return _XSGroup
        End Get
    End Property

    Private _RiverLinesGroup As GroupLayer
    Private ReadOnly Property RiverLinesGroup() As GroupLayer
        Get
            Return _RiverLinesGroup
        End Get
    End Property

    Private _BCGroup As GroupLayer
    Private ReadOnly Property BCGroup() As GroupLayer
        Get
            Return _BCGroup
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Report header: source file, result flag and geometry short ID, followed by a list of section
    ''' names.
    ''' </summary>
    Public Function GetBasicInfo() As String
        Dim sb As New System.Text.StringBuilder

        sb.AppendLine(SourceFilename)
        sb.AppendLine("Result: " & IsResultFile.ToString())
        sb.AppendLine("Geometry Short ID = " & GeometryShortID())
        ' Results is read only for result files, so a plain geometry never touches it here.
        If IsResultFile Then sb.AppendLine("Plan Short ID = " & Results.PlanShortID())

        sb.AppendLine()

        ' addIt appends only the name; the layer argument is never read, so a layer that is
        ' Nothing prints the same line and causes no error.
        Dim addIt As Action(Of String, FeatureLayer) = Sub(name As String, layer As FeatureLayer)
                                                           sb.AppendLine(name)
                                                       End Sub

        addIt("Reaches", River)
        addIt("Cross Sections", XS)
        addIt(sBankLines, BankLines)
        addIt(sEdgeLine, EdgeLines)
        addIt("Flow Path Lines", FlowPathLines)

        addIt(sStorageAreas, StorageArea)
        addIt(s2DFlowArea, D2FlowArea)
        addIt("Breaklines", BreakLines)

        addIt("Structures", Structures)
        addIt("Culvert Groups", CulvertGroups)
        addIt("Culvert Barrels", CulvertBarrels)
        addIt("Gate Groups", GateGroups)
        addIt("Gate Openings", GateOpenings)

        Return sb.ToString()
    End Function

    Public Function GetDetailedInfo() As String
        Dim sb As New System.Text.StringBuilder

        sb.AppendLine(SourceFilename)
        sb.AppendLine("Result: " & IsResultFile.ToString())
        sb.AppendLine("Geometry Short ID = " & GeometryShortID())
        If IsResultFile Then sb.AppendLine("Plan Short ID = " & Results.PlanShortID())

        sb.AppendLine()

        ' The map from CreateRiverMap supplies the rivers, storage areas and meshes walked below;
        ' their IDs index into River, StorageArea and D2FlowArea.
        Dim map = CreateRiverMap(True)

        If map.Rivers.Count = 0 Then
            sb.AppendLine("(No Rivers)")
        Else
            For Each ri In map.Rivers
                sb.AppendLine("River " & ri.Name.InSingleQuotes())
                sb.AppendLine("Length = " & ri.Length.ToString() & " " & SharedData.LengthUnits)

                ' Reaches come ordered upstream to downstream, so First() is the upstream end of
                ' the river and Last() is the downstream end.
                Dim riReaches = ri.GetReachesUpstreamToDownstream()
                ' The empty check guards the First() call, which would throw on an empty sequence.
                If Not riReaches.IsNullOrEmpty() Then
                    sb.AppendLine(vbTab & "Upstream Name: " & River.GetUpstreamName(riReaches.First().ID))
                    sb.AppendLine(vbTab & "Upstream Type: " & River.GetUpstreamType(riReaches.First().ID))
                End If

                For Each re In riReaches
                    sb.AppendLine(vbTab & "Reach " & re.Name.InSingleQuotes())
                    sb.AppendLine(vbTab & vbTab & re.CrossSections.Count.ToString() & " Cross-Sections")

                    For Each reachXS In re.CrossSections
                    Next

                    ' After each reach, the name of what lies downstream of that reach is printed,
                    ' indented by a tab and a space.
                    sb.AppendLine(vbTab & " " & River.GetDownstreamName(re.ID))
                Next

                ' The same guard protects Last(); a river with no reaches gets neither its
                ' upstream nor its downstream lines.
                If Not riReaches.IsNullOrEmpty() Then
                    sb.AppendLine(vbTab & "Downstream Name: " & River.GetDownstreamName(riReaches.Last().ID))
                    sb.AppendLine(vbTab & "Downstream Type: " & River.GetDownstreamType(riReaches.Last().ID))
                End If
            Next
        End If

        sb.AppendLine()
        If map.StorageAreas.Count = 0 Then
            sb.AppendLine("(No Storage Areas)")
        Else
            For Each sa In map.StorageAreas
                sb.AppendLine("Storage Area: " & sa.Name.InSingleQuotes())
                ' Math.Round with no mode uses round-half-to-even, so an area of 2.5 prints as 2
                ' and 3.5 prints as 4.
                sb.AppendLine(vbTab & Math.Round(StorageArea.Polygon(sa.ID).Area).ToString() & " sq-" & SharedData.ShortLengthUnits)
                sb.AppendLine(vbTab & Math.Round(StorageArea.MinElevation(sa.ID)).ToString() & " " & SharedData.ShortLengthUnits & " min-elev")
                ' The ?. chain turns the whole expression into Nothing when there is no curve, and
                ' concatenating Nothing adds nothing, so the line reads " pts in Vol-Elev curve."
                ' with no count.
                sb.AppendLine(vbTab & StorageArea.GetVolumeElevationCurve(sa.ID)?.Count().ToString() & " pts in Vol-Elev curve.")
            Next
        End If

        sb.AppendLine()
        If map.Meshes.Count = 0 Then
            sb.AppendLine("(No Meshes)")
        Else
            sb.AppendLine("Meshes")
            For Each m In map.Meshes
                sb.AppendLine(vbTab & "Mesh: " & m.Name.InSingleQuotes())
                ' Cell, face and face-point counts come from the map mesh, while the area comes
                ' from D2FlowArea's mesh perimeter for the same ID.
                sb.AppendLine(vbTab & vbTab & m.NonVirtualCellCount.ToString() & " cells (non-virtual)")
                sb.AppendLine(vbTab & vbTab & m.FaceCount.ToString() & " faces")
                sb.AppendLine(vbTab & vbTab & m.FacePointCount.ToString() & " face-points (nodes)")
                sb.AppendLine(vbTab & vbTab & Math.Round(D2FlowArea.Mesh(m.ID).Perimeter.Area).ToString() & " sq-" & SharedData.ShortLengthUnits)
                ' If ContainsCurrentTables returns Nothing, the ?. chain yields Nothing and the
                ' line ends right after "Property Tables: ".
                sb.AppendLine(vbTab & vbTab & "Property Tables: " & D2FlowArea.ContainsCurrentTables(m.ID)?.Message.InSingleQuotes())
            Next
        End If

        sb.AppendLine()
        ' Counting zero first keeps the 0 to FeatureCount()-1 loop from running on an empty layer;
        ' with 3 lines the loop visits indices 0, 1 and 2.
        If BoundaryConditionLines.FeatureCount() = 0 Then
            sb.AppendLine("(No Boundary Condition Lines)")
        Else
            sb.AppendLine(sBoundaryConditionLines)
            For i = 0 To BoundaryConditionLines.FeatureCount() - 1
                sb.AppendLine(vbTab & BoundaryConditionLines.GetFeatureName(i))
            Next
        End If

        sb.AppendLine()
        If Structures.FeatureCount() = 0 Then
            sb.AppendLine("(No Structures)")
        Else
            sb.AppendLine("Structures")
            ' Each structure's identifier links it to its culvert and gate groups, and each
            ' group's identifier in turn finds its barrels or openings, giving three levels:
            ' structure, group and element.
            For i = 0 To Structures.FeatureCount() - 1
                Dim struName = Structures.GetFeatureName(i)
                sb.AppendLine(vbTab & struName)

                ' Culvert Groups
                Dim groupIDs = CulvertGroups.FindGroupIDs(Structures.GetStructureIdentifier(i))
                If groupIDs.IsNullOrEmpty() Then
                    sb.AppendLine(vbTab & vbTab & "(No Culvert Groups)")
                Else
                    ' The count is passed through InParentheses; for three groups the line reads
                    ' "Culvert Groups" followed by the wrapped "3".
                    sb.AppendLine(vbTab & vbTab & "Culvert Groups " & groupIDs.Count().ToString().InParentheses())
                    For Each g In groupIDs
                        sb.AppendLine(vbTab & vbTab & "Group: " & CulvertGroups.GetFeatureName(g).InSingleQuotes())
                        Dim cuIDs = CulvertBarrels.FindElementsWithinGroup(CulvertGroups.GetGroupIdentifier(g))
                        If cuIDs.IsNullOrEmpty() Then
                            ' "(No Culverts)" is written at two tabs, while listed barrels are
                            ' written at three.
                            sb.AppendLine(vbTab & vbTab & "(No Culverts)")
                        Else
                            sb.AppendLine(vbTab & vbTab & vbTab & "Culvert Barrels " & cuIDs.Count().ToString().InParentheses())
                            For Each c In cuIDs
                                sb.AppendLine(vbTab & vbTab & vbTab & "Barrel: " & CulvertBarrels.GetFeatureName(c).InSingleQuotes())
                            Next
                        End If
                    Next
                End If

                ' Gate Groups
                Dim gateGroupIDs = GateGroups.FindGroupIDs(Structures.GetStructureIdentifier(i))
                If gateGroupIDs.IsNullOrEmpty() Then
                    sb.AppendLine(vbTab & vbTab & "(No Gate Groups)")
                Else
                    sb.AppendLine(vbTab & vbTab & "Gate Groups " & gateGroupIDs.Count().ToString().InParentheses())
                    For Each g In gateGroupIDs
                        sb.AppendLine(vbTab & vbTab & "Group: " & GateGroups.GetFeatureName(g).InSingleQuotes())
                        Dim ggIDs = GateOpenings.FindElementsWithinGroup(GateGroups.GetGroupIdentifier(g))
                        If ggIDs.IsNullOrEmpty() Then
                            ' As with culverts, the empty-group message uses two tabs, while gate
                            ' openings use three.
                            sb.AppendLine(vbTab & vbTab & "(No Gates)")
                        Else
                            sb.AppendLine(vbTab & vbTab & vbTab & "Gate Openings " & ggIDs.Count().ToString().InParentheses())
                            For Each gg In ggIDs
                                sb.AppendLine(vbTab & vbTab & vbTab & "Opening: " & GateOpenings.GetFeatureName(gg).InSingleQuotes())
                            Next
                        End If
                    Next
                End If
            Next
        End If

        Return sb.ToString()
    End Function

#End Region

#Region "Private"

    ''' <summary>
    ''' Shared, ordered list of 24 layer types; a type's rank is its index, e.g. RASErrors is 0,
    ''' RASXS is 11 and RASXSInterpolationSurface is 23.
    ''' </summary>
    Private Shared RenderRank As IList(Of Type) = _
        {GetType(RASErrors), GetType(RASBoundaryConditionLines), GetType(BankStationLayer), GetType(RASJunction), GetType(RiverStations),
         GetType(RASEdgeLines), GetType(CulvertBarrelLayer), GetType(GateOpeningLayer), GetType(CulvertGroupLayer), GetType(GateGroupLayer),
         GetType(StructureLayer), GetType(RASXS), GetType(RASRiver), GetType(RASBankLines), GetType(FlowPaths),
         GetType(RasLandCoverRegions), GetType(MeshPointLayer), GetType(RASBreakLines), GetType(MeshRegionLayer),
         GetType(RASD2FlowArea), GetType(MeshPerimeterLayer), GetType(RASStorageArea), GetType(RASLandCoverManningsN), GetType(RASXSInterpolationSurface)}

    ''' <summary>
    ''' Filled once by the shared constructor; it maps each geometry-layer type to its simple type
    ''' name.
    ''' </summary>
    Private Shared GeometryLayerNameMap As New Dictionary(Of Type, String)

    ''' <summary>
    ''' Runs once, before the class is first used. GetTypes loads every type in this assembly and
    ''' throws ReflectionTypeLoadException if any type fails to load.
    ''' </summary>
    Shared Sub New()
        For Each asmType As Type In Reflection.Assembly.GetExecutingAssembly().GetTypes()
            ' GetInterfaces includes interfaces inherited from base classes, so a subclass of an
            ' IGeometryLayer class is mapped too; the assignment form means a repeated type simply
            ' overwrites its own entry.
            If asmType.GetInterfaces().Contains(GetType(IGeometryLayer)) Then
                GeometryLayerNameMap(asmType) = asmType.Name
            End If
        Next
    End Sub

    Private _mapPixels As RASGeometryMapPoints = Nothing
    ''' <summary>
    ''' NaN never equals anything, itself included, so tests on this field must use Double.IsNaN
    ''' rather than "=".
    ''' </summary>
    Private _nominalLength As Double = Double.NaN

    ''' <summary>
    ''' True if this Geometry is a Result file (e.g. a results file or a restart file)
    ''' </summary>
    ''' <remarks>This is important as certain elements will not be allowed to be edited and some tools may behave differently</remarks>
    Private _isResult As Boolean = False
    ''' <summary>
    ''' Driven only by _isResult, which AllowEditing also depends on.
    ''' </summary>
    Public ReadOnly Property IsResultFile() As Boolean
        Get
            Return _isResult
        End Get
    End Property

    Private _Results As RASResults
    Public ReadOnly Property Results As RASResults
        Get
            Return _Results
        End Get
    End Property

    Private _SIUnits As Boolean = False
    ''' <summary>
    ''' Starts as NaN like _nominalLength, and needs the same Double.IsNaN check.
    ''' </summary>
    Private _filterToleranceXY As Double = Double.NaN
    ''' <summary>
    ''' Starts False, so the layer counts as not loaded until something sets this flag.
    ''' </summary>
    Private _layerLoaded As Boolean = False

    ''' <summary>
    ''' The default layer name starts as sGeometry, so a new instance reports "Geometry".
    ''' </summary>
    Private _DefaultLayerName As String = sGeometry
    Public Overrides ReadOnly Property DefaultLayerName() As String
        Get
            Return _DefaultLayerName
        End Get
    End Property

    ''' <summary>
    ''' Both permission flags start False.
    ''' </summary>
    Private _AllowMoveToAnotherLevel As Boolean = False

    Private _AllowNameToChange As Boolean = False

    Private _landCoverFilename As String
    Private _landCoverLayername As String
    ''' <summary>
    ''' Land-cover filename and layer name have no initializer and so start as Nothing, unlike the
    ''' terrain names, which start as empty strings.
    ''' </summary>
    Private _landCover As LandCover = Nothing

    ''' <summary>
    ''' Cached intersection data of cross sections against four line sets: river lines, edge lines,
    ''' bank lines and flow paths.
    ''' </summary>
    Private _XSsIntersectsRivers As XSLSIntersectionData
    Private _XSsIntersectsEdges As XSLSIntersectionData
    Private _XSsIntersectsBanks As XSLSIntersectionData
    Private _XSsIntersectsFlowPaths As XSLSIntersectionData

    ''' <summary>
    ''' Creates an empty geometry: no base name or file is set and CompleteLoadingLayer is not
    ''' called.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal filename As String)
        ' Arguments to MyBase.New cannot use instance members, so the short ID must come from the
        ' shared GeometryShortID(filename) call.
        MyBase.New(GeometryShortID(filename), filename)
        ' Runs only after the base constructor has stored the ID and filename, so loading can rely
        ' on them.
        CompleteLoadingLayer()
    End Sub

#End Region
End Class
