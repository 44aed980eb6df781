Imports System.ComponentModel
Imports H5Assist
Imports OxyPlot
Imports RasMapperLib.EditLayers
Imports RasMapperLib.Mapping
Imports RasMapperLib.Oxy
Imports RasMapperLib.Utility


Public Class RASXS
    Inherits PolylineFeatureLayer
    Implements IGeometryLayer

#Region "Boring Data Connection stuff"

    ''' <summary>
    ''' Column keys used by every FeatureRow and FeatureTable lookup below, so changing a value
    ''' changes which DataTable column the getters and setters touch. This key names a hidden Double
    ''' column that holds the numeric river station next to the text "River Station" column.
    ''' </summary>
    Public Const sRiverStationComputed As String = "ComputedUnroundedRS"

    '' Cross-Sectional Node Length Information
    Public Const sLengthLOB As String = "Length LOB"
    Public Const sLengthChan As String = "Length Channel"
    Public Const sLengthROB As String = "Length ROB"

    '' Cross-Sectional Coefficients
    Public Const sContractionCoef As String = "Steady Contr. Coef."
    Public Const sExpansionCoef As String = "Steady Expan. Coef."
    Public Const sUSFContractionCoef As String = "Unsteady Contr. Coef."
    Public Const sUSFExpansionCoef As String = "Unsteady Expan. Coef."
    Public Const sMinorLoss As String = "Minor Loss"
    Public Const sSkew As String = "Skew"

    '' Bank Stations of the cross section
    Public Const sLBank As String = "Left Bank"
    Public Const sRBank As String = "Right Bank"

    ''Left and right levee locations
    Public Const sLLevee As String = "Levee Left Sta."
    Public Const sLLeveeElev As String = "Levee Left Elev."
    Public Const sRLevee As String = "Levee Right Sta."
    Public Const sRLeveeElev As String = "Levee Right Elev."

    ''' <summary>
    ''' Keys of object-valued columns: the profile column holds an IProfileInfo, and the two
    ''' properties columns hold BankProperties and LeveeProperties objects that are rebuilt from the
    ''' station columns by ProcessBankStationData and ProcessLeveeProperties rather than read from
    ''' file.
    ''' </summary>
    Public Const sProfile As String = "Profile"
    Public Const sBankProperties As String = "Bank Properties"
    Public Const sLeveeProperties As String = "Levee Properties"

    Public Const sManningN As String = "Manning Data"
    ''' <summary>
    ''' Friction mode is a text column. SaveManningsProfileData compares it with exactly the two
    ''' mode strings below to decide how the Manning's n data are written.
    ''' </summary>
    Public Const sFrictionMode As String = "Friction Mode"

    '' Unique values for Friction Mode
    Public Const sBasicMannFricMode As String = "Basic Mann n"
    Public Const sHorizontalMannFricMode As String = "Horiz Mann n"

    '' Hydraulic property table parameters
    Public Const sHPVertSlices As String = "HP Vert. Slices"
    Public Const sHPStartElev As String = "HP Start Elev."
    Public Const sHPVertIncr As String = "HP Vert. Incr."
    Public Const sHPLOBSlices As String = "HP ROB Slices"
    Public Const sHPChanSlices As String = "HP Chan. Slices"
    Public Const sHPROBSlices As String = "HP LOB Slices"

    '' Pilot channel information
    Public Const sPilotChannelInvert As String = "Pilot Channel Invert"
    Public Const sPilotChannelWidth As String = "Pilot Channel Width"
    Public Const sPilotChannelMann As String = "Pilot Channel Mann."

    '' Deck Information
    Public Const sDeckPreissmanSlot As String = "Deck Preissman Slot"
    Public Const sDeckLowStaElev As String = "Low Deck Sta/Elev"
    Public Const sDeckHighStaElev As String = "High Deck Sta/Elev"

    '' Rating Curve Information
    Public Const sRatingCurveHWCheck As String = "Rating Curve HW Check"
    Public Const sRatingCurve As String = "Rating Curve"

    '' Lists the ineffective cross-sectional areas
    Public Const sIneffectiveRegions As String = "Ineffective Regions"
    Public Const sBlockedObstructions As String = "Blocked Obstructions"

    '' Ice Cover Parameters
    Public Const sIceJamChannel As String = "Ice Jam (Channel)"
    Public Const sIceJamOB As String = "Ice Jam (Overbank)"
    Public Const sIceJamFixedMann As String = "Ice Fixed Mann. n"
    Public Const sIceThicknessLeftOB As String = "Ice Thickness (Left OB)"
    Public Const sIceThicknessChannel As String = "Ice Thickness (Channel)"
    Public Const sIceThicknessRightOB As String = "Ice Thickness (Right OB)"
    Public Const sIceMannLeftOB As String = "Ice Mann. n (Left OB)"
    Public Const sIceMannChannel As String = "Ice Mann. n (Channel)"
    Public Const sIceMannRightOB As String = "Ice Mann. n (Right OB)"
    Public Const sIceSpecificGravity As String = "Ice Specific Gravity"
    Public Const sIceFrictionAngle As String = "Ice Friction Angle"
    Public Const sIcePorosity As String = "Ice Porosity"
    Public Const sIceK1 As String = "Ice K1"
    Public Const sIceMaxMeanVel As String = "Ice Max Mean Velocity"
    Public Const sIceCohesion As String = "Ice Cohesion"

    ''' <summary>
    ''' Amount added to every station of a row to make its profile start at zero. It is set during
    ''' load and by SetProfileTrackTerrain, and read by SetZeroBasedStationing, SetTrueStationing
    ''' and SetProfile.
    ''' </summary>
    Private Const sStationOffset As String = "Stationing Offset"

#End Region

#Region "HDF Groups and Datasets"

    ''' <summary>
    ''' Root HDF group of this layer. HDFSaveFeatureTable deletes it when the layer has no features,
    ''' and HDFLoadFeatureTable does nothing when it is absent.
    ''' </summary>
    Public Const HDFGroupName As String = "Geometry/Cross Sections"
    Private ReadOnly Property IGeometryLayer_HDFGroupName As String Implements IGeometryLayer.HDFGroupName
        Get
            Return HDFGroupName
        End Get
    End Property
    ''' <summary>
    ''' Station/elevation, deck and rating-curve profiles are each written as a point collection
    ''' under their own prefix and read back as profile metadata by LoadProfileMetadataFromDisk.
    ''' </summary>
    Private Const HDFGroupStationElevation As String = "Geometry/Cross Sections/Station Elevation"
    Private Const HDFGroupStationElevationInfo As String = "Geometry/Cross Sections/Station Elevation Info"
    Private Const HDFGroupStationElevationValues As String = "Geometry/Cross Sections/Station Elevation Values"
    Private Const HDFGroupDeckLow As String = "Geometry/Cross Sections/Deck Low"
    Private Const HDFGroupDeckHigh As String = "Geometry/Cross Sections/Deck High"
    Private Const HDFGroupRatingCurve As String = "Geometry/Cross Sections/Rating Curve"
    Private Const HDFGroupObstructions As String = "Geometry/Cross Sections/Obstruction"
    ''' <summary>
    ''' Blocks are stored in two datasets: an Info table with one (start index, count) row per cross
    ''' section, and a compound table of block records that those rows index into.
    ''' </summary>
    Private Const HDFGroupObstructionInfo As String = "Geometry/Cross Sections/Obstruction Info"
    Private Const HDFGroupObstructionValues As String = "Geometry/Cross Sections/Obstruction Blocks"
    Private Const HDFGroupIneffective As String = "Geometry/Cross Sections/Ineffective"
    Private Const HDFGroupIneffectiveInfo As String = "Geometry/Cross Sections/Ineffective Info"
    Private Const HDFGroupIneffectiveValues As String = "Geometry/Cross Sections/Ineffective Blocks"

#End Region

    ''' <summary>
    ''' Selects which helper layer GenerateExportLayer builds: river intersection points, levee
    ''' points, or polylines along ineffective areas or blocked obstructions.
    ''' </summary>
    Public Enum GenerateExportMode
        XSIntersections
        XSLevees
        XSIneffective
        XSBlockedObstructions
    End Enum

    Private RSDecimalFormat As String = "0.00"

    ''' <summary>
    ''' Owning geometry, set once in the constructor. It supplies the river layer, terrain,
    ''' RiverMap, river stationing and results that the methods below use.
    ''' </summary>
    Public ReadOnly Property Geometry As RASGeometry Implements IGeometryLayer.Geometry
    ''' <summary>
    ''' Cache keyed by river name concatenated with reach name. ComputeRiverReachXSData builds it on
    ''' first use, and ComputeXSStation and GetRiverReachXSData reuse it afterwards.
    ''' </summary>
    Private _riverReachXSData As Dictionary(Of String, RiverReachXSData) = Nothing
    Private _SimpleFeatureTypeName As String

    Public Structure XSRiverStations
        Public fid As Integer
        Public computedRS As Double
        Public roundedRS As String
    End Structure

    ''' <summary>
    ''' Row-index range of one river/reach. FirstXS is the lowest row with that key, LastXS the
    ''' highest, and Count how many rows share the key.
    ''' </summary>
    Public Structure RiverReachXSData
        Public FirstXS As Integer, LastXS As Integer, Count As Integer
    End Structure

    ''' <summary>
    ''' One ineffective area on a cross section. It holds the left and right stations along the
    ''' cutline in the layer's current stationing, the elevation and the permanent flag, and is
    ''' saved as one compound record.
    ''' </summary>
    Public Structure IneffectiveBlock
        Public LeftStation As Single
        Public RightStation As Single
        Public Elevation As Single
        Public Permanent As Boolean

        Public Sub New(ls As Single, rs As Single, elev As Single, perm As Boolean)
            LeftStation = ls
            RightStation = rs
            Elevation = elev
            Permanent = perm
        End Sub
    End Structure

    ''' <summary>
    ''' Blocked obstruction between two stations up to an elevation. It has the same layout as
    ''' IneffectiveBlock without the permanent flag.
    ''' </summary>
    Public Structure Obstruction
        Public LeftStation As Single
        Public RightStation As Single
        Public Elevation As Single

        Public Sub New(ls As Single, rs As Single, elev As Single)
            LeftStation = ls
            RightStation = rs
            Elevation = elev
        End Sub
    End Structure

#Region "Polyline Accessors"

    Public Overrides Property SimpleFeatureTypeName As String
        Get
            Return _SimpleFeatureTypeName
        End Get
        Set(value As String)
            _SimpleFeatureTypeName = value
        End Set
    End Property

    Public Overrides ReadOnly Property DefaultLayerName As String
        Get
            Return "Cross Sections"
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Both the layer name and SimpleFeatureTypeName are "Cross Sections", and the source file is
    ''' the geometry's. The geometry reference is kept for river intersections, terrain, RiverMap
    ''' creation and results.
    ''' </summary>
    Public Sub New(geometry As RASGeometry)
        MyBase.New("Cross Sections", geometry.SourceFilename)
        SimpleFeatureTypeName = "Cross Sections"
        Me._Geometry = geometry
    End Sub

#Region "Layer Abstraction Functions"

    ''' <summary>
    ''' Defines the row schema after the base columns. The first argument of each call is the column
    ''' key that the getters and setters use. Text, numeric and Boolean fields get a short display
    ''' name. The object-valued columns (profile infos, bank and levee properties, Manning's n
    ''' points, block lists) are plain attribute columns, filled and saved by the routines below
    ''' through their own datasets.
    ''' </summary>
    Protected Overrides Sub LoadDefaultAttributeColumns()
        MyBase.LoadDefaultAttributeColumns()

        Dim nodeGroup As New DataColumnGroup("Node Information", True)
        AddManagedAttributeColumn("River", "River", GetType(String), nodeGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn("Reach", "Reach", GetType(String), nodeGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn("River Station", "RS", GetType(String), nodeGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn("Node Name", "Node Name", GetType(String), nodeGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn("Node Descriptions", "Description", GetType(String), nodeGroup, DataColumnViewState.FreeRange)

        Dim lengthGroup As New DataColumnGroup("Reach Lengths", True)
        AddManagedAttributeColumn(sLengthLOB, "Len Left", GetType(Single), lengthGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sLengthChan, "Len Channel", GetType(Single), lengthGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sLengthROB, "Len Right", GetType(Single), lengthGroup, DataColumnViewState.FreeRange)
        ' Hidden Double column for the numeric river station. ComputeSetRRRSInternal writes it and
        ' ClearRRRSColumns resets it to NaN.
        Me.AddAttributeColumn(sRiverStationComputed, GetType(Double), lengthGroup, DataColumnViewState.Invisible)

        Dim bankGroup As New DataColumnGroup("Bank Parameters", True)
        AddManagedAttributeColumn(sLBank, sLBank, GetType(Single), bankGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sRBank, sRBank, GetType(Single), bankGroup, DataColumnViewState.FreeRange)
        ' BankProperties stays hidden and is derived from the two bank columns above, so editing a
        ' bank column needs CreateBankStationProperties or ProcessBankStationData before the
        ' object agrees with it.
        Me.AddAttributeColumn(sBankProperties, GetType(BankProperties), bankGroup, DataColumnViewState.Invisible)

        Dim leveeGroup As New DataColumnGroup("Levee Parameters", False)
        AddManagedAttributeColumn(sLLevee, "Left Levee Sta", GetType(Single), leveeGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sLLeveeElev, "Left Levee Elev", GetType(Single), leveeGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sRLevee, "Right Levee Sta", GetType(Single), leveeGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sRLeveeElev, "Right Levee Elev", GetType(Single), leveeGroup, DataColumnViewState.FreeRange)
        Me.AddAttributeColumn(sLeveeProperties, GetType(LeveeProperties), leveeGroup, DataColumnViewState.Invisible)

        Dim coefGroup As New DataColumnGroup("Contraction/Expansion/Loss Parameters", False)
        AddManagedAttributeColumn(sContractionCoef, "Contr", GetType(Single), coefGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sExpansionCoef, "Expan", GetType(Single), coefGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sUSFContractionCoef, "Contr (USF)", GetType(Single), coefGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sUSFExpansionCoef, "Expan (USF)", GetType(Single), coefGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sMinorLoss, sMinorLoss, GetType(Single), coefGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sSkew, sSkew, GetType(Single), coefGroup, DataColumnViewState.FreeRange)

        Dim hpGroup As New DataColumnGroup("Hydraulic Properties", False)
        AddManagedAttributeColumn(sHPVertSlices, "HP Count", GetType(Integer), hpGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sHPStartElev, "HP Start Elev", GetType(Single), hpGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sHPVertIncr, "HP Vert Incr", GetType(Single), hpGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sHPLOBSlices, sHPROBSlices, GetType(Integer), hpGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sHPChanSlices, "HP Chan Slices", GetType(Integer), hpGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sHPROBSlices, sHPLOBSlices, GetType(Integer), hpGroup, DataColumnViewState.FreeRange)

        Dim pilotGroup As New DataColumnGroup("Pilot Channel", False)
        AddManagedAttributeColumn(sPilotChannelInvert, "PC Invert", GetType(Single), pilotGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sPilotChannelWidth, "PC Width", GetType(Single), pilotGroup, DataColumnViewState.FreeRange)
        AddManagedAttributeColumn(sPilotChannelMann, "PC Mann", GetType(Single), pilotGroup, DataColumnViewState.FreeRange)

        Dim profileGroup As New DataColumnGroup("Terrain/Profile", False)
        Me.AddAttributeColumn(sProfile, GetType(IProfileInfo), profileGroup, DataColumnViewState.GrayedOut)
        ' Track Terrain and Auto Update are not read from the HDF file. HDFLoadFeatureTable sets
        ' both to False for every row, and SetupNewCrossSection sets both to True.
        Me.AddAttributeColumn("Track Terrain", GetType(Boolean), profileGroup, DataColumnViewState.FreeRange)
        Me.AddAttributeColumn("Auto Update", GetType(Boolean), profileGroup, DataColumnViewState.Invisible)

        Dim manningGroup As New DataColumnGroup("Manning's n Parameters", False)
        Me.AddAttributeColumn(sManningN, GetType(Point2DCollection), manningGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sFrictionMode, sFrictionMode, GetType(String), manningGroup, DataColumnViewState.GrayedOut)

        Dim deckGroup As New DataColumnGroup("Deck Data", False)
        AddManagedAttributeColumn(sDeckPreissmanSlot, sDeckPreissmanSlot, GetType(Boolean), deckGroup, DataColumnViewState.GrayedOut)
        Me.AddAttributeColumn(sDeckLowStaElev, GetType(IProfileInfo), deckGroup, DataColumnViewState.GrayedOut)
        Me.AddAttributeColumn(sDeckHighStaElev, GetType(IProfileInfo), deckGroup, DataColumnViewState.GrayedOut)

        Dim ratingGroup As New DataColumnGroup("Rating Curves", False)
        AddManagedAttributeColumn(sRatingCurveHWCheck, "RC HW Check", GetType(Boolean), ratingGroup, DataColumnViewState.GrayedOut)
        Me.AddAttributeColumn(sRatingCurve, GetType(IProfileInfo), ratingGroup, DataColumnViewState.GrayedOut)

        Dim obstructionGroup As New DataColumnGroup("Obstructions", False)
        Me.AddAttributeColumn(sIneffectiveRegions, GetType(List(Of IneffectiveBlock)), obstructionGroup, DataColumnViewState.GrayedOut)
        Me.AddAttributeColumn(sBlockedObstructions, GetType(List(Of Obstruction)), obstructionGroup, DataColumnViewState.GrayedOut)

        Dim iceGroup As New DataColumnGroup("Ice Parameters", False)
        AddManagedAttributeColumn(sIceJamChannel, "Ice Jam Chan", GetType(Integer), iceGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sIceJamOB, "Ice Jam OB", GetType(Integer), iceGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sIceJamFixedMann, "Ice Fix Mann", GetType(Integer), iceGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sIceThicknessLeftOB, "Ice Thick L", GetType(Single), iceGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sIceThicknessChannel, "Ice Thick C", GetType(Single), iceGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sIceThicknessRightOB, "Ice Thick R", GetType(Single), iceGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sIceMannLeftOB, "Ice Mann L", GetType(Single), iceGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sIceMannChannel, "Ice Mann C", GetType(Single), iceGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sIceMannRightOB, "Ice Mann R", GetType(Single), iceGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sIceSpecificGravity, "Ice SG", GetType(Single), iceGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sIceFrictionAngle, "Ice FA", GetType(Single), iceGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sIcePorosity, sIcePorosity, GetType(Single), iceGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sIceK1, sIceK1, GetType(Single), iceGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sIceMaxMeanVel, "Ice MaxVel", GetType(Single), iceGroup, DataColumnViewState.GrayedOut)
        AddManagedAttributeColumn(sIceCohesion, sIceCohesion, GetType(Single), iceGroup, DataColumnViewState.GrayedOut)

        ' The stationing offset column has no group. The load routine fills it, and the stationing
        ' shifts read it for each row.
        Me.AddAttributeColumn(sStationOffset, GetType(Single), Nothing, DataColumnViewState.GrayedOut)
    End Sub

    ''' <summary>
    ''' Reads the layer only when its group exists. With an Attributes dataset, it reads the
    ''' attribute columns, Manning's n, the four profile kinds and the block tables, then moves
    ''' every row to zero-based stationing. Without it, the older separate datasets are read and no
    ''' shift is made.
    ''' </summary>
    Protected Sub HDFLoadFeatureTable(hr As H5Assist.H5Reader) Implements IGeometryLayer.HDFLoadFeatureTable
        'Load polyline data.  Leave the profile property blank.  
        If hr.ExistsAsGroup(HDFGroupName) Then
            ' Polylines are read first because FeatureCount, and so every per-row loop below,
            ' depends on them.
            HDF5Storage.ReadPolyFeatures(Me, hr, HDFGroupName + "/Polyline", False, False)

            Dim sAttributeLocation As String = "Geometry/Cross Sections/Attributes"
            If hr.ExistsAsDataset(sAttributeLocation) Then
                Me.ReadManagedColumns(hr, sAttributeLocation)

                ' Manning's n sets are assigned by position, so entry j must belong to feature j
                ' in the order SaveManningsProfileData wrote them.
                Dim manningsProfiles As List(Of List(Of Point2D)) = HDF5Storage.ReadPointCollection(hr, "Geometry/Cross Sections/Manning's n")
                For j = 0 To manningsProfiles.Count - 1
                    SetManningsN(j, New Point2DCollection(manningsProfiles(j)))
                Next

                ' Rating curve setup
                For i = 0 To FeatureCount() - 1
                    ' Every row gets a defined HW check and a zero offset before the profiles are
                    ' loaded, so rows that lack saved data still hold values.
                    SetRatingCurveHWCheck(i, False)
                    SetStationingOffset(i, 0.0F)
                Next

                ' Each call passes the setter for one column, so the same loader fills the
                ' station-elevation, deck low, deck high and rating-curve infos.
                LoadProfileMetadataFromDisk(hr, HDFGroupStationElevation, AddressOf SetProfileProperties)
                LoadProfileMetadataFromDisk(hr, HDFGroupDeckLow, AddressOf SetDeckLowProperties)
                LoadProfileMetadataFromDisk(hr, HDFGroupDeckHigh, AddressOf SetDeckHighProperties)
                LoadProfileMetadataFromDisk(hr, HDFGroupRatingCurve, AddressOf SetRatingCurveProperties)
                LoadIneffectiveAreas(hr)
                LoadBlockedObstructions(hr)

                ' Set the stationing offset
                '
                ' We do these in one fell swoop at the end.  Necessary because
                ' the order of data in RAS saving and loading are different, 
                ' and we need all the information at our disposal.
                For i As Integer = 0 To FeatureCount() - 1
                    Dim prof As IProfileInfo = GetProfileProperties(i)
                    If prof Is Nothing Then
                        SetStationingOffset(i, 0.0F)
                    Else
                        ' The offset is the negated first station. A profile starting at station
                        ' 1000 gets offset -1000, and SetZeroBasedStationing then moves a left
                        ' bank at 1200 to 200 so that the profile begins at 0.
                        SetStationingOffset(i, -1.0F * prof.FirstStation)
                    End If
                Next

                ' Now that we've identified the offsets, we can go and set everything into "zero based stationing"
                SetZeroBasedStationing()
            Else
                ' Older layout: values come from separate datasets, and only the station-elevation
                ' profiles are loaded.
                Me.HDFLoadFeatureTable_503(hr)
            End If

            'NOT STORED IN HDF! We basically have to set it everytime
            For j = 0 To FeatureCount() - 1
                SetTrackTerrain(j, False)
                SetAutoUpdate(j, False)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the older layout one dataset at a time, each mapped by position onto the listed column
    ''' keys. It then rebuilds the bank and levee property objects, because those are derived from
    ''' columns rather than stored.
    ''' </summary>
    Private Sub HDFLoadFeatureTable_503(hr As H5Assist.H5Reader)
        HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName + "/River Names", "River", Nothing)
        HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName + "/Reach Names", "Reach", Nothing)
        HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName + "/River Stations", "River Station", Nothing)
        HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName + "/Node Names", "Node Name", Nothing)
        HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName + "/Node Descriptions", "Node Descriptions", Nothing)

        'Lengths of Cross Sections
        HDF5Storage.ReadColumns(Me, hr, HDFGroupName + "/Lengths", {sLengthLOB, sLengthChan, sLengthROB})

        'Right and left bank positions
        HDF5Storage.ReadColumns(Me, hr, HDFGroupName + "/Bank Stations", {sLBank, sRBank})

        'Levee Points on each cross section
        HDF5Storage.ReadColumns(Me, hr, HDFGroupName + "/Levees", {sLLevee, sLLeveeElev, sRLevee, sRLeveeElev})

        'Coefficients
        HDF5Storage.ReadColumns(Me, hr, HDFGroupName + "/XS Coefficients", {sContractionCoef, sExpansionCoef, sUSFContractionCoef, sUSFExpansionCoef, sMinorLoss, sSkew})

        'Friction Mode
        HDF5Storage.ReadStringColumn(Me, hr, HDFGroupName + "/Friction Mode", sFrictionMode, Nothing)

        'Ice cover parameters
        HDF5Storage.ReadColumns(Me, hr, HDFGroupName + "/Ice Parameters (integer)", {sIceJamChannel, sIceJamOB, sIceJamFixedMann})
        HDF5Storage.ReadColumns(Me, hr, HDFGroupName + "/Ice Parameters (single)", {sIceThicknessLeftOB, sIceThicknessChannel, sIceThicknessRightOB, sIceMannLeftOB, sIceMannChannel, sIceMannRightOB, sIceSpecificGravity, sIceFrictionAngle, sIcePorosity, sIceK1, sIceMaxMeanVel, sIceCohesion})

        'Manning's n blocks
        Dim manningsProfiles As List(Of List(Of Point2D)) = HDF5Storage.ReadPointCollection(hr, HDFGroupName + "/Manning's n")
        For j = 0 To manningsProfiles.Count - 1
            SetManningsN(j, New Point2DCollection(manningsProfiles(j)))
        Next

        ' Unlike the newer path, this path reads no deck, rating curve or block data and assigns
        ' no stationing offset.
        LoadProfileMetadataFromDisk(hr, HDFGroupStationElevation, AddressOf SetProfileProperties)

        ' Banks come before levees because CreateLeveeProperties calls ComputeM, which reads the
        ' bank properties built here.
        ProcessBankStationData()
        ProcessLeveeProperties()

    End Sub

    ''' <summary>
    ''' Adds each row's stationing offset to every station-valued item of that row. Profile infos
    ''' receive the offset through their own SetStationingOffset. Bank and levee columns, Manning's
    ''' n points and block stations are moved by value. Rows whose offset is zero or NaN are left as
    ''' they are.
    ''' </summary>
    Private Sub SetZeroBasedStationing()
        For i As Integer = 0 To FeatureCount() - 1
            Dim station_offset As Single = GetStationingOffset(i)
            If station_offset <> 0.0F AndAlso Not Single.IsNaN(station_offset) Then
                ' SetTrueStationing later passes 0 to this same call on every profile info.
                GetProfileProperties(i)?.SetStationingOffset(station_offset)
                GetDeckHighProperties(i)?.SetStationingOffset(station_offset)
                GetDeckLowProperties(i)?.SetStationingOffset(station_offset)
                ' Only the bank and levee columns move here; the derived BankProperties and
                ' LeveeProperties are refreshed by the two calls after the loop.
                SetLeftBankStation(i, GetLeftBankStation(i) + station_offset)
                SetRightBankStation(i, GetRightBankStation(i) + station_offset)
                SetLeftLeveeStation(i, GetLeftLevee(i) + station_offset)
                SetRightLeveeStation(i, GetRightLevee(i) + station_offset)
                Dim pc As Point2DCollection = GetManningsN(i)
                pc?.Translate(station_offset, 0.0F)
                Dim iclst As List(Of IneffectiveBlock) = GetIneffectives(i)
                If Not iclst.IsNullOrEmpty() Then
                    For j As Integer = 0 To iclst.Count - 1
                        ' IneffectiveBlock is a structure, so the element is copied, changed and
                        ' written back. The list itself is the object stored in the row, so no
                        ' SetIneffectives call is needed.
                        Dim blk As IneffectiveBlock = iclst(j)
                        blk.LeftStation += station_offset
                        blk.RightStation += station_offset
                        iclst(j) = blk
                    Next
                End If
                Dim ob As List(Of Obstruction) = GetObstructions(i)
                If Not ob.IsNullOrEmpty() Then
                    For j As Integer = 0 To ob.Count - 1
                        Dim blk As Obstruction = ob(j)
                        blk.LeftStation += station_offset
                        blk.RightStation += station_offset
                        ob(j) = blk
                    Next
                End If
            End If
        Next

        ' Rebuilt after every row has moved, banks before levees, because levee M values depend on
        ' the bank properties.
        ProcessBankStationData()
        ProcessLeveeProperties()
    End Sub

    ''' <summary>
    ''' Reverse of SetZeroBasedStationing, used around the file writes. Profile infos are given
    ''' offset 0, and every other station moves by the negated offset. For example, with offset
    ''' -1000 a bank at 200 returns to 1200. The offset column itself is kept so the Finally block
    ''' in HDFSaveFeatureTable can shift back.
    ''' </summary>
    Private Sub SetTrueStationing()
        For i As Integer = 0 To FeatureCount() - 1
            ' Profile infos are reset on every row, including rows whose offset is zero or NaN.
            GetProfileProperties(i)?.SetStationingOffset(0.0F)
            GetDeckHighProperties(i)?.SetStationingOffset(0.0F)
            GetDeckLowProperties(i)?.SetStationingOffset(0.0F)
            Dim station_offset As Single = GetStationingOffset(i)
            If station_offset <> 0.0F AndAlso Not Single.IsNaN(station_offset) Then
                station_offset = station_offset * -1.0F
                SetLeftBankStation(i, GetLeftBankStation(i) + station_offset)
                SetRightBankStation(i, GetRightBankStation(i) + station_offset)
                SetLeftLeveeStation(i, GetLeftLevee(i) + station_offset)
                SetRightLeveeStation(i, GetRightLevee(i) + station_offset)
                Dim pc As Point2DCollection = GetManningsN(i)
                pc?.Translate(station_offset, 0.0F)
                Dim iclst As List(Of IneffectiveBlock) = GetIneffectives(i)
                If Not iclst.IsNullOrEmpty() Then
                    For j As Integer = 0 To iclst.Count - 1
                        Dim blk As IneffectiveBlock = iclst(j)
                        blk.LeftStation += station_offset
                        blk.RightStation += station_offset
                        iclst(j) = blk
                    Next
                End If
                Dim ob As List(Of Obstruction) = GetObstructions(i)
                If Not ob.IsNullOrEmpty() Then
                    For j As Integer = 0 To ob.Count - 1
                        Dim blk As Obstruction = ob(j)
                        blk.LeftStation += station_offset
                        blk.RightStation += station_offset
                        ob(j) = blk
                    Next
                End If
            End If
        Next

        ProcessBankStationData()
        ProcessLeveeProperties()
    End Sub


    ''' <summary>
    ''' Rebuilds each row's ineffective block list from the Info and Blocks datasets. For example,
    ''' Info rows (0,2), (2,0), (2,1) give section 0 records 0 and 1, section 1 nothing, and section
    ''' 2 record 2. A shape mismatch, zero features, all-zero counts or a missing field stops the
    ''' load before any row is assigned. Rows with zero blocks keep whatever list they already held.
    ''' </summary>
    Private Sub LoadIneffectiveAreas(hr As H5Assist.H5Reader)

        'look for the subgroup
        Dim infoSubgroup As String = HDFGroupIneffectiveInfo
        Dim valueSubgroup As String = HDFGroupIneffectiveValues

        ' Both datasets must exist; otherwise every row keeps its current list.
        If hr.ExistsAsDataset(infoSubgroup) AndAlso hr.ExistsAsDataset(valueSubgroup) Then

            Dim info As Integer(,) = Nothing
            hr.ReadDataset(infoSubgroup, info)

            Dim nFid = Me.FeatureCount()
            Dim nInfo As Integer = info.GetLength(0)
            ' The table must have one row per feature and exactly two columns; otherwise the start
            ' indices would not line up with the sections.
            If nInfo <> nFid OrElse info.GetLength(1) <> 2 OrElse nFid = 0 Then
                Exit Sub
            End If

            Dim noBlocks As Boolean = True
            For i As Integer = 0 To nFid - 1
                If info(i, 1) > 0 Then
                    noBlocks = False
                    Exit For
                End If
            Next
            'quitting now saves us a  few seconds in this one (HUC12 GB_R03_P06).
            If noBlocks Then Exit Sub

            ' Fields are matched by lower-cased name, so their order in the compound type does not
            ' matter.
            Dim ics As Dictionary(Of CompoundFieldDefinition, Array) = hr.ReadCompoundElements(valueSubgroup)

            Dim lsta As Single() = Nothing
            Dim rsta As Single() = Nothing
            Dim elev As Single() = Nothing
            Dim perm As Boolean() = Nothing
            For Each kv As KeyValuePair(Of CompoundFieldDefinition, Array) In ics
                If kv.Key.Name.ToLower() = "left sta" Then
                    lsta = TryCast(kv.Value, Single())
                ElseIf kv.Key.Name.ToLower() = "right sta" Then
                    rsta = TryCast(kv.Value, Single())
                ElseIf kv.Key.Name.ToLower() = "elevation" Then
                    elev = TryCast(kv.Value, Single())
                ElseIf kv.Key.Name.ToLower() = "permanent" Then
                    perm = TryCast(kv.Value, Boolean())
                End If
            Next

            ' All four fields are required. A file missing any one of them leaves every row
            ' unchanged.
            If lsta Is Nothing OrElse rsta Is Nothing OrElse elev Is Nothing OrElse perm Is Nothing Then Exit Sub

            For i As Integer = 0 To nFid - 1
                Dim j As Integer = info(i, 0)
                Dim nblk As Integer = info(i, 1)
                If nblk = 0 Then Continue For

                Dim iclst As New List(Of IneffectiveBlock)
                ' k runs over the nblk consecutive records starting at the row's start index.
                For k = j To j + nblk - 1
                    iclst.Add(New IneffectiveBlock(lsta(k), rsta(k), elev(k), perm(k)))
                Next
                SetIneffectives(i, iclst)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same scheme as LoadIneffectiveAreas, applied to blocked obstructions with three fields and
    ''' no permanent flag.
    ''' </summary>
    Private Sub LoadBlockedObstructions(hr As H5Assist.H5Reader)

        'look for the subgroup
        Dim infoSubgroup As String = HDFGroupObstructionInfo
        Dim valueSubgroup As String = HDFGroupObstructionValues

        If hr.ExistsAsDataset(infoSubgroup) AndAlso hr.ExistsAsDataset(valueSubgroup) Then

            Dim info As Integer(,) = Nothing
            hr.ReadDataset(infoSubgroup, info)

            Dim nFid = Me.FeatureCount()
            Dim nInfo As Integer = info.GetLength(0)
            If nInfo <> nFid OrElse info.GetLength(1) <> 2 OrElse nFid = 0 Then
                Exit Sub
            End If

            'we short circuit here so we don't have to  spend a few seconds reading values that aren't there
            Dim noBlocks As Boolean = True
            For i As Integer = 0 To nFid - 1
                If info(i, 1) > 0 Then
                    noBlocks = False
                    Exit For
                End If
            Next
            If noBlocks Then Exit Sub

            Dim ics As Dictionary(Of CompoundFieldDefinition, Array) = hr.ReadCompoundElements(valueSubgroup)

            Dim lsta As Single() = Nothing
            Dim rsta As Single() = Nothing
            Dim elev As Single() = Nothing
            For Each kv As KeyValuePair(Of CompoundFieldDefinition, Array) In ics
                If kv.Key.Name.ToLower = "left sta" Then
                    lsta = TryCast(kv.Value, Single())
                ElseIf kv.Key.Name.ToLower = "right sta" Then
                    rsta = TryCast(kv.Value, Single())
                ElseIf kv.Key.Name.ToLower = "elevation" Then
                    elev = TryCast(kv.Value, Single())
                End If
            Next

            If lsta Is Nothing OrElse rsta Is Nothing OrElse elev Is Nothing Then Exit Sub

            For i As Integer = 0 To nFid - 1
                Dim j As Integer = info(i, 0)
                Dim nblk As Integer = info(i, 1)
                If nblk = 0 Then Continue For

                Dim ob As New List(Of Obstruction)
                For k = j To j + nblk - 1
                    ob.Add(New Obstruction(lsta(k), rsta(k), elev(k)))
                Next
                SetObstructions(i, ob)

            Next
        End If
    End Sub

    ''' <summary>
    ''' Reads the saved profile metadata under a prefix and hands entry i to the setter for row i.
    ''' When the saved count differs from the feature count, every row first gets an
    ''' EmptyProfileInfo and then the overlapping prefix is overwritten. For example, with 5
    ''' features and 3 saved entries, rows 0 to 2 get saved data and rows 3 and 4 stay empty. With
    ''' an exact match no placeholders are created.
    ''' </summary>
    Private Sub LoadProfileMetadataFromDisk(hr As H5Assist.H5Reader, hdfPrefix As String, setter As Action(Of Integer, IProfileInfo))

        ' make sure all cross sections get some data (this should eventually be phased out)
        Dim pInfos As List(Of SavedProfileInfo) = HDF5Storage.ReadProfileMetadata(hr, hdfPrefix)

        If pInfos.Count <> FeatureCount() Then
            ' something is wrong with the saved data
            For xsidx As Integer = 0 To FeatureCount() - 1
                setter.Invoke(xsidx, New EmptyProfileInfo())
            Next
        End If

        For i As Integer = 0 To System.Math.Min(pInfos.Count, FeatureCount()) - 1
            setter.Invoke(i, pInfos(i))
        Next
    End Sub

    ''' <summary>
    ''' Writes the whole layer. With no features it deletes the group and writes nothing. Otherwise
    ''' stations are switched to true stationing for the writes and back to zero-based in Finally,
    ''' so memory returns to the zero-based state even when a write throws. The writes go in this
    ''' order: polylines and attribute columns, profiles with bank points injected, deck and rating
    ''' profiles, block tables, then Manning's n.
    ''' </summary>
    Protected Sub HDFSaveFeatureTable(hw As H5Assist.H5Writer) Implements IGeometryLayer.HDFSaveFeatureTable
        'Save polyline data
        If FeatureCount() = 0 Then
            hw.Delete(HDFGroupName)
            Exit Sub
        End If

        ' Set to true stationing.  This is done both in memory and as a write function... only during the writing 
        ' function does true stationing come into play.  The reason is that a user "doesn't" know (except in a very
        ' specific and un-user-like way) that this offset is even occurring.
        '
        ' There might be an issue here, since the cross sections (profiles) of very complicated cross sectional data
        ' *should* be stored as only the actual data (non-culled,  and exact from the original RAS model).  This issue
        ' is excacerbated by the idea that we SHOULD worry about changing stationing at all for any data, but we do.
        ' This is done so that terrain profile extraction occurs *exactly* at a station that a user can specify.  Since
        ' 0 is different for every user, the offset was introduced to account for this.  In the end, this says not to 
        ' offset the actual profile data, but to create an interpolation point at a specific station, even if that 
        ' station is not the profile data ;(
        SetTrueStationing()

        Try
            hw.CreateGroup(HDFGroupName)
            HDF5Storage.WritePolylineFeatures(Me, hw, HDFGroupName + "/Polyline")
            WriteManagedColumns(hw, "Geometry/Cross Sections/Attributes")

            ' Runs before SaveManningsProfileData, which reads back the profile that this call
            ' stores on each row.
            SaveProfilesInjectBankStationPoints(hw)

            SaveProfileData(hw, HDFGroupDeckLow, DeckLowProfileProperties())
            SaveProfileData(hw, HDFGroupDeckHigh, DeckHighProfileProperties())
            SaveProfileData(hw, HDFGroupRatingCurve, RatingCurveProfileProperties())

            SaveIneffectiveAreas(hw)
            SaveBlockedObstructions(hw)
            SaveManningsProfileData(hw)

        Finally
            ' Reset the offset
            '
            ' See comment above
            SetZeroBasedStationing()
        End Try
    End Sub

    ''' <summary>
    ''' Flattens all rows into one Info table and parallel value lists. info(fid,0) is the running
    ''' start index and info(fid,1) the block count. For example, with 2, 0 and 1 blocks the Info
    ''' rows are (0,2), (2,0), (2,1) and three records are written. Both datasets are deleted first,
    ''' so when no section has blocks nothing is written and LoadIneffectiveAreas later finds no
    ''' datasets.
    ''' </summary>
    Private Sub SaveIneffectiveAreas(hw As H5Assist.H5Writer)

        'store everything in these first...
        Dim subgroupInfo As String = HDFGroupIneffectiveInfo
        Dim subgroupValues As String = HDFGroupIneffectiveValues

        hw.Delete(subgroupInfo)
        hw.Delete(subgroupValues)

        ' The bounds give one two-column row per feature; HDFSaveFeatureTable has already returned
        ' when there are no features.
        Dim info(Me.FeatureCount() - 1, 1) As Integer
        Dim lsta As New List(Of Single)
        Dim rsta As New List(Of Single)
        Dim elev As New List(Of Single)
        Dim perm As New List(Of Boolean)

        Dim count As Integer = 0
        For fid As Integer = 0 To FeatureCount() - 1
            info(fid, 0) = count
            Dim ics As List(Of IneffectiveBlock) = GetIneffectives(fid)
            If ics.IsNullOrEmpty() Then
                info(fid, 1) = 0
            Else
                count += ics.Count
                info(fid, 1) = ics.Count
                For Each blk As IneffectiveBlock In ics
                    lsta.Add(blk.LeftStation)
                    rsta.Add(blk.RightStation)
                    elev.Add(blk.Elevation)
                    perm.Add(blk.Permanent)
                Next
            End If
        Next
        If count = 0 Then Exit Sub

        ' The order in which fields are added sets the column indices used by WriteColumn below: 0
        ' left station, 1 right station, 2 elevation, 3 permanent.
        Dim ctd As New CompoundTypeDefinition
        ctd.AddField(Of Single)("Left Sta")
        ctd.AddField(Of Single)("Right Sta")
        ctd.AddField(Of Single)("Elevation")
        ctd.AddField(Of Boolean)("Permanent")

        hw.WriteArray(subgroupInfo, info)
        hw.Create1DCompoundDataset(subgroupValues, 100, ctd)

        ' The writer is sized to the total record count. Each block adds one entry to every list,
        ' so all four columns have that length.
        Using cw As CompoundWriter = New CompoundWriter(hw, subgroupValues, lsta.Count)
            cw.WriteColumn(0, lsta.ToArray())
            cw.WriteColumn(1, rsta.ToArray())
            cw.WriteColumn(2, elev.ToArray())
            cw.WriteColumn(3, perm.ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Same flattening as SaveIneffectiveAreas, applied to obstructions with three fields.
    ''' </summary>
    Private Sub SaveBlockedObstructions(hw As H5Assist.H5Writer)

        'store everything in these first...
        Dim subgroupInfo As String = HDFGroupObstructionInfo
        Dim subgroupValues As String = HDFGroupObstructionValues

        hw.Delete(subgroupInfo)
        hw.Delete(subgroupValues)

        Dim info(Me.FeatureCount() - 1, 1) As Integer
        Dim lsta As New List(Of Single)
        Dim rsta As New List(Of Single)
        Dim elev As New List(Of Single)

        Dim count As Integer = 0
        For fid As Integer = 0 To FeatureCount() - 1
            info(fid, 0) = count
            Dim ob As List(Of Obstruction) = GetObstructions(fid)
            If ob.IsNullOrEmpty() Then
                info(fid, 1) = 0
            Else
                count += ob.Count
                info(fid, 1) = ob.Count
                For Each blk As Obstruction In ob
                    lsta.Add(blk.LeftStation)
                    rsta.Add(blk.RightStation)
                    elev.Add(blk.Elevation)
                Next
            End If
        Next
        If count = 0 Then Exit Sub

        hw.WriteArray(subgroupInfo, info)

        Dim ctd As New CompoundTypeDefinition
        ctd.AddField(Of Single)("Left Sta")
        ctd.AddField(Of Single)("Right Sta")
        ctd.AddField(Of Single)("Elevation")

        hw.Create1DCompoundDataset(subgroupValues, 100, ctd)

        Using cw As CompoundWriter = New CompoundWriter(hw, subgroupValues, lsta.Count)
            cw.WriteColumn(0, lsta.ToArray())
            cw.WriteColumn(1, rsta.ToArray())
            cw.WriteColumn(2, elev.ToArray())
        End Using
    End Sub

    ''' <summary>
    ''' Writes the station-elevation profiles after making sure each one has points at its left and
    ''' right bank stations. Terrain-tracking sections are extracted together from the geometry's
    ''' terrain. Each profile is stored back on its row with SetProfile, except for tracking
    ''' sections without a terrain and sections whose bank stations fail the checks below.
    ''' </summary>
    Private Sub SaveProfilesInjectBankStationPoints(hw As H5Assist.H5Writer)
        Dim pfs As List(Of Profile) = Nothing
        Dim stpw As Stopwatch = Stopwatch.StartNew()

        Dim pinfos As List(Of IProfileInfo) = ProfileProperties().ToList()

        pfs = New List(Of Profile)
        Dim tqpIndexs As New List(Of Integer)
        Dim tqpInfos As New List(Of TerrainQueryProfileInfo)
        ' pfs stays aligned to feature index. Tracking sections get a Nothing slot, and tqpIndexs
        ' records which slot each batched query result fills.
        For xsid = 0 To FeatureCount() - 1
            Dim pinfo As IProfileInfo = GetProfileProperties(xsid)
            If TypeOf pinfo Is TerrainQueryProfileInfo Then
                Dim tqpInfo As TerrainQueryProfileInfo = TryCast(pinfo, TerrainQueryProfileInfo)
                pfs.Add(Nothing)
                tqpIndexs.Add(xsid)
                tqpInfos.Add(tqpInfo)
            Else
                pfs.Add(pinfo.GetProfile())
            End If
        Next
        ' Without a terrain the Nothing slots remain and are written as empty entries.
        If tqpInfos.Count > 0 AndAlso Geometry.Terrain IsNot Nothing Then
            Dim newProfiles As List(Of Profile) = TerrainQueryProfileInfo.GetProfiles(tqpInfos, Geometry.Terrain)
            For xsCount = 0 To tqpIndexs.Count - 1
                pfs(tqpIndexs(xsCount)) = newProfiles(xsCount)
            Next
        End If
        stpw.Stop()

        For i As Integer = 0 To pfs.Count - 1
            Dim pf As Profile = pfs(i)
            ' Without a terrain, a section tracking it keeps tracking and has no profile to save yet.
            If pf Is Nothing AndAlso Geometry.Terrain Is Nothing AndAlso TypeOf GetProfileProperties(i) Is TerrainQueryProfileInfo Then Continue For
            ' A profile with fewer than two points cannot be interpolated at the banks, so it is
            ' stored unchanged.
            If pf Is Nothing OrElse pf.Count < 2 Then
                ' take no action if it wasn't possible to extract a reasonable profile (mainly because the 
                ' cutline perhaps doesn't intersected the DEM.
                SetProfile(i, pf)
                Continue For
            End If

            Dim lbSta As Single = GetLeftBankStation(i)
            Dim rbSta As Single = GetRightBankStation(i)
            ' Stations must be numbers, the left bank must be at or beyond 0, and the right bank
            ' must lie strictly beyond the left.
            If Single.IsNaN(lbSta) OrElse Single.IsNaN(rbSta) OrElse lbSta < 0.0F OrElse rbSta <= lbSta OrElse pf.IsNullOrEmpty Then
                ' take no action if the stations aren't valid
                Continue For
            End If

            Dim plen As Single = CSng(GetPolyline(i).Length())
            ' Snaps the last point onto the right bank when the bank sits at the end of the
            ' cutline. For example, with a cutline of 500.05, a right bank of 500.0 and a last
            ' point at 499.6, the last X becomes 500.0 and its elevation is kept. The final
            ' condition keeps stations increasing past the second-to-last point.
            If System.Math.Abs(rbSta - plen) < 0.1 AndAlso System.Math.Abs(pf.Last().X - rbSta) < 1.0 AndAlso (rbSta > pf(pf.Count - 2).X) Then
                pf(pf.Count - 1) = New Point2D(rbSta, pf(pf.Count - 1).Y)
            End If

            Dim lbStaSet As Boolean = False
            Dim lbInsert As Integer = -1
            Dim rbStaSet As Boolean = False
            Dim rbInsert As Integer = -1
            ' Scans in station order for where each bank falls. A point within 0.001 of a bank
            ' counts as already present; otherwise the index of the first point beyond the bank is
            ' remembered. The right-bank search starts on the same iteration that resolves the
            ' left bank, and a left bank beyond the last point leaves both banks unresolved.
            For j As Integer = 0 To pf.Count - 1
                Dim sta As Single = pf(j).X
                If Not lbStaSet Then
                    If System.Math.Abs(sta - lbSta) < 0.001 Then
                        lbStaSet = True
                    ElseIf sta > lbSta Then
                        lbInsert = j
                        lbStaSet = True
                    End If
                End If
                If lbStaSet AndAlso Not rbStaSet Then
                    If System.Math.Abs(sta - rbSta) < 0.001 Then
                        rbStaSet = True
                        Exit For
                    ElseIf sta > rbSta Then
                        rbInsert = j
                        rbStaSet = True
                        Exit For
                    End If
                End If
            Next

            ' The left point is inserted first, then the right index is bumped by one because the
            ' new left point now sits before it. For X = 0, 50, 150, 250, 400 with banks 100 and
            ' 300, 100 goes in at index 2 and 300 at index 5, giving 0, 50, 100, 150, 250, 300,
            ' 400.
            If lbInsert > -1 Then pf.Insert(lbInsert, New Point2D(lbSta, CSng(pf.InterpolateY(lbSta))))
            If rbInsert > -1 Then
                If lbInsert > -1 Then rbInsert += 1
                pf.Insert(rbInsert, New Point2D(rbSta, CSng(pf.InterpolateY(rbSta))))
            End If

            SetProfile(i, pf)
        Next
        ' Writes one entry per feature from pfs, with Nothing where no profile was produced.
        HDF5Storage.WritePointCollection(hw, HDFGroupStationElevation, pfs)
    End Sub

    ''' <summary>
    ''' Writes each info's profile under the prefix, or Nothing for a missing info. Any exception is
    ''' caught and ignored, so a failed deck or rating-curve write does not stop the rest of
    ''' HDFSaveFeatureTable.
    ''' </summary>
    Private Sub SaveProfileData(hw As H5Assist.H5Writer, hdfDatasetPrefix As String, profileInfo As IEnumerable(Of IProfileInfo))
        Try

            Dim asProf As List(Of Profile) = (From pinfo As IProfileInfo In profileInfo Select If(pinfo Is Nothing, Nothing, pinfo.GetProfile())).ToList()
            HDF5Storage.WritePointCollection(hw, hdfDatasetPrefix, asProf)

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds one Manning's n entry per feature. In Basic mode, the first three Y values are the
    ''' left overbank, channel and right overbank n values, and a missing value repeats the previous
    ''' one. For example, Y values 0.06 and 0.035 give left 0.06, channel 0.035 and right 0.035.
    ''' These become breakpoints at the profile start (or 0 without a profile), the left bank and
    ''' the right bank. Horizontal mode, any other mode and a missing mode are written as held.
    ''' </summary>
    Private Sub SaveManningsProfileData(hw As H5Assist.H5Writer)
        Dim mProfiles As New List(Of List(Of Point2D))
        For i As Integer = 0 To FeatureCount() - 1
            Dim frictionMode As String = GetFrictionMode(i)
            Select Case frictionMode
                Case sBasicMannFricMode
                    Dim pnts As List(Of Point2D) = GetManningsN(i)

                    If pnts.IsNullOrEmpty() Then
                        mProfiles.Add(Nothing)
                        Continue For
                    End If

                    Dim left As Single = pnts(0).Y
                    Dim chan As Single
                    If pnts.Count >= 2 Then chan = pnts(1).Y Else chan = left
                    Dim right As Single
                    If pnts.Count >= 3 Then right = pnts(2).Y Else right = chan

                    Dim nList As New List(Of Point2D)
                    Dim pf As Profile = GetProfile(i)
                    ' Bank stations read here are in true stationing, because HDFSaveFeatureTable
                    ' calls this before its Finally block restores the shift.
                    If pf.IsNullOrEmpty() Then
                        nList.Add(New Point2D(0.0F, left))
                        nList.Add(New Point2D(GetLeftBankStation(i), chan))
                        nList.Add(New Point2D(GetRightBankStation(i), right))
                    Else
                        nList.Add(New Point2D(pf.First().X, left))
                        nList.Add(New Point2D(GetLeftBankStation(i), chan))
                        nList.Add(New Point2D(GetRightBankStation(i), right))
                    End If
                    mProfiles.Add(nList)
                    ' The rebuilt points replace the row's Manning's n, and SetZeroBasedStationing
                    ' in the Finally block then translates them with the rest of the row.
                    SetManningsN(i, New Point2DCollection(nList))
                Case sHorizontalMannFricMode
                    mProfiles.Add(GetManningsN(i))
                Case Else
                    mProfiles.Add(GetManningsN(i))
            End Select
        Next
        HDF5Storage.WritePointCollection(hw, HDFGroupName + "/Manning's n", mProfiles)
    End Sub

    ''' <summary>
    ''' Extends the base hash with every section's bank stations and its profile's first and last
    ''' stations, so moving a bank or changing a profile's extent changes the hash.
    ''' </summary>
    Public Overrides Sub MD5HashAppend(hash As RasMapperLib.Utility.Hash)
        MyBase.MD5HashAppend(hash)
        hash.Add((From bs In BankProperties() Select bs.LeftBankStation).ToArray)
        hash.Add((From bs In BankProperties() Select bs.RightBankStation).ToArray)
        hash.Add((From pp In ProfileProperties() Select pp.FirstStation).ToArray)
        hash.Add((From pp In ProfileProperties() Select pp.LastStation).ToArray)
    End Sub

    ''' <summary>
    ''' Only additions need work. Each new row gets its defaults, and rows are handled in ascending
    ''' index order.
    ''' </summary>
    Protected Overrides Sub OnFeatureChanged(args As FeatureChangedEventArgs)
        MyBase.OnFeatureChanged(args)

        For Each fid As Integer In (From a As Integer In args.FeatureIndicesChanged Order By a)
            If args.ChangeType = FeatureChangedType.FeatureAdded Then
                SetupNewCrossSection(fid)
            ElseIf args.ChangeType = FeatureChangedType.FeatureDeleted Then
                'nothing to do
            ElseIf args.ChangeType = FeatureChangedType.FeatureModified Then
                'nothing to do
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gives a new section a terrain-tracking profile, bank properties from its bank columns, levee
    ''' properties, and default coefficients and slice counts. The profile is set first because
    ''' CreateBankStationPropertiesFromRow turns stations into fractions using the profile's first
    ''' and last stations. The levee properties that follow use those bank properties.
    ''' </summary>
    Private Sub SetupNewCrossSection(xsid As Integer)
        SetProfileTrackTerrain(xsid)
        SetBankStations(xsid, CreateBankStationPropertiesFromRow(xsid))
        ResetLeveeProperties(xsid)
        SetTrackTerrain(xsid, True)
        SetAutoUpdate(xsid, True)

        ' Defaults: steady contraction 0.1 and expansion 0.3, unsteady coefficients 0, Basic
        ' Manning mode, and 5 slices in each of the left overbank, channel and right overbank.
        SetContractionCoef(xsid, 0.1F)
        SetExpansionCoef(xsid, 0.3F)
        SetUnsteadyContractionCoef(xsid, 0.0F)
        SetUnsteadyExpansionCoef(xsid, 0.0F)

        SetDeckPreissman(xsid, False)
        SetRatingCurveHWCheck(xsid, False)

        SetFrictionMode(xsid, RASXS.sBasicMannFricMode)
        SetHPLOBSlices(xsid, 5)
        SetHPChanSlices(xsid, 5)
        SetHPROBSlices(xsid, 5)
    End Sub

    ''' <summary>
    ''' Rebuilds the BankProperties object of every row from its bank columns without changing the
    ''' columns. Column indices are looked up once for the whole table.
    ''' </summary>
    Private Sub ProcessBankStationData()
        Dim dt As DataTable = FeatureTable()
        Dim lbankci As Integer = dt.Columns.IndexOf(sLBank)
        Dim rbankci As Integer = dt.Columns.IndexOf(sRBank)
        For i As Integer = 0 To dt.Rows.Count - 1
            SetBankPropertiesInternal(i, CreateBankStationPropertiesFromRow(i, dt.Rows(i), lbankci, rbankci))
        Next
    End Sub

    Private Overloads Function CreateBankStationPropertiesFromRow(xsid As Integer) As BankProperties
        Dim dt As DataTable = FeatureTable()
        Dim lbankci As Integer = dt.Columns.IndexOf(sLBank)
        Dim rbankci As Integer = dt.Columns.IndexOf(sRBank)
        Return CreateBankStationPropertiesFromRow(xsid, dt.Rows(xsid), lbankci, rbankci)
    End Function

    ''' <summary>
    ''' 0.0F is the fallback value passed to DataRowItemToSingle for each bank read.
    ''' </summary>
    Private Overloads Function CreateBankStationPropertiesFromRow(xsid As Integer, row As DataRow, lBankCol As Integer, rBankCol As Integer) As BankProperties
        Return CreateBankStationProperties(xsid, RasMapperLib.Utility.Form.DataRowItemToSingle(row, lBankCol, 0.0F), RasMapperLib.Utility.Form.DataRowItemToSingle(row, rBankCol, 0.0F))
    End Function

    ''' <summary>
    ''' Converts two stations into positions on the cutline. Each station becomes a fraction of the
    ''' profile's station range, so first 0, last 500 and station 100 give 0.2, and PointAtFraction
    ''' then locates the point. A NaN fraction, from a NaN station or a zero-length range, falls
    ''' back to the cutline's first point for the left bank and last point for the right. A section
    ''' without a polyline gets BankProperties.Empty().
    ''' </summary>
    Private Overloads Function CreateBankStationProperties(xsid As Integer, leftSta As Single, rightSta As Single) As BankProperties
        Dim pl As Polyline = GetPolyline(xsid)
        If pl Is Nothing Then Return RasMapperLib.BankProperties.Empty()
        Dim lfrac As Single = ComputeFraction(xsid, leftSta)
        Dim lpt As PointOnPolyline
        If Double.IsNaN(lfrac) OrElse Double.IsNaN(lfrac) Then
            lpt = pl.FirstPointOnPolyline()
        Else
            lpt = pl.PointAtFraction(lfrac)
        End If
        Dim rfrac As Single = ComputeFraction(xsid, rightSta)
        Dim rpt As PointOnPolyline
        If Double.IsNaN(rfrac) OrElse Double.IsNaN(rfrac) Then
            rpt = pl.LastPointOnPolyline()
        Else
            rpt = pl.PointAtFraction(rfrac)
        End If
        Return New BankProperties(leftSta, lfrac, lpt, rightSta, rfrac, rpt)
    End Function

    ''' <summary>
    ''' For each section crossing exactly one river line, stores the station of the crossing in
    ''' profile stationing: the profile's first station plus the distance along the cutline. It is
    ''' kept only when it lies strictly between the banks; otherwise the existing centerline station
    ''' stays. For example, first station 10 and distance 150 give 160, which is kept for banks 100
    ''' and 300.
    ''' </summary>
    Public Sub EnsureBanklineCenterStationValues()
        For i As Integer = 0 To FeatureCount() - 1
            Dim bp As BankProperties = GetBankProperties(i)
            Dim lsta As Single = bp.LeftBankStation
            Dim rsta As Single = bp.RightBankStation


            Dim x = Geometry.XSIntersectRiver(i)


            If x.Count = 1 Then
                Dim pops As PolylineIntersection = x.First()
                Dim centerLineSta As Single = GetProfileProperties(i).FirstStation + CSng(GetPolyline(i).DistanceAlong(pops.BPointOnPolyline))

                If centerLineSta > lsta AndAlso centerLineSta < rsta Then
                    bp.CenterlineStation = centerLineSta
                    SetBankPropertiesInternal(i, bp)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Recomputes every row's levee properties; it must follow ProcessBankStationData wherever both
    ''' run.
    ''' </summary>
    Private Sub ProcessLeveeProperties()
        For i As Integer = 0 To FeatureCount() - 1
            ResetLeveeProperties(i)
        Next
    End Sub

#End Region


    ''' <summary>
    ''' Fraction of the way from the profile's first station to its last, without clamping. With
    ''' stations 0 to 500, station 600 gives 1.2 and -50 gives -0.1. The result is NaN for a NaN
    ''' station or for a range of zero or less.
    ''' </summary>
    Private Function ComputeFraction(xsID As Integer, station As Single) As Single
        If Single.IsNaN(station) Then Return Single.NaN
        Dim f As Single = FirstStation(xsID)
        Dim lenSta As Single = LastStation(xsID) - f
        If lenSta <= 0 Then Return Single.NaN
        Return (station - f) / lenSta
    End Function

    ''' <summary>
    ''' Map point at a station on the cutline, using the same unclamped fraction. Returns Nothing
    ''' when the section has no polyline.
    ''' </summary>
    Public Function PointOnCutline(xsID As Integer, station As Single) As Point
        Dim frac As Single = ComputeFraction(xsID, station)
        Dim pl As Polyline = GetPolyline(xsID)
        If pl Is Nothing Then Return Nothing
        Return New Point(pl.PointAtFraction(frac).PointM)
    End Function

    ''' <summary>
    ''' Maps a station to a piecewise-linear M value: -2 at or before the first station, -1 at the
    ''' left bank, +1 at the right bank, and +2 at or after the last station. With first 0, banks
    ''' 100 and 300 and last 500, station 50 gives -1.5, 200 gives 0 and 400 gives 1.5.
    ''' ComputeStation and GetStationComputer invert this mapping.
    ''' </summary>
    Public Function ComputeM(xsID As Integer, station As Single) As Single
        Dim bp As BankProperties = GetBankProperties(xsID)
        Dim f As Single = FirstStation(xsID)
        Dim l As Single = LastStation(xsID)
        If station <= f Then
            Return -2.0F
        ElseIf station < bp.LeftBankStation Then
            Return -2.0F + (station - f) / (bp.LeftBankStation - f)
        ElseIf station < bp.RightBankStation Then
            Return -1.0F + 2.0F * (station - bp.LeftBankStation) / (bp.RightBankStation - bp.LeftBankStation)
        ElseIf station < l Then
            Return 1.0F + (station - bp.RightBankStation) / (l - bp.RightBankStation)
        Else
            Return 2.0F
        End If
    End Function

    ''' <summary>
    ''' Cumulative channel length from each section to the last section of its river/reach, walking
    ''' the cached row ranges backward. For rows 3, 4 and 5 with channel lengths 100 and 200 on rows
    ''' 3 and 4, the result is 300, 200 and 0. The last section of each reach stays 0. Every index
    ''' between FirstXS and LastXS is visited, so a reach's rows are expected to be contiguous.
    ''' </summary>
    Public Function ComputeXSStation() As Single()
        If _riverReachXSData Is Nothing Then ComputeRiverReachXSData(FeatureTable())

        Dim lenVals As Single() = New Single(0 To Me.FeatureCount - 1) {}

        For Each kv As KeyValuePair(Of String, RiverReachXSData) In _riverReachXSData
            Dim rrd As RiverReachXSData = kv.Value
            Dim sm As Single = 0.0F
            For rsid As Integer = rrd.LastXS - 1 To rrd.FirstXS Step -1
                sm += GetChannelLength(rsid)
                lenVals(rsid) = sm
            Next
        Next

        Return lenVals
    End Function

    Public Function ComputeStation(xsID As Integer, m As Single) As Single
        'xsID is the position of the polyline within the feature table
        'The returned value is the station value of this cross section in it's polyline coordinates and with respect to it's left bank value
        'This is essentially the opposite of what ComputeM does. 

        Dim pinfo As IProfileInfo = GetProfileProperties(xsID)
        Dim f As Single = pinfo.FirstStation
        Dim l As Single = pinfo.LastStation
        Dim bp As BankProperties = GetBankProperties(xsID)
        ' Inverse of ComputeM on the same breakpoints. With first 0, banks 100 and 300 and last
        ' 500, m = -1.5 gives 50, m = 0 gives the channel midpoint 200, and m = 1.5 gives 400.
        If m <= -2.0F Then
            Return f
        ElseIf m < -1.0F Then
            Return f + (bp.LeftBankStation - f) * (2 + m)
        ElseIf m < 1.0F Then
            Return CSng(bp.LeftBankStation + (bp.RightBankStation - bp.LeftBankStation) * (m + 1) * 0.5)
        ElseIf m < 2.0F Then
            Return bp.RightBankStation + (l - bp.RightBankStation) * (m - 1)
        Else
            Return l
        End If
    End Function

    ''' <summary>
    ''' Like ComputeStation, but the channel is split at the centerline station instead of the bank
    ''' midpoint, so m = 0 lands on the river crossing. With banks 100 and 300 and centerline 150, m
    ''' = -0.5 gives 125 and m = 0.5 gives 225.
    ''' </summary>
    Public Function ComputeStationWithCenterlineZeroValue(xsID As Integer, m As Single) As Single
        Dim pinfo As IProfileInfo = GetProfileProperties(xsID)
        Dim f As Single = pinfo.FirstStation
        Dim l As Single = pinfo.LastStation
        Dim bp As BankProperties = GetBankProperties(xsID)
        If m <= -2.0F Then
            Return f
        ElseIf m < -1.0F Then
            Return f + (bp.LeftBankStation - f) * (2 + m)
        ElseIf m < 0.0F Then
            Return bp.LeftBankStation + (bp.CenterlineStation - bp.LeftBankStation) * (m + 1)
        ElseIf m < 1.0F Then
            Return bp.CenterlineStation + (bp.RightBankStation - bp.CenterlineStation) * m
        ElseIf m < 2.0F Then
            Return bp.RightBankStation + (l - bp.RightBankStation) * (m - 1)
        Else
            Return l
        End If
    End Function


    ''' <summary>
    ''' Returns the ComputeStation mapping as a closure for repeated calls on one section. The
    ''' first, last and bank stations and the three spans are copied into locals when this is
    ''' called, so later edits to the row's profile or banks do not reach the returned function.
    ''' </summary>
    Public Function GetStationComputer(xsID As Integer) As Func(Of Single, Single)
        Dim pinfo As IProfileInfo = GetProfileProperties(xsID)
        Dim f As Single = pinfo.FirstStation
        Dim l As Single = pinfo.LastStation
        Dim bp As BankProperties = GetBankProperties(xsID)
        Dim lsta As Single = bp.LeftBankStation
        Dim rsta As Single = bp.RightBankStation

        Dim leftSpan As Single = lsta - f
        Dim channelSpan As Single = (rsta - lsta) * 0.5F
        Dim rightSpan As Single = l - rsta

        Return Function(m)
                   If m <= -2.0F Then
                       Return f
                   ElseIf m < -1.0F Then
                       Return f + leftSpan * (2 + m)
                   ElseIf m < 1.0F Then
                       Return lsta + channelSpan * (m + 1)
                   ElseIf m < 2.0F Then
                       Return rsta + rightSpan * (m - 1)
                   Else
                       Return l
                   End If
               End Function
    End Function

    ''' <summary>
    ''' Lowest profile elevation among points whose station lies within the banks, inclusive. The
    ''' scan stops at the first point past the right bank, so the profile must be ordered by
    ''' station. If no point lies between the banks, the result is Single.MaxValue.
    ''' </summary>
    Public Function GetMinChannelElevation(xs As Integer) As Single
        Dim pro As Profile = GetProfile(xs)
        Dim bp As BankProperties = GetBankProperties(xs)
        Dim lb As Single = bp.LeftBankStation
        Dim rb As Single = bp.RightBankStation
        Dim el As Single = Single.MaxValue
        For i As Integer = 0 To pro.Count - 1
            Dim p As Point2D = pro(i)
            If p.X < lb Then Continue For
            If p.X > rb Then Exit For
            el = System.Math.Min(el, p.Y)
        Next
        Return el
    End Function

    ''' <summary>
    ''' Answers only for a section that crosses exactly one river line; otherwise it returns False.
    ''' It takes the river segment and the cross-section segment at the crossing, and returns True
    ''' when the cross product of the river segment with the start point of the cross-section
    ''' segment is negative. Zero or a positive value counts as not backwards.
    ''' </summary>
    Public Function IsBackwards(xsid As Integer) As Boolean
        Dim x = Geometry.XSIntersectRiver(xsid)
        If x.Count <> 1 Then Return False
        Dim pops As PolylineIntersection = x.First()
        Dim rivPline As Polyline = Geometry.River.GetPolyline(pops.APolylineIndex)
        Dim xsPline As Polyline = GetPolyline(pops.BPolylineIndex)
        Dim ns As SegmentM = rivPline.Segment(pops.APointOnPolyline.SegmentIndex)
        Dim xs As SegmentM = xsPline.Segment(pops.BPointOnPolyline.SegmentIndex)

        Dim tp As Double = Utilities.Vector.CrossProduct(ns.A, ns.B, xs.A)
        If tp >= 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Builds a point or polyline layer that carries each source section's River, Reach and River
    ''' Station, asks for a shapefile name, and, if one is given, saves the layer and adds it
    ''' checked to the map. Nothing happens when either the river layer or this layer is empty, and
    ''' a message is shown when no features result.
    ''' </summary>
    Public Sub GenerateExportLayer(title As String, mode As GenerateExportMode)
        Dim r As RASGeometry = Me.Geometry
        Dim rivLayer As RASRiver = Me.Geometry.River

        If rivLayer.FeatureTable().Rows.Count = 0 OrElse FeatureTable().Rows.Count = 0 Then Exit Sub

        Dim expLayer As FeatureLayer = Nothing
        Select Case mode
            Case RASXS.GenerateExportMode.XSIntersections

                expLayer = New PointFeatureLayer(r.Name & title)
                expLayer.AddAttributeColumn("River", GetType(String))
                expLayer.AddAttributeColumn("Reach", GetType(String))
                expLayer.AddAttributeColumn("River Station", GetType(String))

                expLayer.Symbology = expLayer.Symbology.GetModified(PointSymbol.DefaultXSIS)

                ' Loops over river features. Each intersection's B index is the cross-section row,
                ' and negative indices are skipped.
                For i As Integer = 0 To rivLayer.FeatureTable().Rows.Count - 1

                    Dim x = r.RiverXSIntersections(i)
                    For j = 0 To x.Count - 1

                        Dim pops As PolylineIntersection = x(j)
                        Dim pnt As Point = New Point(pops.Point)
                        Dim xsi = pops.BPolylineIndex
                        If xsi >= 0 Then
                            Dim xsRow As DataRow = FeatureTable().Rows(xsi)
                            GenerateExportLayerAddFeature(expLayer, pnt, xsRow)
                        End If
                    Next
                Next
            Case GenerateExportMode.XSLevees
                expLayer = New PointFeatureLayer(r.Name & title)
                expLayer.AddAttributeColumn("River", GetType(String))
                expLayer.AddAttributeColumn("Reach", GetType(String))
                expLayer.AddAttributeColumn("River Station", GetType(String))

                expLayer.Symbology = expLayer.Symbology.GetModified(PointSymbol.DefaultLeveePoints)
                For i As Integer = 0 To FeatureTable().Rows.Count - 1
                    Dim xsRow As DataRow = FeatureTable().Rows(i)
                    Dim lp As LeveeProperties = GetLeveeProperties(i)
                    Dim pnt As Point
                    ' A levee side exists only when both its station and elevation are numbers.
                    ' PointOnCutline returns Nothing for a section without a polyline, and such
                    ' points are not added.
                    If lp.LeftExists Then
                        pnt = PointOnCutline(i, lp.LeftStation)
                        If pnt IsNot Nothing Then GenerateExportLayerAddFeature(expLayer, pnt, xsRow)
                    End If
                    If lp.RightExists Then
                        pnt = PointOnCutline(i, lp.RightStation)
                        If pnt IsNot Nothing Then GenerateExportLayerAddFeature(expLayer, pnt, xsRow)
                    End If
                Next
            Case RASXS.GenerateExportMode.XSIneffective, RASXS.GenerateExportMode.XSBlockedObstructions

                expLayer = New PolylineFeatureLayer(r.Name & title)
                expLayer.AddAttributeColumn("River", GetType(String))
                expLayer.AddAttributeColumn("Reach", GetType(String))
                expLayer.AddAttributeColumn("River Station", GetType(String))

                If mode = GenerateExportMode.XSIneffective Then
                    expLayer.Symbology = expLayer.Symbology.GetModified(DefaultSettings.Symbologies.XSIneffectivePen)
                Else
                    expLayer.Symbology = expLayer.Symbology.GetModified(DefaultSettings.Symbologies.XSBlockedObstructionPen)
                End If


                ' Reused for every block; PointSubsection fills it with the cutline stretch before
                ' each new Polyline is made from it.
                Dim plm As New PointMs

                Dim info As Integer(,) = Nothing
                Dim values As Single(,) = Nothing
                If mode = GenerateExportMode.XSIneffective Then
                    ' Blocks here come from the source file on disk through ReadIneffectiveBlocks
                    ' or ReadObstructionBlocks, not from the rows in memory. When the file lacks
                    ' the dataset, info stays Nothing and no features are added.
                    ReadIneffectiveBlocks(info, values)
                Else ' obstructions
                    ReadObstructionBlocks(info, values)
                End If

                If info IsNot Nothing Then

                    For i As Integer = 0 To FeatureTable().Rows.Count - 1
                        Dim nBlocks As Integer = info(i, 1)
                        If nBlocks <= 0 Then Continue For

                        Dim xsr As DataRow = FeatureRow(i)
                        Dim xsPl As Polyline = GetPolyline(i)
                        ' Block stations become distances along the cutline by subtracting the
                        ' profile's first station. For example, with first station 1000, a block
                        ' from 1100 to 1250 covers distances 100 to 250.
                        Dim xslen As Single = FirstStation(i)

                        Dim j As Integer = info(i, 0)
                        For k = 0 To nBlocks - 1
                            Dim values_indx As Integer = j + k
                            Dim lsta As Single = values(values_indx, 0)
                            Dim rsta As Single = values(values_indx, 1)
                            Dim elev As Single = values(values_indx, 2)
                            ' PointAtDistance turns each adjusted station into a position, and
                            ' PointSubsection puts the cutline stretch between them into plm.
                            xsPl.PointSubsection(xsPl.PointAtDistance(lsta - xslen), xsPl.PointAtDistance(rsta - xslen), plm)
                            ' The block's elevation is set as Z on every point of the stretch.
                            plm.SetZ(elev)

                            GenerateExportLayerAddFeature(expLayer, New Polyline(plm), xsr)
                        Next

                    Next
                End If

            Case Else

        End Select

        If expLayer Is Nothing OrElse expLayer.FeatureCount = 0 Then
            MessageBox.Show("No features were generated")
            Exit Sub
        End If

        ' With an empty or missing file name the generated layer is neither saved nor added to the
        ' map.
        Dim f As String = GetExportFilename(title, "Shapefile (*.shp)|*.shp")
        If Not String.IsNullOrEmpty(f) Then
            expLayer.SourceFilename = f
            expLayer.Save()
            expLayer.Checked = True
            SharedData.RasMapper.MapLayersGroup.Nodes.Add(expLayer)
        End If
    End Sub

    ''' <summary>
    ''' Copies the three naming columns of the source row onto the new feature's row. The target
    ''' layer must already have these columns, as GenerateExportLayer adds them.
    ''' </summary>
    Private Sub GenerateExportLayerAddFeature(layer As FeatureLayer, feature As Feature, xsrow As DataRow)
        Dim rw As DataRow = layer.AddFeature(feature)
        rw("River") = xsrow("River")
        rw("Reach") = xsrow("Reach")
        rw("River Station") = xsrow("River Station")
    End Sub

    ''' <summary>
    ''' Groups rows by river name concatenated with reach name, recording the first and last row
    ''' index and the count for each key. Rows are visited in order, so FirstXS is set once and
    ''' LastXS only moves forward. Count is smaller than LastXS - FirstXS + 1 when another reach's
    ''' rows fall in between.
    ''' </summary>
    Private Sub ComputeRiverReachXSData(dt As DataTable)
        _riverReachXSData = New Dictionary(Of String, RiverReachXSData)
        For i As Integer = 0 To dt.Rows.Count - 1
            Dim key As String = GetRiverName(i) & GetReachName(i)
            If _riverReachXSData.ContainsKey(key) Then
                Dim rrd As RiverReachXSData = _riverReachXSData(key)
                rrd.Count += 1
                rrd.LastXS = i
                ' RiverReachXSData is a structure, so the changed copy is written back into the
                ' dictionary.
                _riverReachXSData(key) = rrd
            Else
                Dim rrd As RiverReachXSData
                rrd.FirstXS = i
                rrd.LastXS = i
                rrd.Count = 1
                _riverReachXSData(key) = rrd
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the same concatenated key. An unknown river/reach throws rather than returning an empty
    ''' range.
    ''' </summary>
    Public Function GetRiverReachXSData(river As String, reach As String) As RiverReachXSData
        If _riverReachXSData Is Nothing Then ComputeRiverReachXSData(FeatureTable())
        Dim rval As RiverReachXSData
        Dim key As String = river & reach
        Dim r As RiverReachXSData
        If _riverReachXSData.TryGetValue(key, r) Then
            rval = r
        Else
            Throw New Exception("River: '" & river & "' Reach: '" & reach & "' not found in the XS layer.")
        End If
        Return rval
    End Function

    ''' <summary>
    ''' Perform computation for all XS, whether or not their RRRS has changed.  
    ''' </summary>
    ''' <param name="rivMap">Reference to a river's RiverMap.  Navigation for testing at interior locations</param>
    Public Sub ComputeSetRRRSAll(Optional ByRef rivMap As RiverMap = Nothing)
        ' rivMap is ByRef: GetMappedUserStationing creates it when needed, and the same map is
        ' then passed to every section's computation.
        Dim usMappedSta = GetMappedUserStationing(Enumerable.ToList(Enumerable.Range(0, Me.FeatureCount)), rivMap)

        Using New WaitCursor(SharedData.RasMapper)
            SharedData.ReportMessage("Computing River Stations...")
            'don't force all computations
            For i As Integer = 0 To FeatureCount() - 1
                Dim riverName As String = GetRiverName(i)
                Dim userStation As UserStationingComputer = Nothing
                usMappedSta.TryGetValue(riverName, userStation)
                ' False means each section is recomputed even when its river and reach have not
                ' changed.
                ComputeSetRRRSInternal(i, False, userStation, rivMap)
            Next
            SharedData.ReportMessage("Computing River Stations... done", True)
        End Using
        SharedData.RasMapper.PlotLayers()
    End Sub

    ''' <summary>
    ''' Perform computation for all XS whose river or reach has changed.  
    ''' </summary>
    ''' <param name="rivMap">Reference to a river's RiverMap.  Navigation for testing at interior locations</param>
    ''' <remarks>We do a  few things: (0) update our stored rivmap
    ''' (1)get a user stationing computer that answers this question for all .
    ''' (2) compute RRRS for ALL XS if RRRS has changed  </remarks>
    Public Sub ComputeSetRRRSAllIfReachChanges(Optional ByRef rivMap As RiverMap = Nothing)
        ' Passes True, so sections whose intersected river and reach already match their row keep
        ' their current station.
        Dim usMappedSta = GetMappedUserStationing(Enumerable.ToList(Enumerable.Range(0, Me.FeatureCount)), rivMap)

        For i As Integer = 0 To FeatureCount() - 1
            Dim riverName As String = GetRiverName(i)
            Dim userStation As UserStationingComputer = Nothing
            usMappedSta.TryGetValue(riverName, userStation)

            ComputeSetRRRSInternal(i, True, userStation, rivMap)
        Next
    End Sub

    Public Sub ComputeSetRRRS(fID As Integer, Optional ByRef rivMap As RiverMap = Nothing)
        ' A single-section call still goes through GetMappedUserStationing, so the station is
        ' computed against the section's unchanged neighbors.
        Dim usMappedSta = GetMappedUserStationing({fID}, rivMap)
        Dim userStation As UserStationingComputer = Nothing
        usMappedSta.TryGetValue(GetRiverName(fID), userStation)
        ComputeSetRRRSInternal(fID, False, userStation, rivMap)
    End Sub

    Public Sub ComputeSetRRRS(fIDs As IList(Of Integer), Optional ByRef rivMap As RiverMap = Nothing)
        ' One set of stationing computers is built for the whole list, so every changed section is
        ' computed against neighbors outside the list.
        Dim usMappedSta = GetMappedUserStationing(fIDs, rivMap)
        For Each fID In fIDs
            Dim userStation As UserStationingComputer = Nothing
            usMappedSta.TryGetValue(GetRiverName(fID), userStation)
            ComputeSetRRRSInternal(fID, False, userStation, rivMap)
        Next
    End Sub


    ''' <summary>
    ''' This function should be used as a "preprocessor" for any XS's that are changing.
    ''' We make sure that we have a rivMap to use (create if not provided).  
    ''' Ensures that if a XS is changing, it's up and down XS is included in the recompute
    ''' </summary>
    ''' <param name="xsIDsChanging">All xs that are changing</param>
    ''' <param name="rivMap">Original river Map or null</param>
    ''' <returns>A collection of River names and UserStationingComputer. Guaranteed for one entry per river</returns>
    ''' <remarks></remarks>
    Private Function GetMappedUserStationing(xsIDsChanging As IList(Of Integer), Optional ByRef rivMap As RiverMap = Nothing) As Dictionary(Of String, UserStationingComputer)
        ' For each river holding a changing section, collects the immediate upstream and
        ' downstream sections that are not themselves changing, and builds a
        ' UserStationingComputer from their positions and user stations. Rivers without a changing
        ' section get no entry, so a caller's TryGetValue leaves the computer Nothing for their
        ' sections.
        If rivMap Is Nothing Then
            rivMap = Geometry.CreateRiverMap(True)
        End If
        Dim changingHash = New HashSet(Of Integer)()
        For Each xsID In xsIDsChanging
            changingHash.Add(xsID)
        Next

        Dim checkStatus As New Dictionary(Of RiverMap.River, HashSet(Of Integer))
        For Each rivr In rivMap.Rivers
            For Each xs In rivr.GetCrossSections()
                If changingHash.Contains(xs.ID) Then
                    Dim upxs = xs.UpstreamCrossSection()
                    Dim downxs = xs.DownstreamCrossSection()

                    Dim toCheck As HashSet(Of Integer) = Nothing
                    If checkStatus.TryGetValue(rivr, toCheck) = False Then
                        toCheck = New HashSet(Of Integer)()
                        checkStatus(rivr) = toCheck
                    End If

                    If upxs IsNot Nothing AndAlso changingHash.Contains(upxs.ID) = False Then
                        toCheck.Add(upxs.ID)
                    End If
                    If downxs IsNot Nothing AndAlso changingHash.Contains(downxs.ID) = False Then
                        toCheck.Add(downxs.ID)
                    End If

                End If
            Next
        Next
        Dim retval = New Dictionary(Of String, UserStationingComputer)()
        For Each kv In checkStatus
            Dim r = kv.Key
            Dim changes = kv.Value
            Dim rivLine As Polyline = r.CombinedPolyline
            Dim userstationingTuple = New List(Of Tuple(Of Double, Double))()

            For Each change In changes
                Dim xs = rivMap.GetCrossSection(change)
                ' The first value is the distance from the start of the combined river line. For
                ' example, a length of 10000 and 2500 from the end give 7500, the same measure
                ' that ComputeRSUnrounded interpolates on.
                userstationingTuple.Add(New Tuple(Of Double, Double)(rivLine.Length - xs.DistanceFromEndOfRiver, xs.RiverStationUser))
            Next


            ' LoadRiverStationing receives only the neighbor positions and stations collected
            ' above for this river.
            retval(r.Name) = UserStationingComputer.LoadRiverStationing(Me.Geometry, r.Name, userstationingTuple, rivMap)
        Next

        Return retval
    End Function


    ''' <summary>
    ''' Critical function for ensuring that River, Reach, and River station is up to date.
    ''' </summary>
    ''' <param name="xsID">XS to examine for database update of River/Reach/RS data</param>
    ''' <returns></returns>
    ''' <remarks>Performs a geospatial check for a single cross section.  Meant to be called
    ''' on individual cross section adds and modifications (soft) to ensure that River/Reach data are properly found. There is no similar Hard check when a Cross section comes directly from a HDF (Import or HMS) file</remarks>
    Public Function SetRiverReachGeospatially(xsID As Integer, Optional nullifyRS As Boolean = True) As Boolean

        ' Returns True when the row's river, reach or station columns were changed. With no river
        ' features, the columns are cleared, and the result is False if they were already empty.
        ' With exactly one crossing, names that match ignoring case mean no change; otherwise the
        ' names are replaced and, when nullifyRS is set, the station text and number are blanked.
        ' With zero or several crossings, the columns are cleared unless they are already empty.
        Dim geo As RASGeometry = Geometry
        Dim rivLayer As RASRiver = geo.River
        Dim rivName As String = GetRiverName(xsID)
        Dim rchName As String = GetReachName(xsID)

        'knock out rivercolumns if no cross sections
        If rivLayer Is Nothing OrElse rivLayer.FeatureCount() = 0 Then
            If String.IsNullOrEmpty(rivName) AndAlso String.IsNullOrEmpty(rchName) Then
                ClearRRRSColumns(xsID)
                Return False
            End If

            ClearRRRSColumns(xsID)
            Return True
        End If

        ' if the XS doesnt intersect, or it intersects multiple rivers empty the rivername 
        Dim x As List(Of PolylineIntersection) = geo.XSIntersectRiver(xsID)
        If x.Count = 1 Then
            Dim intParent = x.First().APolylineIndex
            Dim newRivName = rivLayer.GetRiverName(intParent)
            Dim newRchName = rivLayer.GetReachName(intParent)
            ' The comparison ignores case, so a difference in letter case alone does not count as
            ' a move.
            If String.Equals(rivName, newRivName, StringComparison.CurrentCultureIgnoreCase) AndAlso
                String.Equals(rchName, newRchName, StringComparison.CurrentCultureIgnoreCase) Then
                Return False
            Else
                SetRiverName(xsID, newRivName)
                SetReachName(xsID, newRchName)
                If nullifyRS Then
                    SetRiverStationName(xsID, "")
                    SetRiverStationComputed(xsID, Double.NaN)
                End If
                Return True
            End If
        Else
            If String.IsNullOrEmpty(rivName) AndAlso String.IsNullOrEmpty(rchName) Then
                Return False
            End If
            'Not sure I like this... its okay if the user SETS it to something then datatable validation resets it to null, right?
            ClearRRRSColumns(xsID)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Computes and stores a section's river station from its single crossing with the river layer.
    ''' The crossing is projected onto the RiverMap river's combined line and converted through the
    ''' user stationing computer, which is built from the immediate neighbors if none was passed.
    ''' The station is then rounded so it differs from both neighbors and written with the river and
    ''' reach names. Zero or several crossings clear the columns, while a missing river layer or a
    ''' river line of fewer than two points leaves the row unchanged.
    ''' </summary>
    Private Sub ComputeSetRRRSInternal(fID As Integer, dontUpdateRSIfReachIdentical As Boolean, Optional userSta As UserStationingComputer = Nothing, Optional ByRef rivMap As RiverMap = Nothing)
        Dim xsPline As Polyline = GetPolyline(fID)
        Dim geo As RASGeometry = Me.Geometry
        Dim rivLayer As RASRiver = geo.River
        If rivLayer Is Nothing OrElse rivLayer.FeatureCount = 0 Then Exit Sub

        Dim userStaPoints As RiverStations = geo.RiverStationing

        Dim x As List(Of PolylineIntersection) = geo.XSIntersectRiver(fID)

        If x.Count = 1 Then
            Dim pops As PolylineIntersection = x.First()
            Dim rivIndex = pops.APolylineIndex
            Dim rivName = rivLayer.GetRiverName(rivIndex)
            Dim rchName = rivLayer.GetReachName(rivIndex)

            ' Names are compared case-sensitively here, unlike in SetRiverReachGeospatially.
            If dontUpdateRSIfReachIdentical Then
                'try to avoid recalculating everything for a simple reposition of xs without flowlines
                If rivName = GetRiverName(fID) AndAlso rchName = GetReachName(fID) Then Exit Sub
            End If

            If rivMap Is Nothing Then
                rivMap = geo.CreateRiverMap(True)
            End If

            Dim rivr = rivMap.GetRiver(rivName)

            Dim rivLine = rivr.CombinedPolyline

            If rivLine Is Nothing OrElse rivLine.Count <= 1 Then Exit Sub
            Dim nearestDist As Double = 0.0
            ' The crossing point is projected onto the river's combined polyline, so the station
            ' is measured along that line rather than along the intersected river feature alone.
            Dim rivPop As PointOnPolyline = rivLine.NearestPointOnPolyline(pops.APointOnPolyline.PointM, nearestDist)

            Dim curXS = rivMap.GetCrossSection(fID)
            Dim upXS = curXS.UpstreamCrossSection()
            Dim downXS = curXS.DownstreamCrossSection()
            'we no longer attempt to fix negative reaches

            If userSta Is Nothing Then
                'get stations of cross sections upstream and downstream.  Won't ahve been saved yet.
                Dim neighborStations As New List(Of Tuple(Of Double, Double))
                If upXS IsNot Nothing Then neighborStations.Add(New Tuple(Of Double, Double)(rivLine.Length - upXS.DistanceFromEndOfRiver, upXS.RiverStationUser))
                If downXS IsNot Nothing Then neighborStations.Add(New Tuple(Of Double, Double)(rivLine.Length - downXS.DistanceFromEndOfRiver, downXS.RiverStationUser))

                userSta = UserStationingComputer.LoadRiverStationing(geo, rivName, neighborStations, rivMap)
            End If
            'lets still put our RRRS Calculations together
            Dim rs As Double = ComputeRSUnrounded(rivLine, rivPop, userSta)

            ' Missing neighbors keep Double.MinValue, so only neighbors that exist constrain the
            ' rounding.
            Dim upRS As Double = Double.MinValue
            Dim downRS As Double = Double.MinValue
            If upXS IsNot Nothing Then upRS = upXS.RiverStationUser
            If downXS IsNot Nothing Then downRS = downXS.RiverStationUser
            'round this puppy out
            For decimals = SharedData.RiverStationDecimalPlaces To SharedData.RiverStationDecimalPlaces + 5
                ' Tries the configured decimal places, then up to five more, and keeps the first
                ' rounding that matches neither neighbor. With 0 places, rs 1234.56 and an
                ' upstream station of 1235, 1235 is rejected and 1234.6 is kept. If every rounding
                ' collides, rs stays unrounded.
                Dim proposedRS As Double = System.Math.Round(rs, decimals)
                If proposedRS <> upRS AndAlso proposedRS <> downRS Then
                    rs = proposedRS
                    Exit For
                End If
            Next


            ' The rounded value is written to the numeric column and, as text, to the station
            ' name.
            SetRiverStationComputed(fID, rs)
            SetRiverStationName(fID, rs.ToString())

            SetRiverName(fID, rivLayer.GetRiverName(rivIndex))
            SetReachName(fID, rivLayer.GetReachName(rivIndex))

            ' The editor is told about the new station; this cast expects FeatureEditor to be a
            ' CrossSectionEditor.
            DirectCast(Me.FeatureEditor, CrossSectionEditor).NotifyRiverStationModified(fID)
        ElseIf x.Count > 1 Then
            ClearRRRSColumns(fID)
        Else
            'when no intersection, clear out everything
            ClearRRRSColumns(fID)
        End If
    End Sub

    ''' <summary>
    ''' Computes RS value for a point on a line AS IF there's no such thing as customized cross
    ''' </summary>
    ''' <param name="completeRiverLine">Polyline to find stationing</param>
    ''' <param name="rivPop">What point along polyline to find stationing</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' Examines from downstream (min index) to upstream only. Intended as a placeholder output value when rivPop is not bounded but we want to have *something* displayed to user
    ''' </remarks>
    Public Shared Function ComputeRSUnrounded(completeRiverLine As Polyline, rivPop As PointOnPolyline, userSta As UserStationingComputer, Optional cumulativeSegLengths As Double() = Nothing) As Double
        ' Interpolates the user stationing at the point's distance from the start of the line. A
        ' NaN from the computer, or having no computer at all, falls back to the default
        ' distance-to-end station.
        If userSta Is Nothing Then
            Return ComputeRSUnroundedDefault(completeRiverLine, rivPop, cumulativeSegLengths)
        End If
        Dim usSta As Double = userSta.InterpolateUserStation(completeRiverLine.DistanceAlong(rivPop))

        If Double.IsNaN(usSta) Then
            'If no user stationing available, then do the traditional thing
            Return ComputeRSUnroundedDefault(completeRiverLine, rivPop, cumulativeSegLengths)
        Else
            Return usSta
        End If
    End Function

    ''' <summary>
    ''' Default station: the distance from the point to the end of the line, scaled by
    ''' RSConversionFactor. For a line of length 10000 and a point 7500 along it, the raw value is
    ''' 2500. Precomputed cumulative segment lengths, when given, are passed to DistanceAlongFast.
    ''' </summary>
    Private Shared Function ComputeRSUnroundedDefault(completeRiverLine As Polyline, rivPop As PointOnPolyline, Optional cumulativeSegLengths As Double() = Nothing) As Double
        Dim rs As Double = 0
        If ListExtensionMethods.IsNullOrEmpty(cumulativeSegLengths) Then
            rs = completeRiverLine.Length - completeRiverLine.DistanceAlong(rivPop)
        Else
            rs = completeRiverLine.Length - completeRiverLine.DistanceAlongFast(rivPop, cumulativeSegLengths)
        End If
        rs *= SharedData.RSConversionFactor()
        Return rs
    End Function

    ''' <summary>
    ''' Forces "rounding out" of user river stationing values by checking up and downstream values
    ''' </summary>
    ''' <param name="rivName"></param>
    ''' <param name="rivMap"></param>
    ''' <remarks>Primary Calculator of river stations when RasMapper Geometry Tool is in play. Please do not attempt to change this function yet.</remarks>
    Private Sub RecomputeRiverStationsOnRiver(rivName As String, Optional ByRef rivMap As RiverMap = Nothing)
        ' Walks the river's sections in list order, treating each pair (previous, current) as
        ' (upstream, downstream). Both are rounded to the configured places, and while downstream
        ' is not below upstream another decimal is tried, up to five more. With 0 places, computed
        ' values 100.4 and 100.2 both round to 100, so one decimal is used and they become 100.4
        ' and 100.2. A middle section is rounded as downstream and then again as upstream, and the
        ' later pass wins.
        If FeatureTable().Rows.Count < 1 Then Return
        If rivMap Is Nothing Then
            rivMap = Geometry.CreateRiverMap(True)
        End If

        Dim allxs As List(Of RiverMap.CrossSection) = rivMap.GetCrossSectionsOnRiver(rivName)
        For i As Integer = 0 To allxs.Count - 1
            Dim downxs As RiverMap.CrossSection = allxs(i)

            If i = 0 Then
                'no downstream RS widdle
            Else
                Dim upxs As RiverMap.CrossSection = allxs(i - 1)

                upxs.RiverStationUser = System.Math.Round(upxs.RiverStationComputed_WithRMM, SharedData.RiverStationDecimalPlaces)
                downxs.RiverStationUser = System.Math.Round(downxs.RiverStationComputed_WithRMM, SharedData.RiverStationDecimalPlaces)

                For decimals = SharedData.RiverStationDecimalPlaces + 1 To SharedData.RiverStationDecimalPlaces + 5
                    If downxs.RiverStationUser < upxs.RiverStationUser Then
                        Exit For
                    End If
                    downxs.RiverStationUser = System.Math.Round(downxs.RiverStationComputed_WithRMM, decimals)
                    upxs.RiverStationUser = System.Math.Round(upxs.RiverStationComputed_WithRMM, decimals)
                Next

            End If
        Next

        ' The rounded user stations are written as station names only after every pair has been
        ' handled.
        For Each xs As RiverMap.CrossSection In allxs
            Dim rs As String = xs.RiverStationUser.ToString
            SetRiverStationName(xs.ID, rs)
        Next
    End Sub

    ''' <summary>
    ''' Reads the Info and Values datasets from the source file, but only when a dataset named
    ''' exactly "Blocked Ineffective" exists; otherwise both outputs are Nothing. Values is read as
    ''' a two-dimensional array whose first three columns GenerateExportLayer takes as left station,
    ''' right station and elevation.
    ''' </summary>
    Private Sub ReadIneffectiveBlocks(ByRef info As Integer(,), ByRef values As Single(,))
        'Open in ReadAccess to PRESERVE existing HDF file in case no Ineffective data are saved, and there is thus low value in doing save
        Using hr As New H5Assist.H5Reader(Me.SourceFilename)
            Dim ineffSubgroup As String = "Geometry/Cross Sections/Blocked Ineffective"
            If hr.ExistsAsDataset(ineffSubgroup) Then
                hr.ReadDataset(ineffSubgroup & " Info", info)
                hr.ReadDataset(ineffSubgroup & " Values", values)
            Else
                info = Nothing
                values = Nothing
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same as ReadIneffectiveBlocks for the "Blocked Obstructions" datasets.
    ''' </summary>
    Private Sub ReadObstructionBlocks(ByRef info As Integer(,), ByRef values As Single(,))
        'Open in ReadAccess to PRESERVE existing HDF file in case no Ineffective data are saved, and there is thus low value in doing save
        Using hr As New H5Assist.H5Reader(Me.SourceFilename)
            Dim ob As String = "Geometry/Cross Sections/Blocked Obstructions"
            If hr.ExistsAsDataset(ob) Then
                hr.ReadDataset(ob & " Info", info)
                hr.ReadDataset(ob & " Values", values)
            Else
                info = Nothing
                values = Nothing
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Gathers one section's hydraulic table settings. When a cell is unset, slice counts come back
    ''' as the default 0 and elevations as NaN.
    ''' </summary>
    Public Function GetHydraulicTableParameters(xsid As Integer) As HydraulicTableParameters
        Dim htp As New HydraulicTableParameters

        With htp
            .LOBSlices = GetHPLOBSlices(xsid)
            .ChannelSlices = GetHPChanSlices(xsid)
            .ROBSlices = GetHPROBSlices(xsid)
            .VerticalSlices = GetHPVertSliceCount(xsid)
            .StartingElevation = GetHPStartElev(xsid)
            .ElevationIncrement = GetHPVertIncr(xsid)
        End With

        Return htp
    End Function

    ''' <summary>
    ''' The title is the layer type and station name, followed by the plan's short ID when results
    ''' are loaded.
    ''' </summary>
    Protected Friend Overrides Function GetCMSTitle(fid As Integer) As String
        Dim results As RASResults = Geometry.Results
        Dim t As String = Me.SimpleFeatureTypeName & ": " & GetRiverStationName(fid)
        If results IsNot Nothing Then t &= "   (" & results.PlanShortID() & ")"
        Return t
    End Function

    Protected Overrides Function GetBalloonText(fid As Integer) As String
        ' A negative feature index gets no balloon text.
        If fid < 0 Then Return ""
        Return GetRiverStationName(fid)
    End Function

    ''' <summary>
    ''' Highlights the section's first-part segments and its vertices through
    ''' HighlightCrossSections.
    ''' </summary>
    Protected Overrides Sub RASMapperPreferredHighlighting(fid As Integer)
        HighlightCrossSections(New Integer() {fid}.ToList())
    End Sub

    Public Overrides Sub PlotDefaultTerrainProfile(tr As TerrainLayer, fid As Integer, title As String, lineLabel As String)
        Oxy.LinePlotter.PlotXSProfile(Me, fid)
    End Sub

    ''' <summary>
    ''' For result geometries, adds a Time Series menu with Stage and Flow only for unsteady
    ''' hydraulics and Sediment only for unsteady sediment. The menu is added only when it has at
    ''' least one entry.
    ''' </summary>
    Protected Overrides Sub OnFeatureRightClicked(fid As Integer, hitPt As PointM, cms As ContextMenuStrip)
        MyBase.OnFeatureRightClicked(fid, hitPt, cms)
        If Me.Geometry.IsResultFile Then
            Dim results As RASResults = Me.Geometry.Results
            Dim tsMenu As New ToolStripMenuItem("Time Series", My.Resources.PlotHydrograph_16)
            If results.UnsteadyHydraulics Then
                tsMenu.DropDownItems.Add("Stage", Nothing, Sub(ob, ev) PlotStageHydrograph(fid))
                tsMenu.DropDownItems.Add("Flow", Nothing, Sub(ob, ev) PlotFlowHydrograph(fid))
            End If
            If results.UnsteadySediment Then
                tsMenu.DropDownItems.Add("Sediment", Nothing, Sub(ob, ev) PlotSediment(fid))
            End If
            If tsMenu.DropDownItems.Count > 0 Then cms.Items.Add(tsMenu)
        End If
    End Sub

    ''' <summary>
    ''' The Generate Layers entry is inserted at position 4 of the base menu, or 6 while editing,
    ''' and is disabled when the layer has no features.
    ''' </summary>
    Protected Overrides Sub LoadContextMenuItems(sender As Object, e As System.ComponentModel.CancelEventArgs)
        MyBase.LoadContextMenuItems(sender, e)
        Dim generateLayer = New ToolStripMenuItem("Generate Layers")
        Dim index As Integer = 4
        If Me.IsEditing Then index = 6
        ContextMenuStrip.Items.Insert(index, generateLayer)

        generateLayer.DropDownItems.Add("XS Intersections with Rivers", Nothing, Sub(ob, ev) Me.GenerateExportLayer("XS Intersections", RASXS.GenerateExportMode.XSIntersections))
        generateLayer.DropDownItems.Add("Levee Points on XS", Nothing, Sub(ob, ev) Me.GenerateExportLayer("XS Levee Points", RASXS.GenerateExportMode.XSLevees))
        generateLayer.DropDownItems.Add("Ineffective Block lines on XS", Nothing, Sub(ob, ev) Me.GenerateExportLayer("XS Ineffective Lines", RASXS.GenerateExportMode.XSIneffective))
        generateLayer.DropDownItems.Add("Blocked Obstruction lines on XS", Nothing, Sub(ob, ev) Me.GenerateExportLayer("XS Blocked Obstruction Lines", RASXS.GenerateExportMode.XSBlockedObstructions))

        generateLayer.Enabled = (Me.FeatureCount() > 0)
    End Sub

    Public Sub PlotStageHydrograph(xs As Integer)
        PlotStageHydrograph(New List(Of Integer) From {xs})
    End Sub

    ''' <summary>
    ''' Both hydrograph wrappers read per-section series from fixed dataset paths in the unsteady
    ''' results and hand them to PlotHydrograph.
    ''' </summary>
    Public Sub PlotStageHydrograph(xs As List(Of Integer))
        Dim valueName As String = "Stage"
        Dim valueUnits As String = SharedData.LengthUnits
        Dim datasetName As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Water Surface"
        PlotHydrograph(xs, datasetName, "Cross-Section Stage", valueName, valueUnits)
    End Sub

    Public Sub PlotFlowHydrograph(xs As Integer)
        PlotFlowHydrograph(New List(Of Integer) From {xs})
    End Sub

    Public Sub PlotFlowHydrograph(xs As List(Of Integer))
        Dim valueName As String = "Flow"
        Dim valueUnits As String = SharedData.FlowUnits
        Dim datasetName As String = "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/Cross Sections/Flow"
        PlotHydrograph(xs, datasetName, "Cross-Section Flow", valueName, valueUnits)
    End Sub

    ''' <summary>
    ''' Makes sure the post-process popup is available, then reads one time series per section. Each
    ''' series is paired with the results' profile date-times and labelled with its station name. A
    ''' single section is drawn in blue; several are passed without a color list.
    ''' </summary>
    Private Sub PlotHydrograph(xs As List(Of Integer), datasetName As String, plotTitle As String, yAxisTitle As String, yAxisUnits As String)
        Dim results As RASResults = Geometry.Results
        results.GetPostProcessor().EnsurePostProcessPopup()
        Dim data As Single() = Nothing

        Dim plot As PlotTimeSeries = New PlotTimeSeries(plotTitle, SharedData.RasMapper)
        Dim datas As New List(Of Single())
        Dim times As New List(Of IList(Of DateTime))
        Dim stas As New List(Of String)
        For Each i In xs
            data = Nothing
            results.ReadUnsteadyTimeSeries(datasetName, i, data)
            datas.Add(data)
            stas.Add("XS " & GetRiverStationName(i))
            times.Add(results.ProfileDateTimes)
        Next

        If xs.Count = 1 Then
            plot.SetMultiTimeSeries(stas, yAxisTitle, yAxisUnits, times, datas, {OxyColors.Blue}.ToList())
        Else
            plot.SetMultiTimeSeries(stas, yAxisTitle, yAxisUnits, times, datas)
        End If

        plot.Show()
    End Sub

    Private Sub PlotSediment(xs As Integer)
        PlotSediment(New List(Of Integer) From {xs})
    End Sub

    Private Sub PlotSediment(xs As List(Of Integer))
        ' The sediment plot is given the directory of the layer's source file.
        Dim p As SedimentPlot = New SedimentPlot(IO.Path.GetDirectoryName(Me.SourceFilename))
        p.ShowSedimentPlot(Me.Geometry.Results, xs)
    End Sub

    ''' <summary>
    ''' pls is a deferred query, so the polylines are fetched once for the segments and again for
    ''' the vertices. Segments come only from part 0, and vertices come from CopyPoints.
    ''' </summary>
    Private Sub HighlightCrossSections(xs As List(Of Integer))
        Dim pls As IEnumerable(Of Polyline) = From xsid In xs Select Me.GetPolyline(xsid)
        Dim hl As List(Of IGraphic) = (From pl In pls From seg As SegmentM In pl.Segments(0) Select DirectCast(seg, IGraphic)).ToList()
        hl.AddRange(From pl In pls From p As PointM In pl.CopyPoints() Select DirectCast(p, IGraphic))
        SharedData.RASMapperHighlight(hl)
    End Sub

    ''' <summary>
    ''' Water surface elevation of a section for a named profile, or Single.NaN without geometry or
    ''' results. An unknown profile name becomes index Integer.MaxValue when the flag is set and the
    ''' results are unsteady, and gives NaN otherwise. Encroachment stations are written to the
    ''' ByRef arguments only when encroachment data exist; otherwise those arguments keep the
    ''' caller's values.
    ''' </summary>
    Public Function TryGetWSEL(xsID As Integer, profileName As String, Optional replaceUnknownTimestepWithMaxProfile As Boolean = True, Optional ByRef encrLeft As Single = Single.NaN, Optional ByRef encrRight As Single = Single.NaN) As Single
        Dim geo As RASGeometry = Me.Geometry
        If geo Is Nothing Then Return Single.NaN
        Dim r As RASResults = geo.Results
        If r Is Nothing Then Return Single.NaN
        Dim indx As Integer = r.ProfileIndex(profileName)
        If indx = -1 Then
            If replaceUnknownTimestepWithMaxProfile AndAlso r.UnsteadyHydraulics Then
                indx = Integer.MaxValue
            Else
                Return Single.NaN
            End If
        End If

        Dim encroachVals As Tuple(Of Single, Single)() = r.ReadXSEncroachments(indx)
        If Not encroachVals.IsNullOrEmpty() Then
            encrLeft = encroachVals(xsID).Item1
            encrRight = encroachVals(xsID).Item2
        End If

        Return r.ReadXS_WSEL(xsID, indx)
    End Function

#Region "RASXS Datatable definitions"
    ''' <summary>
    ''' The text-column getters return an empty string when the cell is unset.
    ''' </summary>
    Public Function GetRiverName(fid As Integer) As String
        Return FeatureTable().GetString(fid, "River", "")
    End Function

    Public Sub SetRiverName(fID As Integer, rivName As String)
        FeatureRow(fID)("River") = rivName
    End Sub

    Public Function GetReachName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "Reach", "")
    End Function

    Public Sub SetReachName(fID As Integer, rchName As String)
        FeatureRow(fID)("Reach") = rchName
    End Sub

    Public Function GetRiverStationName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "River Station", "")
    End Function

    Public Sub SetRiverStationName(fID As Integer, rsName As String)
        FeatureRow(fID)("River Station") = rsName
    End Sub

    ''' <summary>
    ''' NaN when no number has been stored, which is also what ClearRRRSColumns writes.
    ''' </summary>
    Public Function GetRiverStationComputed(fid As Integer) As Double
        Return FeatureTable().GetDouble(fid, sRiverStationComputed, Double.NaN)
    End Function

    Public Sub SetRiverStationComputed(fID As Integer, rs As Double)
        FeatureRow(fID)(sRiverStationComputed) = rs
    End Sub

    Public Function GetNodeName(fid As Integer) As String
        Return FeatureTable.GetString(fid, "Node Name", "")
    End Function

    Public Function GetNodeDescription(fid As Integer) As String
        Return FeatureTable.GetString(fid, "Node Descriptions", "")
    End Function

    ''' <summary>
    ''' The stretch of the cutline under each ineffective area (XSIneffective) or blocked obstruction
    ''' of a section, with the block's elevation, from the blocks held in the row.
    ''' </summary>
    Public Sub GetObstructionLinesAndElevations(mode As GenerateExportMode, xsid As Integer, ByRef lines As List(Of Polyline), ByRef elevations As List(Of Single))
        ' Unlike GenerateExportLayer, these blocks come from the rows in memory, and each block
        ' gets its own point list.
        lines = New List(Of Polyline)
        elevations = New List(Of Single)
        Dim blocks As New List(Of Tuple(Of Single, Single, Single))
        If mode = GenerateExportMode.XSIneffective Then
            Dim ifas = GetIneffectives(xsid)
            If ifas IsNot Nothing Then blocks.AddRange(ifas.Select(Function(b) Tuple.Create(b.LeftStation, b.RightStation, b.Elevation)))
        Else
            Dim obs = GetObstructions(xsid)
            If obs IsNot Nothing Then blocks.AddRange(obs.Select(Function(b) Tuple.Create(b.LeftStation, b.RightStation, b.Elevation)))
        End If
        Dim xsPl As Polyline = GetPolyline(xsid)
        ' Block stations are measured from the profile's first station, as in GenerateExportLayer.
        Dim xslen As Single = FirstStation(xsid)
        For Each b In blocks
            Dim plm As New PointMs
            xsPl.PointSubsection(xsPl.PointAtDistance(b.Item1 - xslen), xsPl.PointAtDistance(b.Item2 - xslen), plm)
            lines.Add(New Polyline(plm))
            elevations.Add(b.Item3)
        Next
    End Sub

    ''' <summary>
    ''' Returns the list object held in the row, so changes to it change the row. Returns Nothing
    ''' when the cell is empty or holds another type.
    ''' </summary>
    Public Function GetIneffectives(fid As Integer) As List(Of IneffectiveBlock)
        Dim t As Object = FeatureRow(fid)(sIneffectiveRegions)
        If IsDBNull(t) OrElse t Is Nothing Then
            Return Nothing
        Else
            Return TryCast(t, List(Of IneffectiveBlock))
        End If
    End Function

    Public Sub SetIneffectives(fid As Integer, ineffectives As List(Of IneffectiveBlock))
        FeatureRow(fid)(sIneffectiveRegions) = ineffectives
    End Sub

    Public Function GetObstructions(fid As Integer) As List(Of Obstruction)
        Dim t As Object = FeatureRow(fid)(sBlockedObstructions)
        If IsDBNull(t) OrElse t Is Nothing Then
            Return Nothing
        Else
            Return TryCast(t, List(Of Obstruction))
        End If
    End Function

    Public Sub SetObstructions(fid As Integer, obstructions As List(Of Obstruction))
        FeatureRow(fid)(sBlockedObstructions) = obstructions
    End Sub
#End Region

    ''' <summary>
    ''' Joins the names with the same " - " separator as FormNameUsingRRRS, so names built either
    ''' way match.
    ''' </summary>
    Public Overrides Function GetFeatureName(fid As Integer) As String
        Return GetRiverName(fid) & " - " & GetReachName(fid) & " - " & GetRiverStationName(fid)
    End Function

    ''' <summary>
    ''' The feature name (see GetFeatureName) of the cross section at river, reach and station; a connection
    ''' name, when given, names the feature by itself (as in StructureIdentifier).
    ''' </summary>
    Public Shared Function FormNameUsingRRRS(river As String, reach As String, rs As String, connection As String) As String
        If Not String.IsNullOrEmpty(connection) Then Return connection
        Return river & " - " & reach & " - " & rs
    End Function

    Public Overrides Function GetFeatureDisplayLabel(fid As Integer) As String
        Return GetRiverStationName(fid)
    End Function

    Private Sub SetAutoUpdate(xsid As Integer, value As Boolean)
        FeatureRow(xsid)("Auto Update") = value
    End Sub

    Public Function GetAutoUpdate(xsid As Integer) As Boolean
        Return Me.FeatureTable.GetBoolean(xsid, "Auto Update")
    End Function

    Private Function GetTrackTerrain(xsid As Integer) As Boolean
        Return Me.FeatureTable.GetBoolean(xsid, "Track Terrain")
    End Function

    Private Sub SetTrackTerrain(xsid As Integer, value As Boolean)
        FeatureRow(xsid)("Track Terrain") = value
    End Sub

    ''' <summary>
    ''' NaN when no offset has been set. The stationing shifts and SetProfile skip NaN offsets.
    ''' </summary>
    Public Function GetStationingOffset(xsid As Integer) As Single
        Return Me.FeatureTable.GetSingle(xsid, sStationOffset, Single.NaN)
    End Function

    Private Sub SetStationingOffset(xsid As Integer, value As Single)
        FeatureRow(xsid)(sStationOffset) = value
    End Sub

    Public Sub SetAllProfilesTrackTerrain()
        For i As Integer = 0 To FeatureCount() - 1
            SetProfileTrackTerrain(i)
        Next
    End Sub

    Public Sub SetProfileTrackTerrain(xsids As IList(Of Integer))
        For Each xsid As Integer In xsids
            SetProfileTrackTerrain(xsid)
        Next
    End Sub

    ''' <summary>
    ''' Replaces the profile with one queried from the terrain along the current cutline, limited to
    ''' the configured point count and rounded to the configured decimals. The offset is reset to 0,
    ''' so the stationing shifts skip this row.
    ''' </summary>
    Public Sub SetProfileTrackTerrain(xsid As Integer)
        Dim pinfo As New TerrainQueryProfileInfo(GetPolyline(xsid), Me.Geometry)
        pinfo.AttachFilterer(SharedData.MaxNumberOfPointsOnXS)
        pinfo.AttachDecimalPlaces(SharedData.HorizontalDecimalPlaces, SharedData.VerticalDecimalPlaces)
        SetProfileProperties(xsid, pinfo)
        SetTrackTerrain(xsid, True)
        SetStationingOffset(xsid, 0.0F)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the row has no profile info.
    ''' </summary>
    Public Function GetProfile(xsid As Integer) As Profile
        Dim pinfo As IProfileInfo = GetProfileProperties(xsid)
        If pinfo Is Nothing Then Return Nothing
        Return pinfo.GetProfile()
    End Function

    ''' <summary>
    ''' Wraps a plain profile in an InMemoryProfileInfo and carries over the row's stationing offset
    ''' unless it is NaN.
    ''' </summary>
    Public Sub SetProfile(xsid As Integer, pf As Profile)
        Dim pinfo As New InMemoryProfileInfo(pf)
        Dim stationingOffset As Single = GetStationingOffset(xsid)
        If Not Single.IsNaN(stationingOffset) Then pinfo.SetStationingOffset(stationingOffset)
        SetProfileProperties(xsid, pinfo)
    End Sub

    Public Function GetProfileProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)(sProfile), IProfileInfo)
    End Function

    Public Sub SetProfileProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)(sProfile) = pfInfo
    End Sub

    Public Function GetFrictionMode(xsid As Integer) As String
        Return TryCast(FeatureRow(xsid)(sFrictionMode), String)
    End Function

    Public Sub SetFrictionMode(xsid As Integer, fMode As String)
        FeatureRow(xsid)(sFrictionMode) = fMode
    End Sub

    Public Function GetDeckLowProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)(sDeckLowStaElev), IProfileInfo)
    End Function

    Public Sub SetDeckLowProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)(sDeckLowStaElev) = pfInfo
    End Sub

    Public Function GetDeckHighProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)(sDeckHighStaElev), IProfileInfo)
    End Function

    Public Sub SetDeckHighProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)(sDeckHighStaElev) = pfInfo
    End Sub

    Public Function GetRatingCurveProperties(xsid As Integer) As IProfileInfo
        Return TryCast(FeatureRow(xsid)(sRatingCurve), IProfileInfo)
    End Function

    Public Sub SetRatingCurveProperties(xsid As Integer, pfInfo As IProfileInfo)
        FeatureRow(xsid)(sRatingCurve) = pfInfo
    End Sub

    ''' <summary>
    ''' Both station helpers read from the profile info, so they need a profile on the row.
    ''' </summary>
    Private Function FirstStation(xsID As Integer) As Single
        Return GetProfileProperties(xsID).FirstStation
    End Function

    Private Function LastStation(xsID As Integer) As Single
        Return GetProfileProperties(xsID).LastStation
    End Function

    ''' <summary>
    ''' Returns Nothing when the cell holds no BankProperties.
    ''' </summary>
    Public Function GetBankProperties(xsid As Integer) As BankProperties
        Return TryCast(FeatureRow(xsid)(sBankProperties), BankProperties)
    End Function

    ''' <summary>
    ''' Where the left bank station lies on the cutline; undefined (NaN) when the section has no bank properties.
    ''' </summary>
    Public Function GetLeftBankPoint(xsid As Integer) As PointM
        Dim bp As BankProperties = GetBankProperties(xsid)
        If bp Is Nothing OrElse bp.LeftBankPoint Is Nothing Then Return PointM.Undefined
        Return bp.LeftBankPoint.PointM
    End Function

    Public Function GetRightBankPoint(xsid As Integer) As PointM
        Dim bp As BankProperties = GetBankProperties(xsid)
        If bp Is Nothing OrElse bp.RightBankPoint Is Nothing Then Return PointM.Undefined
        Return bp.RightBankPoint.PointM
    End Function

    ''' <summary>
    ''' Reads the editable bank column; the derived BankProperties may differ from it until rebuilt.
    ''' </summary>
    Public Function GetLeftBankStation(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sLBank, Single.NaN)
    End Function

    ''' <summary>
    ''' Writes only the column. Callers rebuild BankProperties afterwards, as the stationing shifts
    ''' do through ProcessBankStationData.
    ''' </summary>
    Private Sub SetLeftBankStation(xsid As Integer, sta As Single)
        FeatureRow(xsid)(sLBank) = sta
    End Sub

    Public Function GetRightBankStation(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sRBank, Single.NaN)
    End Function

    Private Sub SetRightBankStation(xsid As Integer, sta As Single)
        FeatureRow(xsid)(sRBank) = sta
    End Sub

    ''' <summary>
    ''' Keeps the derived object and the two editable columns in step.
    ''' </summary>
    Overloads Sub SetBankStations(xsid As Integer, bprops As BankProperties)
        SetBankPropertiesInternal(xsid, bprops)
        SetLeftBankStation(xsid, bprops.LeftBankStation)
        SetRightBankStation(xsid, bprops.RightBankStation)
    End Sub

    ''' <summary>
    ''' Builds the properties from the stations using the cutline and the profile's station range,
    ''' then stores both forms.
    ''' </summary>
    Overloads Sub SetBankStations(xsid As Integer, leftBankSta As Single, rightBankSta As Single)
        SetBankStations(xsid, CreateBankStationProperties(xsid, leftBankSta, rightBankSta))
    End Sub

    Private Sub SetBankPropertiesInternal(xsid As Integer, bprops As BankProperties)
        FeatureRow(xsid)(sBankProperties) = bprops
    End Sub

    Public Function GetLeveeProperties(xsid As Integer) As LeveeProperties
        Return TryCast(FeatureRow(xsid)(sLeveeProperties), LeveeProperties)
    End Function

    ''' <summary>
    ''' Recomputes from the levee columns. It needs current bank properties because the M values
    ''' come from ComputeM.
    ''' </summary>
    Public Sub ResetLeveeProperties(xsid As Integer)
        FeatureRow(xsid)(sLeveeProperties) = CreateLeveeProperties(xsid)
    End Sub

    Private Function GetLeftLevee(xsid As Integer) As Single
        'these columns aren't present in every geometry file.
        Dim ci As Integer = FeatureTable().Columns.IndexOf(sLLevee)
        If ci = -1 Then Return Single.NaN
        Return FeatureTable.GetSingle(xsid, ci, Single.NaN)
    End Function

    Private Sub SetLeftLeveeStation(xsid As Integer, station As Single)
        FeatureRow(xsid)(sLLevee) = station
    End Sub

    ''' <summary>
    ''' Like the other levee getters, returns NaN when the column is absent, which
    ''' CreateLeveeProperties reads as no levee on that side.
    ''' </summary>
    Private Function GetLeftLeveeElev(xsid As Integer) As Single
        Dim ci As Integer = FeatureTable().Columns.IndexOf(sLLeveeElev)
        If ci = -1 Then Return Single.NaN
        Return FeatureTable.GetSingle(xsid, ci, Single.NaN)
    End Function

    Private Function GetRightLevee(xsid As Integer) As Single
        Dim ci As Integer = FeatureTable().Columns.IndexOf(sRLevee)
        If ci = -1 Then Return Single.NaN
        Return FeatureTable.GetSingle(xsid, ci, Single.NaN)
    End Function

    Private Sub SetRightLeveeStation(xsid As Integer, station As Single)
        FeatureRow(xsid)(sRLevee) = station
    End Sub

    Private Function GetRightLeveeElev(ByVal xsid As Integer) As Single
        Dim ci As Integer = FeatureTable().Columns.IndexOf(sRLeveeElev)
        If ci = -1 Then Return Single.NaN
        Return FeatureTable.GetSingle(xsid, ci, Single.NaN)
    End Function

    ''' <summary>
    ''' A side exists only if its station and elevation are both numbers. Its M is then ComputeM of
    ''' the station; for example, a levee halfway between the first station and the left bank gets
    ''' -1.5.
    ''' </summary>
    Private Function CreateLeveeProperties(xsIdx As Integer) As LeveeProperties
        Dim lp As New LeveeProperties
        Dim dt As DataTable = FeatureTable()

        Dim llsta As Single = GetLeftLevee(xsIdx)
        Dim llElev As Single = GetLeftLeveeElev(xsIdx)
        If Single.IsNaN(llsta) OrElse Single.IsNaN(llElev) Then
            lp.LeftExists = False
        Else
            lp.LeftExists = True
            lp.LeftM = ComputeM(xsIdx, llsta)
            lp.LeftStation = llsta
            lp.LeftElevation = llElev
        End If

        Dim rlsta As Single = GetRightLevee(xsIdx)
        Dim rlElev As Single = GetRightLeveeElev(xsIdx)
        If Single.IsNaN(rlsta) OrElse Single.IsNaN(rlElev) Then
            lp.RightExists = False
        Else
            lp.RightExists = True
            lp.RightM = ComputeM(xsIdx, rlsta)
            lp.RightStation = rlsta
            lp.RightElevation = rlElev
        End If

        Return lp
    End Function

#Region "sLength..."
    ''' <summary>
    ''' Feature distance between cutline and left bank station
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLeftOverbankLength(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sLengthLOB, Single.NaN)
    End Function

    Public Sub SetLeftOverbankLength(xsid As Integer, len As Single)
        FeatureRow(xsid)(sLengthLOB) = len
    End Sub

    Public Function GetRightOverbankLength(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sLengthROB, Single.NaN)
    End Function

    Public Sub SetRightOverbankLength(xsid As Integer, len As Single)
        FeatureRow(xsid)(sLengthROB) = len
    End Sub

    ''' <summary>
    ''' Feature distance between left and right banks
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetChannelLength(xsid As Integer) As Single
        ' ComputeXSStation sums this value backward through each reach. Like the other length
        ' getters, it returns NaN when unset.
        Return FeatureTable.GetSingle(xsid, sLengthChan, Single.NaN)
    End Function

    Public Sub SetChannelLength(xsid As Integer, len As Single)
        FeatureRow(xsid)(sLengthChan) = len
    End Sub
#End Region

#Region "Coeff stuff"
    ''' <summary>
    ''' Coefficient getters return NaN when unset. SetupNewCrossSection writes the steady and
    ''' unsteady contraction and expansion defaults.
    ''' </summary>
    Public Function GetContractionCoef(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sContractionCoef, Single.NaN)
    End Function

    Public Sub SetContractionCoef(xsid As Integer, coef As Single)
        FeatureRow(xsid)(sContractionCoef) = coef
    End Sub

    Public Function GetExpansionCoef(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sExpansionCoef, Single.NaN)
    End Function

    Public Sub SetExpansionCoef(xsid As Integer, coef As Single)
        FeatureRow(xsid)(sExpansionCoef) = coef
    End Sub

    Public Function GetUnsteadyContractionCoef(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sUSFContractionCoef, Single.NaN)
    End Function

    Public Sub SetUnsteadyContractionCoef(xsid As Integer, coef As Single)
        FeatureRow(xsid)(sUSFContractionCoef) = coef
    End Sub

    Public Function GetUnsteadyExpansionCoef(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sUSFExpansionCoef, Single.NaN)
    End Function

    Public Sub SetUnsteadyExpansionCoef(xsid As Integer, coef As Single)
        FeatureRow(xsid)(sUSFExpansionCoef) = coef
    End Sub

    Public Function GetMinorLossCoef(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sMinorLoss, Single.NaN)
    End Function

    Public Sub SetMinorLossCoef(xsid As Integer, coef As Single)
        FeatureRow(xsid)(sMinorLoss) = coef
    End Sub

    Public Function GetSkewCoef(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sSkew, Single.NaN)
    End Function

    Public Sub SetSkewCoef(xsid As Integer, coef As Single)
        FeatureRow(xsid)(sSkew) = coef
    End Sub

#End Region

    ''' <summary>
    ''' Boolean columns are read with GetBoolean and no explicit default.
    ''' </summary>
    Public Function GetRatingCurveHWCheck(xsid As Integer) As Boolean
        Return FeatureTable.GetBoolean(xsid, sRatingCurveHWCheck)
    End Function

    Public Sub SetRatingCurveHWCheck(xsid As Integer, hwCheck As Boolean)
        FeatureRow(xsid)(sRatingCurveHWCheck) = hwCheck
    End Sub

    ''' <summary>
    ''' Returns Nothing when the cell holds no Point2DCollection.
    ''' </summary>
    Public Function GetManningsN(xsid As Integer) As Point2DCollection
        Return TryCast(FeatureRow(xsid)(sManningN), Point2DCollection)
    End Function

    Public Sub SetManningsN(xsid As Integer, p2d As Point2DCollection)
        FeatureRow(xsid)(sManningN) = p2d
    End Sub

    ''' <summary>
    ''' Slice counts return 0 when unset.
    ''' </summary>
    Public Function GetHPVertSliceCount(xsid As Integer) As Integer
        Return FeatureTable.GetInteger(xsid, sHPVertSlices, 0)
    End Function

    Public Sub SetHPVertSliceCount(xsid As Integer, value As Integer)
        FeatureRow(xsid)(sHPVertSlices) = value
    End Sub

    Public Function GetHPStartElev(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sHPStartElev, Single.NaN)
    End Function

    Public Sub SetHPStartElev(xsid As Integer, value As Single)
        FeatureRow(xsid)(sHPStartElev) = value
    End Sub

    Public Function GetHPVertIncr(xsid As Integer) As Single
        Return FeatureTable.GetSingle(xsid, sHPVertIncr, Single.NaN)
    End Function

    Public Sub SetHPVertIncr(xsid As Integer, value As Single)
        FeatureRow(xsid)(sHPVertIncr) = value
    End Sub

    Public Function GetHPLOBSlices(xsid As Integer) As Integer
        Return FeatureTable.GetInteger(xsid, sHPLOBSlices, 0)
    End Function

    Public Sub SetHPLOBSlices(xsid As Integer, value As Integer)
        FeatureRow(xsid)(sHPLOBSlices) = value
    End Sub

    Public Function GetHPChanSlices(xsid As Integer) As Integer
        Return FeatureTable.GetInteger(xsid, sHPChanSlices, 0)
    End Function

    Public Sub SetHPChanSlices(xsid As Integer, value As Integer)
        FeatureRow(xsid)(sHPChanSlices) = value
    End Sub

    Public Function GetHPROBSlices(xsid As Integer) As Integer
        Return FeatureTable.GetInteger(xsid, sHPROBSlices, 0)
    End Function

    Public Sub SetHPROBSlices(xsid As Integer, value As Integer)
        FeatureRow(xsid)(sHPROBSlices) = value
    End Sub

    Public Function GetDeckPreissman(xsid As Integer) As Boolean
        Return FeatureTable.GetBoolean(xsid, sDeckPreissmanSlot)
    End Function

    Public Sub SetDeckPreissman(xsid As Integer, value As Boolean)
        FeatureRow(xsid)(sDeckPreissmanSlot) = value
    End Sub

    ''' <summary>
    ''' Linear search for the first row whose three names all match exactly and case-sensitively.
    ''' index is written only on a match, and Nothing is returned otherwise.
    ''' </summary>
    Public Function GetXSRow(river As String, reach As String, rs As String, Optional ByRef index As Integer = 0) As DataRow
        For i As Integer = 0 To FeatureCount() - 1
            If GetRiverName(i) = river AndAlso GetReachName(i) = reach AndAlso
                GetRiverStationName(i) = rs Then
                index = i
                Return FeatureRow(i)
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Blanks the river, reach and station text and sets the numeric station to NaN.
    ''' </summary>
    Public Sub ClearRRRSColumns(fID As Integer)
        SetRiverName(fID, "")
        SetReachName(fID, "")
        SetRiverStationName(fID, "")
        SetRiverStationComputed(fID, Double.NaN)
    End Sub

    ''' <summary>
    ''' Station of the n-th row of a reach, counted from its first row; this relies on the reach's
    ''' rows being contiguous.
    ''' </summary>
    Public Function GetRiverStationName(river As String, reach As String, xsIDWithinReach As Integer) As String
        Dim rrd As RiverReachXSData = GetRiverReachXSData(river, reach)
        Dim absID As Integer = xsIDWithinReach + rrd.FirstXS
        Return GetRiverStationName(absID)
    End Function

    ''' <summary>
    ''' Each call creates a new CrossSectionEditor for this layer.
    ''' </summary>
    Public Overrides Function GetFeatureEditor() As EditLayers.FeatureEditor
        Return New CrossSectionEditor(Me)
    End Function

    ''' <summary>
    ''' These per-feature sequences are lazy and read the rows only when enumerated, so an entry is
    ''' Nothing for a row without the object. The save routines and MD5HashAppend enumerate them.
    ''' </summary>
    Public Iterator Function ProfileProperties() As IEnumerable(Of IProfileInfo)
        For i As Integer = 0 To FeatureCount() - 1
            Yield GetProfileProperties(i)
        Next
    End Function

    Public Iterator Function DeckLowProfileProperties() As IEnumerable(Of IProfileInfo)
        For i As Integer = 0 To FeatureCount() - 1
            Yield GetDeckLowProperties(i)
        Next
    End Function

    Public Iterator Function DeckHighProfileProperties() As IEnumerable(Of IProfileInfo)
        For i As Integer = 0 To FeatureCount() - 1
            Yield GetDeckHighProperties(i)
        Next
    End Function

    Public Iterator Function RatingCurveProfileProperties() As IEnumerable(Of IProfileInfo)
        For i As Integer = 0 To FeatureCount() - 1
            Yield GetRatingCurveProperties(i)
        Next
    End Function

    Public Iterator Function BankProperties() As IEnumerable(Of BankProperties)
        For i As Integer = 0 To FeatureCount() - 1
            Yield GetBankProperties(i)
        Next
    End Function

    Public Iterator Function LeveeProperties() As IEnumerable(Of LeveeProperties)
        For i As Integer = 0 To FeatureCount() - 1
            Yield GetLeveeProperties(i)
        Next
    End Function

End Class
